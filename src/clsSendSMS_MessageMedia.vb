' Sends SMS messages through an HTTP JSON messages endpoint, one request per SMS log, then writes
' the outcome back to the SMSLog and SMSLogLine tables. SendSMS builds the request body in the
' DataSet from InitialiseDataTable, reads message IDs from the reply into cls_SMSResultsClass, and
' then calls PostProcess for each log. PostProcess emails an HTML table of the failed rows via
' SendSMSFailedNotificationEmail, then updates the linked manifest line's SMS status. The same
' DataSet and WebClient are reused across logs, so both are reset at the start of each pass.
Imports System.Net
Imports System.Text
Imports ManageParameters
Imports CentralHandlerLibrary
Imports System.Web
Imports CommonLibrary

Public Class clsSendSMS_MessageMedia
    Implements ISendSMS

    ''' <summary>
    ''' Shape of the reply body: Json.NET fills the messages list from the reply's "messages" array.
    ''' </summary>
    Private Class cls_SMSResultsClass

        Public Sub New()
        End Sub

        Public messages As List(Of cls_SMSResultsClassLine) = New List(Of cls_SMSResultsClassLine)
    End Class

    ''' <summary>
    ''' One entry of the reply's messages array; the field names must match the JSON keys exactly,
    ''' because deserialization maps by name.
    ''' </summary>
    Private Class cls_SMSResultsClassLine

        Public Sub New()
        End Sub
        Public [content] As String
        Public [destination_number] As String
        Public [format] As String
        Public [status] As String
        Public [message_id] As String
        Public [message_flags] As DataTable
    End Class

    ''' <summary>
    ''' Returns True once every log has been processed, even if some sends failed; per-message
    ''' failures are recorded in the database instead. Returns False only when an exception escapes
    ''' the loop. An empty list is one such case, because indexing the first log throws.
    ''' </summary>
    Public Function SendSMS(ByVal lstSMSLog As List(Of cls_SMSLog), ByVal typConnection As clsConnectionVars) As Boolean Implements ISendSMS.SendSMS
        Try
            Dim ReturnVal As Boolean
            Dim slUri As String = ""
            Dim wcSender As New WebClient()
            Dim sUserName As String = ""
            Dim sPassword As String = ""
            Dim Base64UserNamePassword As String = ""
            Dim sPostData As String = ""
            Dim sUpdate As String = ""
            Dim sHost As String = ""
            Dim dtMessageRows As DataSet
            Dim ConnParam As cls_Param
            Dim sErrMsg As String = ""

            dtMessageRows = InitialiseDataTable(typConnection)
            ' The SMS setup ID of the first log is used for the whole batch, so every log is sent
            ' with one host and one set of credentials.
            ConnParam = clsParamVar.GetClass(typConnection, "SMS_SETUP", lstSMSLog(0)._SMSSetupID)
            sHost = ConnParam.TextField2

            If sHost.ToUpper.StartsWith("HTTPS") = True Then
                sHost = sHost.Substring(8, sHost.Length - 8)
            End If
            If sHost.ToUpper.StartsWith("HTTP") = True Then
                sHost = sHost.Substring(7, sHost.Length - 7)
            End If

            Dim clsEnCrypt As New CommonLibrary.Encryption()
            clsEnCrypt.Decrypt(ConnParam.Password)

            slUri = "https://" & sHost & "/v1/messages"
            For Each SMSLog As cls_SMSLog In lstSMSLog
                ' Cleared for each log so an error from the previous log cannot mark this one as
                ' failed.
                sErrMsg = ""
                'Do each SMS messafe to send seperate
                'Reset DataSet
                dtMessageRows.Tables(0).Rows.Clear()
                ' Clearing and accepting leaves an empty table, so each request carries only this
                ' log's recipients.
                dtMessageRows.AcceptChanges()

                ' Adds one row per recipient, each with the same message text; the rows later
                ' become one JSON object each.
                For Each TelephoneNo As cls_SMSLogLine In SMSLog.SMSLogLines
                    Dim drMessage As DataRow = dtMessageRows.Tables(0).NewRow
                    drMessage("content") = SMSLog.Message
                    drMessage("destination_number") = TelephoneNo.TelephoneNo
                    drMessage("format") = "SMS"
                    dtMessageRows.Tables(0).Rows.Add(drMessage)
                Next

                ' Text that still contains both "<<" and ">>" counts as an unmerged template.
                ' Setting sErrMsg skips the send, and every line of the log is recorded as failed
                ' with this message.
                If SMSLog.Message.Contains("<<") = True AndAlso SMSLog.Message.Contains(">>") = True Then
                    sErrMsg = "SMS message still contains one or more mail merge fields: " & SMSLog.Message
                End If

                ' WebClient keeps its headers between requests, so they are cleared and rebuilt
                ' before every upload.
                wcSender.Headers.Clear()
                wcSender.Headers.Add("Host", sHost)
                wcSender.Headers.Add("Accept", "application/json")
                wcSender.Headers.Add("Content-Type", "application/json")
                ' Json.NET writes a DataSet as an object keyed by table name, giving
                ' {"messages":[{"content":...,"destination_number":...,"format":"SMS"},...]}.
                sPostData = Newtonsoft.Json.JsonConvert.SerializeObject(dtMessageRows)

                ' Basic authentication: Base64 of "user:password", where the user comes from
                ' TextField1.
                Base64UserNamePassword = "Basic " & Convert.ToBase64String(System.Text.ASCIIEncoding.ASCII.GetBytes(ConnParam.TextField1 & ":" & ConnParam.Password))
                wcSender.Headers.Add("Authorization", Base64UserNamePassword)

                ReturnVal = False

                Try
                    If String.IsNullOrEmpty(sErrMsg) = True Then
                        Dim cls_Results As cls_SMSResultsClass
                        ' UploadString POSTs the body and returns the reply text. A failing HTTP
                        ' status raises an exception, which lands in the Catch below with its
                        ' message as the error.
                        cls_Results = Newtonsoft.Json.JsonConvert.DeserializeObject(Of cls_SMSResultsClass)(wcSender.UploadString(slUri, sPostData))

                        If cls_Results IsNot Nothing AndAlso cls_Results.messages.Count > 0 Then
                            For Each TelephoneNo As cls_SMSResultsClassLine In cls_Results.messages
                                For Each SMSLogLine As cls_SMSLogLine In SMSLog.SMSLogLines
                                    ' Matching is by telephone number string. Every log line with
                                    ' the same number receives the ID, and a later reply entry
                                    ' overwrites an earlier one.
                                    If SMSLogLine.TelephoneNo = TelephoneNo.destination_number Then
                                        SMSLogLine.ExternalMessageID = TelephoneNo.message_id
                                    End If
                                Next
                            Next

                        End If

                        ' Set whenever the upload returned without an exception, even when the
                        ' reply listed no messages.
                        ReturnVal = True
                    End If
                Catch ex As Exception
                    sErrMsg = ex.Message
                    ReturnVal = False
                End Try

                Dim sResultErrMsg As String = """"

                ' All statements for the log are built into one newline-separated batch and run
                ' with a single ExecSQL. The log header gets EMAILLOG_STATUS code 3 whatever the
                ' outcome.
                sUpdate = "UPDATE SMSLog SET LastUpdated = GetDate(), StatusID = " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", 3)
                sUpdate = sUpdate & " WHERE ID = " & SMSLog.ID & vbNewLine
                For Each SMSResultes As cls_SMSLogLine In SMSLog.SMSLogLines
                    sUpdate = sUpdate & "UPDATE SMSLogLine SET LastUpdated = GetDate(), StatusID = "
                    ' On success each line gets detail status code 1 and its external message ID.
                    ' On failure each line gets code 5 and the shared error text.
                    If ReturnVal = True Then
                        sUpdate = sUpdate & clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 1)
                        sUpdate = sUpdate & ", ExternalMessageID = " & typConnection.dbcConnector.Str2SQL(SMSResultes.ExternalMessageID)
                    Else
                        sUpdate = sUpdate & clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 5)
                        sUpdate = sUpdate & ", ErrorMessage = " & typConnection.dbcConnector.Str2SQL(sErrMsg)
                    End If
                    sUpdate = sUpdate & " WHERE ID = " & SMSResultes.ID & vbNewLine
                Next
                ' A failed update is reported but does not stop the remaining logs from being
                ' processed.
                If Not typConnection.dbcConnector.ExecSQL(sUpdate) Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                ' The table still holds this log's rows, so a failure notification lists exactly
                ' the recipients of this message.
                PostProcess(ReturnVal, SMSLog.ID, dtMessageRows.Tables(0), sErrMsg, typConnection)
            Next

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Hashes the ASCII bytes of the text and returns the 16-byte MD5 as 32 upper-case hex
    ''' characters. If an exception is reported, the function returns Nothing.
    ''' </summary>
    Private Function GetMd5HashFor(ByVal sText As String, ByVal typConnection As clsConnectionVars) As String
        Try
            Dim md5 As System.Security.Cryptography.MD5
            md5 = md5.Create()

            Dim [sByte]() As Byte = System.Text.Encoding.ASCII.GetBytes(sText)
            Dim hash() As Byte = md5.ComputeHash([sByte])

            'Convert to hex string.
            Dim sb As StringBuilder = New StringBuilder()
            Dim count As Integer
            For count = 0 To hash.Length - 1
                ' "X2" pads each byte to two digits, so 10 becomes "0A" and the result length
                ' stays fixed.
                sb.Append(hash(count).ToString("X2"))
            Next

            Return sb.ToString()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an HTML table with one outer row per data row; each holds one inner row per column,
    ''' pairing a header cell with the value. A row with three columns therefore gives three inner
    ''' rows. Embedded values are inserted as XML text, so markup characters in them are escaped.
    ''' </summary>
    Private Function ConvertDataTableToHTML(ByVal dt As DataTable) As String

        Return _
            <table border="1px solid #dddddd" padding="8px">
                    <tbody>
                        <%= From row As DataRow In dt.Rows
                            Select <tr><%=
                                   From col As DataColumn In dt.Columns
                                   Select <tr>
                                              <th align="left"><%= col.ColumnName.Replace("_", " ") %></th>
                                              <td align="left"><%= row.Item(col) %></td>
                                          </tr>
                                   %>
                             </tr>%>
                    </tbody>
                </table>.ToString

    End Function

    ''' <summary>
    ''' First sends a failure email when nothing was sent, then looks up the document the SMS log
    ''' belongs to and records the SMS outcome on that manifest line.
    ''' </summary>
    Public Sub PostProcess(ByVal bSent As Boolean, ByVal SMSLogID As Long, ByVal dtMessages As DataTable, ByVal sErrMsg As String, ByVal typConnection As clsConnectionVars)
        If bSent = False Then

            Dim content As Object = ConvertDataTableToHTML(dtMessages)

            SendSMSFailedNotificationEmail(typConnection, content, sErrMsg)

        End If

        'Used to update LAsts messages Sent on the manifest
        Dim lngTypeID As Long = 0
        Dim lngManifestID As Long = 0
        Dim lngManifestLineID As Long = 0

        Try
            ' The document type and the two document IDs on the log row identify which manifest
            ' line to update.
            Dim dtProcessSMSLog As DataTable = typConnection.dbcConnector.GetDataTable("SELECT ID, DocumentTypeID, DocumentID, DocumentID_2 FROM SMSLog WHERE ID = " & SMSLogID.ToString)
            If dtProcessSMSLog.Rows.Count > 0 Then
                Dim SMSLogRow As DataRow = dtProcessSMSLog.Rows(0)
                lngTypeID = SMSLogRow("DocumentTypeID")
                lngManifestID = SMSLogRow("DocumentID")
                lngManifestLineID = SMSLogRow("DocumentID_2")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' If any of the three values is zero, no manifest update happens. That includes a missing
        ' log row or a failed read, since the values then stay at zero.
        If Not (lngTypeID = 0 Or lngManifestID = 0 Or lngManifestLineID = 0) Then

            ' The document type is mapped through the parameter's NumField1 to an export type;
            ' only the two alert types below update a manifest.
            Dim ExpType As EnumEmailAndExportType = clsParamVar.GetEnum(typConnection, "EXPORT_MAILING_TYPE", lngTypeID, ManageParameters.ReturnTypes.NumField1)
            Select Case ExpType

                ' For this alert type, MANIFEST_SMS_STATUS code 1 marks the line as sent and code
                ' 0 as failed.
                Case EnumEmailAndExportType.Consignment_PickupsDeliveriesStarted_Alert
                    Dim lngStatusID As Long

                    If bSent Then
                        lngStatusID = clsParamVar.GetID(typConnection, "MANIFEST_SMS_STATUS", 1)
                    Else
                        lngStatusID = clsParamVar.GetID(typConnection, "MANIFEST_SMS_STATUS", 0)
                    End If

                    Try
                        Dim strSQL As String = ""
                        strSQL = "EXEC dbo.UpdateManifestLineSMSStatus " & lngManifestID & ", " & lngManifestLineID & ", " & lngStatusID
                        If Not clsCommonFunctions.CompleteTransaction(typConnection, strSQL) Then
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        End If
                    Catch ex As Exception
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                    End Try

                ' For the next-job alert, codes 2 (sent) and 3 (failed) are used, so the two alert
                ' types keep separate statuses on the same line.
                Case EnumEmailAndExportType.Consignment_NextJob_Alert
                    Dim lngStatusID As Long

                    If bSent Then
                        lngStatusID = clsParamVar.GetID(typConnection, "MANIFEST_SMS_STATUS", 2)
                    Else
                        lngStatusID = clsParamVar.GetID(typConnection, "MANIFEST_SMS_STATUS", 3)
                    End If

                    Try
                        Dim strSQL As String = ""
                        strSQL = "EXEC dbo.UpdateManifestLineSMSStatus " & lngManifestID & ", " & lngManifestLineID & ", " & lngStatusID
                        If Not clsCommonFunctions.CompleteTransaction(typConnection, strSQL) Then
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        End If
                    Catch ex As Exception
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                    End Try

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Shared so it can be called without an instance. It exits without sending when no error
    ''' address is configured, and it reports its own exceptions rather than throwing them.
    ''' </summary>
    Public Shared Sub SendSMSFailedNotificationEmail(ByVal typConnection As clsConnectionVars, ByVal sContent As String, Optional ByVal sFailureReason As String = "")

        Try
            'Sends an email to intereste party if an error occurs
            Dim sUserEmailAddress As String = typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", SearchParam_SortByTypes.Code, "SMS_ERROR_EMAIL").TextField1
            Dim sProfileName As String = ""
            Dim sRecipients As String = sUserEmailAddress
            Dim sCCRecipients As String = ""
            Dim sSubject As String = ""
            Dim sBody As String = ""
            Dim sSMTP_Server As String = ""
            Dim sFrom As String = ""
            Dim lngEmailSetup As Long

            If String.IsNullOrEmpty(sUserEmailAddress) Then
                Exit Sub
            End If

            'do sendmail without attachement
            lngEmailSetup = Val(typConnection.prmParameters.GetParamID("EMAILING_TYPE", SearchParam_Types.NumField1, eEmailingType.SMSFailureEmail, SearchParam_SortByTypes.ID))
            With typConnection.prmParameters.GetParamClass("EMAIL_SETUP", SearchParam_SortByTypes.Code, lngEmailSetup)
                sProfileName = .Description
                sSMTP_Server = .TextField1
            End With

            Dim clsMail As New clsMail(sSMTP_Server, typConnection)

            sSMTP_Server = clsMail.SMTPServer
            sSubject = "SMS Delivery Failure"
            ' The body is HTML: the table from ConvertDataTableToHTML, then the failure reason if
            ' one was given.
            sBody = "SMS delivery failure to the following recipients: <br><br>" & sContent

            If Not String.IsNullOrEmpty(sFailureReason) Then
                sBody = sBody & "<br> Failure Reason: " & sFailureReason
            End If

            clsMail.SendMail(sSubject, sBody, sProfileName, sRecipients, sCCRecipients, "", True, Nothing)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    'Initialsie dataset and return tables namely Messages and columns  - content, format, destination_number
    Private Function InitialiseDataTable(ByVal typConnection As clsConnectionVars) As DataSet

        Dim dtMessages As DataTable

        dtMessages = New DataTable("messages")
        With dtMessages.Columns
            .Add("content", GetType(String))
            .Add("destination_number", GetType(String))
            .Add("format", GetType(String))
        End With

        Dim dstMessages As New DataSet("messages")
        dstMessages.Tables.Add(dtMessages)
        Return dstMessages

    End Function
End Class
