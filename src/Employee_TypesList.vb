' Loads the Employee_Types rows for one parameter ID into an in-memory list of cls_Code objects
' ordered by Code, then answers lookups by ID or by code and checks whether a code is already used
' by another entry. Every search scans the same backing list, so lookups only see what SetValues
' or Add has put there. When the query finds no rows, one placeholder entry with ID 1 is added.
' When the query fails, the error goes to the connection's handler and the list stays empty.
' clsCode only keeps the connection variables passed to its constructor.
Imports CentralHandlerLibrary.Handler
Imports ICS_Security
Imports ManageParameters
Imports DBConnector
Imports System.Reflection
Public Class cls_CodeList
#Region "Declarations"


#End Region
#Region "Properties"


    ''' <summary>
    ''' Backing list for every member. The lstCode setter replaces it outright, so a list assigned
    ''' from outside is the one that SetValues later clears and refills.
    ''' </summary>
    Dim _lstCode As New List(Of cls_Code)
    Sub Add(ByVal clsNewCode As cls_Code)
        _lstCode.Add(clsNewCode)
    End Sub

    ''' <summary>
    ''' Matches on the Code text, not the ID, and returns Nothing when no entry matches.
    ''' </summary>
    Function Get_Item(ByVal SearchCriteria As String) As cls_Code
        Return Get_CodeForCode(SearchCriteria)
    End Function

    Property lstCode() As List(Of cls_Code)
        Get
            Return _lstCode
        End Get
        Set(ByVal Value As List(Of cls_Code))
            _lstCode = Value
        End Set
    End Property

    Public Sub SetValues(ByVal Connection As DBConnector.clsDataConnection, ByVal ParamID As Long)
        Try
            Dim sSQl As String
            Dim dst_Codes As DataSet

            ' Clearing first makes repeated calls replace the entries rather than append to them,
            ' and leaves the list empty if the query then fails.
            Me.lstCode.Clear()

            sSQl = "SELECT * FROM Employee_Types WHERE ParamID=" & ParamID & " Order By Code"

            dst_Codes = Connection.GetDataSet(sSQl)
            ' A Nothing dataset is treated as a failed query, and the reason is read back from the
            ' connection's GetErrorMessage.
            If dst_Codes Is Nothing Then
                'Catch any error
                Connection.chlHandler.Err_Handler(Connection.strClassType & "-SetValues>Employee Types List:" & Connection.GetErrorMessage, , MsgBoxStyle.Critical)
                Exit Sub
            End If
            If dst_Codes.Tables(0).Rows.Count > 0 Then


                For Each drw_Row As DataRow In dst_Codes.Tables(0).Rows

                    Dim clsNewCode As New cls_Code
                    clsNewCode.SetValues(drw_Row)
                    Me.Add(clsNewCode)
                Next
            Else
                'Default Unassigned to looping errors
                Dim mlMsg As New ML_Messages(Connection.chlHandler)

                ' The placeholder uses ID 1, the same localized message for both Code and
                ' Description, and the ParamID the caller asked for.
                Dim clsNewCode As New cls_Code
                clsNewCode.SetValues(1, mlMsg.GetMLMessage("User_26"), mlMsg.GetMLMessage("User_26"), ParamID)
                Me.Add(clsNewCode)
                Get_CodeForID(1)
            End If

        Catch ex As Exception
            Connection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Linear scan that returns the first entry with a matching ID, or Nothing. For example, after
    ''' the empty-table branch, Get_CodeForID(1) returns the placeholder.
    ''' </summary>
    Public Function Get_CodeForID(ByVal lID As Long) As cls_Code
        Get_CodeForID = Nothing
        For Each cCode As cls_Code In _lstCode
            If cCode.ID = lID Then
                Get_CodeForID = cCode
                Exit For
            End If
        Next
    End Function
    Public Function Get_CodeForCode(ByVal sCode As String) As cls_Code
        Get_CodeForCode = Nothing
        For Each cCode As cls_Code In _lstCode
            If cCode.Code = sCode Then
                Get_CodeForCode = cCode
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns True only when an entry with a different ID already uses sCode. For example, with a
    ''' single entry {ID 3, "A"}, SearchDuplicate("A", 3) is False because the entry itself is
    ''' excluded, while SearchDuplicate("A", 5) is True.
    ''' </summary>
    Public Function SearchDuplicate(ByVal sCode As String, ByVal lExcludingClassID As Long) As Boolean
        SearchDuplicate = False
        For Each cCode As cls_Code In _lstCode
            If cCode.ID <> lExcludingClassID AndAlso cCode.Code = sCode Then
                Return True
            End If
        Next
    End Function

#End Region
End Class

Public Class clsCode
#Region "Connection"
    Dim typConnection As clsConnectionVars
#End Region

#Region "Class handler methods"
    Public Sub New(ByVal typNewConnectionVars As clsConnectionVars)
        typConnection = typNewConnectionVars
    End Sub

#End Region

End Class
