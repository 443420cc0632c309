' Turns a scheduled DataWizard report or form into pending email log lines, and later rebuilds the
' exported document as a mail attachment. CreateEmail reads the run type from the incoming log
' line and loads the report or form named by its RefID. It then fetches the email template and
' reads recipients from the task schedule configuration. The matching GetEmailLogLines overload
' fills the log line, and CreateEmail saves it. The file name stored in TextField3 and the file
' type in NumField1 are read back by GetMailAttachment to rebuild the export. Each method catches
' its own exceptions, reports them through the connection's handler and returns the default it set
' first.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports ICSClientAttachment
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.IO
Imports MultilingualResources
Imports ManageParameters.clsManageParameters

Public Class clsEmail_DataWizard
    Implements IDisposable
    ''' <summary>
    ''' Marks the instance as disposed. The class holds no resources, so disposal only flips this
    ''' flag.
    ''' </summary>
    Private disposedValue As Boolean

    Public Sub New()

    End Sub

#Region "DataWizard Report"
    ''' <summary>
    ''' Returns True only when saving the built log lines reports success. Any early exit or
    ''' exception leaves the default False. The log line's RefID is the report or form ID, and its
    ''' TypeID picks the branch.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean
        CreateEmail = False
        Try
            Dim lDWZReportID As Long = 0
            Dim eEmailLogDetailRunType As EnumEmailLogDetailRunType
            Dim lstEmailAddress As New List(Of cls_Email)
            Dim typEmailDocumentTemplate As cls_EmailDocumentTemplate
            Dim lEmailLogLines As New List(Of cls_EmailLogLines)

            lDWZReportID = typEmailLogLine.RefID
            eEmailLogDetailRunType = clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLine.TypeID, typConnection)
            Select Case eEmailLogDetailRunType
                Case EnumEmailLogDetailRunType.DataWizardReport
                    Dim typDWZReport As cls_DWZ_Report = clsDWZ_Report.GetDWZReport(lDWZReportID, typConnection)
                    ' A report with ID 0, or with no task schedule or a schedule with ID 0, is
                    ' treated as not found and the function exits with False. Recipients, the
                    ' send-as-one flag and the schedule description all come from that schedule.
                    If typDWZReport.ID = 0 OrElse typDWZReport._TaskSchedule Is Nothing OrElse typDWZReport._TaskSchedule.ID = 0 Then Exit Function
                    typEmailDocumentTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.DataWizardReport, typDWZReport.ID, typConnection, False, 0)
                    clsEmailTemplate.ValidateEmailTemplate(typEmailDocumentTemplate, typConnection)
                    lstEmailAddress = GetDWZReport_ReceiverEmail(typDWZReport, typConnection)
                    ' The list holds at most the one incoming log line, with its recipients
                    ' attached. It is empty when no recipients were found.
                    lEmailLogLines = GetEmailLogLines(typDWZReport, lstEmailAddress, typEmailDocumentTemplate, typEmailLogLine, typConnection)
                Case EnumEmailLogDetailRunType.DataWizardForm
                    Dim typDWZForm As New clsDWZ_Form(typConnection)
                    Dim typDataWizardForm As cls_DWZ_Form = typDWZForm.GetDWZ_Form(lDWZReportID)
                    If typDataWizardForm.ID = 0 OrElse typDataWizardForm._TaskSchedule Is Nothing OrElse typDataWizardForm._TaskSchedule.ID = 0 Then Exit Function
                    typEmailDocumentTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.DataWizardForm, typDataWizardForm.ID, typConnection, False, 0)
                    clsEmailTemplate.ValidateEmailTemplate(typEmailDocumentTemplate, typConnection)
                    lstEmailAddress = GetDWZForm_ReceiverEmail(typDataWizardForm, typConnection)
                    lEmailLogLines = GetEmailLogLines(typDataWizardForm, lstEmailAddress, typEmailDocumentTemplate, typEmailLogLine, typConnection)
            End Select

            ' When the run type matches neither case, or no recipients were found, an empty list
            ' reaches SaveOrUpdateEmailLogLines and its result becomes the return value.
            CreateEmail = clsEmailLogLines.SaveOrUpdateEmailLogLines(lEmailLogLines, typConnection)
            lstEmailAddress.Clear()
            lEmailLogLines.Clear()
            System.GC.Collect()
            GC.Collect()

            Return CreateEmail
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Shared Function GetDWZReport_ReceiverEmail(ByVal typReport As cls_DWZ_Report, ByVal typConnection As clsConnectionVars) As List(Of cls_Email)
        GetDWZReport_ReceiverEmail = New List(Of cls_Email)
        Try
            Dim typEmail As cls_Email
            Dim sEmails As String

            sEmails = typReport._TaskSchedule.GetConfigValue("DATAWIZARDREPORT_EMAIL_RECIPIENTS")
            For Each sEmail In sEmails.Split(","c).ToList.Where(Function(x) x.Length > 0).ToList
                typEmail = New cls_Email
                typEmail.EmailAddress = sEmail
                typEmail.ReferenceType = ReferenceType.USER
                typEmail.ReferenceID = 0
                GetDWZReport_ReceiverEmail.Add(typEmail)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same parsing as the report version but reads DATAWIZARDFORM_EMAIL_RECIPIENTS from
    ''' the form's schedule.
    ''' </summary>
    Public Shared Function GetDWZForm_ReceiverEmail(ByVal typForm As cls_DWZ_Form, ByVal typConnection As clsConnectionVars) As List(Of cls_Email)
        GetDWZForm_ReceiverEmail = New List(Of cls_Email)
        Try
            Dim typEmail As cls_Email
            Dim sEmails As String

            sEmails = typForm._TaskSchedule.GetConfigValue("DATAWIZARDFORM_EMAIL_RECIPIENTS")
            For Each sEmail In sEmails.Split(","c).ToList.Where(Function(x) x.Length > 0).ToList
                typEmail = New cls_Email
                typEmail.EmailAddress = sEmail
                typEmail.ReferenceType = ReferenceType.USER
                typEmail.ReferenceID = 0
                GetDWZForm_ReceiverEmail.Add(typEmail)
                If clsTestingMode.TestingMode = True Then Exit For
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fills the incoming log line from the template and the report, attaches each recipient to it,
    ''' and returns it as the only entry of the list. An empty receiver list returns an empty list
    ''' and leaves the log line untouched.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typReport As cls_DWZ_Report, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                             ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        GetEmailLogLines = New List(Of cls_EmailLogLines)
        Try
            If typEmailReceivers.Count < 1 Then Exit Function

            ' These three placeholder tokens are passed to ReplaceHashValues for the subject, the
            ' body and the attachment file name. The schedule text comes from DescribePrecis.
            Dim htVariables As New Hashtable
            ' Only a config value equal to "YES" makes this True. An empty value or any other text
            ' gives False.
            Dim bSendAsOneEmail As Boolean = (typReport._TaskSchedule.GetConfigValue("SEND_AS_ONE_EMAIL") = "YES")

            htVariables.Clear()
            htVariables.Add("<<DWZ_NAME>>", typReport.Name)
            htVariables.Add("<<DWZ_DESC>>", typReport.Description)
            htVariables.Add("<<SCHEDULE_FREQ_DESC>>", typReport._TaskSchedule.DescribePrecis())

            ' A missing template falls back to an empty one, so the property reads below work on
            ' an object rather than on Nothing.
            If typEmailTemplate Is Nothing Then
                typEmailTemplate = New cls_EmailDocumentTemplate
            End If

            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .CC = typEmailTemplate.CCEmail
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = typReport.Name
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject
                'Perform replacement for Template and Filename.
                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, htVariables, typConnection)
                ' The extra True argument is passed only for the body. The subject and the file
                ' name use the call without it.
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, htVariables, True, typConnection)
                ' The line status and the group status both start as the ID of the Pending status
                ' parameter.
                .StatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
                .GroupStatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
                ' TextField3 stores the resolved attachment file name, and GetMailAttachment
                ' passes it back to the export build.
                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, htVariables, typConnection)
                .SendAsOneEmail = clsCommonFunctions.BooleanToYesNo(bSendAsOneEmail, typConnection)
                GetEmailLogLines.Add(typEmailLogLine)

                For Each typEmailAddress In typEmailReceivers
                    ' Entries made only of spaces survive the zero-length filter in the recipient
                    ' parsing. Here " " trims to empty, is reported with message EmailTemplate_39
                    ' and the report ID, and is not added. Other entries are added as they are,
                    ' untrimmed.
                    If typEmailAddress.EmailAddress.Trim = "" Then
                        typConnection.chlHandler.MLMsg_Handler("EmailTemplate_39", typReport.ID, {typEmailAddress.EmailAddress})
                    Else
                        .AddNewAddress(typEmailAddress.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, ManageParameters.ReturnTypes.NumField1, False))
                    End If
                Next
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Works like the report overload, except that SendAsOneEmail is not set here, so the incoming
    ''' log line keeps its own value. RefNo and the placeholder values come from the form.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typForm As cls_DWZ_Form, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                             ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        GetEmailLogLines = New List(Of cls_EmailLogLines)
        Try
            If typEmailReceivers.Count < 1 Then Exit Function

            Dim htVariables As New Hashtable

            htVariables.Clear()
            htVariables.Add("<<DWZ_NAME>>", typForm.Name)
            htVariables.Add("<<DWZ_DESC>>", typForm.Description)
            htVariables.Add("<<SCHEDULE_FREQ_DESC>>", typForm._TaskSchedule.DescribePrecis())

            If typEmailTemplate Is Nothing Then
                typEmailTemplate = New cls_EmailDocumentTemplate
            End If

            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .CC = typEmailTemplate.CCEmail
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = typForm.Name
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject
                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, htVariables, typConnection)
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, htVariables, True, typConnection)
                .StatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
                .GroupStatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, htVariables, typConnection)
                GetEmailLogLines.Add(typEmailLogLine)

                For Each typEmailAddress In typEmailReceivers
                    If typEmailAddress.EmailAddress.Trim = "" Then
                        typConnection.chlHandler.MLMsg_Handler("EmailTemplate_39", typForm.ID, {typEmailAddress.EmailAddress})
                    Else
                        .AddNewAddress(typEmailAddress.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, ManageParameters.ReturnTypes.NumField1, False))
                    End If
                Next
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds the export for a queued log line and wraps it as one in-memory attachment. RefID
    ''' selects the report or form, NumField1 holds the file type and TextField3 the file name
    ''' stored when the line was created. An unknown run type, a record with ID 0 or a failed build
    ''' returns an empty list.
    ''' </summary>
    Public Function GetMailAttachment(ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)
        GetMailAttachment = New List(Of System.Net.Mail.Attachment)
        Try
            Dim lDWZReportID As Long = 0
            Dim bIsReportFound As Boolean = True
            ' The export is written into this memory stream. It is not disposed here, because the
            ' returned Attachment reads from it and disposing that attachment closes the stream.
            Dim FileStream As New System.IO.MemoryStream()
            Dim sFilename As String = ""
            Dim sContentType As String = ""
            Dim eEmailLogDetailRunType As EnumEmailLogDetailRunType

            lDWZReportID = typEmailLogLines.RefID
            eEmailLogDetailRunType = clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLines.TypeID, typConnection)
            Select Case eEmailLogDetailRunType
                Case EnumEmailLogDetailRunType.DataWizardReport
                    Dim typDWZReport As cls_DWZ_Report = clsDWZ_Report.GetDWZReport(lDWZReportID, typConnection)

                    If typDWZReport.ID = 0 Then Exit Function

                    Dim eEmailAttachFileType As eEmailAttachFileType = CType(typEmailLogLines.NumField1, eEmailAttachFileType)
                    sFilename = typEmailLogLines.TextField3
                    Using clsDWZ_DocCommonVar As New clsDWZ_Common(typConnection)
                        If clsDWZ_DocCommonVar.BuildExportDocument(typDWZReport, eEmailAttachFileType, FileStream, sFilename, sContentType, "", "") = False Then Exit Function
                    End Using
                Case EnumEmailLogDetailRunType.DataWizardForm
                    Dim typDWZForm As New clsDWZ_Form(typConnection)
                    Dim typDataWizardForm As cls_DWZ_Form = typDWZForm.GetDWZ_Form(lDWZReportID)

                    If typDataWizardForm.ID = 0 Then Exit Function

                    Dim eEmailAttachFileType As eEmailAttachFileType = CType(typEmailLogLines.NumField1, eEmailAttachFileType)
                    sFilename = typEmailLogLines.TextField3
                    Using clsDWZ_DocCommonVar As New clsDWZ_Common(typConnection)
                        If clsDWZ_DocCommonVar.BuildExportDocument(typDataWizardForm, eEmailAttachFileType, FileStream, sFilename, sContentType) = False Then Exit Function
                    End Using
                Case Else
                    bIsReportFound = False
            End Select

            If bIsReportFound = True Then
                ' The content type and attachment name are whatever sContentType and sFilename
                ' hold after BuildExportDocument returns.
                Dim contentType As New ContentType(sContentType)
                contentType.Name = sFilename
                ' Rewinds the stream so the attachment reads the document from its first byte,
                ' rather than from wherever writing left the position.
                FileStream.Position = 0
                Dim pdfAttachment As New Attachment(FileStream, contentType)
                GetMailAttachment.Add(pdfAttachment)
            End If

            System.GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Nothing is released. Each call only records that disposal happened, and repeated calls do
    ''' the same.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
