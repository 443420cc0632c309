' Reads the CRM_STATUS parameter table into a DataView through the connection's parameter manager,
' then resolves the open and closed status rows to their IDs during construction. LoadData has to
' run before GetStatus, because GetStatus filters the view that LoadData stores. GetStatus picks a
' row by its Numfield1 value and returns one column as text, which the constructor turns into a
' number with Val. Each method sends any exception to the connection's error handler along with
' its own method name.
Imports CentralHandlerLibrary
Imports LANTAVIA_Enums
Imports ManageParameters

''' <summary>
''' Loads the CRM_STATUS parameter rows once and exposes the open and closed status IDs. Each ID
''' stays 0 if its lookup fails.
''' </summary>
Public Class clsCRM_StatusVariables

    '********************************************************************
    '*  clsCRM_StatusVariables class
    '********************************************************************

    'Attributes
    Private dtvDataview As DataView = Nothing

    'Properties
    Public lStatusID_Open As Long = 0
    Public lStatusID_Closed As Long = 0

    'Methods
    'Constructor
    Public Sub New(typConnection As clsConnectionVars)
        ' If LoadData fails, the view stays Nothing, so each GetStatus call throws inside its own
        ' Try, reports the error and returns an empty string.
        Try
            'Open Parameter
            Call LoadData(typConnection)

            'Assign Parameter Variables
            lStatusID_Open = Val(GetStatus(eCRM_Status.Open, ManageParameters.ReturnTypes.ID, typConnection))
            ' Each GetStatus call replaces the view's RowFilter, so the two lookups can run in
            ' either order. Val gives 0 for the empty string a failed lookup returns, and a string
            ' such as "17" becomes 17.
            lStatusID_Closed = Val(GetStatus(eCRM_Status.Closed, ManageParameters.ReturnTypes.ID, typConnection))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    'Load the data to this object
    Private Sub LoadData(typConnection As clsConnectionVars)
        ' The view is kept for the object's lifetime, and every GetStatus call filters this same
        ' instance.
        Try
            ' Load it
            dtvDataview = typConnection.prmParameters.GetParamDataView("CRM_STATUS", True, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    'Get a field of the status parameter
    Private Function GetStatus(eStatus As eCRM_Status, eReturnField As ManageParameters.ReturnTypes, typConnection As clsConnectionVars) As String
        ' This default is returned when the filter does not match exactly one row or the requested
        ' return type has no case below.
        GetStatus = ""

        Try
            With dtvDataview
                Select Case eStatus
                    Case eCRM_Status.Closed
                        ' Numfield1 marks the status: 1 means closed, 0 is used for every other
                        ' status. The filter stays on the view after this call.
                        .RowFilter = " [Numfield1] = " & 1
                    ' Every status other than Closed, including Open, filters on 0, so Open gives
                    ' the filter " [Numfield1] = 0".
                    Case Else : .RowFilter = " [Numfield1] = " & 0
                End Select

                ' Exactly one row must match. No match or several matches return "" without
                ' reporting an error.
                If .Count = 1 Then

                    ' Each return type reads the column of the same name from the single matching
                    ' row. ToString turns a DBNull value into an empty string.
                    Select Case eReturnField
                        Case ManageParameters.ReturnTypes.Description
                            GetStatus = .Item(0)("Description").ToString
                        Case ManageParameters.ReturnTypes.ID
                            GetStatus = .Item(0)("ID").ToString

                        Case ManageParameters.ReturnTypes.NumField1
                            GetStatus = .Item(0)("NumField1").ToString
                        Case ManageParameters.ReturnTypes.NumField2
                            GetStatus = .Item(0)("NumField2").ToString
                        Case ManageParameters.ReturnTypes.NumField3
                            GetStatus = .Item(0)("NumField3").ToString
                        Case ManageParameters.ReturnTypes.NumField4
                            GetStatus = .Item(0)("NumField4").ToString
                        Case ManageParameters.ReturnTypes.NumField5
                            GetStatus = .Item(0)("NumField5").ToString

                        Case ManageParameters.ReturnTypes.FlagField1
                            GetStatus = .Item(0)("FlagField1").ToString
                        Case ManageParameters.ReturnTypes.FlagField2
                            GetStatus = .Item(0)("FlagField2").ToString
                        Case ManageParameters.ReturnTypes.FlagField3
                            GetStatus = .Item(0)("FlagField3").ToString
                        Case ManageParameters.ReturnTypes.FlagField4
                            GetStatus = .Item(0)("FlagField4").ToString
                        Case ManageParameters.ReturnTypes.FlagField5
                            GetStatus = .Item(0)("FlagField5").ToString

                        Case ManageParameters.ReturnTypes.TextField1
                            GetStatus = .Item(0)("TextField1").ToString
                        Case ManageParameters.ReturnTypes.TextField2
                            GetStatus = .Item(0)("TextField2").ToString
                        Case ManageParameters.ReturnTypes.TextField3
                            GetStatus = .Item(0)("TextField3").ToString
                        Case ManageParameters.ReturnTypes.TextField4
                            GetStatus = .Item(0)("TextField4").ToString
                        Case ManageParameters.ReturnTypes.TextField5
                            GetStatus = .Item(0)("TextField5").ToString
                    End Select

                End If
            End With
        Catch ex As Exception
            ' Errors such as a view left as Nothing, or a column missing from the table, end up
            ' here, and the function returns the empty default.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
