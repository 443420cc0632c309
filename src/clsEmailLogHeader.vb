' Maps rows of the EmailLogHeader table to and from cls_EmailLogHeader objects by building SQL
' text and running it through the connector held in a clsConnectionVars. Reads go from
' GetEmailLogHeader by ID to the search-clause overload, which builds the select with
' GetSQL_EmailLogHeader and hands the resulting dataset to Populate_EmailLogHeader. Writes build
' insert or update text and execute it. InsertEmailLogHeaderForPending puts a declared
' running-number variable in the same batch as the insert, then reads back the identity. Status
' changes run stored procedures through CompleteTransaction, and caught failures go to Err_Handler
' while callers get False, a blank object or a logging statement.
Imports DBConnector
Imports CentralHandlerLibrary
Imports System.Data.SqlClient
Imports AdvancedTextBox
''' <summary>
''' Only GetDetails and the dispose members are instance members; every data method is Shared and
''' takes both its connector and its error handler from the clsConnectionVars argument, so one
''' object carries all per-call state.
''' </summary>
Public Class clsEmailLogHeader
    Implements IGetDetails, IDisposable
    '---------------------------------------------------------------------------------
    ' Functions
    '---------------------------------------------------------------------------------
    ' Public Functions
    '---------------------------------------------------------------------------------
    ' (GetSQL Functions)

    ' GetSQL_EmailLogHeader           (Returns the Select SQL string)
    ' GetSQL_Insert_EmailLogHeader    (Returns the Insert SQL string)
    ' GetSQL_Update_EmailLogHeader    (Returns the Update SQL string)
    ' GetSQL_Delete_EmailLogHeader    (Returns the Delete SQL string)

    '---------------------------------------------------------------------------------

    ' (GetEmailLogHeader Functions)

    ' GetEmailLogHeader (Returns a cls_EmailLogHeader filled with data)

    '---------------------------------------------------------------------------------

    ' (Populate_X Functions)

    ' Populate_EmailLogHeader   (Returns a cls_EmailLogHeader from the Dataset)

    '---------------------------------------------------------------------------------

    ' (Data Handling Functions)

    ' UpdateEmailLogHeader (Calls a GetSQL and stores)
    ' InsertEmailLogHeader (Calls a GetSQL and stores)

    '---------------------------------------------------------------------------------
    ' Functions Declarations for the Intercom Objects 
    '---------------------------------------------------------------------------------
    '   GetDetails
    '---------------------------------------------------------------------------------

    '---------------------------------------------------------------------------------
    ' Function Populate_EmailLogHeader
    '
    ' Remarks: This function populates a record to a Typed cls_EmailLogHeader
    '---------------------------------------------------------------------------------
    Friend Shared Function Populate_EmailLogHeader(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_EmailLogHeader
        ' The same blank object comes back for an empty dataset and for a query error, so the
        ' return value alone does not tell the caller which one happened.
        Dim typEmailLogHeader As New cls_EmailLogHeader
        Try
            ' DatasetIsEmpty gives a three-state answer, and only the False case reads a row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    'Do not populate as nothing to populate
                Case TrueFalseErrorType.False
                    ' lRow defaults to 0, so only the first row is read unless told otherwise. An
                    ' lRow past the last row throws before any field is set, and the Catch then
                    ' reports it and the blank object is returned.
                    With dtsDataset.Tables(0).Rows(lRow)

                        ' Fields are filled one at a time. If a later conversion throws, the
                        ' fields already assigned stay set and the partly filled object is
                        ' returned after the Catch reports the error.
                        typEmailLogHeader.ID = CLng(.Item("ID"))
                        ' ToString turns a DBNull into an empty string, so RunningNo, Note and
                        ' EmailMessage never receive DBNull.
                        typEmailLogHeader.RunningNo = .Item("RunningNo").ToString
                        ' RunningTypeID, StatusID, LastUserID and CreateByID are assigned without
                        ' a DBNull check, unlike the two dates, and rely on conversion to the
                        ' property types.
                        typEmailLogHeader.RunningTypeID = .Item("RunningTypeID")
                        typEmailLogHeader.StatusID = .Item("StatusID")
                        ' The dates are only set when the column is not NULL; otherwise the object
                        ' keeps whatever value it was created with.
                        If Not IsDBNull(.Item("LastUpdated")) Then typEmailLogHeader.LastUpdated = .Item("LastUpdated")
                        typEmailLogHeader.LastUserID = .Item("LastUserID")
                        typEmailLogHeader.CreateByID = .Item("CreateByID")
                        If Not IsDBNull(.Item("CreateDate")) Then typEmailLogHeader.CreateDate = .Item("CreateDate")
                        typEmailLogHeader.Note = .Item("Note").ToString
                        typEmailLogHeader.EmailMessage = .Item("EmailMessage").ToString
                        ' Going through ToString and then CInt means a NULL becomes an empty
                        ' string, and CInt of an empty string throws. That lands in the Catch with
                        ' every earlier field already filled.
                        typEmailLogHeader.EmailAndExportType = CInt(.Item("EmailAndExportType").ToString)
                    End With
                ' On the Error case the connector's stored exception is reported, and the blank
                ' object is returned.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typEmailLogHeader
    End Function
    '---------------------------------------------------------------------------------
    ' Function UpdateEmailLogHeader 
    '
    ' Remarks: Generates the sql to update a row in the table
    '---------------------------------------------------------------------------------
    Friend Shared Function UpdateEmailLogHeader(ByVal typEmailLogHeader As cls_EmailLogHeader, ByVal typConnection As clsConnectionVars) As Boolean
        ' Success depends only on what ExecSQL reports; the object passed in is not changed here.
        Dim bIsUpdated As Boolean = False
        Try
            Dim sSQL As String = ""
            ' When RunningNo is empty, the builder reports the error and returns an empty string,
            ' and that string is still passed to ExecSQL below.
            sSQL = GetSQL_Update_EmailLogHeader(typEmailLogHeader, typConnection)
            'Execute the SQL
            bIsUpdated = typConnection.dbcConnector.ExecSQL(sSQL)
            ' A False from ExecSQL is reported with the connector's last exception, and the method
            ' still returns False.
            If Not bIsUpdated Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsUpdated
    End Function
    '---------------------------------------------------------------------------------
    ' Function InsertEmailLogHeader
    '
    ' Remarks: Generates the sql to insert a row in the table
    '---------------------------------------------------------------------------------
    Public Shared Function InsertEmailLogHeader(ByVal typEmailLogHeader As cls_EmailLogHeader, ByVal typConnection As clsConnectionVars) As Boolean
        ' Uses the object's own RunningNo and does not read back the new identity, unlike
        ' InsertEmailLogHeaderForPending. The ID on typEmailLogHeader is therefore left as it was.
        Dim bIsInserted As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_EmailLogHeader(typEmailLogHeader, typConnection)
            'Execute the SQL
            bIsInserted = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bIsInserted Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsInserted
    End Function
    '---------------------------------------------------------------------------------
    ' Function GetDetails
    '
    ' Remarks: Fill the array with the appropriate data
    '---------------------------------------------------------------------------------
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements IGetDetails.GetDetails
        ' Resolves either an ID to its running number or a running number to its ID. Both ByRef
        ' outputs are written only when exactly one row matches.
        Try
            Dim sSQL As String = ""
            Dim ds As DataSet
            ' For searches other than by ID, the inner select is wrapped and limited to TOP 2. Two
            ' rows are enough to tell a single match from several without reading every match.
            If eSearch <> eSearchField.ID Then sSQL &= " SELECT TOP 2 * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [EmailLogHeader].[ID] "
            sSQL &= ",  [EmailLogHeader].[RunningNo] "
            sSQL &= " FROM "
            sSQL &= "   [EmailLogHeader] "
            ' An ID search has no derived table; lID is concatenated directly as a numeric
            ' literal.
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [EmailLogHeader].[ID] = " & lID
            Else
                ' The alias gives the derived table the same name as the table, so the outer WHERE
                ' can refer to [RunningNo] as if it were the base table.
                sSQL &= " ) As [EmailLogHeader] "
                sSQL &= " WHERE "
                ' Only eSearchField.Code adds a condition after WHERE.
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " [RunningNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
            End If
            ds = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(ds)
                ' A query error is reported and returns False, the same result as no match, so
                ' callers cannot tell the two apart from the return value.
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' More than one row means the running number is not unique, and False is
                    ' returned rather than picking one. For example, if code X matches IDs 5 and
                    ' 9, TOP 2 returns both rows and lID and sCode stay unchanged.
                    If ds.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        ' sCode is overwritten with the stored value before lID is set, so for an
                        ' ID search the caller gets back the matching running number.
                        sCode = ds.Tables(0).Rows(0).Item("RunningNo")
                        lID = CLng(ds.Tables(0).Rows(0).Item("ID"))
                        Return True
                    End If
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception has been handled; Nothing as a Boolean is False.
        Return Nothing
    End Function
    '---------------------------------------------------------------------------------
    ' Function GetSQL_Insert_EmailLogHeader
    '
    ' Remarks: Insert Script Generated
    '---------------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_EmailLogHeader(ByVal typEmailLogHeader As cls_EmailLogHeader, ByVal typConnection As clsConnectionVars, Optional ByVal sSQLRunningNo As String = "") As String
        ' Starts empty, so the result is defined even before the first assignment.
        GetSQL_Insert_EmailLogHeader = ""
        Try
            With typEmailLogHeader
                GetSQL_Insert_EmailLogHeader = " INSERT INTO [EmailLogHeader] "
                GetSQL_Insert_EmailLogHeader &= " ( "
                GetSQL_Insert_EmailLogHeader &= "  [RunningNo] "
                GetSQL_Insert_EmailLogHeader &= ", [RunningTypeID] "
                GetSQL_Insert_EmailLogHeader &= ", [StatusID] "
                GetSQL_Insert_EmailLogHeader &= ", [LastUpdated] "
                GetSQL_Insert_EmailLogHeader &= ", [LastUserID] "
                GetSQL_Insert_EmailLogHeader &= ", [CreateByID] "
                GetSQL_Insert_EmailLogHeader &= ", [CreateDate] "
                GetSQL_Insert_EmailLogHeader &= ", [Note] "
                GetSQL_Insert_EmailLogHeader &= ", [EmailMessage] "
                GetSQL_Insert_EmailLogHeader &= ", [EmailAndExportType] "
                GetSQL_Insert_EmailLogHeader &= " ) "
                GetSQL_Insert_EmailLogHeader &= " VALUES "
                GetSQL_Insert_EmailLogHeader &= " ( "
                ' When sSQLRunningNo is supplied, it is inserted verbatim as a SQL expression
                ' instead of the object's RunningNo. InsertEmailLogHeaderForPending passes its
                ' variable name here so the server-generated number is stored.
                If sSQLRunningNo <> "" Then
                    GetSQL_Insert_EmailLogHeader &= "  " & sSQLRunningNo
                Else
                    GetSQL_Insert_EmailLogHeader &= "  " & typConnection.dbcConnector.Str2SQL(.RunningNo)
                End If
                ' Numeric properties are concatenated in their string form, so they must render as
                ' valid SQL literals.
                GetSQL_Insert_EmailLogHeader &= ", " & .RunningTypeID
                GetSQL_Insert_EmailLogHeader &= ", " & .StatusID
                ' LastUpdated and CreateDate both come from the server clock through getdate(),
                ' and the object's own date values are ignored on insert.
                GetSQL_Insert_EmailLogHeader &= ", getdate() "
                GetSQL_Insert_EmailLogHeader &= ", " & .LastUserID
                GetSQL_Insert_EmailLogHeader &= ", " & .CreateByID
                GetSQL_Insert_EmailLogHeader &= ", getdate() "
                GetSQL_Insert_EmailLogHeader &= ", " & typConnection.dbcConnector.Str2SQL(.Note)
                GetSQL_Insert_EmailLogHeader &= ", " & typConnection.dbcConnector.Str2SQL(.EmailMessage)
                GetSQL_Insert_EmailLogHeader &= ", " & .EmailAndExportType
                GetSQL_Insert_EmailLogHeader &= " ) "
            End With
        Catch ex As Exception
            ' On failure the statement is replaced by a call to LogCriticalError naming this
            ' method, so running the result logs the failure instead of inserting a row.
            GetSQL_Insert_EmailLogHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    '---------------------------------------------------------------------------------
    ' Function GetSQL_Update_EmailLogHeader 
    '
    ' Remarks: Update Script Generated
    '---------------------------------------------------------------------------------
    Friend Shared Function GetSQL_Update_EmailLogHeader(ByVal typEmailLogHeader As cls_EmailLogHeader, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_EmailLogHeader = ""
        Try
            With typEmailLogHeader
                ' An empty RunningNo is rejected before anything is built, and Exit Function
                ' leaves the result as an empty string.
                If .RunningNo = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[RunningNo] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                GetSQL_Update_EmailLogHeader = " UPDATE [EmailLogHeader] "
                GetSQL_Update_EmailLogHeader &= " SET "
                GetSQL_Update_EmailLogHeader &= "  [RunningNo] = " & typConnection.dbcConnector.Str2SQL(.RunningNo)
                GetSQL_Update_EmailLogHeader &= ", [RunningTypeID] = " & .RunningTypeID
                GetSQL_Update_EmailLogHeader &= ", [StatusID] = " & .StatusID
                ' LastUpdated is refreshed on the server, but CreateDate is written back from the
                ' object through Date2SQL. The object must therefore still carry the date it was
                ' loaded with, or the stored creation date is overwritten.
                GetSQL_Update_EmailLogHeader &= ", [LastUpdated] = getdate() "
                GetSQL_Update_EmailLogHeader &= ", [LastUserID] = " & .LastUserID
                GetSQL_Update_EmailLogHeader &= ", [CreateByID] = " & .CreateByID
                GetSQL_Update_EmailLogHeader &= ", [CreateDate] = " & typConnection.dbcConnector.Date2SQL(.CreateDate)
                GetSQL_Update_EmailLogHeader &= ", [Note] = " & typConnection.dbcConnector.Str2SQL(.Note)
                GetSQL_Update_EmailLogHeader &= ", [EmailMessage] = " & typConnection.dbcConnector.Str2SQL(.EmailMessage)
                GetSQL_Update_EmailLogHeader &= ", [EmailAndExportType] = " & .EmailAndExportType
                ' The row is matched on ID alone, so the object must hold the ID of an existing
                ' row for anything to change.
                GetSQL_Update_EmailLogHeader &= " WHERE "
                GetSQL_Update_EmailLogHeader &= " [ID] "
                GetSQL_Update_EmailLogHeader &= " = "
                GetSQL_Update_EmailLogHeader &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_EmailLogHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    '---------------------------------------------------------------------------------
    ' Function GetSQL_Delete_EmailLogHeader 
    '
    ' Remarks: Delete Script Generated
    '---------------------------------------------------------------------------------
    Friend Shared Function GetSQL_Delete_EmailLogHeader(ByVal typEmailLogHeader As cls_EmailLogHeader, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_EmailLogHeader = ""
        Try
            ' Only the object's ID is read; every other property is ignored.
            GetSQL_Delete_EmailLogHeader = " DELETE [EmailLogHeader] "
            GetSQL_Delete_EmailLogHeader &= " WHERE "
            GetSQL_Delete_EmailLogHeader &= " [ID] = " & typEmailLogHeader.ID
        Catch ex As Exception
            GetSQL_Delete_EmailLogHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    '---------------------------------------------------------------------------------
    ' Function GetSQL_EmailLogHeader
    '
    ' Remarks: Select Script Generated
    '---------------------------------------------------------------------------------
    Friend Shared Function GetSQL_EmailLogHeader(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        ' Starts empty so a failure before the first assignment still has a defined result.
        GetSQL_EmailLogHeader = ""
        Try

            GetSQL_EmailLogHeader = " SELECT "
            GetSQL_EmailLogHeader &= "  [ID] "
            GetSQL_EmailLogHeader &= ", [RunningNo] "
            GetSQL_EmailLogHeader &= ", [RunningTypeID] "
            GetSQL_EmailLogHeader &= ", [StatusID] "
            GetSQL_EmailLogHeader &= ", [LastUpdated] "
            GetSQL_EmailLogHeader &= ", [LastUserID] "
            GetSQL_EmailLogHeader &= ", [CreateByID] "
            GetSQL_EmailLogHeader &= ", [CreateDate] "
            GetSQL_EmailLogHeader &= ", [Note] "
            GetSQL_EmailLogHeader &= ", [EmailMessage] "
            GetSQL_EmailLogHeader &= ", [EmailAndExportType] "
            GetSQL_EmailLogHeader &= " FROM [EmailLogHeader] "
            ' sCondition is appended as is, with no separator added, so it must start with its own
            ' space and keyword. The ID overload passes a clause such as " WHERE [ID] = 42".
            GetSQL_EmailLogHeader &= sCondition

        Catch ex As Exception
            ' As in the insert builder, a failure swaps the select for a LogCriticalError call.
            GetSQL_EmailLogHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    '---------------------------------------------------------------------------------
    ' Function GetEmailLogHeader
    '
    ' Remarks: Populate the Structure with the data from the lIDParameter
    '---------------------------------------------------------------------------------
    Public Shared Function GetEmailLogHeader(ByVal lEmailLogHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_EmailLogHeader 'EmailLogHeader Record
        ' The blank object is kept if the inner call throws, so callers always get an instance
        ' back.
        Dim typEmailLogHeader As New cls_EmailLogHeader
        Try
            ' For example, ID 42 becomes the clause " WHERE [ID] = 42", which is delegated to the
            ' search-clause overload.
            typEmailLogHeader = GetEmailLogHeader(" WHERE [ID] = " & lEmailLogHeaderID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typEmailLogHeader
    End Function
    ''' <summary>
    ''' Accepts any clause, but Populate_EmailLogHeader reads only the first row, so a clause
    ''' matching several rows returns just one of them.
    ''' </summary>
    Friend Shared Function GetEmailLogHeader(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_EmailLogHeader
        Dim typEmailLogHeader As New cls_EmailLogHeader
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_EmailLogHeader(typConnection, sSearchClause)

            ' The dataset goes straight into Populate_EmailLogHeader, so a failed query is
            ' reported there through its Error branch rather than here.
            typEmailLogHeader = Populate_EmailLogHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typEmailLogHeader
    End Function
    ''' <summary>
    ''' Insert Email Log Header object for pending for User Action
    ''' </summary>
    Public Shared Function InsertEmailLogHeaderForPending(ByVal typEmailLogHeader As cls_EmailLogHeader, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bIsInserted As Boolean = False
        Try
            Dim sSQL As String = ""

            ' The same variable name is used in the DECLARE, the SET and the insert's VALUES list,
            ' so all three must stay in one batch for the variable to be in scope.
            Dim sVariableName As String = " @RunningNo "
            sSQL = "DECLARE " & sVariableName & " AS Varchar(50) " & vbCrLf
            ' GenerateNumber returns SQL text, which is wrapped in parentheses as the value
            ' assigned to the variable. The number is therefore produced by the server when the
            ' batch runs, not in this code.
            sSQL &= " SET " & sVariableName & " = (" & clsCommonFunctions.GenerateNumber("EMAIL_LOG_HEADER", typConnection, "", "", False, "", 0, False) & ")"

            ' The insert is appended to the same batch and receives the variable name instead of a
            ' literal running number.
            sSQL &= GetSQL_Insert_EmailLogHeader(typEmailLogHeader, typConnection, sVariableName) & vbCrLf
            With typConnection.dbcConnector
                'Execute the SQL
                If .ExecSQL(sSQL) Then
                    ' The new identity is copied onto the caller's object, which is passed by
                    ' reference, and success also requires a positive ID. For example, an ExecSQL
                    ' success with Identity 0 still returns False.
                    typEmailLogHeader.ID = .Identity
                    bIsInserted = typEmailLogHeader.ID > 0
                Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsInserted
    End Function
    ''' <summary>
    ''' Update the Email Sent line to Sent or unsuccessful
    ''' </summary>
    Public Shared Function UpdateEmailLogHeaderStatus(ByVal lEmailLogHeaderID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bIsUpdated As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The ID is concatenated as a numeric argument; the stored procedure decides the new
            ' status.
            sSQL = "EXEC dbo.UpdateEmailLogHeaderStatus " & lEmailLogHeaderID
            ' CompleteTransaction runs the statement. On a False result the connector's last
            ' exception is reported, and bIsUpdated stays False.
            If clsCommonFunctions.CompleteTransaction(typConnection, sSQL) Then bIsUpdated = True Else typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsUpdated
    End Function
    ''' <summary>
    ''' Update the Email Sent line to Sent or unsuccessful
    ''' </summary>
    Public Shared Function UpdateEmailLogHeaderStatus_ByLineID(ByVal lEmaillogLineID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bIsUpdated As Boolean = False
        Try
            Dim sSQL As String = ""
            ' Same as UpdateEmailLogHeaderStatus, except the procedure is given an email log line
            ' ID instead of a header ID.
            sSQL = "EXEC dbo.UpdateEmailLogHeaderStatus_ByLineID " & lEmaillogLineID
            If clsCommonFunctions.CompleteTransaction(typConnection, sSQL) Then bIsUpdated = True Else typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsUpdated
    End Function
#Region "IDisposable Support"
    ''' <summary>
    ''' Set by Dispose on every call. The class holds no resources of its own, so nothing is
    ''' released.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposing branch is empty; the flag check only guards the standard pattern.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Kept as part of the standard pattern; no finalizer is declared in this class.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
