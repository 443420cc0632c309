''' <summary>
''' Maps rows of the SMSLog table to cls_SMSLog objects and builds and runs the SQL that reads,
''' inserts, updates and deletes those rows. The GetSQL_ functions only produce T-SQL text.
''' UpdateSMSLog, InsertSMSLog and DeleteSMSLog send that text through the dbcConnector held by the
''' passed clsConnectionVars, inside a transaction. GetSMSLog runs the SELECT and hands the first
''' row to Populate_SMSLog, while CreateSMSLog fills a new record from parameter lookups and the
''' handler's UserID and then delegates to InsertSMSLog. Exceptions are passed to
''' chlHandler.Err_Handler instead of being rethrown, so callers see a default object, a fallback
''' SQL string or False.
''' </summary>
Public Class clsSMSLog
    ''' <summary>
    ''' Copies columns by name. The ID and numeric columns are assigned without a DBNull check, so a
    ''' null there raises an exception that is caught below. DocumentID_2 is not read, because
    ''' GetSQL_SMSLog does not select it.
    ''' </summary>
    Public Shared Function Populate_SMSLog(rowSMSLog As DataRow, typConnection As clsConnectionVars) As cls_SMSLog
        Dim typReturn As New cls_SMSLog

        Try
            'Store data into variables
            Dim rowEditing As DataRow = rowSMSLog
            typReturn.ID = rowEditing("ID")
            typReturn.DocumentTypeID = rowEditing("DocumentTypeID")
            typReturn.DocumentID = rowEditing("DocumentID")
            ' ToString turns DBNull into an empty string, so the text columns need no IsDBNull
            ' check. The two date columns are checked instead and keep the object's default value
            ' when null.
            typReturn.DocumentNo = rowEditing("DocumentNo").ToString
            typReturn.StatusID = rowEditing("StatusID")
            If Not IsDBNull(rowEditing("LastUpdated")) Then typReturn.LastUpdated = rowEditing("LastUpdated")
            typReturn.LastUserID = rowEditing("LastUserID")
            typReturn.CreateByID = rowEditing("CreateByID")
            If Not IsDBNull(rowEditing("CreateDate")) Then typReturn.CreateDate = rowEditing("CreateDate")
            typReturn.Message = rowEditing("Message").ToString
            typReturn.ErrorMessage = rowEditing("ErrorMessage").ToString
            rowEditing = Nothing

        Catch ex As Exception
            ' After an error, the partly filled object is still returned to the caller.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Always opens and ends its own transaction, unlike InsertSMSLog and DeleteSMSLog. It returns
    ''' True only when both the execution and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateSMSLog(typSMSLog As cls_SMSLog, typConnection As clsConnectionVars) As Boolean
        Dim bReturn = False

        Try
            'Initialize Variables
            Dim sSQL As String = ""

            'Start Transaction
            typConnection.dbcConnector.BeginTransaction()

            'Create and Execute SMSLog Update SQL
            sSQL = GetSQL_Update_SMSLog(typSMSLog, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Commits only after a successful execution. A failed commit also sets bReturn to
            ' False, so it reaches the rollback below.
            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                ' The reported exception is the one the connector stored. Unlike in InsertSMSLog,
                ' it is not cleared here.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' Rolls back here as well, which also covers an exception thrown by BeginTransaction
            ' itself.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' When bUseTransaction is True, the caller owns the transaction, so this method neither
    ''' begins, commits nor rolls back on the normal path. The raw ExecTransaction result is
    ''' returned in that case. For example, a caller inserting several logs passes True to each call
    ''' and commits once.
    ''' </summary>
    Public Shared Function InsertSMSLog(typSMSLog As cls_SMSLog, typConnection As clsConnectionVars, Optional bUseTransaction As Boolean = False) As Boolean
        Dim bReturn = False

        Try
            'Initialize Variables
            Dim sSQL As String = ""

            'Start Transaction
            If Not bUseTransaction Then typConnection.dbcConnector.BeginTransaction()

            'Create Insert SQL
            sSQL = GetSQL_Insert_SMSLog(typSMSLog, typConnection)

            'Insert record
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bUseTransaction Then
                If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    ' Clears the stored error so a later GetErrorException call does not report
                    ' this failure again.
                    typConnection.dbcConnector.ClearErrorException()
                    Return False
                End If
            End If

        Catch ex As Exception
            ' The catch path rolls back even when bUseTransaction is True, which ends the caller's
            ' transaction as well.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Follows the same transaction rules as InsertSMSLog. The row is identified only by
    ''' typSMSLog.ID.
    ''' </summary>
    Public Shared Function DeleteSMSLog(typSMSLog As cls_SMSLog, typConnection As clsConnectionVars, Optional bUseTransaction As Boolean = False) As Boolean
        Dim bReturn = False

        Try
            'Initialize Variables
            Dim sSQL As String = ""

            'Start Transaction
            If Not bUseTransaction Then typConnection.dbcConnector.BeginTransaction()

            'Create Delete SQL
            sSQL = GetSQL_Delete_SMSLog(typSMSLog, typConnection)

            'Delete record
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bUseTransaction Then
                If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                    Return False
                End If
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Builds a new log record for an exported document and inserts it. lReferenceID_2 defaults to
    ''' 0, and that value takes part in the duplicate check in GetSQL_Insert_SMSLog. DocumentNo,
    ''' Message and ErrorMessage are left unset.
    ''' </summary>
    Public Shared Function CreateSMSLog(eExportType As EnumEmailAndExportType, lReferenceID As Long, typConnection As clsConnectionVars, Optional lReferenceID_2 As Long = 0, Optional bUseTransaction As Boolean = False) As Boolean
        Try
            Dim typSMSLog As New cls_SMSLog
            ' Turns the export enum into the DocumentTypeID stored on the row, using the
            ' EXPORT_MAILING_TYPE parameter lookup.
            Dim lExportTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", eExportType, ManageParameters.ReturnTypes.NumField1, False)
            typSMSLog.DocumentTypeID = lExportTypeID
            typSMSLog.DocumentID = lReferenceID
            typSMSLog.StatusID = clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)
            ' The insert SQL writes getdate() for LastUpdated, so this value does not reach the
            ' table.
            typSMSLog.LastUpdated = Now()
            typSMSLog.CreateByID = typConnection.chlHandler.UserID
            typSMSLog.CreateDate = Now()
            typSMSLog.LastUserID = typConnection.chlHandler.UserID
            typSMSLog.DocumentID_2 = lReferenceID_2

            Return InsertSMSLog(typSMSLog, typConnection, bUseTransaction)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wraps the INSERT in IF NOT EXISTS on the triple DocumentTypeID, DocumentID and DocumentID_2.
    ''' Running it twice with the triple (3, 42, 0) inserts one row, and the second run inserts
    ''' nothing. Numeric fields are concatenated directly, while text and dates pass through Str2SQL
    ''' and Date2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SMSLog(typSMSLog As cls_SMSLog, typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""

        Try
            With typSMSLog
                sReturn = "IF NOT EXISTS (SELECT TOP 1 * FROM SMSLog WHERE DocumentTypeID = " & .DocumentTypeID & " AND DocumentID = " & .DocumentID & " And DocumentID_2 = " & .DocumentID_2 & " ) "
                sReturn += " BEGIN "
                sReturn += " INSERT INTO [SMSLog] "
                sReturn += " ( "
                sReturn += "  [DocumentTypeID] "
                sReturn += ", [DocumentID] "
                sReturn += ", [DocumentNo] "
                sReturn += ", [StatusID] "
                sReturn += ", [LastUpdated] "
                sReturn += ", [LastUserID] "
                sReturn += ", [CreateByID] "
                sReturn += ", [CreateDate] "
                sReturn += ", [Message] "
                sReturn += ", [ErrorMessage] "
                sReturn += ", [DocumentID_2]"
                sReturn += " ) "
                sReturn += " VALUES "
                sReturn += " ( "
                sReturn += "  " & .DocumentTypeID
                sReturn += ", " & .DocumentID
                sReturn += ", " & typConnection.dbcConnector.Str2SQL(.DocumentNo)
                sReturn += ", " & .StatusID
                ' LastUpdated comes from the database server's clock, not from the object.
                sReturn += ", getdate() "
                sReturn += ", " & .LastUserID
                sReturn += ", " & .CreateByID
                sReturn += ", " & typConnection.dbcConnector.Date2SQL(.CreateDate)
                sReturn += ", " & typConnection.dbcConnector.Str2SQL(.Message)
                sReturn += ", " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
                sReturn += ", " & .DocumentID_2
                sReturn += " ) "
                sReturn += " END "
            End With
        Catch ex As Exception
            ' On failure it returns an EXEC LogCriticalError call naming this method instead of
            ' partial text. A caller passing the result to ExecTransaction therefore runs that
            ' call instead of the insert.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Overwrites every column except ID and DocumentID_2 with the object's values. The object
    ''' should therefore be fully loaded first, for example through GetSMSLog, or its defaults
    ''' replace the stored data. An ID that matches no row changes nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_SMSLog(typSMSLog As cls_SMSLog, typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""

        Try
            With typSMSLog
                sReturn = " UPDATE [SMSLog] "
                sReturn += " SET "
                sReturn += "  [DocumentTypeID] = " & .DocumentTypeID
                sReturn += ", [DocumentID] = " & .DocumentID
                sReturn += ", [DocumentNo] = " & typConnection.dbcConnector.Str2SQL(.DocumentNo)
                sReturn += ", [StatusID] = " & .StatusID
                sReturn += ", [LastUpdated] = getdate() "
                sReturn += ", [LastUserID] = " & .LastUserID
                sReturn += ", [CreateByID] = " & .CreateByID
                sReturn += ", [CreateDate] = " & typConnection.dbcConnector.Date2SQL(.CreateDate)
                sReturn += ", [Message] = " & typConnection.dbcConnector.Str2SQL(.Message)
                sReturn += ", [ErrorMessage] = " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
                sReturn += " WHERE "
                sReturn += " [ID] "
                sReturn += " = "
                sReturn &= .ID
            End With
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Deletes by primary key only; an ID with no matching row deletes nothing.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SMSLog(typSMSLog As cls_SMSLog, typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""

        Try
            sReturn = " DELETE FROM [SMSLog] "
            sReturn += " WHERE "
            sReturn += " [ID] = " & typSMSLog.ID
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must start with a space and its
    ''' own keyword. For example, " WHERE [ID] = 5" gives "... FROM [SMSLog]  WHERE [ID] = 5". An
    ''' empty condition selects every row. DocumentID_2 is not in the column list.
    ''' </summary>
    Public Shared Function GetSQL_SMSLog(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sReturn = ""

        Try
            sReturn = " SELECT "
            sReturn += "  [ID] "
            sReturn += ", [DocumentTypeID] "
            sReturn += ", [DocumentID] "
            sReturn += ", [DocumentNo] "
            sReturn += ", [StatusID] "
            sReturn += ", [LastUpdated] "
            sReturn += ", [LastUserID] "
            sReturn += ", [CreateByID] "
            sReturn += ", [CreateDate] "
            sReturn += ", [Message] "
            sReturn += ", [ErrorMessage] "
            sReturn += " FROM [SMSLog] "
            sReturn += sCondition
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' sHeaderIDVariable is pasted into the SQL as it stands, so it can be a literal ID or the name
    ''' of a T-SQL variable declared elsewhere in the same batch. Only SQL text is returned, and the
    ''' caller must execute it.
    ''' </summary>
    Public Shared Function GetSQL_InsertSMSLogFromEmailLog(sHeaderIDVariable As String, typConnection As clsConnectionVars) As String
        Dim sSQL = ""

        Try
            ' The guard passes only when the header's RunningTypeID matches NumField6 of an
            ' EXPORT_MAILING_TYPE parameter that has an active SMSTemplate.
            sSQL = "IF EXISTS(SELECT TOP 1 EmailLogHeader.ID FROM EmailLogHeader "
            sSQL += " INNER JOIN Param AS P_ExportType ON P_ExportType.NumField6 = EmailLogHeader.RunningTypeID AND P_ExportType.Param = 'EXPORT_MAILING_TYPE' "
            sSQL += " INNER JOIN SMSTemplate ON SMSTemplate.TemplateForID = P_ExportType.ID AND SMSTemplate.Active = 1"
            sSQL += " WHERE EmailLogHeader.ID = " & sHeaderIDVariable & " )" & vbNewLine
            sSQL += " BEGIN " & vbNewLine
            ' Inserts one SMSLog row per EmailLogLines row of the header. Unlike
            ' GetSQL_Insert_SMSLog, there is no check for existing rows, so running it twice
            ' duplicates them.
            sSQL += "       INSERT INTO SMSLog(DocumentTypeID, DocumentID, DocumentNo, StatusID, LastUpdated, LastUserID, CreateByID, CreateDate)" & vbNewLine
            ' The status lookup and both UserID values are evaluated in VB when the text is built
            ' and embedded as literals. Executing the text later reuses those values.
            sSQL += "       SELECT P_ExportType.ID, EmailLogLines.RefID, EmailLogLines.RefNo, " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)
            sSQL += ", GetDate(), " & typConnection.chlHandler.UserID & ", " & typConnection.chlHandler.UserID & ", GetDate() " & vbNewLine
            sSQL += "       FROM EmailLogHeader " & vbNewLine
            sSQL += "       INNER JOIN EmailLogLines ON EmailLogLines.HeaderID = EmailLogHeader.ID " & vbNewLine
            ' The SMSTemplate join appears only in the guard, so the insert itself does not filter
            ' by template. Each matching parameter row yields its own copy of every line.
            sSQL += "       INNER JOIN Param AS P_ExportType ON P_ExportType.NumField6 = EmailLogHeader.RunningTypeID AND P_ExportType.Param = 'EXPORT_MAILING_TYPE' "
            sSQL += "       WHERE EmailLogHeader.ID = " & sHeaderIDVariable & vbNewLine
            sSQL += " END" & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Turns the ID into a WHERE clause for the string overload. When no row matches, a new,
    ''' unfilled cls_SMSLog comes back.
    ''' </summary>
    Public Shared Function GetSMSLog(lSMSLogID As Long, typConnection As clsConnectionVars) As cls_SMSLog
        Dim typReturn As New cls_SMSLog

        Try
            'Get SMSLog
            typReturn = GetSMSLog(" WHERE [ID] = " & lSMSLogID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' sSearchClause follows the rules of GetSQL_SMSLog. When several rows match, only the first
    ''' row in the dataset is used.
    ''' </summary>
    Public Shared Function GetSMSLog(sSearchClause As String, typConnection As clsConnectionVars) As cls_SMSLog
        Dim typReturn As New cls_SMSLog

        Try
            'Initialize Variables
            Dim sSQL = ""

            'Create Query SQL
            sSQL = GetSQL_SMSLog(typConnection, sSearchClause)

            'Execute Query SQL
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            'Verify dataset
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                ' DatasetIsEmpty has three results: Error is reported, and False means rows exist.
                ' True, an empty set, matches no case and leaves the new object unfilled.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    'Fill class
                    typReturn = Populate_SMSLog(dsData.Tables(0).Rows(0), typConnection)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

End Class
