' Prints manual invoices and credit notes, either one invoice at a time, as a batch to a printer,
' or to PDF files. Each public entry point first gets the invoice's record type and uses
' GetReportName to pick the report. It then calls GetMultipleCopies, which fills the shared fields
' _dtsCopies and _iCopies. Next it fills a hashtable of report placeholders and prints once for
' each configured copy type, or once with an empty copy type. After printing, the invoice's
' printed flag is set, and exceptions go to the connection's error handler instead of reaching the
' caller.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports Print_Preview
Imports System.Drawing.Printing

Friend Class clsManualInvoicePrint
    Implements IDisposable

    ''' <summary>
    ''' Holds the copy-type rows whose Description column becomes the %copytype% placeholder. Only
    ''' GetMultipleCopies assigns it, and only when the multiple-copies setting is Yes.
    ''' </summary>
    Private _dtsCopies As DataSet
    ''' <summary>
    ''' The number of rows in _dtsCopies, or 0 when multiple copies are switched off. A value of
    ''' zero selects the single-print branch in every print method.
    ''' </summary>
    Private _iCopies As Integer

    ''' <summary>
    ''' When pstSettings is Nothing, the report goes through clsPrinting.Print with page setup
    ''' options looked up for the record type. Otherwise it goes straight to the supplied printer
    ''' settings through PrintToPrinter.
    ''' </summary>
    Public Sub PrintInvoice(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal pstSettings As PrinterSettings = Nothing)
        Try
            Dim hshValues As New Hashtable
            Dim poPrintingOptions As New PrintingOptions
            Dim ppvPreview As New PrintPreview(False)
            Dim strReportName As String = ""

            Dim manInvDefaultValueVar As New clsDefaultValueVar(typConnection, "INVOICE")

            ' get the invoice type - credit, debtor, etc
            Dim eInvRecType As eInvoiceRecordType = clsInvoice.GetInvoiceRecordType_ByInvoiceID(lInvoiceID, typConnection)
            ' The record type must be known first, because both the report name and the page setup
            ' options below depend on it.
            strReportName = GetReportName(eInvRecType, typConnection)

            ' This call must come before the copy loop, because the loop reads the _dtsCopies and
            ' _iCopies fields it sets.
            GetMultipleCopies(typConnection)

            ' When the INVOICE category's force-print default equals the Yes ID, the user must
            ' confirm a print dialog. Cancelling it leaves the method before anything prints and
            ' before the printed flag is set.
            If manInvDefaultValueVar.GetValue_DefaultValue("INVOICE_FORCE_PRINT") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) Then
                'ShowPrintDialog copied/amended from Print_preview.preview
                If ppvPreview.ShowPrintDialog(pstSettings) = Windows.Forms.DialogResult.OK Then
                    ' If the user asked for more than one copy, a warning is shown and the count
                    ' is reset to 1. Extra copies then come only from the copy-type loop.
                    If pstSettings.Copies > 1 Then
                        typConnection.chlHandler.MLMsg_Handler("clsManualInvoicePrint_1", MsgBoxStyle.Exclamation)
                    End If
                    pstSettings.Copies = 1
                Else
                    Exit Sub
                End If
            End If

            hshValues("%invoiceid%") = lInvoiceID
            ' The enum values are passed as placeholders so the report can compare the invoice's
            ' type against them.
            hshValues("%type_enum_quote%") = eInvoiceRecordType.Quote
            hshValues("%type_enum_invoice%") = eInvoiceRecordType.Invoice
            hshValues("%type_enum_creditnotes%") = eInvoiceRecordType.CreditNotes
            hshValues("%type_enum_serviceinvoice%") = eInvoiceRecordType.ServiceInvoice
            hshValues("%type_enum_servicecreditnote%") = eInvoiceRecordType.ServiceCreditNote

            If _iCopies > 0 Then

                For i As Integer = 0 To _dtsCopies.Tables(0).Rows.Count - 1
                    hshValues("%copytype%") = _dtsCopies.Tables(0).Rows(i).Item("Description").ToString

                    'Apply page setup options ie. landscape/portrait Bug 15827
                    If pstSettings Is Nothing Then
                        ' Record types not listed here, such as Quote, keep the PrintingOptions
                        ' created at the top of the method. The single-copy branch below has a
                        ' Case Else that uses GetInvoicePrintingOption instead.
                        Select Case eInvRecType
                            Case eInvoiceRecordType.Invoice
                                poPrintingOptions = clsPrintingOption.GetDebtorInvoicePrintingOption(lInvoiceID, typConnection)
                            Case eInvoiceRecordType.ServiceInvoice
                                poPrintingOptions = clsPrintingOption.GetDebtorServiceInvoicePrintingOption(lInvoiceID, typConnection)
                            Case eInvoiceRecordType.CreditNotes
                                poPrintingOptions = clsPrintingOption.GetDebtorCreditNotesPrintingOption(lInvoiceID, typConnection)
                            Case eInvoiceRecordType.ServiceCreditNote
                                poPrintingOptions = clsPrintingOption.GetDebtorServiceCreditNotesPrintingOption(lInvoiceID, typConnection)
                        End Select
                        clsPrinting.Print(strReportName, typConnection, hshValues, poPrintingOptions)
                    Else
                        clsPrinting.PrintToPrinter(strReportName, pstSettings, typConnection, hshValues)
                    End If

                Next
            Else
                hshValues("%copytype%") = ""
                'Apply page setup options ie. landscape/portrait Bug 15827
                If pstSettings Is Nothing Then
                    Select Case eInvRecType
                        Case eInvoiceRecordType.Invoice
                            poPrintingOptions = clsPrintingOption.GetDebtorInvoicePrintingOption(lInvoiceID, typConnection)
                        Case eInvoiceRecordType.ServiceInvoice
                            poPrintingOptions = clsPrintingOption.GetDebtorServiceInvoicePrintingOption(lInvoiceID, typConnection)
                        Case eInvoiceRecordType.CreditNotes
                            poPrintingOptions = clsPrintingOption.GetDebtorCreditNotesPrintingOption(lInvoiceID, typConnection)
                        Case eInvoiceRecordType.ServiceCreditNote
                            poPrintingOptions = clsPrintingOption.GetDebtorServiceCreditNotesPrintingOption(lInvoiceID, typConnection)
                        Case Else
                            poPrintingOptions = clsPrintingOption.GetInvoicePrintingOption(lInvoiceID, typConnection)
                    End Select
                    clsPrinting.Print(strReportName, typConnection, hshValues, poPrintingOptions)
                Else
                    clsPrinting.PrintToPrinter(strReportName, pstSettings, typConnection, hshValues)
                End If

            End If

            ' This runs only after printing finishes without an exception, because the Catch block
            ' skips it.
            clsInvoice.UpdatePrintedFlag(lInvoiceID, YesNoType.Yes, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the invoices to the print preview page
    ''' </summary>
    ''' <param name="dicInvoiceIDs">Dictionary of InvoiceID as KEY and InvoiceNo as VALUE</param>
    ''' <param name="prgProgress">Progress bar to display progress</param>
    ''' <param name="lblProgress">Label to show progress value</param>
    ''' <param name="typConnection">Connection Object</param>
    Public Sub PrintBatchInvoices(ByVal dicInvoiceIDs As Dictionary(Of Long, String), ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As clsConnectionVars, Optional ByVal bPrintToPDF As Boolean = False, Optional ByVal sPdfOutputFolder As String = "")
        ' The batch version shows one print dialog for the whole run. It reuses those printer
        ' settings for every invoice and every copy.
        Try
            Dim hshValues As New Hashtable
            Dim pstSettings As New PrinterSettings
            Dim ppvPreview As New PrintPreview(False)
            Dim strReportName As String = ""

            'Determine the filename to be used (if applicable)
            Dim sPdfFilename As String = ""

            ' Counts finished invoices for the progress label, separately from the progress bar's
            ' own value.
            Dim lngProgressCount As Integer = 0
            Dim eInvRecType As eInvoiceRecordType
            GetMultipleCopies(typConnection)

            'Prompt print dialog
            If bPrintToPDF = False Then
                ' The dialog is skipped when printing to PDF, so pstSettings is used only for
                ' printer output.
                If ppvPreview.ShowPrintDialog(pstSettings) <> Windows.Forms.DialogResult.OK Then
                    Exit Sub
                End If
            End If

            'Initialise progressbar
            prgProgress.Value = 0
            ' The progress maximum counts invoices, not printed copies.
            prgProgress.Maximum = dicInvoiceIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dicInvoiceIDs.Count

            'Loop through each invoiceid and print the invoice
            For Each lInvoiceID As Long In dicInvoiceIDs.Keys
                ' The record type and report name are found again for each invoice, so one batch
                ' can mix invoices and credit notes.
                eInvRecType = clsInvoice.GetInvoiceRecordType_ByInvoiceID(lInvoiceID, typConnection)
                strReportName = GetReportName(eInvRecType, typConnection)

                ' The hashtable is shared across the whole loop. Each pass overwrites every key,
                ' including %copytype%, so no value is left over from the previous invoice.
                hshValues("%invoiceid%") = lInvoiceID
                hshValues("%type_enum_quote%") = eInvoiceRecordType.Quote
                hshValues("%type_enum_invoice%") = eInvoiceRecordType.Invoice
                hshValues("%type_enum_creditnotes%") = eInvoiceRecordType.CreditNotes
                hshValues("%type_enum_serviceinvoice%") = eInvoiceRecordType.ServiceInvoice
                hshValues("%type_enum_servicecreditnote%") = eInvoiceRecordType.ServiceCreditNote

                If _iCopies > 0 Then
                    Dim sCopyType As String = ""

                    For i As Integer = 0 To _dtsCopies.Tables(0).Rows.Count - 1
                        sCopyType = _dtsCopies.Tables(0).Rows(i).Item("Description").ToString
                        hshValues("%copytype%") = sCopyType

                        If bPrintToPDF = True Then
                            ' The dictionary value for this invoice is split on the delimiter, and
                            ' the file name is built from pieces one and three. For example,
                            ' pieces "A", "B", "C" with copy type "Copy" give "A - C - Copy.PDF".
                            ' If the split yields fewer than three pieces, the name is empty and
                            ' this copy produces no PDF.
                            sPdfFilename = GetPdfFilename(dicInvoiceIDs(lInvoiceID), Chr(1), typConnection, sCopyType)
                            If sPdfFilename <> "" Then
                                ' The folder and file name are joined with no separator, so
                                ' sPdfOutputFolder must already end with one.
                                clsPrinting.PrintToPDF(sPdfOutputFolder & sPdfFilename, strReportName, typConnection, hshValues)
                            End If
                        Else
                            clsPrinting.PrintToPrinter(strReportName, pstSettings, typConnection, hshValues)
                        End If

                    Next
                Else

                    hshValues("%copytype%") = ""

                    If bPrintToPDF = True Then
                        sPdfFilename = GetPdfFilename(dicInvoiceIDs(lInvoiceID), Chr(1), typConnection, "")
                        If sPdfFilename <> "" Then
                            clsPrinting.PrintToPDF(sPdfOutputFolder & sPdfFilename, strReportName, typConnection, hshValues)
                        End If
                    Else
                        clsPrinting.PrintToPrinter(strReportName, pstSettings, typConnection, hshValues)
                    End If

                End If

                ' The printed flag is set for each invoice the loop reaches, including one whose
                ' PDF was skipped because its file name came back empty.
                clsInvoice.UpdatePrintedFlag(lInvoiceID, YesNoType.Yes, typConnection)

                prgProgress.Increment(1)
                lngProgressCount += 1
                lblProgress.Text = lngProgressCount & " / " & dicInvoiceIDs.Count
                ' DoEvents lets the progress bar and label repaint while the loop keeps the UI
                ' thread busy.
                Application.DoEvents()
            Next

            ' Forces the bar to show full once the loop ends.
            prgProgress.Value = prgProgress.Maximum
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only if every PDF for the invoice was written. An empty sFilename returns False
    ''' without printing anything.
    ''' </summary>
    Public Function PrintInvoiceToPDF(ByVal lInvoiceID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String, ByVal typConnection As clsConnectionVars) As Boolean
        PrintInvoiceToPDF = False

        Try
            If sFilename <> "" Then

                Dim hshValues As New Hashtable
                Dim strReportName As String = ""

                ' get the invoice type - credit, debtor, etc
                Dim eInvRecType As eInvoiceRecordType = clsInvoice.GetInvoiceRecordType_ByInvoiceID(lInvoiceID, typConnection)
                strReportName = GetReportName(eInvRecType, typConnection)

                GetMultipleCopies(typConnection)

                hshValues("%invoiceid%") = lInvoiceID
                hshValues("%type_enum_quote%") = eInvoiceRecordType.Quote
                hshValues("%type_enum_invoice%") = eInvoiceRecordType.Invoice
                hshValues("%type_enum_creditnotes%") = eInvoiceRecordType.CreditNotes
                hshValues("%type_enum_serviceinvoice%") = eInvoiceRecordType.ServiceInvoice
                hshValues("%type_enum_servicecreditnote%") = eInvoiceRecordType.ServiceCreditNote

                If _iCopies > 0 Then
                    Dim sCopyType As String = ""
                    ' The result starts as True and becomes False at the first failed copy, which
                    ' also stops any remaining copies. The printed flag is then set only if all
                    ' copies succeeded.
                    PrintInvoiceToPDF = True

                    For i As Integer = 0 To _dtsCopies.Tables(0).Rows.Count - 1
                        sCopyType = _dtsCopies.Tables(0).Rows(i).Item("Description").ToString

                        hshValues("%copytype%") = sCopyType

                        ' The copy type is appended straight onto sFilename with no separator or
                        ' extension. For example, "INV100" with "Customer" becomes the folder
                        ' followed by "INV100Customer".
                        If clsPrinting.PrintToPDF(sPdfOutputFolder & sFilename & sCopyType, strReportName, typConnection, hshValues) = False Then
                            PrintInvoiceToPDF = False
                            Exit For
                        End If

                    Next

                    If PrintInvoiceToPDF = True Then
                        clsInvoice.UpdatePrintedFlag(lInvoiceID, YesNoType.Yes, typConnection)
                    End If

                Else
                    hshValues("%copytype%") = ""

                    If clsPrinting.PrintToPDF(sPdfOutputFolder & sFilename, strReportName, typConnection, hshValues) = True Then
                        clsInvoice.UpdatePrintedFlag(lInvoiceID, YesNoType.Yes, typConnection)
                        PrintInvoiceToPDF = True
                    End If

                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Makes sure a caller sees False even if the exception happened after the result was
            ' set to True.
            PrintInvoiceToPDF = False
        End Try

    End Function

    ''' <summary>
    ''' Builds "first piece - third piece[ - copy type].PDF" from a delimited string. It returns an
    ''' empty string when there are too few pieces or an exception occurs.
    ''' </summary>
    Private Function GetPdfFilename(ByVal sDelimitedContent As String, ByVal chrDelimiter As Char, ByVal typConnection As clsConnectionVars, Optional ByVal sCopyType As String = "") As String
        GetPdfFilename = ""
        Dim arrContent As String()

        Try
            arrContent = sDelimitedContent.Split(chrDelimiter)

            If IsArray(arrContent) Then
                If arrContent.Length > 2 Then

                    GetPdfFilename = arrContent(0) & " - " & arrContent(2).ToString

                    If sCopyType <> "" Then
                        GetPdfFilename &= " - " & sCopyType
                    End If

                    GetPdfFilename &= ".PDF"

                    ' The whole name, including " - " and ".PDF", is passed through
                    ' GetValidFilename before it is returned.
                    GetPdfFilename = clsCommonFunctions.GetValidFilename(GetPdfFilename, typConnection)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Reads the MANUAL_INVOICE category, unlike the force-print check in PrintInvoice, which reads
    ''' INVOICE. Each print method calls this again, so a change to the settings is picked up on the
    ''' next print.
    ''' </summary>
    Public Sub GetMultipleCopies(ByVal typConnection As clsConnectionVars)
        Try
            Dim manInvDefaultValueVar As New clsDefaultValueVar(typConnection, "MANUAL_INVOICE")

            If manInvDefaultValueVar.GetValue_DefaultValue("MULTIPLE_MAN_INVOICE") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) Then
                ' Copy types come from the MAN_INVOICE_COPIES parameter list. Each row becomes one
                ' printed copy.
                _dtsCopies = typConnection.prmParameters.GetParamDataset("MAN_INVOICE_COPIES", True, True)
                ' A result of -1 from DatasetIsEmpty is reported as an error. Exiting here skips
                ' the assignment below, so _iCopies keeps whatever value an earlier call left.
                If typConnection.dbcConnector.DatasetIsEmpty(_dtsCopies) = -1 Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Sub
                End If
                _iCopies = _dtsCopies.Tables(0).Rows.Count
            Else
                ' Resetting to zero sends the callers down the single-print branch, whatever
                ' _dtsCopies still holds.
                _iCopies = 0
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the MAN_INVOICE_REPORTFORMAT parameter whose TextField2 matches the record type and
    ''' takes the report name from its TextField1. A blank value or an exception falls back to the
    ''' default name.
    ''' </summary>
    Public Function GetReportName(ByVal eInvRecType As eInvoiceRecordType, ByVal typConnection As clsConnectionVars) As String
        Dim strReportName As String = "TMS_ManualInvoice" ' the default report name


        Try
            Dim strParamReportName As String = ""
            strParamReportName = typConnection.prmParameters.GetParamClass("MAN_INVOICE_REPORTFORMAT", SearchParam_SortByTypes.TextField2, eInvRecType).TextField1

            ' if the report name comes back a blank string then default to the original report name
            If strParamReportName <> "" Then
                strReportName = strParamReportName
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReportName
    End Function

    ''' <summary>
    ''' Holds no resources of its own. It only records that disposal has taken place.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub


#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this object, since Dispose has
        ' already been called.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
