' Builds the email and export settings (a PrintingOptions object) for printing a business
' document: a debtor invoice, credit note, statement, cash receipt, creditor invoice, remittance,
' purchase order, sales quote or pro-forma invoice. Each public builder loads the document and its
' email template, then calls SetCloudEmailPrintingOptions to fill the send settings. Only when a
' template is found does it fill subject, body, receiver and export filename by substituting
' placeholders into the template text. Template values are written after the cloud step, so they
' win where both set the same field. Every method catches exceptions, passes them to the
' connection's error handler with its own method name, and returns the value it had built so far.
Option Explicit On
Imports Print_Preview
Imports CommonLibrary

''' <summary>
''' Holds only Shared functions and no fields, so it keeps no state between calls; all context comes
''' through the clsConnectionVars argument each method receives.
''' </summary>
Public Class clsPrintingOption
    ''' <summary>
    ''' Substitutes every occurrence of sFind without regard to case. Start position 1 and count -1
    ''' make Replace scan the whole string and replace all matches, and vbTextCompare lets
    ''' "%invoiceno%" match "%InvoiceNo%". Example: "Invoice %INVOICENO%" with sFind "%InvoiceNo%"
    ''' and sReplacement "INV-42" gives "Invoice INV-42". The builders below rely on this, so
    ''' template text need not match the placeholder's case.
    ''' </summary>
    Public Shared Function ReplaceInternalVariable(ByVal sSource As String, ByVal sFind As String, ByVal sReplacement As String, ByVal typConnection As clsConnectionVars) As String
        ' Starts as the source so that, if Replace throws, the error is reported and the caller
        ' gets the text back unchanged rather than an empty string.
        Dim sOut As String = sSource
        Try
            sOut = Replace(sSource, sFind, sReplacement, 1, -1, vbTextCompare)
        Catch ex As Exception
            ' Reports with the method name taken by reflection and vbCritical severity; every
            ' Catch in this class uses this same call.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sOut
    End Function
    ''' <summary>
    ''' set the cloud email printing option
    ''' </summary>
    ''' <param name="typPrintingOptions">printing option type pass byref, usually the email options and export options have been set, we need to set the email send options to work with cloud email</param>
    Public Shared Function SetCloudEmailPrintingOptions(ByRef typPrintingOptions As PrintingOptions,
                                                        ByVal typConnection As clsConnectionVars) As Boolean
        Try
            ' check if using cloud email
            Dim bIsCloudEmail As Boolean = Cloud_Email(typConnection)

            ' The parameter is ByRef so that a caller passing Nothing gets a new PrintingOptions
            ' back in its own variable. The builders in this class always pass a freshly created
            ' object, so this branch does not fire for them.
            If typPrintingOptions Is Nothing Then
                typPrintingOptions = New PrintingOptions
            End If

            If Not bIsCloudEmail Then
                If Not IsNothing(typPrintingOptions) Then
                    typPrintingOptions.EmailSend.IsCloudEmail = False
                End If
                Return False
            End If

            ' Forces the save-as prompt on for cloud mail. The builders call this method before
            ' applying their template, so a builder that later sets ShowSaveAsDialogBeforeMailing
            ' replaces this value.
            typPrintingOptions.Email.ShowSaveAsDialogBeforeMailing = True
            ' if using cloud email
            Dim typEmailSendOptions As EmailSendOptions = typPrintingOptions.EmailSend

            typEmailSendOptions.IsCloudEmail = True

            ' set the general mail server
            typEmailSendOptions.SMTPServer = clsEmailServer.GetSMTPServer(typConnection).Trim
            Dim typMail As New clsMail(typEmailSendOptions.SMTPServer, typConnection)
            typEmailSendOptions.SMTPServer = typMail.SMTPServer
            typEmailSendOptions.From = typMail.From
            typEmailSendOptions.EnableSSL = typMail.EnableSSL
            typEmailSendOptions.Credentials = typMail.Credentials
            typEmailSendOptions.Port = typMail.Port
            ' The current user's address, looked up from the error handler's UserID.
            typEmailSendOptions.UserEmail = clsUser.GetUserEmail(typConnection.chlHandler.UserID, typConnection)
            ' Cleared on each call so a value from an earlier call on the same object does not
            ' survive outside testing mode. In testing mode it becomes the trimmed
            ' TEST_EMAIL_RECEIVER value read from the SYS_PREFERENCES parameters.
            typEmailSendOptions.TestOnlyEmail = ""
            If clsTestingMode.TestingMode Then
                typEmailSendOptions.TestOnlyEmail = clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ManageParameters.ReturnTypes.Code, "TEST_EMAIL_RECEIVER", ManageParameters.ReturnTypes.Value, False, False).Trim()

            End If
            ' True tells callers that cloud settings were applied. The builders use it to decide
            ' whether the object they are filling becomes their return value even when no template
            ' is found.
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        ' Reached only after an exception: the caller gets False, but any fields set before the
        ' failure stay on the object it passed in.
        Return False
    End Function

    ''' <summary>
    ''' Reports whether cloud email is on by reading the CLOUD_EMAIL default value of the
    ''' EMAIL_TEMPLATE group and comparing it with the connection's Yes value. Any other value, or
    ''' an exception while reading, yields False.
    ''' </summary>
    Public Shared Function Cloud_Email(typConnection As clsConnectionVars) As Boolean
        Try
            Dim typTemplate_Default As New clsDefaultValueVar(typConnection, "EMAIL_TEMPLATE")
            If typTemplate_Default.GetValue_DefaultValue("CLOUD_EMAIL") = clsYesNoVar.Yes(typConnection) Then
                Return True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds invoice options from the type-wide Invoice template fetched by GetTemplate. A
    ''' template counts as present when its Name is not empty; since VB string comparison treats
    ''' Nothing as equal to "", a Nothing name also counts as absent. Without a template the result
    ''' is the cloud-filled object when cloud email is on, and a default PrintingOptions otherwise.
    ''' </summary>
    Public Shared Function GetInvoicePrintingOption(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As PrintingOptions
        ' Default result, returned unchanged when cloud email is off and no template exists, or
        ' when an exception occurs before either assignment below.
        Dim typPrintingOptions As New PrintingOptions
        Try


            Dim typAssignedPrintingOption As New PrintingOptions
            ' Template and invoice header are both loaded before the cloud step, so if either
            ' lookup throws, the default options are returned.
            Dim typEmailTemplate As cls_EmailTemplate = clsEmailTemplate.GetTemplate(EnumEmailAndExportType.Invoice, typConnection)
            Dim typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)

            ' On True the return variable and the working object become the same instance.
            ' Everything the template block sets afterwards therefore also shows up in the result,
            ' and a failure halfway through returns a partly filled object.
            If SetCloudEmailPrintingOptions(typAssignedPrintingOption, typConnection) Then
                typPrintingOptions = typAssignedPrintingOption
            End If


            With typEmailTemplate
                If .Name <> "" Then
                    Dim typEmail As cls_Email

                    With typAssignedPrintingOption.Email
                        .IsHtmlMail = True
                        ' Placeholders in this builder use the %NAME% form and, through
                        ' ReplaceInternalVariable, match without regard to case.
                        .Subject = ReplaceInternalVariable(typEmailTemplate.Subject, "%CUSTOMERNAME%", typInvoice.CustName, typConnection)
                        .Subject = ReplaceInternalVariable(.Subject, "%InvoiceNo%", typInvoice.InvoiceNo, typConnection)

                        ' The receiver is the customer's address of the email type the template
                        ' names. If that lookup returns an empty address, Receiver stays empty in
                        ' this builder.
                        typEmail = clsEmail.GetEmail(ReferenceType.DEBTOR, typInvoice.CustID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
                        .Receiver = typEmail.EmailAddress
                        .Body = typEmailTemplate.Body
                        .Body = ReplaceInternalVariable(.Body, "%ContactName%", typEmail.Description, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "%CUSTOMERNAME%", typInvoice.CustName, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "%InvoiceNo%", typInvoice.InvoiceNo, typConnection)
                        ' %EmailSubject% is replaced after both subject substitutions, so the body
                        ' receives the finished subject. For example, subject template "Invoice
                        ' %InvoiceNo%" with invoice number 1001 puts "Invoice 1001" into the body.
                        .Body = ReplaceInternalVariable(.Body, "%EmailSubject%", .Subject, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "%SenderEmail%", typEmailTemplate.Sender, typConnection)

                        .ShowSaveAsDialogBeforeMailing = typEmailTemplate.ShowSaveAsDialog

                    End With

                    With typAssignedPrintingOption.ExportOptions
                        ' Filename placeholders call VB Replace directly with vbTextCompare. They
                        ' match case-insensitively like ReplaceInternalVariable, but an exception
                        ' here goes straight to this method's own Catch.
                        .Filename = Replace(typEmailTemplate.ExportFileInfo.Filename, "%CustomerName%", typInvoice.CustName, 1, -1, vbTextCompare)
                        .Filename = Replace(.Filename, "%InvoiceNo%", typInvoice.InvoiceNo, 1, -1, vbTextCompare)
                        ' Runs only after all substitutions, so characters coming from the
                        ' customer name or invoice number also pass through GetValidFilename.
                        .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                        .FilePath = typEmailTemplate.ExportFileInfo.Path
                        .ShowSaveAsDialogBeforeExport = True
                    End With
                    ' Makes the template-filled object the result even when cloud email is off and
                    ' the earlier assignment did not happen.
                    typPrintingOptions = typAssignedPrintingOption
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typPrintingOptions
    End Function

    ''' <summary>
    ''' Builds creditor invoice options from the template GetEmailTemplate returns for this creditor
    ''' invoice id. Here a template is present when its ID is at least 1, and placeholders use the
    ''' &lt;&lt;NAME&gt;&gt; form.
    ''' </summary>
    Public Shared Function GetCreditorInvoicePrintingOption(ByVal lCreditorInvoiceID As Long, ByVal typConnection As clsConnectionVars) As PrintingOptions
        Dim typPrintingOptions As New PrintingOptions
        Try

            Dim typAssignedPrintingOption As New PrintingOptions

            Dim typEmailDocumentTemplate As cls_EmailDocumentTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.CreditorInvoice, lCreditorInvoiceID, typConnection, False, 0)


            ' Name and code come from the invoice's _Creditor. If that member is Nothing, the
            ' first subject substitution throws and the Catch returns whatever was built so far.
            Dim typInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(lCreditorInvoiceID, typConnection, True, False)

            If SetCloudEmailPrintingOptions(typAssignedPrintingOption, typConnection) Then
                typPrintingOptions = typAssignedPrintingOption
            End If


            With typEmailDocumentTemplate
                If .ID >= 1 Then
                    Dim typEmail As cls_Email

                    With typAssignedPrintingOption.Email
                        .IsHtmlMail = True
                        ' ReplaceInternalVariable ignores case, so "<<INVOICENO>>" in the subject
                        ' and "<<InvoiceNo>>" in the body both match any capitalisation of that
                        ' placeholder in the template.
                        .Subject = ReplaceInternalVariable(typEmailDocumentTemplate.Subject, "<<CUSTOMERNAME>>", typInvoice._Creditor.Name, typConnection)
                        .Subject = ReplaceInternalVariable(.Subject, "<<INVOICENO>>", typInvoice.InvoiceNo, typConnection)

                        ' The receiver is the creditor's address of the template's email type,
                        ' with no further fallback if it is empty.
                        typEmail = clsEmail.GetEmail(ReferenceType.CREDITOR, typInvoice.CreditorID, typEmailDocumentTemplate.ReceiverEmailTypeID, typConnection)
                        .Receiver = typEmail.EmailAddress
                        ' The body starts from the template's _TemplateContent_TXT, converted with
                        ' ToString.
                        .Body = typEmailDocumentTemplate._TemplateContent_TXT.ToString
                        .Body = ReplaceInternalVariable(.Body, "<<ContactName>>", typEmail.Description, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "<<CUSTOMERNAME>>", typInvoice._Creditor.Name, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "<<InvoiceNo>>", typInvoice.InvoiceNo, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "<<EmailSubject>>", .Subject, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "<<SenderEmail>>", typEmailDocumentTemplate.Sender, typConnection)

                        ' CBool turns the template's stored flag into a Boolean. If the stored
                        ' value is numeric, 0 gives False and any other number gives True.
                        .ShowSaveAsDialogBeforeMailing = CBool(typEmailDocumentTemplate.ShowSaveAsDialog)

                    End With

                    With typAssignedPrintingOption.ExportOptions
                        ' <<INVOICENO>> matches regardless of case. <<CUSTOMERNO>> goes through
                        ' Replace with no compare argument, so its matching follows the module's
                        ' Option Compare setting, and it receives the creditor's Code rather than
                        ' its name.
                        .Filename = ReplaceInternalVariable(typEmailDocumentTemplate.Filename, "<<INVOICENO>>", typInvoice.InvoiceNo, typConnection)
                        .Filename = Replace(.Filename, "<<CUSTOMERNO>>", typInvoice._Creditor.Code)
                        .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                        .FilePath = typEmailDocumentTemplate.DefaultPath
                        .ShowSaveAsDialogBeforeExport = True
                    End With
                    typPrintingOptions = typAssignedPrintingOption
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typPrintingOptions
    End Function

    ''' <summary>
    ''' Builds remittance options for a creditor payment from the type-wide Remittance template. The
    ''' payment header is loaded first, and its CreditorID is then used to load the creditor, so
    ''' both lookups must succeed before any template value is applied.
    ''' </summary>
    Public Shared Function GetCreditorPaymentPrintingOption(ByVal lCreditorPaymentID As Long, ByVal typConnection As clsConnectionVars) As PrintingOptions
        Dim typPrintingOptions As New PrintingOptions
        Try


            Dim typCreditorPayment As New cls_FMS_CreditorPaymentsHeader
            Dim typAssignedPrintingOption As New PrintingOptions
            Dim typCreditor As New cls_Creditor
            Dim typEmailTemplate As cls_EmailTemplate = clsEmailTemplate.GetTemplate(EnumEmailAndExportType.Remittance, typConnection)

            typCreditorPayment = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lCreditorPaymentID, typConnection)
            typCreditor = clsCreditor.GetCreditor(typCreditorPayment.CreditorID, typConnection, True)

            If SetCloudEmailPrintingOptions(typAssignedPrintingOption, typConnection) Then
                typPrintingOptions = typAssignedPrintingOption
            End If

            With typEmailTemplate
                If .Name <> "" Then
                    ' Receivers come from GetReceiverEmailByTypeOrDefault for the creditor and the
                    ' template's receiver email type. Only the first entry's address is used, and
                    ' an empty list leaves the receiver blank.
                    Dim typReceivers As List(Of cls_Email) = clsEmail.GetReceiverEmailByTypeOrDefault(ReferenceType.CREDITOR, typCreditor.ID, .ReceiverEmailTypeID, typConnection)
                    Dim sReceiver As String = ""

                    ' The Count check keeps index 0 from being read on an empty result.
                    If typReceivers.Count > 0 Then
                        sReceiver = clsEmail.GetReceiverEmailByTypeOrDefault(ReferenceType.CREDITOR, typCreditor.ID, .ReceiverEmailTypeID, typConnection)(0).EmailAddress
                    End If

                    With typAssignedPrintingOption.Email
                        .Receiver = sReceiver
                        .IsHtmlMail = True
                        ' Subject, body and filename all go through
                        ' InterpolateStringForCreditorPayment. That function uses <<Name>>-style
                        ' placeholders and, unlike ReplaceInternalVariable, matches them
                        ' case-sensitively.
                        .Subject = InterpolateStringForCreditorPayment(typCreditorPayment, typCreditor, typEmailTemplate.Subject, typConnection)
                        .Body = InterpolateStringForCreditorPayment(typCreditorPayment, typCreditor, typEmailTemplate.Body, typConnection)
                        ' Set to False here, which replaces the True the cloud step sets.
                        .ShowSaveAsDialogBeforeMailing = False
                    End With

                    With typAssignedPrintingOption.ExportOptions
                        ' Placeholders are filled first and GetValidFilename runs on the result,
                        ' so creditor name and address parts are cleaned too.
                        .Filename = InterpolateStringForCreditorPayment(typCreditorPayment, typCreditor, typEmailTemplate.ExportFileInfo.Filename, typConnection)
                        .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                        .FilePath = typEmailTemplate.ExportFileInfo.Path
                        .ShowSaveAsDialogBeforeExport = True
                    End With
                    typPrintingOptions = typAssignedPrintingOption
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typPrintingOptions
    End Function
    ''' <summary>
    ''' Fills the remittance placeholders &lt;&lt;PaymentNo&gt;&gt;, &lt;&lt;Name&gt;&gt;,
    ''' &lt;&lt;Code&gt;&gt;, &lt;&lt;Address&gt;&gt;, &lt;&lt;Suburb&gt;&gt; and
    ''' &lt;&lt;State&gt;&gt; with String.Replace. That method is ordinal and case-sensitive, so
    ''' "&lt;&lt;NAME&gt;&gt;" in a template stays as typed. Example: "Remittance
    ''' &lt;&lt;PaymentNo&gt;&gt; for &lt;&lt;Name&gt;&gt;" with payment number P77 and creditor
    ''' name N1 gives "Remittance P77 for N1".
    ''' </summary>
    Private Shared Function InterpolateStringForCreditorPayment(ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader, ByVal typCreditor As cls_Creditor, ByVal strToInterpolate As String, ByVal typConnection As clsConnectionVars) As String
        ' Starts empty, so if strToInterpolate is Nothing the call on it throws, the error is
        ' reported, and the result is "" rather than the input. An exception after some
        ' replacements returns the partly replaced text.
        Dim strInterpolatedString As String = ""
        Try
            strInterpolatedString = strToInterpolate.Replace("<<PaymentNo>>", typCreditorPayment.PaymentNo)
            strInterpolatedString = strInterpolatedString.Replace("<<Name>>", typCreditor.Name)
            strInterpolatedString = strInterpolatedString.Replace("<<Code>>", typCreditor.Code)
            ' Address, suburb and state come from the creditor's PostalAddress. If that is
            ' Nothing, this line throws and the returned text keeps only the first three
            ' substitutions.
            strInterpolatedString = strInterpolatedString.Replace("<<Address>>", typCreditor.PostalAddress.Address)
            strInterpolatedString = strInterpolatedString.Replace("<<Suburb>>", typCreditor.PostalAddress.Suburb)
            strInterpolatedString = strInterpolatedString.Replace("<<State>>", typCreditor.PostalAddress._StateCode)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return strInterpolatedString
    End Function

    ''' <summary>
    ''' Builds invoice options from a document template chosen by GetEmailTemplate_Debtor for the
    ''' loaded invoice and the Invoice type. Unlike GetInvoicePrintingOption, it also fills CC, BCC
    ''' and the EmailSend template name, document name and reply-to, and falls back to the debtor's
    ''' default email.
    ''' </summary>
    Public Shared Function GetDebtorInvoicePrintingOption(ByVal lInvoiceID As Long,
                                                          ByVal typConnection As clsConnectionVars) As PrintingOptions
        Dim typPrintingOptions As New PrintingOptions
        Try


            Dim typAssignedPrintingOption As New PrintingOptions
            Dim typInvoice As New cls_FMS_InvoiceHeader
            typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)
            Dim typEmailTemplate_Debtor As New cls_EmailDocumentTemplate
            ' Receives the ID from the loaded header, not lInvoiceID itself, together with the
            ' Invoice type and 0 as the last argument.
            typEmailTemplate_Debtor = clsEmailDocumentTemplate.GetEmailTemplate_Debtor(typInvoice.ID, EnumEmailAndExportType.Invoice, typConnection, 0)

            If SetCloudEmailPrintingOptions(typAssignedPrintingOption, typConnection) Then
                typPrintingOptions = typAssignedPrintingOption
            End If

            ' A template is applied only when its ID is above zero. Otherwise the result depends
            ' only on the cloud step.
            If typEmailTemplate_Debtor.ID > 0 Then
                Dim emailOpt As EmailOptions = typAssignedPrintingOption.Email


                emailOpt.IsHtmlMail = True
                emailOpt.Subject = ReplaceInternalVariable(typEmailTemplate_Debtor.Subject, "<<INVOICENO>>", typInvoice.InvoiceNo, typConnection)
                ' <<CUSTOMERNO>> uses plain Replace, so its matching follows Option Compare, while
                ' <<INVOICENO>> above is always matched case-insensitively.
                emailOpt.Subject = Replace(emailOpt.Subject, "<<CUSTOMERNO>>", typInvoice.CustCode)

                Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.DEBTOR, typInvoice.CustID, typEmailTemplate_Debtor.ReceiverEmailTypeID, typConnection)
                ' If the customer has no address of the template's email type, the customer's
                ' default address is used instead. Receiver is then whatever that fallback
                ' returns.
                If typEmail.EmailAddress = "" Then
                    typEmail = clsEmail.GetDefaultEmail(ReferenceType.DEBTOR, typInvoice.CustID, typConnection)
                End If
                emailOpt.Receiver = typEmail.EmailAddress
                emailOpt.Body = typEmailTemplate_Debtor._TemplateContent_TXT.ToString
                ' Only %EmailTypeName% is substituted in the body, using the Description of
                ' whichever email record supplied the receiver. For example, if the fallback
                ' picked a record described as "Accounts", that word replaces the placeholder.
                emailOpt.Body = ReplaceInternalVariable(emailOpt.Body, "%EmailTypeName%", typEmail.Description, typConnection)

                emailOpt.BCC = typEmailTemplate_Debtor.BCCEmail
                emailOpt.CC = typEmailTemplate_Debtor.CCEmail
                ' Set to False, which replaces the True the cloud step sets.
                emailOpt.ShowSaveAsDialogBeforeMailing = False


                With typAssignedPrintingOption.ExportOptions
                    .Filename = ReplaceInternalVariable(typEmailTemplate_Debtor.Filename, "<<INVOICENO>>", typInvoice.InvoiceNo, typConnection)
                    .Filename = Replace(.Filename, "<<CUSTOMERNO>>", typInvoice.CustCode)
                    .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                    .FilePath = typEmailTemplate_Debtor.DefaultPath
                    .ShowSaveAsDialogBeforeExport = True
                End With

                With typAssignedPrintingOption.EmailSend
                    .EmailTemplateName = typEmailTemplate_Debtor.TemplateName
                    ' Must run after the export block, because DocumentName copies the filename
                    ' already substituted and validated there.
                    .DocumentName = typAssignedPrintingOption.ExportOptions.Filename
                    .ReplyTo = typEmailTemplate_Debtor.ReplyTo
                End With
                typPrintingOptions = typAssignedPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typPrintingOptions
    End Function

    ''' <summary>
    ''' Follows the same steps as GetDebtorInvoicePrintingOption but selects the ServiceInvoice
    ''' template type. The export folder is taken from the TMP environment variable instead of the
    ''' template's DefaultPath.
    ''' </summary>
    Public Shared Function GetDebtorServiceInvoicePrintingOption(ByVal lInvoiceID As Long,
                                                          ByVal typConnection As clsConnectionVars) As PrintingOptions
        Dim typPrintingOptions As New PrintingOptions
        Try


            Dim typAssignedPrintingOption As New PrintingOptions
            Dim typInvoice As New cls_FMS_InvoiceHeader
            typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)
            Dim typEmailTemplate_Debtor As New cls_EmailDocumentTemplate
            typEmailTemplate_Debtor = clsEmailDocumentTemplate.GetEmailTemplate_Debtor(typInvoice.ID, EnumEmailAndExportType.ServiceInvoice, typConnection, 0)

            If SetCloudEmailPrintingOptions(typAssignedPrintingOption, typConnection) Then
                typPrintingOptions = typAssignedPrintingOption
            End If

            If typEmailTemplate_Debtor.ID > 0 Then
                Dim emailOpt As EmailOptions = typAssignedPrintingOption.Email


                emailOpt.IsHtmlMail = True
                emailOpt.Subject = ReplaceInternalVariable(typEmailTemplate_Debtor.Subject, "<<INVOICENO>>", typInvoice.InvoiceNo, typConnection)
                emailOpt.Subject = Replace(emailOpt.Subject, "<<CUSTOMERNO>>", typInvoice.CustCode)

                Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.DEBTOR, typInvoice.CustID, typEmailTemplate_Debtor.ReceiverEmailTypeID, typConnection)
                If typEmail.EmailAddress = "" Then
                    typEmail = clsEmail.GetDefaultEmail(ReferenceType.DEBTOR, typInvoice.CustID, typConnection)
                End If
                emailOpt.Receiver = typEmail.EmailAddress
                emailOpt.Body = typEmailTemplate_Debtor._TemplateContent_TXT.ToString
                emailOpt.Body = ReplaceInternalVariable(emailOpt.Body, "%EmailTypeName%", typEmail.Description, typConnection)

                emailOpt.BCC = typEmailTemplate_Debtor.BCCEmail
                emailOpt.CC = typEmailTemplate_Debtor.CCEmail
                emailOpt.ShowSaveAsDialogBeforeMailing = False


                With typAssignedPrintingOption.ExportOptions
                    ' GetValidFilename runs after <<CUSTOMERNO>> is substituted, so the customer
                    ' code passes through it, as in the other document types.
                    .Filename = ReplaceInternalVariable(typEmailTemplate_Debtor.Filename, "<<INVOICENO>>", typInvoice.InvoiceNo, typConnection)
                    .Filename = Replace(.Filename, "<<CUSTOMERNO>>", typInvoice.CustCode)
                    .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                    ' Environment.GetEnvironmentVariable returns Nothing when TMP is not defined
                    ' for the process, in which case FilePath is Nothing.
                    .FilePath = Environment.GetEnvironmentVariable("TMP")
                    .ShowSaveAsDialogBeforeExport = True
                End With

                With typAssignedPrintingOption.EmailSend
                    .EmailTemplateName = typEmailTemplate_Debtor.TemplateName
                    .DocumentName = typAssignedPrintingOption.ExportOptions.Filename
                    .ReplyTo = typEmailTemplate_Debtor.ReplyTo
                End With
                typPrintingOptions = typAssignedPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typPrintingOptions
    End Function

    ''' <summary>
    ''' Builds credit-note options from the template GetEmailTemplate_Debtor_CreditNotes returns for
    ''' the loaded header's ID. The credit note is read through the invoice header loader, so the
    ''' &lt;&lt;CREDITNOTENO&gt;&gt; placeholder is filled with the header's InvoiceNo.
    ''' </summary>
    Public Shared Function GetDebtorCreditNotesPrintingOption(ByVal lInvoiceID As Long,
                                                          ByVal typConnection As clsConnectionVars) As PrintingOptions
        Dim typPrintingOptions As New PrintingOptions
        Try


            Dim typAssignedPrintingOption As New PrintingOptions
            Dim typInvoice As New cls_FMS_InvoiceHeader
            typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)
            Dim typEmailTemplate_Debtor As New cls_EmailDocumentTemplate
            typEmailTemplate_Debtor = clsEmailDocumentTemplate.GetEmailTemplate_Debtor_CreditNotes(typInvoice.ID, typConnection)


            If SetCloudEmailPrintingOptions(typAssignedPrintingOption, typConnection) Then
                typPrintingOptions = typAssignedPrintingOption
            End If

            If typEmailTemplate_Debtor.ID > 0 Then
                Dim emailOpt As EmailOptions = typAssignedPrintingOption.Email

                emailOpt.IsHtmlMail = True
                ' Example: subject "Credit note <<creditnoteno>> for <<CUSTOMERNO>>" with
                ' InvoiceNo CN5 and CustCode C12 gives "Credit note CN5 for C12". The first
                ' placeholder matches despite its case, and the second is spelled exactly as
                ' searched.
                emailOpt.Subject = ReplaceInternalVariable(typEmailTemplate_Debtor.Subject, "<<CREDITNOTENO>>", typInvoice.InvoiceNo, typConnection)
                emailOpt.Subject = Replace(emailOpt.Subject, "<<CUSTOMERNO>>", typInvoice.CustCode)

                Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.DEBTOR, typInvoice.CustID, typEmailTemplate_Debtor.ReceiverEmailTypeID, typConnection)
                ' Same two-step receiver choice as the invoice builders: the typed address first,
                ' then the debtor's default address.
                If typEmail.EmailAddress = "" Then
                    typEmail = clsEmail.GetDefaultEmail(ReferenceType.DEBTOR, typInvoice.CustID, typConnection)
                End If
                emailOpt.Receiver = typEmail.EmailAddress
                emailOpt.Body = typEmailTemplate_Debtor._TemplateContent_TXT.ToString
                emailOpt.Body = ReplaceInternalVariable(emailOpt.Body, "%EmailTypeName%", typEmail.Description, typConnection)

                emailOpt.BCC = typEmailTemplate_Debtor.BCCEmail
                emailOpt.CC = typEmailTemplate_Debtor.CCEmail
                emailOpt.ShowSaveAsDialogBeforeMailing = False


                With typAssignedPrintingOption.ExportOptions
                    .Filename = ReplaceInternalVariable(typEmailTemplate_Debtor.Filename, "<<CREDITNOTENO>>", typInvoice.InvoiceNo, typConnection)
                    .Filename = Replace(.Filename, "<<CUSTOMERNO>>", typInvoice.CustCode)
                    .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                    .FilePath = typEmailTemplate_Debtor.DefaultPath
                    .ShowSaveAsDialogBeforeExport = True
                End With

                With typAssignedPrintingOption.EmailSend
                    .EmailTemplateName = typEmailTemplate_Debtor.TemplateName
                    .DocumentName = typAssignedPrintingOption.ExportOptions.Filename
                    .ReplyTo = typEmailTemplate_Debtor.ReplyTo
                End With
                typPrintingOptions = typAssignedPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typPrintingOptions
    End Function

    ''' <summary>
    ''' Loads the header and template the same way as GetDebtorCreditNotesPrintingOption, using the
    ''' same template lookup and the template's DefaultPath. For the same id, both methods therefore
    ''' build the same options.
    ''' </summary>
    Public Shared Function GetDebtorServiceCreditNotesPrintingOption(ByVal lInvoiceID As Long,
                                                          ByVal typConnection As clsConnectionVars) As PrintingOptions
        Dim typPrintingOptions As New PrintingOptions
        Try


            Dim typAssignedPrintingOption As New PrintingOptions
            Dim typInvoice As New cls_FMS_InvoiceHeader
            typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)
            Dim typEmailTemplate_Debtor As New cls_EmailDocumentTemplate
            typEmailTemplate_Debtor = clsEmailDocumentTemplate.GetEmailTemplate_Debtor_CreditNotes(typInvoice.ID, typConnection)

            If SetCloudEmailPrintingOptions(typAssignedPrintingOption, typConnection) Then
                typPrintingOptions = typAssignedPrintingOption
            End If

            If typEmailTemplate_Debtor.ID > 0 Then
                Dim emailOpt As EmailOptions = typAssignedPrintingOption.Email


                emailOpt.IsHtmlMail = True
                emailOpt.Subject = ReplaceInternalVariable(typEmailTemplate_Debtor.Subject, "<<CREDITNOTENO>>", typInvoice.InvoiceNo, typConnection)
                emailOpt.Subject = Replace(emailOpt.Subject, "<<CUSTOMERNO>>", typInvoice.CustCode)

                Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.DEBTOR, typInvoice.CustID, typEmailTemplate_Debtor.ReceiverEmailTypeID, typConnection)
                If typEmail.EmailAddress = "" Then
                    typEmail = clsEmail.GetDefaultEmail(ReferenceType.DEBTOR, typInvoice.CustID, typConnection)
                End If
                emailOpt.Receiver = typEmail.EmailAddress
                emailOpt.Body = typEmailTemplate_Debtor._TemplateContent_TXT.ToString
                emailOpt.Body = ReplaceInternalVariable(emailOpt.Body, "%EmailTypeName%", typEmail.Description, typConnection)

                emailOpt.BCC = typEmailTemplate_Debtor.BCCEmail
                emailOpt.CC = typEmailTemplate_Debtor.CCEmail
                emailOpt.ShowSaveAsDialogBeforeMailing = False


                With typAssignedPrintingOption.ExportOptions
                    ' The filename uses the same <<CREDITNOTENO>> and <<CUSTOMERNO>> placeholders
                    ' as the subject, so one template serves both the attachment name and the
                    ' subject.
                    .Filename = ReplaceInternalVariable(typEmailTemplate_Debtor.Filename, "<<CREDITNOTENO>>", typInvoice.InvoiceNo, typConnection)
                    .Filename = Replace(.Filename, "<<CUSTOMERNO>>", typInvoice.CustCode)
                    .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                    .FilePath = typEmailTemplate_Debtor.DefaultPath
                    .ShowSaveAsDialogBeforeExport = True
                End With

                With typAssignedPrintingOption.EmailSend
                    .EmailTemplateName = typEmailTemplate_Debtor.TemplateName
                    .DocumentName = typAssignedPrintingOption.ExportOptions.Filename
                    .ReplyTo = typEmailTemplate_Debtor.ReplyTo
                End With
                typPrintingOptions = typAssignedPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typPrintingOptions
    End Function

    ''' <summary>
    ''' Builds statement options from the type-wide DebtorStatement template. The caller supplies
    ''' debtor id, number, name and GL period, so no debtor record is loaded here. If typGLPeriod is
    ''' Nothing, the first access to it throws and the Catch returns what was built.
    ''' </summary>
    Public Shared Function GetStatementPrintingOption(
                ByVal lDebtorID As Long, ByVal sDebtorNo As String, ByVal sDebtorName As String, ByVal typGLPeriod As cls_FMS_GL_Calendar,
                ByVal typConnection As clsConnectionVars) As PrintingOptions
        Dim typPrintingOptions As New PrintingOptions
        Try


            Dim typAssignedPrintingOption As New PrintingOptions
            Dim typEmailTemplate As cls_EmailTemplate = clsEmailTemplate.GetTemplate(EnumEmailAndExportType.DebtorStatement, typConnection)

            If SetCloudEmailPrintingOptions(typAssignedPrintingOption, typConnection) Then
                typPrintingOptions = typAssignedPrintingOption
            End If

            With typEmailTemplate
                If .Name <> "" Then
                    With typAssignedPrintingOption.Email
                        .IsHtmlMail = True
                        .Subject = ReplaceInternalVariable(typEmailTemplate.Subject, "%CUSTOMERNAME%", sDebtorName, typConnection)
                        .Subject = ReplaceInternalVariable(.Subject, "%CUSTOMERNo%", sDebtorNo, typConnection)
                        ' %StatementMonth% gets PeriodShortName in the subject but PeriodName in
                        ' the body and filename, so the same placeholder can read differently in
                        ' each place.
                        .Subject = ReplaceInternalVariable(.Subject, "%StatementMonth%", typGLPeriod.PeriodShortName, typConnection)
                        Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.DEBTOR, lDebtorID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
                        .Receiver = typEmail.EmailAddress
                        .Body = typEmailTemplate.Body

                        .Body = ReplaceInternalVariable(.Body, "%ContactName%", typEmail.Description, typConnection)

                        .Body = ReplaceInternalVariable(.Body, "%CUSTOMERNAME%", sDebtorName, typConnection)
                        ' %EmailSubject% is replaced before %StatementMonth% in the body. The
                        ' subject has already had its own %StatementMonth% replaced with the short
                        ' name, so the inserted subject keeps the short form.
                        .Body = ReplaceInternalVariable(.Body, "%EmailSubject%", .Subject, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "%SenderEmail%", typEmailTemplate.Sender, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "%StatementMonth%", typGLPeriod.PeriodName, typConnection)

                        .ShowSaveAsDialogBeforeMailing = typEmailTemplate.ShowSaveAsDialog

                    End With

                    With typAssignedPrintingOption.ExportOptions
                        .Filename = Replace(typEmailTemplate.ExportFileInfo.Filename, "%CustomerName%", sDebtorName, 1, -1, vbTextCompare)
                        ' %GLPeriod% takes the period's GLPeriod value, a different field from the
                        ' month names used for %StatementMonth%.
                        .Filename = Replace(.Filename, "%GLPeriod%", typGLPeriod.GLPeriod, 1, -1, vbTextCompare)
                        .Filename = ReplaceInternalVariable(.Filename, "%StatementMonth%", typGLPeriod.PeriodName, typConnection)
                        .FilePath = typEmailTemplate.ExportFileInfo.Path
                        .ShowSaveAsDialogBeforeExport = True
                    End With

                    With typAssignedPrintingOption.EmailSend
                        ' Uses the template's Name, the same field that decided whether the
                        ' template was present.
                        .EmailTemplateName = typEmailTemplate.Name
                        .DocumentName = typAssignedPrintingOption.ExportOptions.Filename
                        .ReplyTo = typEmailTemplate.ReplyTo
                    End With
                    typPrintingOptions = typAssignedPrintingOption
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typPrintingOptions
    End Function
    ''' <summary>
    ''' Builds statement options from the debtor's own document template, fetched by
    ''' GetEmailTemplate_Debtor_Statement for lDebtorID, rather than the type-wide one. The template
    ''' is used when its ID is at least 1, and its &lt;&lt;NAME&gt;&gt; placeholders take the place
    ''' of the %NAME% ones in GetStatementPrintingOption.
    ''' </summary>
    Public Shared Function GetDebtorStatementPrintingOption(
                ByVal lDebtorID As Long, ByVal sDebtorNo As String, ByVal sDebtorName As String, ByVal typGLPeriod As cls_FMS_GL_Calendar,
                ByVal typConnection As clsConnectionVars) As PrintingOptions
        Dim typPrintingOptions As New PrintingOptions
        Try


            Dim typAssignedPrintingOption As New PrintingOptions
            Dim typEmailDocumentTemplate As cls_EmailDocumentTemplate = clsEmailDocumentTemplate.GetEmailTemplate_Debtor_Statement(lDebtorID, typConnection)

            If SetCloudEmailPrintingOptions(typAssignedPrintingOption, typConnection) Then
                typPrintingOptions = typAssignedPrintingOption
            End If

            With typEmailDocumentTemplate
                If .ID >= 1 Then
                    With typAssignedPrintingOption.Email
                        .IsHtmlMail = True
                        .Subject = ReplaceInternalVariable(typEmailDocumentTemplate.Subject, "<<CUSTOMERNO>>", sDebtorNo, typConnection)
                        .Subject = ReplaceInternalVariable(.Subject, "<<STATEMENTMONTH>>", typGLPeriod.PeriodShortName, typConnection)
                        Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.DEBTOR, lDebtorID, typEmailDocumentTemplate.ReceiverEmailTypeID, typConnection)
                        ' Falls back to the debtor's default address when no address of the
                        ' template's email type exists.
                        If typEmail.EmailAddress = "" Then
                            typEmail = clsEmail.GetDefaultEmail(ReferenceType.DEBTOR, lDebtorID, typConnection)
                        End If
                        .Receiver = typEmail.EmailAddress
                        .Body = typEmailDocumentTemplate._TemplateContent_TXT.ToString
                        ' %EmailTypeName% goes through plain Replace, so it follows Option
                        ' Compare, while %StatementMonth% below ignores case.
                        .Body = Replace(.Body, "%EmailTypeName%", typEmail.Description)

                        .Body = ReplaceInternalVariable(.Body, "%StatementMonth%", typGLPeriod.PeriodName, typConnection)
                        .BCC = typEmailDocumentTemplate.BCCEmail
                        .CC = typEmailDocumentTemplate.CCEmail
                        .ShowSaveAsDialogBeforeMailing = False
                    End With

                    With typAssignedPrintingOption.ExportOptions
                        ' <<STATEMENTMONTH>> in the filename takes GLPeriod, not the period name
                        ' used in the subject. Example: "Stmt_<<CUSTOMERNO>>_<<STATEMENTMONTH>>"
                        ' with debtor number D100 becomes "Stmt_D100_" followed by the period's
                        ' GLPeriod value.
                        .Filename = Replace(typEmailDocumentTemplate.Filename, "<<CUSTOMERNO>>", sDebtorNo, 1, -1, vbTextCompare)
                        .Filename = Replace(.Filename, "<<STATEMENTMONTH>>", typGLPeriod.GLPeriod, 1, -1, vbTextCompare)
                        .FilePath = typEmailDocumentTemplate.DefaultPath
                        .ShowSaveAsDialogBeforeExport = True
                    End With

                    With typAssignedPrintingOption.EmailSend
                        .EmailTemplateName = typEmailDocumentTemplate.TemplateName
                        .DocumentName = typAssignedPrintingOption.ExportOptions.Filename
                        .ReplyTo = typEmailDocumentTemplate.ReplyTo
                    End With
                    typPrintingOptions = typAssignedPrintingOption
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typPrintingOptions
    End Function
    ''' <summary>
    ''' Builds options for a debtor cash receipt. The receipt is loaded first because its CustomerID
    ''' drives both the debtor lookup, which supplies DebtorNo for &lt;&lt;CUSTOMERNO&gt;&gt;, and
    ''' the template lookup.
    ''' </summary>
    Public Shared Function GetDebtorCashReceiptPrintingOption(ByVal lCashReceiptID As Long,
                                                          ByVal typConnection As clsConnectionVars) As PrintingOptions
        Dim typPrintingOptions As New PrintingOptions
        Try


            Dim typAssignedPrintingOption As New PrintingOptions
            Dim typCashReceipt As New cls_FMS_CashReceiptsHeader
            typCashReceipt = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(lCashReceiptID, typConnection)
            Dim typDebtor = clsDebtor.GetDebtor(typCashReceipt.CustomerID, typConnection, False, False)
            Dim typEmailTemplate_Debtor As New cls_EmailDocumentTemplate
            ' Called with the customer id and the DebtorStatement type, whereas the invoice
            ' builders pass the document's own id and their own type.
            typEmailTemplate_Debtor = clsEmailDocumentTemplate.GetEmailTemplate_Debtor(typCashReceipt.CustomerID, EnumEmailAndExportType.DebtorStatement, typConnection, 0)

            If SetCloudEmailPrintingOptions(typAssignedPrintingOption, typConnection) Then
                typPrintingOptions = typAssignedPrintingOption
            End If

            If typEmailTemplate_Debtor.ID > 0 Then
                Dim emailOpt As EmailOptions = typAssignedPrintingOption.Email


                emailOpt.IsHtmlMail = True
                ' <<RECEIPTNO>> is matched regardless of case. <<CUSTOMERNO>> takes DebtorNo from
                ' the loaded debtor record, not a field of the receipt.
                emailOpt.Subject = ReplaceInternalVariable(typEmailTemplate_Debtor.Subject, "<<RECEIPTNO>>", typCashReceipt.ReceiptNo, typConnection)
                emailOpt.Subject = Replace(emailOpt.Subject, "<<CUSTOMERNO>>", typDebtor.DebtorNo)

                Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.DEBTOR, typCashReceipt.CustomerID, typEmailTemplate_Debtor.ReceiverEmailTypeID, typConnection)
                ' If the customer has no address of the template's email type, the default debtor
                ' address is used instead.
                If typEmail.EmailAddress = "" Then
                    typEmail = clsEmail.GetDefaultEmail(ReferenceType.DEBTOR, typCashReceipt.CustomerID, typConnection)
                End If
                emailOpt.Receiver = typEmail.EmailAddress
                emailOpt.Body = typEmailTemplate_Debtor._TemplateContent_TXT.ToString
                emailOpt.Body = ReplaceInternalVariable(emailOpt.Body, "%EmailTypeName%", typEmail.Description, typConnection)

                emailOpt.BCC = typEmailTemplate_Debtor.BCCEmail
                emailOpt.CC = typEmailTemplate_Debtor.CCEmail
                emailOpt.ShowSaveAsDialogBeforeMailing = False


                With typAssignedPrintingOption.ExportOptions
                    .Filename = ReplaceInternalVariable(typEmailTemplate_Debtor.Filename, "<<RECEIPTNO>>", typCashReceipt.ReceiptNo, typConnection)
                    .Filename = Replace(.Filename, "<<CUSTOMERNO>>", typDebtor.DebtorNo)
                    .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                    .FilePath = typEmailTemplate_Debtor.DefaultPath
                    .ShowSaveAsDialogBeforeExport = True
                End With

                With typAssignedPrintingOption.EmailSend
                    .EmailTemplateName = typEmailTemplate_Debtor.TemplateName
                    .DocumentName = typAssignedPrintingOption.ExportOptions.Filename
                    .ReplyTo = typEmailTemplate_Debtor.ReplyTo
                End With
                typPrintingOptions = typAssignedPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typPrintingOptions
    End Function
    ''' <summary>
    ''' Builds purchase-order options. The optional typPurchaseOrder lets a caller that already
    ''' holds the order skip the reload; the order is loaded by lPurchaseOrderID only when Nothing
    ''' is passed.
    ''' </summary>
    Public Shared Function GetPurchaseOrderPrintingOption(ByVal lPurchaseOrderID As Long,
                                                          ByVal typConnection As clsConnectionVars,
                                                          Optional typPurchaseOrder As cls_PurchaseOrder = Nothing) As PrintingOptions
        Dim typPrintingOptions As New PrintingOptions
        Try


            Dim typAssignedPrintingOption As New PrintingOptions
            Dim typSupplier As New cls_Email

            If typPurchaseOrder Is Nothing Then
                typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(lPurchaseOrderID, typConnection, True)
            End If
            Dim typEmailDocumentTemplate As New cls_EmailDocumentTemplate

            ' The template is looked up by the purchase-order id and the PurchaseOrder type.
            typEmailDocumentTemplate = clsEmailDocumentTemplate.GetEmailTemplate_Debtor(lPurchaseOrderID, EnumEmailAndExportType.PurchaseOrder, typConnection, 0)

            If SetCloudEmailPrintingOptions(typAssignedPrintingOption, typConnection) Then
                typPrintingOptions = typAssignedPrintingOption
            End If

            If typEmailDocumentTemplate.ID > 0 Then
                Dim emailOpt As EmailOptions = typAssignedPrintingOption.Email

                emailOpt.IsHtmlMail = True
                emailOpt.Subject = ReplaceInternalVariable(typEmailDocumentTemplate.Subject, "<<ORDERNO>>", typPurchaseOrder.OrderNo, typConnection)

                ' The receiver lookup tries up to three sources, each used only when the previous
                ' one gave an empty address. First comes the supplier's sender/receiver contact,
                ' tried only when its id is above zero. Then comes the creditor's address of the
                ' template's email type, and last the creditor's default address.
                If typPurchaseOrder.SupplierSenderReceiverID > 0 Then
                    typSupplier = clsEmail.GetEmail(ReferenceType.SENDERRECEIVER, typPurchaseOrder.SupplierSenderReceiverID, typEmailDocumentTemplate.ReceiverEmailTypeID, typConnection)
                End If

                If typSupplier.EmailAddress = "" Then
                    typSupplier = clsEmail.GetEmail(ReferenceType.CREDITOR, typPurchaseOrder.SupplierID, typEmailDocumentTemplate.ReceiverEmailTypeID, typConnection)
                End If
                If typSupplier.EmailAddress = "" Then
                    typSupplier = clsEmail.GetDefaultEmail(ReferenceType.CREDITOR, typPurchaseOrder.SupplierID, typConnection)
                End If

                emailOpt.Receiver = typSupplier.EmailAddress
                emailOpt.Body = typEmailDocumentTemplate._TemplateContent_TXT.ToString
                ' %EmailTypeName% is filled with the Description of whichever record supplied the
                ' address.
                emailOpt.Body = ReplaceInternalVariable(emailOpt.Body, "%EmailTypeName%", typSupplier.Description, typConnection)

                emailOpt.BCC = typEmailDocumentTemplate.BCCEmail
                emailOpt.CC = typEmailDocumentTemplate.CCEmail
                emailOpt.ShowSaveAsDialogBeforeMailing = False


                With typAssignedPrintingOption.ExportOptions
                    ' Only <<ORDERNO>> is substituted in the filename before it is validated.
                    .Filename = ReplaceInternalVariable(typEmailDocumentTemplate.Filename, "<<ORDERNO>>", typPurchaseOrder.OrderNo, typConnection)
                    .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                    .FilePath = typEmailDocumentTemplate.DefaultPath
                    .ShowSaveAsDialogBeforeExport = True
                End With

                With typAssignedPrintingOption.EmailSend
                    .EmailTemplateName = typEmailDocumentTemplate.TemplateName
                    .DocumentName = typAssignedPrintingOption.ExportOptions.Filename
                    .ReplyTo = typEmailDocumentTemplate.ReplyTo
                End With
                typPrintingOptions = typAssignedPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typPrintingOptions
    End Function

    ''' <summary>
    ''' Builds quote options. An order passed in as typSalesOrderQuote is used as is; otherwise the
    ''' quote is loaded by lSalesOrderID. The receiver comes from the prospect or the customer, with
    ''' no default-address fallback.
    ''' </summary>
    Public Shared Function GetSalesOrderQuotePrintingOption(ByVal lSalesOrderID As Long,
                                                        ByVal typConnection As clsConnectionVars, Optional ByVal typSalesOrderQuote As cls_SalesOrder = Nothing) As PrintingOptions
        Dim typPrintingOptions As New PrintingOptions
        Try
            Dim typAssignedPrintingOption As New PrintingOptions
            Dim typCustomer As New cls_Email

            If typSalesOrderQuote Is Nothing Then
                typSalesOrderQuote = clsSalesOrder_Quote.GetSalesOrder(lSalesOrderID, typConnection, True)
            End If

            Dim typEmailDocumentTemplate As New cls_EmailDocumentTemplate

            typEmailDocumentTemplate = clsEmailDocumentTemplate.GetEmailTemplate_Debtor(lSalesOrderID, EnumEmailAndExportType.SalesOrderQuote, typConnection, 0)

            If SetCloudEmailPrintingOptions(typAssignedPrintingOption, typConnection) Then
                typPrintingOptions = typAssignedPrintingOption
            End If

            If typEmailDocumentTemplate.ID > 0 Then
                Dim emailOpt As EmailOptions = typAssignedPrintingOption.Email

                emailOpt.IsHtmlMail = True
                ' <<QUOTENO>> receives the quote's OrderNo, in both the subject and the filename.
                emailOpt.Subject = ReplaceInternalVariable(typEmailDocumentTemplate.Subject, "<<QUOTENO>>", typSalesOrderQuote.OrderNo, typConnection)

                If typCustomer.EmailAddress = "" Then
                    ' A ProspectID above zero takes precedence, so a quote with both a prospect
                    ' and a customer is mailed to the prospect.
                    If typSalesOrderQuote.ProspectID > 0 Then
                        typCustomer = clsEmail.GetEmail(ReferenceType.PROSPECT, typSalesOrderQuote.ProspectID, typEmailDocumentTemplate.ReceiverEmailTypeID, typConnection)

                    Else
                        typCustomer = clsEmail.GetEmail(ReferenceType.DEBTOR, typSalesOrderQuote.CustomerID, typEmailDocumentTemplate.ReceiverEmailTypeID, typConnection)
                    End If
                End If

                emailOpt.Receiver = typCustomer.EmailAddress
                emailOpt.Body = typEmailDocumentTemplate._TemplateContent_TXT.ToString
                emailOpt.Body = ReplaceInternalVariable(emailOpt.Body, "%EmailTypeName%", typCustomer.Description, typConnection)

                emailOpt.BCC = typEmailDocumentTemplate.BCCEmail
                emailOpt.CC = typEmailDocumentTemplate.CCEmail
                emailOpt.ShowSaveAsDialogBeforeMailing = False


                With typAssignedPrintingOption.ExportOptions
                    .Filename = ReplaceInternalVariable(typEmailDocumentTemplate.Filename, "<<QUOTENO>>", typSalesOrderQuote.OrderNo, typConnection)
                    .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                    .FilePath = typEmailDocumentTemplate.DefaultPath
                    .ShowSaveAsDialogBeforeExport = True
                End With

                With typAssignedPrintingOption.EmailSend
                    .EmailTemplateName = typEmailDocumentTemplate.TemplateName
                    .DocumentName = typAssignedPrintingOption.ExportOptions.Filename
                    .ReplyTo = typEmailDocumentTemplate.ReplyTo
                End With
                typPrintingOptions = typAssignedPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typPrintingOptions
    End Function
    ''' <summary>
    ''' Builds pro-forma invoice options for either a sales quote or a sales order. bIsQuote picks
    ''' the loader, the template type, the document number format, and whether a prospect can be the
    ''' receiver.
    ''' </summary>
    Public Shared Function GetProFormaInvoicePrintingOption(ByVal lSalesOrderID As Long,
                                                        ByVal bIsQuote As Boolean,
                                                        ByVal typConnection As clsConnectionVars, Optional ByVal typSalesOrder As cls_SalesOrder = Nothing) As Print_Preview.PrintingOptions
        Dim typPrintingOptions As New PrintingOptions
        Try
            Dim typAssignedPrintingOption As New PrintingOptions
            Dim typCustomer As New cls_Email
            Dim sDocumentNo As String = ""

            ' sDocumentNo is filled from the order whether it is loaded here or passed in by
            ' the caller.
            If typSalesOrder Is Nothing Then
                If bIsQuote Then
                    ' Quotes are loaded with True as the third argument and orders with False.
                    typSalesOrder = clsSalesOrder_Quote.GetSalesOrder(lSalesOrderID, typConnection, True)
                Else
                    typSalesOrder = clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection, False)
                End If
            End If
            ' Example: a quote with OrderNo SQ10 gives SQ10, while an order with OrderNo SO10 and
            ' BackOrderNo 2 gives SO10-2.
            If bIsQuote Then
                sDocumentNo = typSalesOrder.OrderNo
            Else
                sDocumentNo = typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo
            End If
            Dim typEmailDocumentTemplate As New cls_EmailDocumentTemplate

            ' The template type follows the same choice, ProFormaInvoice_SalesQuote or
            ' ProFormaInvoice_SalesOrder, looked up by lSalesOrderID.
            If bIsQuote Then
                typEmailDocumentTemplate = clsEmailDocumentTemplate.GetEmailTemplate_Debtor(lSalesOrderID, EnumEmailAndExportType.ProFormaInvoice_SalesQuote, typConnection, 0)

            Else
                typEmailDocumentTemplate = clsEmailDocumentTemplate.GetEmailTemplate_Debtor(lSalesOrderID, EnumEmailAndExportType.ProFormaInvoice_SalesOrder, typConnection, 0)

            End If

            If SetCloudEmailPrintingOptions(typAssignedPrintingOption, typConnection) Then
                typPrintingOptions = typAssignedPrintingOption
            End If

            If typEmailDocumentTemplate.ID > 0 Then
                With typAssignedPrintingOption.Email
                    .IsHtmlMail = True
                    .Subject = typEmailDocumentTemplate.Subject
                    ' <<INVOICENO>> always receives the bare OrderNo while <<DOCUMENTNO>> receives
                    ' sDocumentNo, so for an order the two differ by the back-order suffix.
                    .Subject = ReplaceInternalVariable(.Subject, "<<INVOICENO>>", typSalesOrder.OrderNo, typConnection)
                    .Subject = ReplaceInternalVariable(.Subject, "<<DOCUMENTNO>>", sDocumentNo, typConnection)

                    If typCustomer.EmailAddress = "" Then
                        ' The prospect is used only for quotes with a ProspectID above zero; an
                        ' order is always mailed to the customer, even if ProspectID is set.
                        If typSalesOrder.ProspectID > 0 And bIsQuote Then
                            typCustomer = clsEmail.GetEmail(ReferenceType.PROSPECT, typSalesOrder.ProspectID, typEmailDocumentTemplate.ReceiverEmailTypeID, typConnection)

                        Else
                            typCustomer = clsEmail.GetEmail(ReferenceType.DEBTOR, typSalesOrder.CustomerID, typEmailDocumentTemplate.ReceiverEmailTypeID, typConnection)
                        End If
                    End If


                    .Receiver = typCustomer.EmailAddress
                    .Body = typEmailDocumentTemplate._TemplateContent_TXT.ToString
                    .Body = ReplaceInternalVariable(.Body, "%EmailTypeName%", typCustomer.Description, typConnection)

                    .BCC = typEmailDocumentTemplate.BCCEmail
                    .CC = typEmailDocumentTemplate.CCEmail
                    .ShowSaveAsDialogBeforeMailing = False

                End With

                With typAssignedPrintingOption.ExportOptions
                    .Filename = typEmailDocumentTemplate.Filename
                    ' The filename gets the same two substitutions as the subject and is validated
                    ' only afterwards.
                    .Filename = ReplaceInternalVariable(.Filename, "<<INVOICENO>>", typSalesOrder.OrderNo, typConnection)
                    .Filename = ReplaceInternalVariable(.Filename, "<<DOCUMENTNO>>", sDocumentNo, typConnection)


                    .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                    .FilePath = typEmailDocumentTemplate.DefaultPath
                    .ShowSaveAsDialogBeforeExport = True
                End With

                With typAssignedPrintingOption.EmailSend
                    .EmailTemplateName = typEmailDocumentTemplate.TemplateName
                    ' Copies the final validated filename, so it must stay after the export block.
                    .DocumentName = typAssignedPrintingOption.ExportOptions.Filename
                    .ReplyTo = typEmailDocumentTemplate.ReplyTo
                End With
                typPrintingOptions = typAssignedPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        ' Returns the default options, the cloud-filled object, or the template-filled object,
        ' depending on which assignments ran before any exception.
        Return typPrintingOptions
    End Function
End Class
