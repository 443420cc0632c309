' Reads, saves and deletes data-transfer jobs in the DT_Job table together with their DT_Action
' rows, and runs a job by passing each of its actions to the email, file, zip, folder or FTP
' handler. The GetSQL_ functions only build SQL text. The other operations join that text with the
' action SQL from clsDT_Action and run it through the connector in typConnection, either as one
' batch or inside a Begin/Exec/Commit-or-Rollback transaction. Loading goes from GetSQL_DT_Job to
' the connector's DataSet, then to Populate_DT_Job, then to the job's actions by ID. Each method
' catches its own exceptions and, except IsExist_DT_Job, passes them to chlHandler.Err_Handler, so
' callers see False, empty or default results instead.
Imports System.Net.Mail
Imports DBConnector
Imports ICSSecure

Public Class clsDT_Job

    ''' <summary>
    ''' Copies row lRow (the first row by default) of the first table into a new cls_DT_Job. An
    ''' empty dataset returns the new object with its defaults (ID 0, Active 1), and a connector
    ''' error is reported before the same default object is returned. Text columns use ToString, so
    ''' a DBNull becomes an empty string. LastUpdated is set only when not null, because CDate fails
    ''' on DBNull; a null ID, Active or LastUpdatedBy throws, is reported, and leaves only the
    ''' fields assigned before it.
    ''' </summary>
    Public Shared Function Populate_DT_Job(ByVal typConnection As clsConnectionVars, ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_DT_Job
        Populate_DT_Job = New cls_DT_Job
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    Exit Function
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        Populate_DT_Job.ID = CLng(.Item("ID"))
                        Populate_DT_Job.Code = CStr(.Item("Code").ToString)
                        Populate_DT_Job.Description = CStr(.Item("Description").ToString)
                        Populate_DT_Job.Active = CInt(.Item("Active"))
                        Populate_DT_Job.LastUpdatedBy = CLng(.Item("LastUpdatedBy"))
                        If Not IsDBNull(.Item("LastUpdated")) Then Populate_DT_Job.LastUpdated = CDate(.Item("LastUpdated"))
                        Populate_DT_Job.Notes = CStr(.Item("Notes").ToString)

                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites a job in one ExecSQL call: the UPDATE of the job row, then a DELETE of all its
    ''' DT_Action rows, then one INSERT per action in Actions. The DELETE must come first in the
    ''' batch, or the old actions would remain beside the new ones. Each action's JobID is
    ''' overwritten on the caller's objects before its INSERT text is built.
    ''' </summary>
    Public Shared Function UpdateDT_Job(ByVal typConnection As clsConnectionVars, ByVal typDT_Job As cls_DT_Job) As Boolean
        UpdateDT_Job = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_DT_Job(typConnection, typDT_Job)
            ' The leading space separates this statement from the UPDATE text, giving for ID 7
            ' '... WHERE [ID] = 7 DELETE [DT_Action] WHERE [JobID] = 7'.
            sSQL &= " DELETE [DT_Action] WHERE [JobID] = " & typDT_Job.ID
            For Each JobAction As cls_DT_Action In typDT_Job.Actions
                JobAction.JobID = typDT_Job.ID
                sSQL &= DBStructure.clsDT_Action.GetSQL_Insert_DT_Action(typConnection, JobAction)
            Next
            UpdateDT_Job = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not UpdateDT_Job Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Inserts the job row, takes the new key from the connector's Identity, and inserts the
    ''' actions under that key in a second ExecSQL call. Identity must be read before the action
    ''' batch runs, because the action SQL needs it for JobID. With no actions, sSQL stays empty,
    ''' the second call is skipped, and the True from the job insert is returned.
    ''' </summary>
    Public Shared Function InsertDT_Job(ByVal typConnection As clsConnectionVars, ByVal typDT_Job As cls_DT_Job) As Boolean
        InsertDT_Job = False
        Dim lJobID As Long = 0
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_DT_Job(typConnection, typDT_Job)
            InsertDT_Job = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not InsertDT_Job Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If
            lJobID = typConnection.dbcConnector.Identity
            sSQL = ""
            For Each JobAction As cls_DT_Action In typDT_Job.Actions
                JobAction.JobID = lJobID
                sSQL &= DBStructure.clsDT_Action.GetSQL_Insert_DT_Action(typConnection, JobAction)
            Next
            If sSQL <> "" Then InsertDT_Job = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not InsertDT_Job Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an INSERT with no ID column, so the database assigns the key, which the callers read
    ''' back through Identity. Text fields pass through Str2SQL, while Active (as its numeric value)
    ''' and LastUpdatedBy are written as bare numbers. LastUpdated ignores the object and takes the
    ''' server time from getdate().
    ''' </summary>
    Friend Shared Function GetSQL_Insert_DT_Job(ByVal typConnection As clsConnectionVars, ByVal typDT_Job As cls_DT_Job) As String
        GetSQL_Insert_DT_Job = ""
        Try
            With typDT_Job
                GetSQL_Insert_DT_Job = " INSERT INTO [DT_Job] "
                GetSQL_Insert_DT_Job &= " ( "
                GetSQL_Insert_DT_Job &= "  [Code] "
                GetSQL_Insert_DT_Job &= ", [Description] "
                GetSQL_Insert_DT_Job &= ", [Active] "
                GetSQL_Insert_DT_Job &= ", [LastUpdatedBy] "
                GetSQL_Insert_DT_Job &= ", [LastUpdated] "
                GetSQL_Insert_DT_Job &= ", [Notes] "
                GetSQL_Insert_DT_Job &= " ) "
                GetSQL_Insert_DT_Job &= " VALUES "
                GetSQL_Insert_DT_Job &= " ( "
                GetSQL_Insert_DT_Job &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Insert_DT_Job &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_DT_Job &= ", " & CInt(.Active)
                GetSQL_Insert_DT_Job &= ", " & .LastUpdatedBy
                GetSQL_Insert_DT_Job &= ", getdate() "
                GetSQL_Insert_DT_Job &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_DT_Job &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every column except ID of the row whose ID equals typDT_Job.ID, ending for
    ''' example in ' WHERE [ID] = 12'. As in the insert, LastUpdated comes from getdate().
    ''' </summary>
    Friend Shared Function GetSQL_Update_DT_Job(ByVal typConnection As clsConnectionVars, ByVal typDT_Job As cls_DT_Job) As String
        GetSQL_Update_DT_Job = ""
        Try
            With typDT_Job

                GetSQL_Update_DT_Job = " UPDATE [DT_Job] "
                GetSQL_Update_DT_Job &= " SET "
                GetSQL_Update_DT_Job &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Update_DT_Job &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_DT_Job &= ", [Active] = " & CInt(.Active)
                GetSQL_Update_DT_Job &= ", [LastUpdatedBy] = " & .LastUpdatedBy
                GetSQL_Update_DT_Job &= ", [LastUpdated] = getdate() "
                GetSQL_Update_DT_Job &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_DT_Job &= " WHERE "
                GetSQL_Update_DT_Job &= " [ID] "
                GetSQL_Update_DT_Job &= " = "
                GetSQL_Update_DT_Job &= .ID

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the job row; DeleteJob appends the DT_Action delete.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_DT_Job(ByVal typConnection As clsConnectionVars, ByVal lJobID As Long) As String
        GetSQL_Delete_DT_Job = ""
        Try
            GetSQL_Delete_DT_Job = " DELETE [DT_Job] "
            GetSQL_Delete_DT_Job = GetSQL_Delete_DT_Job & " WHERE [ID] = " & lJobID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Selects the seven columns that Populate_DT_Job reads and appends sCondition verbatim. The
    ''' condition must supply its own leading space and keyword, e.g. ' WHERE [Code] = ...'; an
    ''' empty condition selects every job.
    ''' </summary>
    Friend Shared Function GetSQL_DT_Job(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_DT_Job = ""
        Try
            GetSQL_DT_Job = " SELECT "
            GetSQL_DT_Job &= "  [ID] "
            GetSQL_DT_Job &= ", [Code] "
            GetSQL_DT_Job &= ", [Description] "
            GetSQL_DT_Job &= ", [Active] "
            GetSQL_DT_Job &= ", [LastUpdatedBy] "
            GetSQL_DT_Job &= ", [LastUpdated] "
            GetSQL_DT_Job &= ", [Notes] "

            GetSQL_DT_Job &= " FROM [DT_Job] "
            GetSQL_DT_Job &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#Region "IsExist"
    ''' <summary>
    ''' Returns True when another row (ID different from lDT_JobID) already uses sJobCode, and False
    ''' when the query finds none or the connector reports an error. Passing the edited job's own ID
    ''' keeps it from matching itself.
    ''' </summary>
    Public Shared Function IsExist_DT_Job(ByVal typConnection As clsConnectionVars, ByVal sJobCode As String, ByVal lDT_JobID As Long) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT ID FROM DT_Job WHERE ID <> " & lDT_JobID & " AND Code = " & typConnection.dbcConnector.Str2SQL(sJobCode)
            Dim dtsTemp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case TrueFalseErrorType.False
                Case Else
                    IsExist_DT_Job = False
                    Exit Function
            End Select
        Catch ex As Exception
        End Try
        IsExist_DT_Job = True
    End Function
#End Region

#Region "GetData"
    ''' <summary>
    ''' Appends the search clause to the standard SELECT, uses only the first returned row, and then
    ''' fetches actions by that row's ID. If nothing matches, the job is a default with ID 0, and
    ''' actions are looked up for ID 0.
    ''' </summary>
    Public Shared Function GetDT_Job(ByVal typConnection As clsConnectionVars, ByVal sSearchClause As String) As cls_DT_Job
        GetDT_Job = New cls_DT_Job
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_DT_Job(typConnection, sSearchClause)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            GetDT_Job = Populate_DT_Job(typConnection, dtsDataset)
            GetDT_Job.Actions = clsDT_Action.GetDT_Action_ByJobID(typConnection, GetDT_Job.ID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Data Transfer Jobs"

    ''' <summary>
    ''' Inserts a new job and its actions inside one transaction, rolled back on any failure. typJob
    ''' is ByRef, and on success its ID and each action's JobID hold the new key. If
    ''' BeginTransaction fails, False is returned before any work is done.
    ''' </summary>
    Friend Shared Function SaveJob(ByVal typConnection As clsConnectionVars, ByRef typJob As cls_DT_Job) As Boolean
        SaveJob = False
        Try
            Dim bOK As Boolean
            Dim sSQL As String = ""
            Dim sSQLJobActions As String = ""
            sSQL = GetSQL_Insert_DT_Job(typConnection, typJob)
            With typConnection.dbcConnector
                bOK = .BeginTransaction
                If Not bOK Then Exit Function
                bOK = .ExecTransaction(sSQL)
                ' Identity is read inside the transaction straight after the job INSERT; the
                ' action loop below copies typJob.ID into each JobID.
                If bOK Then typJob.ID = .Identity
                With typJob
                    For Each JobAction As cls_DT_Action In .Actions
                        JobAction.JobID = .ID
                        sSQLJobActions = sSQLJobActions & DBStructure.clsDT_Action.GetSQL_Insert_DT_Action(typConnection, JobAction)
                    Next
                End With
                ' Skipped when the job insert failed: the action SQL was built with the old ID but
                ' never runs, and the rollback follows.
                If bOK Then bOK = .ExecTransaction(sSQLJobActions)
                If bOK Then bOK = .CommitTransaction
                If Not bOK Then .RollbackTransaction()
                SaveJob = bOK
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Performs the same rewrite as UpdateDT_Job (update the row, delete all actions, insert the
    ''' current list), but takes the delete text from clsDT_Action and runs the whole batch in a
    ''' transaction that is rolled back if any step fails.
    ''' </summary>
    Friend Shared Function UpdateJob(ByVal typConnection As clsConnectionVars, ByVal typJob As cls_DT_Job) As Boolean
        UpdateJob = False
        Try
            Dim bOK As Boolean
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_DT_Job(typConnection, typJob)
            sSQL &= clsDT_Action.GetSQL_Delete_DT_Action_ByJobID(typConnection, typJob.ID)
            For Each JobAction As cls_DT_Action In typJob.Actions
                JobAction.JobID = typJob.ID
                sSQL &= DBStructure.clsDT_Action.GetSQL_Insert_DT_Action(typConnection, JobAction)
            Next
            With typConnection.dbcConnector
                bOK = .BeginTransaction
                If Not bOK Then Exit Function
                bOK = .ExecTransaction(sSQL)
                If bOK Then bOK = .CommitTransaction
                If Not bOK Then .RollbackTransaction()
                UpdateJob = bOK
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the job row and all its DT_Action rows in one batch inside a transaction, committing
    ''' only when the batch succeeds.
    ''' </summary>
    Friend Shared Function DeleteJob(ByVal typConnection As clsConnectionVars, ByRef lJobID As Long) As Boolean
        DeleteJob = False
        Try
            Dim bOK As Boolean
            Dim sSQL As String = ""

            sSQL = GetSQL_Delete_DT_Job(typConnection, lJobID)
            sSQL &= clsDT_Action.GetSQL_Delete_DT_Action_ByJobID(typConnection, lJobID)
            With typConnection.dbcConnector
                bOK = .BeginTransaction
                If Not bOK Then Exit Function
                bOK = .ExecTransaction(sSQL)
                If bOK Then bOK = .CommitTransaction
                If Not bOK Then .RollbackTransaction()
                DeleteJob = bOK
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty table whose columns mirror the cls_DT_Action fields plus two description
    ''' texts, as a grid's starting data source. Note that PortNo is a String column here although
    ''' the field is Integer.
    ''' </summary>
    Friend Shared Function GetGridDefaultDatasource(ByVal typConnection As clsConnectionVars) As DataTable
        GetGridDefaultDatasource = New DataTable("Table")
        Try
            With GetGridDefaultDatasource.Columns
                .Add("Action_Description", GetType(String))
                .Add("SourceDirectory", GetType(String))
                .Add("SourceFile", GetType(String))
                .Add("TargetDirectory", GetType(String))
                .Add("TargetFile", GetType(String))
                .Add("Action", GetType(Integer))
                .Add("SequenceNo", GetType(Integer))
                .Add("IPAddress", GetType(String))
                .Add("PortNo", GetType(String))
                .Add("UseSSLEncryption", GetType(Integer))
                .Add("Username", GetType(String))
                .Add("Password", GetType(String))
                .Add("TransferType", GetType(Integer))
                .Add("TransferType_Desc", GetType(String))
                .Add("ID", GetType(Long))
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns all jobs, or with bActiveOnly only those whose Active equals YesNoType.Yes;
    ''' concatenating the enum writes its numeric value.
    ''' </summary>
    Friend Shared Function GetJobListing(ByVal typConnection As clsConnectionVars, ByVal bActiveOnly As Boolean) As DataTable
        GetJobListing = New DataTable("Table")
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            If bActiveOnly Then sCondition = " WHERE Active = " & YesNoType.Yes
            sSQL = DBStructure.clsDT_Job.GetSQL_DT_Job(typConnection, sCondition)
            GetJobListing = typConnection.dbcConnector.GetDataTable(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Matches sJobName against the Code column, then assigns the job's action list again from its
    ''' ID.
    ''' </summary>
    Friend Shared Function GetJob(ByVal typConnection As clsConnectionVars, ByVal sJobName As String) As cls_DT_Job
        GetJob = New cls_DT_Job
        Try
            GetJob = GetDT_Job(typConnection, " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sJobName))
            GetJob.Actions = DBStructure.clsDT_Action.GetDT_Action_ByJobID(typConnection, GetJob.ID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the job whose Code matches by calling the handler for each action's type, in the order
    ''' the actions were loaded, and stops at the first failure. A positive lActionID runs only that
    ''' action. bOK starts False and only listed action types change it, so no actions, or an
    ''' unlisted type as the first run action, gives False. The Boolean is returned as the text
    ''' 'True' or 'False'.
    ''' </summary>
    Public Shared Function ExecuteDataTransferJob(ByVal typConnection As clsConnectionVars, ByVal sDataTransferJobCode As String, Optional ByVal lActionID As Long = 0) As String
        Dim bOK As Boolean = False
        Dim sLog As String = ""

        Dim typJob As cls_DT_Job = New cls_DT_Job
        Try
            typJob = DBStructure.clsDT_Job.GetDT_Job(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sDataTransferJobCode))
            For Each JobAction As cls_DT_Action In typJob.Actions
                ' Example: with actions 4, 5 and 6 and lActionID 5, only action 5 runs and decides
                ' the result.
                If lActionID > 0 AndAlso JobAction.ID <> lActionID Then Continue For
                With JobAction
                    Select Case .Action

                        'EMAIL *************************************************************************
                        Case EnumActionType.Email_GetEmail
                            ' UseSSLEncryption is an Integer, so any non-zero value selects the
                            ' SSL fetch.
                            If .UseSSLEncryption Then
                                bOK = clsDTEmail.GetEmail_SSL(typConnection, JobAction)
                                ' The email and FTP handlers expose text in a shared _sLog field,
                                ' appended after each call that uses it; the other handlers add
                                ' nothing to sLog.
                                sLog = sLog & DBStructure.clsDTEmail._sLog
                            Else
                                bOK = clsDTEmail.GetEmail(typConnection, JobAction)
                                sLog = sLog & DBStructure.clsDTEmail._sLog
                            End If
                        Case EnumActionType.Email_SendEmail
                            bOK = clsDTEmail.SendEmail(typConnection, JobAction)
                            sLog = sLog & DBStructure.clsDTEmail._sLog
                        Case EnumActionType.Email_ExtractAttachment
                            bOK = clsDTEmail.ExtractAttachment2(typConnection, JobAction)

                        'FILE ***************************************************************************
                        Case EnumActionType.File_Copy
                            bOK = clsDTFile.CopyFile(typConnection, JobAction)
                        Case EnumActionType.File_Delete
                            bOK = clsDTFile.DeleteFile(typConnection, JobAction)
                        Case EnumActionType.File_Move
                            bOK = clsDTFile.MoveFile(typConnection, JobAction)

                        Case EnumActionType.File_Unzip
                            bOK = clsDTZIP.Unzip(typConnection, JobAction)
                        Case EnumActionType.File_Zip
                            bOK = clsDTZIP.Zip(typConnection, JobAction)

                        'FOLDER ***************************************************************************
                        Case EnumActionType.Folder_Create
                            bOK = clsDTFolder.CreateFolder(typConnection, JobAction)
                        Case EnumActionType.Folder_Delete
                            bOK = clsDTFolder.DeleteFolder(typConnection, JobAction)

                        'FTP ***************************************************************************
                        Case EnumActionType.FTP_File_Delete
                            bOK = clsDTFTP.File_Delete(typConnection, JobAction)
                        Case EnumActionType.FTP_File_Move
                            bOK = clsDTFTP.File_Move(typConnection, JobAction)

                        Case EnumActionType.FTP_Folder_Delete
                            bOK = clsDTFTP.Folder_Delete(typConnection, JobAction)
                        Case EnumActionType.FTP_Folder_Create
                            bOK = clsDTFTP.Folder_Create(typConnection, JobAction)


                        Case EnumActionType.FTP_Folder_Move
                            bOK = clsDTFTP.Folder_Move(typConnection, JobAction)
                        Case EnumActionType.FTP_Download
                            bOK = clsDTFTP.Download(typConnection, JobAction, False)
                            sLog = sLog & DBStructure.clsDTFTP._sLog
                        Case EnumActionType.FTP_Download_And_Remove
                            bOK = clsDTFTP.Download(typConnection, JobAction, True)
                            sLog = sLog & DBStructure.clsDTFTP._sLog
                        Case EnumActionType.FTP_Upload
                            bOK = clsDTFTP.Upload(typConnection, JobAction, False)
                            sLog = sLog & DBStructure.clsDTFTP._sLog
                        Case EnumActionType.FTP_Upload_And_Save
                            bOK = clsDTFTP.Upload(typConnection, JobAction, True)
                            sLog = sLog & DBStructure.clsDTFTP._sLog
                    End Select

                    ' Example: if the second of three actions fails, the third never runs and
                    ' 'False' is returned.
                    If Not bOK Then Exit For
                End With
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

#End Region

End Class
