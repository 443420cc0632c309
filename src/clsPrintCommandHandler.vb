' Handles DevExpress print-preview commands through ICommandHandler. CanHandleCommand claims two
' fixed groups of command values. For the second group, HandleCommand switches off export options
' and uses a save dialog, then leaves the command to the control. For the first group it sets the
' save mode from ShowSaveAsDialogBeforeMailing and clears the additional e-mail recipients. If the
' cloud e-mail default is Yes, it also exports the document to an in-memory PDF, opens the
' application's e-mail form with it attached, and marks the command handled. The constructor
' stores the connection, used for error reporting and the setting lookup, and the optional
' printing options passed to that form.
Imports DevExpress.XtraPrinting

Public Class clsPrintCommandHandler
    Implements ICommandHandler

#Region "Module Variables"
    ''' <summary>
    ''' Starts True and can be changed through the constructor and the property. Only the first
    ''' command group reads it.
    ''' </summary>
    Private _bShowSaveAsDialogBeforeMailing As Boolean = True
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Stays Nothing when the constructor omits it, and is handed to the e-mail form unchanged.
    ''' </summary>
    Private _typPrintingOptions As Print_Preview.PrintingOptions
    Private _lEmailAndExportTypeID As Long = 0
#End Region

    Public Sub New(ByVal bShowSaveAsDialogBeforeMailing As Boolean, ByVal typConnection As clsConnectionVars, Optional typPrintingOptions As Print_Preview.PrintingOptions = Nothing)
        Try
            _typConnection = typConnection
            _bShowSaveAsDialogBeforeMailing = bShowSaveAsDialogBeforeMailing
            _typPrintingOptions = typPrintingOptions
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Public Property ShowSaveAsDialogBeforeMailing As Boolean
        Get
            Return _bShowSaveAsDialogBeforeMailing
        End Get
        Set(value As Boolean)
            _bShowSaveAsDialogBeforeMailing = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True for command values 40–45 and 47, and for 27, 29–36, 38 and 39. Any other value,
    ''' such as 28, 37 or 46, is not claimed by this handler.
    ''' </summary>
    Public Function CanHandleCommand(command As PrintingSystemCommand, printControl As IPrintControl) As Boolean Implements ICommandHandler.CanHandleCommand
        Select Case command
            Case CType(40, PrintingSystemCommand), CType(41, PrintingSystemCommand), _
                 CType(42, PrintingSystemCommand), CType(43, PrintingSystemCommand), CType(44, PrintingSystemCommand), _
                 CType(45, PrintingSystemCommand), CType(47, PrintingSystemCommand)

                Return True
            Case CType(27, PrintingSystemCommand), CType(29, PrintingSystemCommand), CType(30, PrintingSystemCommand), CType(31, PrintingSystemCommand), _
                    CType(32, PrintingSystemCommand), CType(33, PrintingSystemCommand), CType(34, PrintingSystemCommand), CType(35, PrintingSystemCommand), _
                    CType(36, PrintingSystemCommand), CType(38, PrintingSystemCommand), CType(39, PrintingSystemCommand)
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Sub HandleCommand(command As PrintingSystemCommand, args() As Object, printControl As IPrintControl, ByRef handled As Boolean) Implements ICommandHandler.HandleCommand
        Try
            ' The cloud setting is read again on every command, before the Select, through
            ' Cloud_Email.
            Dim bCloudEmail As Boolean = Cloud_Email()

            Select Case command

                ' This list must match the second Case list in CanHandleCommand. Only export
                ' options are set and handled stays False, so the control still runs the command
                ' itself with these options.
                Case CType(27, PrintingSystemCommand), CType(29, PrintingSystemCommand), CType(30, PrintingSystemCommand), _
                     CType(31, PrintingSystemCommand), CType(32, PrintingSystemCommand), CType(33, PrintingSystemCommand), CType(34, PrintingSystemCommand), _
                     CType(35, PrintingSystemCommand), CType(36, PrintingSystemCommand), CType(38, PrintingSystemCommand), CType(39, PrintingSystemCommand)

                    With printControl.PrintingSystem.ExportOptions.PrintPreview
                        .ShowOptionsBeforeExport = False
                        .SaveMode = SaveMode.UsingSaveFileDialog
                    End With
                ' Only claimed commands reach HandleCommand, so this branch covers values 40–45
                ' and 47.
                Case Else
                    With printControl.PrintingSystem
                        With .ExportOptions.PrintPreview
                            ' True shows the export options and a save dialog. False exports
                            ' without options to the default path.
                            If _bShowSaveAsDialogBeforeMailing Then
                                .ShowOptionsBeforeExport = True
                                .SaveMode = SaveMode.UsingSaveFileDialog
                            Else
                                .ShowOptionsBeforeExport = False
                                .SaveMode = SaveMode.UsingDefaultPath
                            End If
                        End With
                        .ExportOptions.Email.AdditionalRecipients.Clear()
                        ' Without cloud e-mail, handled stays False and the control performs its
                        ' own command using the options set above.
                        If bCloudEmail Then
                            Dim contentType As System.Net.Mime.ContentType = New System.Net.Mime.ContentType("application/pdf")
                            Dim attachments As List(Of System.Net.Mail.Attachment) = New List(Of System.Net.Mail.Attachment)
                            Dim exportStream As System.IO.MemoryStream = New System.IO.MemoryStream()
                            Dim strFilename As String = ""

                            strFilename = printControl.PrintingSystem.ExportOptions.PrintPreview.DefaultFileName
                            ' Falls back to the document name when the default file name is empty
                            ' or starts with "Report1". The chosen name is used for both the
                            ' attachment and the form's document name.
                            If strFilename.StartsWith("Report1") OrElse strFilename = "" Then
                                ' There is not a useful default filename to give this file so fall back to something based on the
                                ' Document name
                                strFilename = printControl.PrintingSystem.Document.Name.ToString()
                            End If

                            printControl.PrintingSystem.ExportToPdf(exportStream)
                            ' The position is rewound so the attachment reads the PDF from its
                            ' first byte. The stream stays open because the attachment handed to
                            ' the form reads from it.
                            exportStream.Position = 0

                            Dim attachment As System.Net.Mail.Attachment = New System.Net.Mail.Attachment(exportStream, contentType)
                            attachment.Name = strFilename & ".pdf"
                            attachments.Add(attachment)

                            ' The form is looked up by its menu key. It must implement
                            ' IPrintingOptionsInterface, or the CType throws and the Catch reports
                            ' it. ShowDialog blocks until the form closes.
                            Dim frmEmailSend As System.Windows.Forms.Form = _typConnection.chlHandler.ApplicationObject.GetForm("mnuEmailSend")
                            CType(frmEmailSend, IPrintingOptionsInterface).DocumentName = strFilename
                            CType(frmEmailSend, IPrintingOptionsInterface).PrintingOptions = _typPrintingOptions
                            CType(frmEmailSend, IPrintingOptionsInterface).EmailAttachments = attachments
                            frmEmailSend.ShowDialog()
                            ' Setting handled stops the control from running its own action for
                            ' this command.
                            handled = True
                        End If
                    End With
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the CLOUD_EMAIL default under EMAIL_TEMPLATE equals the connection's
    ''' Yes value. A lookup error is reported and counts as False.
    ''' </summary>
    Private Function Cloud_Email() As Boolean
        Try
            Dim defaultValueVar As New clsDefaultValueVar(_typConnection, "EMAIL_TEMPLATE")
            If (defaultValueVar.GetValue_DefaultValue("CLOUD_EMAIL") = clsYesNoVar.Yes(_typConnection)) Then
                Return True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function


End Class
