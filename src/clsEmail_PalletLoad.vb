' Queues a pallet load document for email and later supplies it as a PDF attachment. CreateEmail
' loads the pallet load named by the log line's RefID, then gets and validates its template. It
' reads recipients from the PALLET_LOAD_EMAIL parameter group and lets GetEmailLogLines fill the
' log line before saving it. The PDF file name built by GetFilename is stored in TextField3.
' GetMailAttachment reads that name back, prints the load into an output folder and attaches the
' file from there.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports ICSClientAttachment
Imports System.Net.Mail
Imports MultilingualResources
Imports ManageParameters.clsManageParameters

Public Class clsEmail_PalletLoad
    Implements IDisposable
    Private disposedValue As Boolean = False ' To detect redundant calls

    ''' <summary>
    ''' Fills the incoming log line from the template and returns it as the only list entry. An
    ''' empty receiver list returns an empty list. Only the subject has &lt;&lt;LOADNO&gt;&gt;
    ''' replaced; the body is copied from the template unchanged. SendAsOneEmail comes from the
    ''' template, not from a schedule setting.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typPalletLoad As cls_WMS_PalletLoad, ByVal lstEmailReceivers As List(Of String), ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                             ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        GetEmailLogLines = New List(Of cls_EmailLogLines)
        Try
            If lstEmailReceivers.Count < 1 Then Exit Function

            Dim sFilename As String = ""

            sFilename = GetFilename(typPalletLoad, typEmailTemplate, typConnection)

            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = typPalletLoad.LoadNo
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject
                'Perform replacement for Template and Filename.
                .Subject = Replace(.Subject, "<<LOADNO>>", typPalletLoad.LoadNo)
                .StatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
                .GroupStatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
                .TextField3 = sFilename
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
                GetEmailLogLines.Add(typEmailLogLine)

                For Each sEmail In lstEmailReceivers
                    ' A blank or space-only address is reported through the error handler with
                    ' message EmailTemplate_31, the load ID and the address, and is then skipped.
                    ' The loop carries on with the remaining addresses.
                    If sEmail.Trim = "" Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_31", {CStr(typPalletLoad.ID), sEmail})), MsgBoxStyle.Critical)
                    Else
                        .AddNewAddress(sEmail, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, ManageParameters.ReturnTypes.NumField1, False))
                    End If
                Next
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Returns True only when the save succeeds. It returns False without saving when the template
    ''' fails validation or when no recipient is configured. The no-recipient case is logged with
    ''' message EmailTemplate_32 rather than raised.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean
        CreateEmail = False
        Try
            Dim lEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typPalletLoad As cls_WMS_PalletLoad
            Dim lstEmailReceivers As List(Of String)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate

            typPalletLoad = clsPalletLoad.GetWMS_PalletLoad(typEmailLogLine.RefID, typConnection)
            System.GC.Collect()
            GC.Collect()

            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.PalletLoad, typPalletLoad.ID, typConnection, False, 0)
            System.GC.Collect()
            GC.Collect()
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Exit Function

            lstEmailReceivers = GetPalletLoadEmails(typConnection)
            If lstEmailReceivers.Count < 1 Then
                typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.chlHandler.GetMLMessage("EmailTemplate_32"))
                Exit Function
            End If

            lEmailLogLines = GetEmailLogLines(typPalletLoad, lstEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)

            CreateEmail = clsEmailLogLines.SaveOrUpdateEmailLogLines(lEmailLogLines, typConnection)
            typPalletLoad = Nothing
            lstEmailReceivers.Clear()
            lstEmailReceivers = Nothing
            typEmailTemplate = Nothing
            lEmailLogLines.Clear()
            System.GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Each row of the PALLET_LOAD_EMAIL parameter group supplies one address from its Description
    ''' column. An empty dataset gives an empty list, and values are taken untrimmed.
    ''' </summary>
    Private Shared Function GetPalletLoadEmails(ByVal typConnection As clsConnectionVars) As List(Of String)
        GetPalletLoadEmails = New List(Of String)
        Try
            Dim dsParam As DataSet

            dsParam = typConnection.prmParameters.GetParamDataset("PALLET_LOAD_EMAIL", True, False)
            Dim eResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsParam)
            'Check ds is initialized.
            If eResult = TrueFalseErrorType.[False] Then     'False mean NOT EMPTY
                For i As Integer = 0 To dsParam.Tables(0).Rows.Count - 1
                    GetPalletLoadEmails.Add(dsParam.Tables(0).Rows(i).Item("Description").ToString)
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Replaces &lt;&lt;LOADNO&gt;&gt; in the template file name and appends ".pdf" whether or not
    ''' one is already there. A template name "Load_&lt;&lt;LOADNO&gt;&gt;" with load number "L123"
    ''' gives "Load_L123.pdf". On an exception the empty string is returned.
    ''' </summary>
    Public Shared Function GetFilename(ByVal typPalletLoad As cls_WMS_PalletLoad, ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typConnection As clsConnectionVars) As String
        GetFilename = ""
        Dim sPalletFilename As String
        Try
            sPalletFilename = Replace(typEmailTemplate.Filename, "<<LOADNO>>", typPalletLoad.LoadNo)
            sPalletFilename = sPalletFilename + ".pdf"
            Return sPalletFilename
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Prints the load to a PDF named by TextField3 inside sOutputFolder, then attaches that file
    ''' from disk. The path is plain string concatenation, so sOutputFolder must end with a
    ''' separator: "Out\" and "Load_L123.pdf" give "Out\Load_L123.pdf". When printing returns False,
    ''' the list stays empty.
    ''' </summary>
    Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines,
                                             ByVal typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)
        GetMailAttachment = New List(Of System.Net.Mail.Attachment)
        Try
            Dim lngPalletLoadID As Long
            Dim bIsPrintable As Boolean = False                 'Check pallet load is EXISTS or can be print
            Dim sPalletFilename As String = ""
            lngPalletLoadID = typEmailLogLines.RefID
            sPalletFilename = typEmailLogLines.TextField3

            'PDF
            Dim clsPalletLoadPrintVar As New clsPalletLoadPrint
            bIsPrintable = clsPalletLoadPrintVar.PrintPalletLoadToPDF(lngPalletLoadID, sOutputFolder, sPalletFilename, typConnection, Nothing)
            ' The print helper is disposed right after printing; the attachment only needs the
            ' file it wrote.
            clsPalletLoadPrintVar.Dispose()

            If bIsPrintable Then
                Dim palletAttachment As New System.Net.Mail.Attachment(sOutputFolder + sPalletFilename)
                GetMailAttachment.Add(palletAttachment)
                palletAttachment = Nothing
            End If
            System.GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' No resources are held. The call only sets the flag, and repeated calls do the same.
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
