''' <summary>
''' Looks up parameter records of the "BAS_CATEGORY" group through ManageParameters in two ways. The
''' shared lookup turns an eBASCategories value into a parameter ID by matching NumField1, and keeps
''' each result in a process-wide table so that later calls skip the database. GetDetails serves the
''' lookup text box: it either fills the code and description for a known ID, or resolves a typed
''' code to its ID and description, limited to rows where FlagField2 is 1. Errors go to the central
''' handler, and the methods then return 0 or False.
''' </summary>
Public Class clsBASCategory
    Implements AdvancedTextBox.iGetDetails

#Region "Fields"
    ''' <summary>
    ''' Shared by all callers and keyed by enum value. Entries are never removed, so a database
    ''' change made after the first lookup is not seen while the process runs.
    ''' </summary>
    Private Shared _hstParamID As New Hashtable
#End Region

#Region "Public methods"

    Public Shared Function GetBASCategoryID(ByVal eCategory As eBASCategories, ByVal typConnection As clsConnectionVars) As Long

        ' Assigning Nothing to a Long gives 0, so a lookup that throws returns 0.
        Dim rtnID As Long = Nothing


        Try

            ' A missing key reads as Nothing, which triggers the query. A found ID of 0 is cached
            ' and reused like any other.
            If _hstParamID(eCategory) Is Nothing Then
                ' Matches the enum's integer value as text. For example, a member with value 3
                ' searches NumField1 for "3".
                rtnID = typConnection.prmParameters.GetParamID("BAS_CATEGORY", ManageParameters.SearchParam_Types.NumField1, CInt(eCategory).ToString, ManageParameters.SearchParam_SortByTypes.SortOrder)
                _hstParamID(eCategory) = rtnID
            Else
                rtnID = _hstParamID(eCategory)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return rtnID


    End Function

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Writes its results into the ByRef lID, sCode and sDescription arguments for the caller.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long,
                               ByRef sCode As String,
                               ByRef sDescription As String,
                               ByVal sSearch1 As String,
                               ByVal sSearch2 As String,
                               ByVal eSearch As AdvancedTextBox.eSearchField,
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try

            Dim typParameters As New ManageParameters.clsManageParameters
            typParameters.CentralHandler = chlHandler

            ' ID mode returns True whether or not a record matched. An ID of zero or less just
            ' clears the code and description.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                If lID > 0 Then
                    typParameters.SearchParamID("BAS_CATEGORY", ManageParameters.SearchParam_Types.ID, lID, lID, sCode, sDescription, Nothing, Nothing)
                Else
                    sCode = ""
                    sDescription = ""
                End If

                Return True
            End If

            Dim hstInnerSQL As New Hashtable
            ' Passed to the code search as an extra filter, so only rows with FlagField2 = 1 can
            ' match.
            hstInnerSQL.Item("INNERSQL") = " FlagField2 = " & 1 & " "

            Dim col_Return As ManageParameters.RecordsFound

            ' Only a single match counts as success. Zero or several matches fall through to
            ' False.
            col_Return = typParameters.SearchParamID("BAS_CATEGORY", ManageParameters.SearchParam_Types.Code, sCode, lID, sCode, sDescription, Nothing, hstInnerSQL)

            If col_Return = ManageParameters.RecordsFound.SingleRecord Then
                Return True
            End If
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

#End Region

End Class
