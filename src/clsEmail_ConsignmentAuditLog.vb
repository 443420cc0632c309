' Queues the consignment audit-log e-mail for a manifest queue entry and builds its attachment on
' demand. CreateEmail treats the log line's RefID as a ManifestQueueID. It validates the audit-log
' template, reads one barcode scan log row for that entry to find its depot, and loads the depot's
' addresses of the template's receiver type. These go to GetEmailLogLines, which fills the
' incoming line and attaches the addresses before it is saved. GetMailAttachment later renders the
' document for the same RefID, either as a CSV export through a DWZ form or as a printed PDF, as
' chosen by a parameter flag.
Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' CreateEmail, GetEmailLogLines and Get_Depot_Email are Shared; an instance is needed only for
''' GetMailAttachment.
''' </summary>
Public Class clsEmail_ConsignmentAuditLog
    Implements IDisposable

    Private disposedValue As Boolean = False


    ''' <summary>
    ''' Returns the save result; every early exit before the save, and any caught exception, returns
    ''' False.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typEmailReceivers As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim lDepotID As Long = 0
            Dim sSQL As String = ""
            Dim ds As DataSet
            Dim lScanLogID As Long
            Dim typBarcodeScanLog As cls_BarcodeScanLog
            Dim sRefNo As String = ""

            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Consignment_AuditLog, typEmailLogLine.RefID, typConnection)
            If (clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False) Then Exit Try

            sRefNo = typEmailLogLine.RefNo
            ' Only one row is read because only its DepotID is used later.
            sSQL = "SELECT TOP 1 ID FROM BarcodeScanLog  WHERE ManifestQueueID = " & typEmailLogLine.RefID
            ds = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Found rows set lScanLogID. On an empty result or a query error it keeps its default
            ' 0 and is still passed to GetBarcodeScanLog; the ID check after that lookup decides
            ' whether to continue.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.False
                    lScanLogID = CLng(ds.Tables(0).Rows(0).Item("ID"))
                Case TrueFalseErrorType.True
                    'ok nothing to do
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select

            typBarcodeScanLog = clsBarcodeScanLog.GetBarcodeScanLog(lScanLogID, typConnection)
            ' A scan log ID below 1 stops the flow with message EmailTemplate_48, naming the
            ' template and the line's RefNo; nothing is saved.
            If typBarcodeScanLog.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(
                    typConnection.chlHandler.GetMLMessage("EmailTemplate_48", typEmailTemplate.TemplateName, sRefNo)), vbCritical)
                Exit Try
            End If
            lDepotID = typBarcodeScanLog.DepotID

            'Get the email address of the depot  validationperson on ManifestQueue
            typEmailReceivers = Get_Depot_Email(lDepotID, typConnection, typEmailTemplate.ReceiverEmailTypeID)
            If typEmailReceivers.Count < 1 Then
                'message "Template TypDocumentTemplate.TemplateName not connected to an email, validateperson with ManifestID sRefno seems to have on email account in it's own profile"
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(
                    typConnection.chlHandler.GetMLMessage("EmailTemplate_49", typEmailTemplate.TemplateName, sRefNo)), vbCritical)
                Exit Try
            End If

            'build emaillog
            typEmailLogLines = GetEmailLogLines(sRefNo, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection, lDepotID)


            bReturn = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns zero or one attachment; an empty list when rendering fails or an exception occurs.
    ''' </summary>
    Public Function GetMailAttachment(ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)

        Dim typAttachments As New List(Of System.Net.Mail.Attachment)
        Try
            Dim bReturn As Boolean = False
            Dim memoryStream As New System.IO.MemoryStream   ' needs to be disposed

            Dim sMimeType As String = "application/pdf"
            Dim sAttachmentName As String = "ConsignmentAuditLog.pdf"


            Dim typFormsReportFormat As cls_FormsReportFormat
            Dim lReportitemID As Long
            Dim sFormsReportformatFilterString As String
            Dim oDWZForm As cls_DWZ_Form = New cls_DWZ_Form
            Dim oDWZReport As cls_DWZ_Report
            Dim sWhere As String = ""
            ' This one flag switches the whole method between CSV export and PDF printing; the
            ' MIME type, default name and rendering path all follow it.
            Dim bIsCSVExport As Boolean = clsParamVar.GetFlag(typConnection, "EXPORT_MAILING_TYPE", ManageParameters.ReturnTypes.NumField1, EnumEmailAndExportType.Consignment_AuditLog, ManageParameters.ReturnTypes.FlagField1)
            Dim sExportMailingSubType As String = ""
            If bIsCSVExport Then
                sMimeType = "text/csv"
                sAttachmentName = "ConsignmentAuditLog.csv"
            End If
            ' TextField3 holds the filename that GetEmailLogLines stored. With binary comparison,
            ' any name sorting after a single space, such as "Audit 12.pdf", replaces the default;
            ' an empty string or a lone space keeps it.
            If typEmailLogLines.TextField3 > " " Then
                sAttachmentName = typEmailLogLines.TextField3
            End If
            If bIsCSVExport Then
                sExportMailingSubType = clsParamVar.GetValue(typConnection, "EXPORT_MAILING_TYPE", ManageParameters.ReturnTypes.NumField1, EnumEmailAndExportType.Consignment_AuditLog, ManageParameters.ReturnTypes.TextField1)
                ' In CSV mode every ".pdf" in the name is replaced case-insensitively, e.g.
                ' "Audit.PDF" becomes "Audit.csv".
                sAttachmentName = Replace(sAttachmentName, ".pdf", ".csv", 1, -1, vbTextCompare)
                Dim clsFormsReportFormat As New clsFormsReportFormat(typConnection)
                Dim clsDWZForm As New clsDWZ_Form(typConnection)
                lReportitemID = clsParamVar.GetID(typConnection, "ICS_FORMS_REPORT_ITEM", CInt(enumICSFormsReportItem.Consignment_AuditLog))
                sFormsReportformatFilterString = " WHERE [ReportItemID] = " & lReportitemID
                typFormsReportFormat = clsFormsReportFormat.GetFormsReportFormat(sFormsReportformatFilterString)
                ' Form choice: first the DWZ form linked from this report item's format when its
                ' ID is above 0. Otherwise, if the report item's flag is set, the active
                ' export-type form for the item. Failing both, the empty object created at
                ' declaration remains and its DWZReportID is used as is.
                If typFormsReportFormat.DWZFormID > 0 Then
                    oDWZForm = clsDWZForm.GetDWZ_Form(typFormsReportFormat.DWZFormID)
                ElseIf clsParamVar.GetFlag(typConnection, "ICS_FORMS_REPORT_ITEM", ManageParameters.ReturnTypes.NumField1, enumICSFormsReportItem.Consignment_AuditLog, ManageParameters.ReturnTypes.FlagField1) Then
                    sWhere = "WHERE Active=1 AND ReportItemID = " & lReportitemID & " AND TypeID = " & clsParamVar.GetID(typConnection, "ICS_FORMS_TYPE", CInt(enumICSFormsType.Export))
                    oDWZForm = clsDWZForm.GetDWZ_Form(sWhere)
                End If

                oDWZReport = clsDWZ_Report.GetDWZReport(oDWZForm.DWZReportID, typConnection)
                Using clsDWZ As New clsDWZ_Common(typConnection)
                    ' The export is filtered to the record whose ID equals RefID and written into
                    ' memoryStream; only a True result lets the attachment be created below.
                    bReturn = clsDWZ.BuildExportDocument(oDWZReport, eEmailAttachFileType.CSV, memoryStream, sAttachmentName, sMimeType, "Where ID = " & CStr(typEmailLogLines.RefID), sExportMailingSubType)

                End Using
            Else
                Dim ifrm As New clsICSForms(typConnection, enumICSFormsReportItem.Consignment_AuditLog)
                ifrm.Criteria("ID") = typEmailLogLines.RefID
                ifrm.ReportDestination = enumICSFormsOutputDestination.SaveToPDF
                ifrm.ReportStream = memoryStream
                bReturn = ifrm.Print
            End If

            ' The attachment carries the MIME type and name of whichever branch ran; the stream
            ' stays open for it and is released when the attachment is disposed.
            If bReturn Then
                Dim [ctype] As New System.Net.Mime.ContentType(sMimeType)
                [ctype].Name = sAttachmentName
                ' Reset to position 0 in the memory stream before attaching
                memoryStream.Position = 0

                Dim attachment As New System.Net.Mail.Attachment(memoryStream, [ctype])
                typAttachments.Add(attachment)
            End If

            System.GC.Collect()
            System.GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typAttachments

    End Function


    ''' <summary>
    ''' Sender is the depot's address of the template sender type when one exists, otherwise the
    ''' template sender. CC, BCC and ReplyTo come from the template.
    ''' </summary>
    Public Shared Function GetEmailLogLines(ByVal sRefNo As String, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars, ByVal lDepotID As Long) As List(Of cls_EmailLogLines)

        Dim typEmailLogLines As New List(Of cls_EmailLogLines)

        Try
            ' With no receivers the incoming line is left unchanged and an empty list is returned.
            If typEmailReceivers.Count < 1 Then Exit Try

            Dim oHashTable As New Hashtable
            Dim sSender As String = ""
            oHashTable.Clear()

            Dim typDepot As cls_TMS_Depot

            typDepot = clsTMS_Depot.GetTMS_Depot(lDepotID, typConnection)

            ' Looks up one depot address of the template's sender type; its EmailAddress decides
            ' the sender branch below.
            sSender = clsEmail.GetEmail(ReferenceType.DEPOT, lDepotID, typEmailTemplate.SenderEmailTypeID, typConnection).EmailAddress
            With typEmailLogLine
                If sSender <> "" Then
                    'email address of the depot
                    .Sender = sSender
                Else
                    .Sender = typEmailTemplate.Sender
                End If
                .CC = typEmailTemplate.CCEmail
                .BCC = typEmailTemplate.BCCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .RefNo = sRefNo

                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection)

                .Subject = typEmailTemplate.Subject
                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, oHashTable, typConnection)
                ' Depot placeholders are replaced after ReplaceHashValues and only in the subject.
                ' Replace matches case-sensitively by default, hence the separate upper-case and
                ' mixed-case description tokens. For example, "Audit <<DEPOTCODE>>" with depot
                ' code "RTM" becomes "Audit RTM".
                .Subject = Replace(.Subject, "<<DEPOTCODE>>", typDepot.Code)
                .Subject = Replace(.Subject, "<<DEPOTDESCRIPTION>>", typDepot.Name)
                .Subject = Replace(.Subject, "<<DepotDescription>>", typDepot.Name)
                .Subject = Replace(.Subject, "<<DEPOTNAME>>", typDepot.Name)

                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, oHashTable, True, typConnection)
                .TextField3 = typEmailTemplate.Filename
                ' This second assignment decides TextField3, which GetMailAttachment in this class
                ' later reads as the attachment name.
                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, oHashTable, typConnection)

                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With
            typEmailLogLines.Add(typEmailLogLine)

            For Each typEmail As cls_Email In typEmailReceivers

                ' A blank address is reported as a critical error with EmailTemplate_50 but does
                ' not stop the loop; the remaining addresses are still attached.
                If typEmail.EmailAddress.Trim = "" Then
                    'Geen email account gevonden in het profiel van de validatiegebruiker: Consignmentauditlog bestand wordt niet gemaild.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_50", typEmailTemplate.TemplateName, typEmailLogLine.RefNo)),
                                                         vbCritical)
                Else
                    typEmailLogLine.AddNewAddress(typEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending))
                End If
            Next
        Catch ex As Exception
            ' An exception returns whatever was built so far, possibly the line with only some
            ' addresses attached.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

        End Try
        Return typEmailLogLines
    End Function

    Public Shared Function Get_Depot_Email(ByVal lDepotID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lEmailTypeID As Long = 0) As List(Of cls_Email)
        ' Initialised first so an exception in the lookup still returns an empty list rather than
        ' Nothing.
        Get_Depot_Email = New List(Of cls_Email)
        Try
            Get_Depot_Email = clsEmail.GetEmails(ReferenceType.DEPOT, lDepotID, typConnection, lEmailTypeID)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function


#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
