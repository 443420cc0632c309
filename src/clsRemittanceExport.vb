' Exports creditor payment remittances as text files built from templates. ExportBatchRemittance
' (one folder, automatic file names) and ExportRemittance (one file picked in a save dialog) both
' load the payment header and creditor, then call ExportDetails. ExportDetails queries the payment
' lines through GetPaymentLines and writes one header line from GetHeaderDetails followed by the
' detail block from GetLineDetails. Both builders take their templates from GetSectionData, which
' keeps the parameter rows in shared fields and reloads them when the current language changes.
' Company info is also cached in a shared field after the first header is built.
Imports ICS_Security.clsSecurity
Imports DBConnector.clsDBConnector
Imports CentralHandlerLibrary.Handler
Imports ICS_Enums.ICS_Enums
Imports System.Text

Public Class clsRemittanceExport

    ''' <summary>
    ''' Language the cached format view was loaded for; GetSectionData compares it with the current
    ''' language on every call to decide whether to reload.
    ''' </summary>
    Private Shared _lLastLanguageID As Long
    ''' <summary>
    ''' Cached format rows shared by all exports; GetSectionData changes its RowFilter on every
    ''' lookup, so each caller must read the row straight after filtering.
    ''' </summary>
    Private Shared _dtvFormats As DataView
    ''' <summary>
    ''' Loaded on the first header and never refreshed afterwards, so later changes to company
    ''' details only appear in a new process.
    ''' </summary>
    Private Shared _typCompanyInfo As cls_CompanyInfo

    ''' <summary>
    ''' If sChequeNos is supplied it is indexed in step with lPaymentID, so it needs at least as
    ''' many entries; a shorter array throws inside the loop and ends up in the Catch.
    ''' </summary>
    Public Shared Sub ExportBatchRemittance(ByVal lPaymentID() As Long, ByVal typConnection As clsConnectionVars, Optional ByVal sChequeNos() As String = Nothing)
        Try

            Dim fdSelectFolder As New FolderBrowserDialog
            Dim sDirectoryName As String = ""
            Dim sFilename As String = ""
            Dim fpsRemittances As clsCreditor = New clsCreditor
            Dim typCreditors As cls_Creditor = New cls_Creditor
            Dim typPayment As cls_FMS_CreditorPaymentsHeader
            Dim i As Integer
            Dim bCancel As Boolean

            Dim sPayCheq As String = ""

            'Uses Folder Browser to select save directory. 
            With fdSelectFolder
                .Description = "Please select destination directory:"
                .SelectedPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal)
                ' Cancelling here returns before any payment is read or any file is written.
                If .ShowDialog = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If

                sDirectoryName = .SelectedPath
            End With

            ' An empty lPaymentID array skips the loop, leaves bCancel False and shows no message.
            For i = 0 To lPaymentID.Length - 1
                'Get header properties
                typPayment = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lPaymentID(i), typConnection)
                'Get supplier properties
                fpsRemittances.GetDetails(typPayment.CreditorID, typCreditors.Code, typCreditors.Name, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                'The file will now only be save under a default name.
                sFilename = "REMITT_" & typCreditors.Code & "_" & typPayment.PaymentDate.ToString("dd MMM yyyy") & ".csv"
                ' The date format yields a day, an abbreviated month name and a year separated by
                ' spaces, so the name is passed through GetValidFileName before use.
                sFilename = gcmlFunction.GetValidFileName(sFilename)
                'This facilitates the adding of a version number to a file in the case that it already exists.
                If System.IO.File.Exists(sDirectoryName & "\" & sFilename) Then
                    ' Worked case: if REMITT_X.csv and REMITT_X_1.csv both exist, the loop stops
                    ' at 2 and the file becomes REMITT_X_2.csv. Two payments for the same creditor
                    ' and date in one batch get separate files, because the first one is already
                    ' on disk when the second is named.
                    Dim number As Integer = 1
                    sFilename = sFilename.Replace(".csv", "")
                    While System.IO.File.Exists(sDirectoryName & "\" & sFilename & "_" & number & ".csv")
                        number += 1
                    End While
                    sFilename = sFilename & "_" & number & ".csv"
                End If

                'Sets the sChequeNo Variable from Cheque Payment Form. In the case of visit EFT payments without cheques, it will either specify EFT or quote the Financial Institution reference number (typPayment.Reference)
                If sChequeNos Is Nothing Then
                    ' A blank cheque number later makes GetHeaderDetails pick the HEADER template
                    ' instead of CHEQUE_HEADER.
                    If typPayment.ChequeID > 0 Then
                        sPayCheq = clsCheque.GetCheque(typPayment.ChequeID, typConnection).ChequeNo
                    Else
                        sPayCheq = ""
                    End If
                Else
                    ' A supplied array always takes precedence, even where its entry is empty, so
                    ' no cheque lookup is done in that case.
                    sPayCheq = sChequeNos(i)
                End If

                ' ExportDetails returns True only when the file was written; a payment with no
                ' lines or a write error returns False.
                bCancel = ExportDetails(typPayment, sDirectoryName & "\" & sFilename, typCreditors, sPayCheq, typConnection)

                'We only want to exit the loop if it failed.
                If bCancel = False Then Exit For
            Next

            ' bCancel is still True only when every payment was written, so the message shows only
            ' after a complete batch.
            If bCancel Then
                typConnection.chlHandler.MLMsg_Handler("clsRemittanceExport_1", MsgBoxStyle.Exclamation)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the batch export, the cheque number is looked up only when none is passed, the file
    ''' name comes from a save dialog, and the result of ExportDetails is ignored, so no message
    ''' follows a successful export.
    ''' </summary>
    Public Shared Sub ExportRemittance(ByVal lPaymentID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal sChequeNo As String = "")
        Try
            Dim sFilename As String = ""
            Dim fdSaveFile As New SaveFileDialog
            Dim fpsRemittances As clsCreditor = New clsCreditor
            Dim typPayment As cls_FMS_CreditorPaymentsHeader
            Dim typCreditors As cls_Creditor = New cls_Creditor

            typPayment = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lPaymentID, typConnection)
            'Get the supplier' details for the header.
            fpsRemittances.GetDetails(typPayment.CreditorID, typCreditors.Code, typCreditors.Name, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            'Sets the sChequeNo Variable from Cheque Payment Form. In the case of visit EFT payments without cheques, it will either specify EFT or quote the Financial Institution reference number (typPayment.Reference)
            If sChequeNo = "" And typPayment.ChequeID > 0 Then sChequeNo = clsCheque.GetCheque(typPayment.ChequeID, typConnection).ChequeNo
            ' The default name is built the same way as in the batch export, but no version suffix
            ' is added here; the user chooses the final name in the dialog.
            sFilename = "REMITT_" & typCreditors.Code & "_" & typPayment.PaymentDate.ToString("dd MMM yyyy") & ".csv"
            sFilename = gcmlFunction.GetValidFileName(sFilename)
            fdSaveFile.FileName = sFilename
            fdSaveFile.Title = "Select export file name"
            fdSaveFile.DefaultExt = "csv"
            ' The file content is identical whichever filter is chosen; only the extension of the
            ' name differs.
            fdSaveFile.Filter = "Unicode Tab Delimited (*.csv)|*.csv|Unicode Text Files (*.txt)|*.txt|All files (*.*)|*.*"

            If fdSaveFile.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            Else
                sFilename = fdSaveFile.FileName
            End If

            ExportDetails(typPayment, sFilename, typCreditors, sChequeNo, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without creating a file when the payment has no lines. Otherwise it replaces
    ''' any existing file with the header line followed by the detail block. Because the detail
    ''' block already ends in a line break and is written with WriteLine, the file ends with an
    ''' empty line.
    ''' </summary>
    Private Shared Function ExportDetails(ByVal typPayment As cls_FMS_CreditorPaymentsHeader, ByVal sFilename As String, ByVal typCreditor As cls_Creditor, ByVal sChequeNo As String, ByVal typConnection As clsConnectionVars) As Boolean

        Dim dts As DataSet
        Dim swWriter As System.IO.StreamWriter

        Try
            dts = GetPaymentLines(typPayment.ID, typConnection)
            'First thing to do is if there are no lines then exit.
            If typConnection.dbcConnector.DatasetIsEmpty(dts) = TriState.True Then
                Return False
            End If

            ' False means overwrite rather than append; UnicodeEncoding writes UTF-16
            ' little-endian text with a byte order mark.
            swWriter = New System.IO.StreamWriter(sFilename, False, New UnicodeEncoding())
            swWriter.WriteLine(GetHeaderDetails(typPayment, typCreditor, sChequeNo, typConnection))
            swWriter.WriteLine(GetLineDetails(dts, typConnection))

            swWriter.Close()

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string on error, and a blank line when the chosen template is missing,
    ''' because GetSectionData then returns an empty string.
    ''' </summary>
    Private Shared Function GetHeaderDetails(ByVal typPayment As cls_FMS_CreditorPaymentsHeader, ByVal typCreditor As cls_Creditor, ByVal sChequeNo As String, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""

        Try
            Dim strReturn As New StringBuilder

            If _typCompanyInfo Is Nothing Then
                _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            End If

            If sChequeNo <> "" Then
                strReturn.Append(GetSectionData("CHEQUE_HEADER", typConnection))
            Else
                strReturn.Append(GetSectionData("HEADER", typConnection))
            End If

            ' Each Replace changes every occurrence of the tag; a tag the template does not
            ' contain is simply ignored.
            strReturn.Replace("%CompanyName%", _typCompanyInfo.Name)
            strReturn.Replace("%CreditorCode%", typCreditor.Code)
            strReturn.Replace("%CreditorName%", typCreditor.Name)
            strReturn.Replace("%PaymentDate%", typConnection.mlpProcessor.FormatDate(typPayment.PaymentDate, "DATE_Medium"))
            strReturn.Replace("%ChequeNo%", sChequeNo)
            sReturn = strReturn.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Each row appends the DETAIL template and a CRLF, and then runs Replace over the whole
    ''' builder. Earlier rows have already had their tags replaced, so only the newest copy still
    ''' holds tags. For two rows the result is row1 CRLF row2 CRLF. On error an empty string is
    ''' returned.
    ''' </summary>
    Private Shared Function GetLineDetails(ByVal dtsLines As DataSet, ByVal typConnection As clsConnectionVars) As String
        Dim sLineDetails As String = ""

        Try
            Dim strFormat As New StringBuilder
            Dim i As Integer
            Dim dOpeningBalance As Decimal
            Dim dClosingBalance As Decimal
            Dim sSectionDetail As String = ""
            Dim dr As DataRow

            'Load Detail into new string
            sSectionDetail = GetSectionData("DETAIL", typConnection)
            'Step through the line items
            For i = 0 To dtsLines.Tables(0).Rows.Count - 1
                'Copy the line format
                strFormat.Append(sSectionDetail)
                strFormat.Append(vbCrLf)
                dr = dtsLines.Tables(0).Rows(i)
                ' Balances come from the transaction join and are read through their text form.
                dOpeningBalance = gcmlFunction.GetValue(dr("OpeningBalanceAmount").ToString, 6)
                dClosingBalance = gcmlFunction.GetValue(dr("ClosingBalanceAmount").ToString, 6)

                'Replace format tags with values
                strFormat.Replace("%TypeDesc%", dr("DocumentTypeName").ToString)
                ' REF_DATE is NULL for document types outside the query's CASE list, and for these
                ' the date is left blank.
                If Not IsDBNull(dr("REF_DATE")) Then
                    strFormat.Replace("%Date%", typConnection.mlpProcessor.FormatDate(CDate(dr("REF_DATE")), "DATE_Medium"))
                Else
                    strFormat.Replace("%Date%", "")
                End If
                strFormat.Replace("%DocumentNo%", dr("DocumentNo").ToString)
                strFormat.Replace("%ReferenceNo%", dr("Reference").ToString)
                strFormat.Replace("%OpeningBalance%", typConnection.mlpProcessor.FormatNumber(CDbl(dOpeningBalance), "Currency"))
                strFormat.Replace("%ClosingBalance%", typConnection.mlpProcessor.FormatNumber(CDbl(dClosingBalance), "Currency"))
                ' The query aliases this column AMOUNT_PAID; DataRow column lookup ignores case by
                ' default, so the differing case still matches.
                strFormat.Replace("%Amount%", typConnection.mlpProcessor.FormatNumber(CDbl(dr("Amount_Paid")), "Currency"))

            Next

            Return strFormat.ToString


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sLineDetails

    End Function

    ''' <summary>
    ''' Returns the template text stored in TextField4 of the format row whose Code equals the
    ''' section name. The row must match exactly once; no match or several matches give an empty
    ''' string.
    ''' </summary>
    Private Shared Function GetSectionData(ByVal sSectionName As String, ByVal typConnection As clsConnectionVars) As String

        Dim strTemp As String = ""

        Try
            ' The format rows are reloaded when nothing is cached yet or when the current language
            ' has changed since the last load.
            If _dtvFormats Is Nothing Or _lLastLanguageID <> Mod_GlobalVariables.sysInfo.CurrentLanguageID Then
                _dtvFormats = typConnection.prmParameters.GetParamDataView("REMITTANCE_EXPORT_FORMAT", True, False)
                If _dtvFormats Is Nothing Then
                    ' The language ID is not updated on this path, so the next call tries the load
                    ' again.
                    Return ""
                End If
                _lLastLanguageID = Mod_GlobalVariables.sysInfo.CurrentLanguageID
            End If
            ' The filter expression is built through the connector helper rather than by inserting
            ' the raw section name.
            _dtvFormats.RowFilter = "Code = " & typConnection.dbcConnector.Str2RowFilter(sSectionName)
            If _dtvFormats.Count = 1 Then strTemp = _dtvFormats(0)("TextField4").ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strTemp

    End Function

    ''' <summary>
    ''' Returns one row per payment line, ordered by line ID. Doc_Type.Numfield1 chooses which table
    ''' supplies the document number, reference and date: 8 and 10 use the invoice, 9 another
    ''' payment header, 11 a journal (no reference), 14 the initial load (no reference), and any
    ''' other value gives blanks and a NULL date. Opening and closing balances come from the
    ''' creditor transaction that matches the document, the payment and the document type.
    ''' </summary>
    Private Shared Function GetPaymentLines(ByVal lPaymentID As Long, ByVal typConnection As clsConnectionVars) As DataSet

        Dim dtsRecords As New DataSet

        Try

            Dim sSQL As String = ""

            sSQL += "SELECT "
            sSQL += " PaymentHeader.TotalAmount AS [TOTAL_AMOUNT] "
            sSQL += " , PaymentLine.AmountPaid AS [AMOUNT_PAID]"
            sSQL += " , Doc_Type.Description AS [DocumentTypeName]"
            sSQL += " , CASE WHEN Doc_Type.Numfield1 = 8 THEN "
            sSQL += "			Invoice.InvoiceNo"
            sSQL += "   WHEN Doc_Type.Numfield1 = 9 THEN"
            sSQL += "			CR_UNALLOCATE.PaymentNo"
            sSQL += "	WHEN Doc_Type.NumField1 = 10 THEN"
            sSQL += "			Invoice.InvoiceNo"
            sSQL += "	WHEN Doc_Type.NumField1 = 11 THEN"
            sSQL += "			Journal.JournalNo"
            sSQL += "   WHEN Doc_Type.Numfield1 = 14 THEN"
            sSQL += "			InitialLoad.Reference"
            sSQL += "   ELSE"
            sSQL += "	    ''"
            sSQL += "   END AS [DocumentNo]"
            sSQL += " , CASE WHEN Doc_Type.Numfield1 = 8 THEN "
            sSQL += "			Invoice.Reference"
            sSQL += "   WHEN Doc_Type.Numfield1 = 9 THEN"
            sSQL += "			CR_UNALLOCATE.PaymentReference"
            sSQL += "	WHEN Doc_Type.NumField1 = 10 THEN"
            sSQL += "			Invoice.Reference"
            sSQL += "	WHEN Doc_Type.NumField1 = 11 THEN"
            sSQL += "			''"
            sSQL += "   WHEN Doc_Type.Numfield1 = 14 THEN"
            sSQL += "			''"
            sSQL += "   ELSE"
            sSQL += "	    ''"
            sSQL += "   END AS [Reference]"
            sSQL += "   , CASE WHEN Doc_Type.Numfield1 = 8 THEN "
            sSQL += "      Invoice.InvoiceDate"
            sSQL += "   WHEN Doc_Type.Numfield1 = 9 THEN"
            sSQL += "      CR_UNALLOCATE.PaymentDate"
            sSQL += "   WHEN Doc_Type.NumField1 = 10 THEN"
            sSQL += "      Invoice.InvoiceDate "
            sSQL += "   WHEN Doc_Type.NumField1 = 11 THEN"
            sSQL += "      Journal.JournalDate "
            sSQL += "   WHEN Doc_Type.Numfield1 = 14 THEN"
            sSQL += "      InitialLoad.TranDate"
            sSQL += "   ELSE"
            sSQL += "	    NULL"
            sSQL += "   END AS [REF_DATE]"
            sSQL += "   , TXN.OpeningBalanceAmount "
            sSQL += "   , TXN.ClosingBalanceAmount "
            sSQL += "FROM"
            sSQL += "  [FMS_CreditorPaymentsHeader] AS PaymentHeader"
            sSQL += "  LEFT JOIN [FMS_CreditorPaymentsLines] PaymentLine ON PaymentHeader.ID = PaymentLine.CreditorPaymentsHeaderID"
            sSQL += "  LEFT JOIN PARAM AS [DOC_TYPE] ON PaymentLine.DocRefTypeID = Doc_Type.ID "
            sSQL += "  LEFT JOIN PARAM_ML AS [DOC_TYPE_ML] ON ( Doc_Type.ID = Doc_Type_ML.ParamID "
            sSQL += " AND Doc_Type_ML.LanguageID = " & Mod_GlobalVariables.sysInfo.CurrentLanguageID & " )"
            sSQL += "  LEFT JOIN [FMS_CreditorInvoice] AS [Invoice] ON (PaymentLine.DocRefID = Invoice.ID AND Doc_Type.Numfield1 IN (8,10) )"
            sSQL += "  LEFT JOIN [FMS_CreditorInitialLoad] AS [InitialLoad] ON (PaymentLine.DocRefID = InitialLoad.ID AND Doc_Type.Numfield1 = 14)"
            sSQL += "  LEFT JOIN [FMS_CreditorPaymentsHeader] AS [CR_UNALLOCATE] ON (PaymentLine.DocRefID = CR_UNALLOCATE.ID AND Doc_Type.Numfield1 = 9)"
            sSQL += "  LEFT JOIN FMS_CreditorJournal AS Journal ON (PaymentLine.DocRefID = Journal.ID AND Doc_Type.NumField1 = 11) "
            sSQL += "  LEFT JOIN FMS_CreditorTransaction AS TXN ON (TXN.DocumentReferenceID = PaymentLine.DocRefID "
            sSQL += "AND TXN.PaymentReferenceID = PaymentHeader.ID AND TXN.DocumentTypeID = PaymentLine.DocRefTypeID)"
            sSQL += "WHERE PaymentHeader.ID = " & lPaymentID
            sSQL += "ORDER BY PaymentLine.ID"

            dtsRecords = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty result is reported with the connector's last exception, but the dataset is
            ' still returned, and ExportDetails then returns False.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsRecords) = TriState.True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returns the empty DataSet created above when the query throws.
        Return dtsRecords
    End Function

End Class
