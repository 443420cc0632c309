''' <summary>
''' Prints a batch of forms and shows progress as it goes. A batch-level form object is built from
''' the first batch item to learn the report format. For DataWizard every item is printed. For other
''' formats only items with a positive PrintFormID are printed this way, and their invoice IDs are
''' removed from the first legacy argument dictionary. Any IDs still left are passed to a legacy
''' batch printer chosen by the first item's report item. The loop stops at the first failed print,
''' and the Finally block disposes whichever form objects are still held.
''' </summary>
Public Class clsICSForms_Batch

#Region "Batch Print"

    Public Shared Function Print(ByVal typFormsBatchPrintVariables As clsICSForms.BatchVariables,
                                 ByVal typConnection As clsConnectionVars, _
                                 ByVal prgProgress As System.Windows.Forms.ProgressBar, _
                                 ByVal lblProgress As System.Windows.Forms.Label, _
                                 ByVal icoFormIcon As System.Drawing.Icon _
                                ) As Boolean

        Dim bolReturn As Boolean = False
        Dim i As Integer
        Dim objICSFormsBatch As clsICSForms = Nothing
        Dim objICSForms As clsICSForms = Nothing

        Try
            'batch print form
            System.GC.Collect()
            System.GC.Collect()

            ' This object carries the first item's report item and is used to read ReportFormat.
            ' BatchItems must hold at least one item, or the index throws and the Catch reports it
            ' and returns False.
            objICSFormsBatch = New clsICSForms(typConnection, icoFormIcon, typFormsBatchPrintVariables.BatchItems(0).ReportItem, typFormsBatchPrintVariables.OutputDestination)
            Dim objBatchItems As New List(Of clsICSForms.BatchItem)

            objICSFormsBatch.PrinterSettings = typFormsBatchPrintVariables.PrinterSettings
            If objICSFormsBatch.ReportFormat <> enumICSFormsReportFormat.DataWizard Then
                ' The invoice ID of each form-printed item is removed from LegacyArguments(0), so
                ' the legacy printers below only get the rest. For example, with IDs {10, 11, 12},
                ' if the items for 10 and 12 have PrintFormID 5, the dictionary is left holding
                ' {11}.
                For Each typBatchItem In typFormsBatchPrintVariables.BatchItems
                    If typBatchItem.PrintFormID > 0 Then
                        objBatchItems.Add(typBatchItem)
                        ' LegacyArguments(0) must be a Dictionary(Of Long, String), and each such
                        ' item's Criteria must hold "InvoiceID". Removing a key that is not
                        ' present does nothing.
                        CType(typFormsBatchPrintVariables.LegacyArguments(0), Dictionary(Of Long, String)).Remove(CLng(typBatchItem.Criteria("InvoiceID")))
                    End If
                Next
            End If

            If objICSFormsBatch.ReportFormat = enumICSFormsReportFormat.DataWizard Or objBatchItems.Count > 0 Then
                prgProgress.Value = 0
                ' Maximum and the label total count every batch item, not just the filtered list.
                ' With 3 items of which 2 qualify, the label ends at "2 / 3".
                prgProgress.Maximum = typFormsBatchPrintVariables.BatchItems.Count
                prgProgress.Visible = True
                lblProgress.Visible = True
                lblProgress.Text = "0 / " & typFormsBatchPrintVariables.BatchItems.Count

                If objICSFormsBatch.ReportFormat = enumICSFormsReportFormat.DataWizard Then
                    ' DataWizard skipped the filter above, so the list is still empty here and is
                    ' replaced by all the batch items.
                    objBatchItems = typFormsBatchPrintVariables.BatchItems
                End If
                For Each typBatchitemLoop In objBatchItems
                    With typBatchitemLoop
                        Dim typBatchitem As clsICSForms.BatchItem = typBatchitemLoop
                        ' Each item gets a fresh form object, so its own report item and criteria
                        ' are used. The printer settings are the shared batch settings.
                        objICSForms = New clsICSForms(typConnection, icoFormIcon, typBatchitemLoop.ReportItem, typFormsBatchPrintVariables.OutputDestination)
                        objICSForms.SetReportFormat(typBatchitem.ReportItem)
                        objICSForms.Criteria = typBatchitem.Criteria
                        objICSForms.PrinterSettings = typFormsBatchPrintVariables.PrinterSettings
                        ' A PrintFormID of zero or less is not set, so the object keeps what its
                        ' constructor gave it.
                        If typBatchitem.PrintFormID > 0 Then
                            objICSForms.PrintFormID = typBatchitem.PrintFormID
                        End If
                        bolReturn = objICSForms.Print()
                        System.GC.Collect()
                        System.GC.Collect()
                        ' On failure the object is not disposed here. objICSForms still points to
                        ' it, so the Finally block disposes it. On success it is disposed and set
                        ' to Nothing, so Finally does not dispose it a second time.
                        If Not bolReturn Then
                            Exit For
                        Else
                            objICSForms.Dispose()
                            objICSForms = Nothing
                            prgProgress.Increment(1)
                            i += 1
                            lblProgress.Text = i & " / " & typFormsBatchPrintVariables.BatchItems.Count
                            ' DoEvents lets the progress bar and label repaint while the loop
                            ' runs.
                            System.Windows.Forms.Application.DoEvents()
                        End If
                    End With
                Next
                ' Forces the bar to full even when the loop exited early or printed fewer items
                ' than Maximum counts.
                prgProgress.Value = prgProgress.Maximum

            End If

            ' The legacy path runs only for non-DataWizard formats, and only if invoice IDs are
            ' left after the removals above.
            If objICSFormsBatch.ReportFormat <> enumICSFormsReportFormat.DataWizard Then
                If CType(typFormsBatchPrintVariables.LegacyArguments(0), Dictionary(Of Long, String)).Keys.Count > 0 Then

                    With typFormsBatchPrintVariables
                        ' The legacy printer is chosen from the first item's report item alone, so
                        ' every item in the batch is treated as that kind.
                        If (.BatchItems(0).ReportItem = enumICSFormsReportItem.TMS_CreditNote) Or
                           (.BatchItems(0).ReportItem = enumICSFormsReportItem.TMS_Invoice_Detailed) Or
                           (.BatchItems(0).ReportItem = enumICSFormsReportItem.TMS_Invoice_Consolidated) Then

                            DBStructure.clsDebtorInvoicePrinting.ConsignmentInvoice.PrintBatchInvoices(.LegacyArguments(0), prgProgress, lblProgress, typConnection)

                        ElseIf (.BatchItems(0).ReportItem = enumICSFormsReportItem.WMS_Invoice) Or
                               (.BatchItems(0).ReportItem = enumICSFormsReportItem.WMS_CreditNote) Then

                            ' The WMS printer also takes LegacyArguments(1) and the printer
                            ' settings. The manual-invoice printer below takes LegacyArguments(1)
                            ' and (2).
                            DBStructure.clsWMS_InvoicePrint.PrintBatchInvoices(.LegacyArguments(0), prgProgress, lblProgress, .LegacyArguments(1), typConnection, typFormsBatchPrintVariables.PrinterSettings)

                        ElseIf (.BatchItems(0).ReportItem = enumICSFormsReportItem.Fin_DebtorSalesOrderInvoice) Or
                                (.BatchItems(0).ReportItem = enumICSFormsReportItem.Fin_DebtorSalesOrderCreditNote) Then

                            DBStructure.clsDebtorInvoicePrinting.SalesOrderInvoice.PrintBatchInvoices(.LegacyArguments(0), prgProgress, lblProgress, typConnection)
                        Else
                            DBStructure.clsDebtorInvoicePrinting.ManualInvoice.PrintBatchInvoices(.LegacyArguments(0), prgProgress, lblProgress, typConnection, .LegacyArguments(1), .LegacyArguments(2))
                        End If
                    End With

                End If
            End If

        Catch objException As Exception
            ' Any exception, including one from a legacy printer, is reported through the
            ' connection's handler and turns the result False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
            bolReturn = False
        Finally
            If objICSForms IsNot Nothing Then
                objICSForms.Dispose()
            End If
            If objICSFormsBatch IsNot Nothing Then
                objICSFormsBatch.Dispose()
            End If
        End Try

        ' The result reflects only the form-path prints. It is True when the last form print
        ' succeeded. Legacy printing does not change it, so a batch handled only by the legacy
        ' printers returns False.
        Return bolReturn

    End Function

#End Region

End Class
