' Fills in, and then sends, pending SMS logs for consignments. ProcessSMSLog runs two stages in
' order. PopulateDetails merges each unfilled log's template text with mail-merge data, then
' writes one SMSLogLine per recipient number. SendPendingMessages reads those logs and lines back
' in the statuses PopulateDetails gave them, groups them by SMS setup and hands each group to
' clsSendSMS_MessageMedia.SendSMS. GetSMSRecipients is shared by PopulateDetails and the public
' Create functions: it runs a configured SQL, splits and dedupes the numbers, and keeps only
' numbers matching a MOBILE_FORMATS prefix. Failures are reported through chlHandler.Err_Handler
' rather than thrown.
Imports System.Text
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters

''' <summary>
''' Everything is Shared except ProcessSMSLog, which is an instance method so it can raise
''' SendingProcessCompleted when a run ends.
''' </summary>
Public Class clsSendSMS
    Private Shared _typConnection As clsConnectionVars

    ''' <summary>
    ''' Which leg of a consignment an SMS log is for; the number is the log's DocumentID_2.
    ''' </summary>
    Public Enum e_SMSOption
        PickupSMS = 1
        DeliverySMS = 2
    End Enum


    ''' <summary>
    ''' Raised once at the end of every ProcessSMSLog call, including runs whose exception was
    ''' caught, because the RaiseEvent sits after the Try block.
    ''' </summary>
    Public Event SendingProcessCompleted(sender As Object, e As EventArgs)
    ''' <summary>
    ''' PopulateDetails must run before SendPendingMessages, because sending only selects logs and
    ''' lines in the statuses PopulateDetails writes. The connection is closed and disposed at the
    ''' end, so the caller cannot reuse typConnection afterwards.
    ''' </summary>
    Public Sub ProcessSMSLog(typConnection As clsConnectionVars)
        Try
            SetTestingModeInfo(typConnection, True)

            PopulateDetails(typConnection)

            SendPendingMessages(typConnection)

            If typConnection.dbcConnector IsNot Nothing Then
                typConnection.dbcConnector.CloseDatabase()
                typConnection.Dispose()
            Else
                ' Creating an event source usually needs administrative rights; if it fails, the
                ' exception is handled by the Catch below.
                If EventLog.SourceExists("ICS", ".") = False Then
                    EventLog.CreateEventSource(New System.Diagnostics.EventSourceCreationData("ICS", "Application"))
                End If
                Dim log As New EventLog("Application", ".", "ICS")
                log.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod.Name & vbNewLine & My.Application.Info.DirectoryPath & vbNewLine & " Connection was already disposed", EventLogEntryType.Error)
            End If

        Catch ex As Exception
            ' With no handler to report to, the error goes to the Windows Application log under
            ' source ICS, noting whether typConnection itself was Nothing.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                Dim sMessage As String = ""
                sMessage = System.Reflection.MethodBase.GetCurrentMethod.Name & vbNewLine & My.Application.Info.DirectoryPath & vbNewLine & " Unable to use chlHandler, typConnection "
                If typConnection Is Nothing = False Then
                    sMessage &= " is not nothing "
                Else
                    sMessage &= " is nothing "
                End If

                sMessage &= ", error received is: " & vbNewLine & ex.ToString

                If EventLog.SourceExists("ICS", ".") = False Then
                    EventLog.CreateEventSource(New System.Diagnostics.EventSourceCreationData("ICS", "Application"))
                End If
                Dim log As New EventLog("Application", ".", "ICS")
                log.WriteEntry(sMessage, EventLogEntryType.Error)
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            End If
        End Try

        RaiseEvent SendingProcessCompleted(Me, New EventArgs())
    End Sub

    ''' <summary>
    ''' A log row is picked up only while its Message is NULL or empty. It appears once for each
    ''' active template whose TemplateForID matches its DocumentTypeID. Writing Message is what
    ''' stops a row from being picked up again. Any conversion failure on a row goes to the Catch
    ''' and ends the loop, leaving the remaining rows for the next run.
    ''' </summary>
    Private Shared Sub PopulateDetails(typConnection As clsConnectionVars)
        Try
            Dim sSQL As String
            Dim sMessage As String
            Dim dsMain As DataSet
            Dim lstRecipients As List(Of String)
            Dim tenfTrueFalse As TrueFalseErrorType

            sSQL = ""
            sMessage = ""

            lstRecipients = New List(Of String)

            sSQL = "SELECT SMSLog.ID, SMSLog.DocumentID,  SMSLog.DocumentTypeID, SMSLog.DocumentID_2, SMSTemplate.Message, SMSTemplate.ReceiverTelephoneTypeID "
            sSQL &= " FROM SMSLog "
            sSQL &= " INNER JOIN SMSTemplate ON SMSTemplate.TemplateForID = SMSLog.DocumentTypeID AND SMSTemplate.Active = 1"
            ' Rows already set to the EMAILLOG_STATUS entry looked up with 4 are skipped, so a log
            ' given that status below is never reprocessed.
            sSQL &= " WHERE ISNULL(SMSLog.Message,'') = '' AND StatusID <> " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", 4)
            dsMain = typConnection.dbcConnector.GetDataSet(sSQL)
            tenfTrueFalse = typConnection.dbcConnector.DatasetIsEmpty(dsMain)

            ' Only an Error result returns early; an empty result simply gives the loop nothing to
            ' visit.
            If tenfTrueFalse = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Return
            Else

                For Each dsrCurRow As DataRow In dsMain.Tables(0).Rows

                    sMessage = dsrCurRow("Message").ToString

                    ' If the merge returns False, nothing is written for this row, so its Message
                    ' stays empty and it is retried on the next run.
                    If PopulateMessageVariables(sMessage, CLng(dsrCurRow("DocumentTypeID")), CLng(dsrCurRow("DocumentID")), typConnection, dsrCurRow("DocumentID_2")) = True Then

                        ' A fresh list is needed for each row because GetSMSRecipients appends to
                        ' the list it is given.
                        lstRecipients = New List(Of String)
                        ' On False nothing is written here. GetSMSRecipients has either set this
                        ' log's own error status already, or reported a query error, in which case
                        ' the row stays eligible for the next run.
                        If GetSMSRecipients(CLng(dsrCurRow("ID")), CLng(dsrCurRow("DocumentTypeID")), CLng(dsrCurRow("DocumentID")), CLng(dsrCurRow("ReceiverTelephoneTypeID")),
                                            dsrCurRow("DocumentID_2"), lstRecipients, typConnection) = True Then

                            ' Zero recipients can also mean every number was dropped by the
                            ' MOBILE_FORMATS filter. The merged text is still saved, so the row is
                            ' not selected again.
                            If lstRecipients.Count = 0 Then
                                sSQL = "UPDATE SMSLog SET StatusID = " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", 4)
                                sSQL &= " , LastUpdated = GetDate(), ErrorMessage = 'No recipients found.', Message = " & typConnection.dbcConnector.Str2SQL(sMessage)
                                sSQL &= " WHERE ID = " & dsrCurRow("ID")
                            Else
                                ' The update and every line insert go out as one batch. Example:
                                ' recipients "991" and "992" give one UPDATE followed by two IF
                                ' NOT EXISTS … INSERT blocks. The guard stops a rerun from adding
                                ' a second line for the same number on the same log.
                                sSQL = "UPDATE SMSLog SET StatusID = " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", 2)
                                sSQL &= " , LastUpdated = GetDate(), Message = " & typConnection.dbcConnector.Str2SQL(sMessage)
                                sSQL &= " WHERE ID = " & dsrCurRow("ID")

                                For Each sLine As String In lstRecipients
                                    sSQL &= " IF NOT EXISTS (SELECT SMSLogID FROM SMSLogLine WHERE SMSLogID = " & dsrCurRow("ID") & " AND TelephoneNo = " & typConnection.dbcConnector.Str2SQL(sLine) & ")"

                                    sSQL &= " BEGIN "
                                    sSQL &= " INSERT INTO SMSLogLine(SMSLogID, TelephoneNo, StatusID, LastUserID, LastUpdated) "
                                    sSQL &= " VALUES(" & dsrCurRow("ID") & ", " & typConnection.dbcConnector.Str2SQL(sLine)
                                    ' New lines start in the EMAILLOGDETAIL_STATUS entry looked up
                                    ' with 7, which is the status SendPendingMessages selects on.
                                    sSQL &= ", " & clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 7)
                                    sSQL &= ", " & typConnection.chlHandler.UserID & ", GetDate())"
                                    sSQL &= " END "

                                Next
                            End If

                            clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
                        End If
                    End If
                Next
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces each &lt;&lt;ColumnName&gt;&gt; token in sMessage with that column's value from the
    ''' first row of the mail-merge view. The document type is first mapped through the
    ''' EXPORT_MAILING_TYPE parameter. Example: with column Ref = A12, "Parcel &lt;&lt;Ref&gt;&gt;"
    ''' becomes "Parcel A12". Tokens with no matching column stay in the text, and matching is
    ''' case-sensitive. Date columns are formatted with the long form if they carry a time of day,
    ''' otherwise with the short form.
    ''' </summary>
    Private Shared Function PopulateMessageVariables(ByRef sMessage As String, lDocumentTypeID As Long, lDocumentID As Long, typConnection As clsConnectionVars, Optional lDocumentID_2 As Long = 0) As Boolean
        Try

            Dim dvQueryData As DataView = clsMailMerge.GetMailMergeData(clsParamVar.GetEnum(typConnection, "EXPORT_MAILING_TYPE", lDocumentTypeID, ManageParameters.ReturnTypes.NumField1), lDocumentID, typConnection, lDocumentID_2)
            ' A missing view or table returns False and leaves sMessage untouched, so the caller
            ' writes nothing for the log.
            If dvQueryData Is Nothing OrElse dvQueryData.Table Is Nothing Then Return False
            ' An empty view counts as success with no substitution, so the raw template text is
            ' what gets stored.
            If dvQueryData.Count = 0 Then Return True
            Dim stbMessage As New StringBuilder(sMessage)

            'go through each column in the view, and then add new 'replacement' map for each column. each column name is surrounded with <<>>
            For Each typColumn As DataColumn In dvQueryData.Table.Columns
                'check data type
                If IsDBNull(dvQueryData.Item(0).Item(typColumn.ColumnName)) = False AndAlso _
                    typColumn.DataType.Name = "DateTime" Or typColumn.DataType.Name = "Date" Then

                    'check if the date contains a time as well
                    If CDate(dvQueryData.Item(0).Item(typColumn.ColumnName)).TimeOfDay > TimeSpan.Zero Then
                        'yep, it contains time
                        stbMessage.Replace("<<" & typColumn.ColumnName & ">>", typConnection.mlpProcessor.FormatDate(CDate(dvQueryData.Item(0).Item(typColumn.ColumnName)), "DATE_AndTime"))
                    Else
                        'nope, so ignore time
                        stbMessage.Replace("<<" & typColumn.ColumnName & ">>", typConnection.mlpProcessor.FormatDate(CDate(dvQueryData.Item(0).Item(typColumn.ColumnName)), "DATE_Short"))
                    End If
                Else
                    ' A DBNull value turns into an empty string, so its token is removed from the
                    ' text.
                    stbMessage.Replace("<<" & typColumn.ColumnName & ">>", dvQueryData.Item(0).Item(typColumn.ColumnName).ToString)
                End If

            Next


            ' sMessage is written back through ByRef only here, after every column has been
            ' applied.
            sMessage = stbMessage.ToString

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends recipient numbers to the caller's list. The number returned for the document type's
    ''' EXPORT_MAILING_TYPE entry selects a stored SQL through clsGridInfo. Its %DocumentID%,
    ''' %DocumentID_2% and %TelephoneTypeID% placeholders are filled in, and the SQL must return a
    ''' TelephoneNo column. Returns False when nothing is configured, when the query fails, or when
    ''' it returns no rows. In the first and last cases the log lSMSLogID is also given an error
    ''' status; the Create functions pass -1 because no log exists yet.
    ''' </summary>
    Private Shared Function GetSMSRecipients(lSMSLogID As Long, lDocumentTypeID As Long, lDocumentID As Long, lTelephoneTypeID As Long, lDocumentID_2 As Long, lstRecipients As List(Of String), typConnection As clsConnectionVars) As Boolean
        Try
            Dim lTelType As Long
            Dim sSQL As String = ""
            Dim dsMain As DataSet
            Dim sRecipient As String = ""
            Dim lstRemove As New List(Of String)
            Dim lstAdd As New List(Of String)
            Dim cParams As New List(Of ManageParameters.cls_Param)

            lTelType = clsParamVar.GetNumericValue(typConnection, "EXPORT_MAILING_TYPE", ManageParameters.ReturnTypes.ID, lDocumentTypeID, ManageParameters.ReturnTypes.Value, False)

            ' A zero means no receiver SQL is configured for this document type.
            If lTelType = 0 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Unable to determine receivers, please configure export_mailing_type with a receiver SQL", vbCritical)
                sSQL = "UPDATE SMSLog SET ErrorMessage = 'Unable to determine recipients', StatusID = " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", 4)
                sSQL &= ", LastUpdated = GetDate() WHERE ID = " & lSMSLogID
                typConnection.dbcConnector.ExecSQL(sSQL)
                Return False
            End If

            sSQL = clsGridInfo.GetSQLStatement("WHERE ID = " & lTelType, typConnection).SQL_Statement

            sSQL = sSQL.Replace("%DocumentID%", lDocumentID)
            sSQL = sSQL.Replace("%DocumentID_2%", lDocumentID_2)

            sSQL = sSQL.Replace("%TelephoneTypeID%", lTelephoneTypeID)

            dsMain = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Error only reports and returns; an empty result also marks the log as having no
            ' recipients.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsMain)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.True
                    sSQL = "UPDATE SMSLog SET ErrorMessage = 'Unable to determine recipients', StatusID = " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", 4)
                    sSQL &= ", LastUpdated = GetDate() WHERE ID = " & lSMSLogID
                    typConnection.dbcConnector.ExecSQL(sSQL)
                    Return False
                Case Else
            End Select


            For Each dsrCurRow As DataRow In dsMain.Tables(0).Rows

                ' Blank numbers are skipped.
                If dsrCurRow("TelephoneNo").ToString <> "" Then
                    sRecipient = dsrCurRow("TelephoneNo")

                    ' One cell may hold several numbers separated by commas or semicolons.
                    ' Example: "991; 992,991" splits, trims and dedupes to "991" and "992". The
                    ' Contains check also dedupes across rows.
                    If sRecipient.Contains(",") OrElse sRecipient.Contains(";") Then
                        Dim lstSplit() As String = sRecipient.Split(","c, ";"c)

                        For Each sRec As String In lstSplit
                            If lstRecipients.Contains(sRec.Trim) = False Then
                                lstRecipients.Add(sRec.Trim)
                            End If
                        Next
                    Else
                        Dim sFinalRec As String = dsrCurRow("TelephoneNo").ToString.Trim
                        If lstRecipients.Contains(sFinalRec) = False Then
                            lstRecipients.Add(sFinalRec)
                        End If
                    End If


                End If
            Next
            Dim bReplaced As Boolean
            ' Each MOBILE_FORMATS entry pairs a prefix to rewrite (Description) with its
            ' replacement (TextField1), which also counts as an accepted prefix. Example: with "0"
            ' and "99", "0821" becomes "99821", "99821" is kept as it is, and "+4" is dropped
            ' because it matches neither.
            cParams = clsParamVar.GetParamList_Condition(typConnection, "MOBILE_FORMATS", "")
            For Each sNumber As String In lstRecipients
                bReplaced = False
                For Each cp As ManageParameters.cls_Param In cParams
                    If sNumber.StartsWith(cp.Description) Then
                        bReplaced = True
                        lstRemove.Add(sNumber)
                        ' Replace with start 1 and count 1 changes only the first occurrence,
                        ' which StartsWith has placed at the front.
                        lstAdd.Add(Replace(sNumber, cp.Description, cp.TextField1, 1, 1, CompareMethod.Text))
                    End If
                    If sNumber.StartsWith(cp.TextField1) Then
                        bReplaced = True
                    End If
                Next

                If bReplaced = False Then
                    lstRemove.Add(sNumber)
                End If

            Next

            ' Removals and additions are collected during the loop and applied here, since the
            ' list cannot change while it is being enumerated.
            For Each sRem As String In lstRemove
                lstRecipients.Remove(sRem)
            Next

            ' Rewritten numbers skip the duplicate check used above, so the list can hold the same
            ' number twice. The IF NOT EXISTS guard in PopulateDetails still gives only one
            ' SMSLogLine per number.
            For Each sAdd As String In lstAdd
                lstRecipients.Add(sAdd)
            Next

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Selects logs in the EMAILLOG_STATUS entry looked up with 2, together with their lines in the
    ''' detail entry looked up with 7, one row per line. Ordering keeps each log's rows together.
    ''' Logs are rebuilt as cls_SMSLog objects and sent in one SendSMS batch per run of equal
    ''' SMSSetupID. Because the sort is by provider code and not by setup, one setup can produce
    ''' several batches.
    ''' </summary>
    Private Shared Sub SendPendingMessages(typConnection As clsConnectionVars)
        Dim lSetupID As Long
        Try
            Dim sSQL As String = ""
            Dim dsMain As DataSet

            Dim cCurSMSLog As New cls_SMSLog
            Dim cCurLogLine As cls_SMSLogLine
            Dim lstSMSLogs As New List(Of cls_SMSLog)

            Dim cSendMessageMedia As New clsSendSMS_MessageMedia

            sSQL = "SELECT SMSLog.*, P_Provider.TextField1 AS ClassName, P_Setup.ID AS SMSSetupID, P_Provider.ID AS SMSProviderID, SMSLogLine.TelephoneNo, SMSLogLine.ID AS LineID  "
            sSQL &= " FROM SMSLog "
            sSQL &= " INNER JOIN SMSTemplate on SMSTemplate.TemplateForID = SMSLog.DocumentTypeID "
            sSQL &= " INNER JOIN SMSLogLine ON SMSLogLine.SMSLogID = SMSLog.ID "
            sSQL &= " INNER JOIN Param AS P_Setup ON P_Setup.ID = SMSTemplate.SMSSetupID "
            sSQL &= " INNER JOIN Param AS P_Provider ON P_Provider.ID = P_Setup.NumField1 "

            sSQL &= " WHERE SMSLog.StatusID = " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", 2)
            sSQL &= " AND SMSLogLine.StatusID = " & clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 7)
            ' Logs created more than 12 hours ago are no longer selected and stay in their current
            ' status.
            sSQL &= " AND SMSLog.CreateDate >= DATEADD(hh,-12,GETDATE()) "

            sSQL &= " ORDER BY P_Provider.Code, SMSLog.ID, SMSLogLine.ID "
            dsMain = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsMain)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return
                Case TrueFalseErrorType.True
                    Return
                Case Else
            End Select

            ' Get Test Sms Number
            Dim sTestMobile As String = CStr(typConnection.prmParameters.GetParamID("SYS_PREFERENCES", ManageParameters.SearchParam_Types.Description, "TEST_SMS_RECEIVER",
                                                                        ManageParameters.SearchParam_SortByTypes.ID)).Trim()

            For Each dsrCurRow As DataRow In dsMain.Tables(0).Rows
                ' A new log starts whenever the ID changes. Example: rows (setup 5, log 10), (5,
                ' 10), (5, 11), (6, 12). When log 11 starts, log 10 is queued. When log 12 starts,
                ' log 11 is queued first, then the setup change sends [10, 11]. Log 12 is sent
                ' after the loop. Queuing before the setup check keeps each log in its own setup's
                ' batch.
                If dsrCurRow("ID") <> cCurSMSLog.ID Then
                    If cCurSMSLog.ID > 0 Then
                        lstSMSLogs.Add(cCurSMSLog)
                    End If

                    cCurSMSLog = clsSMSLog.Populate_SMSLog(dsrCurRow, typConnection)
                    cCurSMSLog._SMSSetupID = CLng(dsrCurRow("SMSSetupID"))

                    If lSetupID <> dsrCurRow("SMSSetupID") And lSetupID > 0 Then
                        cSendMessageMedia.SendSMS(lstSMSLogs, typConnection)
                        lstSMSLogs = New List(Of cls_SMSLog)
                    End If

                    lSetupID = CLng(dsrCurRow("SMSSetupID"))
                End If

                cCurLogLine = New cls_SMSLogLine()
                cCurSMSLog.SMSLogLines.Add(cCurLogLine)
                ' In testing mode every line is addressed to the TEST_SMS_RECEIVER preference,
                ' while keeping the real LineID.
                If (clsTestingMode.TestingMode = True) Then
                    cCurLogLine.TelephoneNo = sTestMobile
                Else
                    cCurLogLine.TelephoneNo = dsrCurRow("TelephoneNo").ToString()
                End If
                cCurLogLine.ID = CLng(dsrCurRow("LineID"))
            Next

            If cCurSMSLog.ID > 0 Then lstSMSLogs.Add(cCurSMSLog)
            ' Sends the last batch, which the loop never flushes.
            cSendMessageMedia.SendSMS(lstSMSLogs, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when a log for this consignment and leg (DocumentID_2, see e_SMSOption) is
    ''' still in the EMAILLOG_STATUS entry looked up with 1, and DeleteSMSLog succeeds. Returns
    ''' False when the SMS module is absent, the ID is not positive, no template exists, or no log
    ''' matches. Only the single log that GetSMSLog returns is deleted.
    ''' </summary>
    Public Shared Function RemoveConsignmentCreatedSMSLog(typConnection As clsConnectionVars, lConsignmentID As Long, lSenderOrReceiver As Long, bUseTransaction As Boolean) As Boolean
        Dim bRetValue As Boolean = False
        Try
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.SMS, typConnection, False) = False Then Return False
            If lConsignmentID <= 0 Then Return False

            Dim lSMSLogStatusID As Long = clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", 1)
            Dim lDocID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", 41, ManageParameters.ReturnTypes.NumField1)


            If clsSMSTemplate.GetSMSTemplate("WHERE TemplateForID = " & lDocID, typConnection).ID = 0 Then Return False

            Dim lDocumentTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", 41, ManageParameters.ReturnTypes.NumField1)

            If lDocumentTypeID <= 0 Then
                Return False
            End If

            Dim cSMSLog As cls_SMSLog = clsSMSLog.GetSMSLog(" WHERE DocumentID = " & lConsignmentID.ToString & " AND DocumentTypeID = " & lDocumentTypeID.ToString & " AND DocumentID_2 = " & lSenderOrReceiver.ToString & " AND StatusID IN (" & lSMSLogStatusID.ToString & ")", typConnection)

            If cSMSLog.ID > 0 Then
                bRetValue = clsSMSLog.DeleteSMSLog(cSMSLog, typConnection, bUseTransaction)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRetValue
    End Function

    ''' <summary>
    ''' Creates a log only when the SMS module is installed, an active template exists, and
    ''' GetSMSRecipients yields at least one number after formatting. An existing log for the same
    ''' consignment, type and leg, in any status, counts as success without adding another, so
    ''' repeated calls do not duplicate it.
    ''' </summary>
    Public Shared Function CreateConsignmentCreatedSMSLog(typConnection As clsConnectionVars, lConsignmentID As Long, lSenderOrReceiver As Long, bUseTransaction As Boolean) As Boolean
        Dim bRetValue As Boolean = False
        Try
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.SMS, typConnection, False) = False Then Return False
            If lConsignmentID <= 0 Then Return False

            Dim cSMSTemplate As cls_SMSTemplate
            Dim lDocID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", 41, ManageParameters.ReturnTypes.NumField1)
            cSMSTemplate = clsSMSTemplate.GetSMSTemplate("WHERE TemplateForID = " & lDocID, typConnection)

            If cSMSTemplate.ID = 0 Then Return False

            If cSMSTemplate.Active = YesNoType.No Then Return False

            Dim lDocumentTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", 41, ManageParameters.ReturnTypes.NumField1)
            Dim lstRecipients As New List(Of String)

            ' AndAlso checks the count only after recipients were found, and -1 is passed because
            ' no log exists yet.
            If GetSMSRecipients(-1, lDocumentTypeID, lConsignmentID, cSMSTemplate.ReceiverTelephoneTypeID, lSenderOrReceiver, lstRecipients, typConnection) AndAlso lstRecipients.Count > 0 Then
                If clsSMSLog.GetSMSLog(" WHERE DocumentID = " & lConsignmentID.ToString & " AND DocumentTypeID = " & lDocumentTypeID.ToString & " AND DocumentID_2 = " & lSenderOrReceiver.ToString, typConnection).ID > 0 Then
                    bRetValue = True
                Else
                    bRetValue = clsSMSLog.CreateSMSLog(EnumEmailAndExportType.Consignment_Created_Alert, lConsignmentID, typConnection, lSenderOrReceiver, bUseTransaction)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRetValue
    End Function



    ''' <summary>
    ''' Works like CreateConsignmentCreatedSMSLog, but for the EXPORT_MAILING_TYPE entry looked up
    ''' with 43, with the manifest ID as DocumentID_2. It has no existing-log check, so each call
    ''' that finds recipients asks CreateSMSLog for another log.
    ''' </summary>
    Public Shared Function CreateNextJobSMSLog(typConnection As clsConnectionVars, lConsignmentID As Long, lManifestID As Long, bUseTransaction As Boolean) As Boolean
        Dim bRetValue As Boolean = False
        Try
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.SMS, typConnection, False) = False Then Return False
            If lConsignmentID <= 0 Then Return False

            Dim cSMSTemplate As cls_SMSTemplate
            Dim lDocID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", 43, ManageParameters.ReturnTypes.NumField1)
            cSMSTemplate = clsSMSTemplate.GetSMSTemplate("WHERE TemplateForID = " & lDocID, typConnection)

            If cSMSTemplate.ID = 0 Then Return False

            If cSMSTemplate.Active = YesNoType.No Then Return False

            Dim lDocumentTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", 43, ManageParameters.ReturnTypes.NumField1)
            Dim lstRecipients As New List(Of String)

            If GetSMSRecipients(-1, lDocumentTypeID, lConsignmentID, cSMSTemplate.ReceiverTelephoneTypeID, lManifestID, lstRecipients, typConnection) AndAlso lstRecipients.Count > 0 Then
                bRetValue = clsSMSLog.CreateSMSLog(EnumEmailAndExportType.Consignment_NextJob_Alert, lConsignmentID, typConnection, lManifestID, bUseTransaction)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRetValue
    End Function



End Class
