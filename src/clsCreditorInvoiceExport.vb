''' <summary>
''' Writes one CSV file of creditor invoice distribution lines for a single export header.
''' GetCreditorInvoiceIDforExport picks the file name from parameters by the header's invoice type
''' and export number, then writes the text built by GetSampleFile. GetSampleFile queries the
''' header's distribution lines and maps each GL location and account through the GL mapping lines.
''' It emits one row per non-tax distribution, with that invoice's tax-account amount in the GST
''' column. Unmapped rows are still written, flagged in the account column, and summed up in one
''' warning.
''' </summary>
Public Class clsCreditorInvoiceExport
  Private Shared _lStatusID As Long

  Shared Function GetCreditorInvoiceIDforExport(lCreditorExportHeaderID As Long, ByVal typConnection As clsConnectionVars) As String
    Try
      Dim msFileName As String = ""
      Dim msFilePath As String = ""
      Dim DefaultFilePrefix As String = ""
      Dim DefaultFileSuffix As String = ""

      Dim DefaultFilePrefixLocalSub As String = ""
      Dim DefaultFileSuffixLocalSub As String = ""

      Dim DefaultFilePath As String = ""

      Dim typCreditorExportHeader As New cls_FMS_CreditorInvoiceExportHeader

      DefaultFilePrefix = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", SearchParam_SortByTypes.Code, "PREFIX_LINEHAUL").TextField1
      DefaultFileSuffix = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", SearchParam_SortByTypes.Code, "SUFFIX_LINEHAUL").TextField1

      DefaultFilePrefixLocalSub = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", SearchParam_SortByTypes.Code, "PREFIX_LOCALSUB").TextField1
      DefaultFileSuffixLocalSub = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", SearchParam_SortByTypes.Code, "SUFFIX_LOCALSUB").TextField1

      ' The file path is this value with the file name appended and no separator added, so the
      ' parameter must already end with one.
      DefaultFilePath = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", SearchParam_SortByTypes.Code, "DEFAULT_EXPORT_PATH").TextField1

      typCreditorExportHeader = clsFMS_CreditorInvoiceExportHeader.GetFMS_CreditorInvoiceExportHeader(lCreditorExportHeaderID, typConnection)

      ' Only Linehaul uses the linehaul prefix and suffix; every other invoice type falls to the
      ' local-sub pair. For example, prefix "LH", export number 42 and an empty suffix give
      ' "LH42.csv".
      If typCreditorExportHeader.Invoice_Type = eCreditor_Export_Type.Linehaul Then

        msFileName = DefaultFilePrefix & typCreditorExportHeader.Export_Number & DefaultFileSuffix & ".csv"

      Else

        msFileName = DefaultFilePrefixLocalSub & typCreditorExportHeader.Export_Number & DefaultFileSuffixLocalSub & ".csv"

      End If


      ' With no export path configured, the user is warned and Exit Try leaves without creating
      ' any file.
      If DefaultFilePath = "" Then
        typConnection.chlHandler.MLMsg_Handler("frmCreditorInvoiceExport_2", MsgBoxStyle.Exclamation, msFilePath)
        Exit Try
      Else
        msFilePath = DefaultFilePath & msFileName
      End If

      If msFilePath = "" Then
        Exit Try
      End If


      ' Passing False makes the writer replace any existing file of that name; WriteLine adds one
      ' more line break after the last row, which already ends in vbNewLine.
      Using myStreamWriter As New System.IO.StreamWriter(msFilePath, False, System.Text.Encoding.UTF8)

        myStreamWriter.WriteLine(GetSampleFile(lCreditorExportHeaderID, msFilePath, typConnection))
        myStreamWriter.Close()

      End Using

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Returns the whole CSV as one string: a header row, then one row per non-tax distribution.
  ''' sFileName is used only in the unmapped-rows warning, and any exception resets the result to an
  ''' empty string.
  ''' </summary>
  Public Shared Function GetSampleFile(ByVal lCreditorExportHeaderID As Long, ByVal sFileName As String, ByVal typConnection As clsConnectionVars) As String

    GetSampleFile = ""

    Try

      Dim sSQL As String = ""
      Dim dvCreditorInvoices As New DataView
      Dim sDescInvoice As String = ""
      Dim sDocTypeInvoice As String = ""

      Dim lTaxGLAcctID As Long
      ' to get tax account 

      Dim sInvNo As String = ""
      Dim decCreditNoteAmount As Decimal

      Dim iErrorCount As Integer = 0
      Dim sLineReference As String = ""
      Dim sErrorLineDetail As String = ""

      ' lTaxGLAcctID is the account compared against every row below; rows on it get no line of
      ' their own but supply the GST Amount of their invoice.
      lTaxGLAcctID = Nothing
      Dim lGLAcctID As Long
      Call gcsiClient.GeneralLedger.SetCreditorTax_GLDetails(lTaxGLAcctID, lGLAcctID)

      sDescInvoice = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", SearchParam_SortByTypes.Code, "Desc_Invoice").TextField1
      sDocTypeInvoice = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", SearchParam_SortByTypes.Code, "Doc_Type_Invoice").TextField1
      sLineReference = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", SearchParam_SortByTypes.Code, "DIST_REFERENCE_INVOICE").TextField1

      sSQL = "Declare @TypeID as bigint"
      sSQL += " Set @TypeID = (Select id from Param where [Param].Param = 'GL_MAPPING_TYPE' and [Param].code = 'GP' )"

      sSQL += " SELECT"
      sSQL += " [FMS_CreditorInvoiceExportlines].[HeaderID] AS [HeaderID]"
      sSQL += ", [FMS_CreditorInvoice].[InvoiceNo] as [InvoiceNo] "
      sSQL += ", [FMS_CreditorInvoice].[GrossAmount] as [TotalAmount] "
      sSQL += ", [CI].[GL_AccountID] as [GL_AccountID] "
      sSQL += ", [CI].[GL_LocationID] as [GL_LocationID] "
      sSQL += ", [FMS_GL_ACCOUNT].[GL_AccountNo] as [GL_AccountNo] "
      sSQL += ", [FMS_GL_Location].[Code] as [GL_Location] "
      sSQL += ", [FMS_GL_MAPPINGLINES].[Extrend_GL_Acct] as [Extrend_GL_Acct] "
      sSQL += ", [FMS_GL_MAPPINGLINES].[Extrend_GL_Loc] as [Extrend_GL_Loc] "
      sSQL += ", [CI].[Amount] AS [Amount] "
      sSQL += ", [CIH].[InvoiceDate] as [InvoiceDate]"
      sSQL += ", [Creditor].[Code] as [CreditorCode]"

      sSQL += "   FROM"
      sSQL += " [FMS_CreditorInvoiceExportlines]"
      sSQL += " left join [FMS_CreditorInvoiceExportHeader] on [FMS_CreditorInvoiceExportHeader].[ID] = [FMS_CreditorInvoiceExportlines].[HeaderID]"
      sSQL += " left join [Param] as [ExportTypeParam] on [ExportTypeParam].[ID] = [FMS_CreditorInvoiceExportHeader].[Export_TypeID]"
      sSQL += " left join [FMS_CreditorInvoice] on [FMS_CreditorInvoice].[ID] = [FMS_CreditorInvoiceExportlines].[CreditorInvID]"
      sSQL += " left join [Param] on ([Param].[NumField1] = [FMS_CreditorInvoiceExportHeader].[Invoice_Type] and [Param].[Param] = 'CREDITOR_EXPORT_TYPE')"
      ' Each export line widens to one row per distribution of its invoice, so an invoice with
      ' three distributions yields three rows sharing InvoiceNo, TotalAmount and CreditorCode.
      sSQL += " left join [FMS_CreditorInvoiceDist] as [CI] on [CI].[CreditorInvoiceID] = [FMS_CreditorInvoiceExportlines].[CreditorInvID]"
      sSQL += " left join [FMS_CreditorInvoice] as [CIH] on [CIH].[ID] = [CI].[CreditorInvoiceID]"

      sSQL += " LEFT JOIN [Creditor] ON [Creditor].[ID] = [CIH].[CreditorID]"
      sSQL += " LEFT JOIN [FMS_GL_ACCOUNT] ON [FMS_GL_ACCOUNT].[ID] = [CI].[GL_AccountID]"
      sSQL += " LEFT JOIN [FMS_GL_Location] ON [FMS_GL_Location].[ID] = [CI].[GL_LocationID]"

      ' A mapping must match both location and account, and come from a 'GP' mapping when that
      ' type exists. If none matches, the Extrend columns are null, and the row is reported as
      ' unmapped.
      sSQL += " LEFT JOIN [FMS_GL_MAPPINGLINES] ON ([CI].[GL_LocationID] = [FMS_GL_MAPPINGLINES].[GL_LocationID] and [CI].[GL_AccountID] = [FMS_GL_MAPPINGLINES].[GL_AccountID] and (@TypeID IS NULL OR [FMS_GL_MAPPINGLINES].[GL_MappingHeaderID] IN (SELECT [ID] FROM [FMS_GL_MAPPINGHEADER] WHERE [GLMappingTypeID] = @TypeID)))"
      sSQL += " LEFT JOIN [FMS_GL_MAPPINGHEADER] ON ([FMS_GL_MAPPINGHEADER].[ID] = [FMS_GL_MAPPINGLINES].[GL_MappingHeaderID] and [FMS_GL_MAPPINGHEADER].[GLMappingTypeID] = @TypeID)"

      sSQL += "   WHERE"
      ' Only distributions with a positive amount on the requested export header are kept, so zero
      ' and negative lines never reach the file.
      sSQL += " [CI].[Amount] > 0 and [FMS_CreditorInvoiceExportlines].[HeaderID] = " & lCreditorExportHeaderID

      ' Sorting by InvoiceNo keeps each invoice's rows together, which the loop relies on to work
      ' out the GST amount once per invoice.
      sSQL += " order by [FMS_CreditorInvoice].[InvoiceNo],[FMS_CreditorInvoiceExportlines].[ID]"


      dvCreditorInvoices = typConnection.dbcConnector.GetDataView(sSQL)

      GetSampleFile = GetSampleFile + "Doc Type,Doc Date,Description,Contractor ID,Doc No.,Invoice Amount,GST Amount,Dist Acct,Dist Amount,Dist Reference" & vbNewLine


      With dvCreditorInvoices

        For i As Integer = 0 To .Count - 1

          ' The GST amount is recomputed only when the invoice number changes: the first row opens
          ' the first group, and later rows rescan only when they start a new invoice.
          If i = 0 Then

            sInvNo = .Item(i).Item("InvoiceNo").ToString
            decCreditNoteAmount = 0

            ' The scan covers every row in the view and keeps the absolute amount of the last
            ' tax-account row for the invoice, or 0 if there is none.
            For k As Integer = 0 To .Count - 1

              ' CDbl cannot convert an empty account ID, so a row with no distribution account
              ' sends control to the Catch and the whole result becomes empty.
              If lTaxGLAcctID = CDbl(.Item(k).Item("GL_AccountID").ToString) And .Item(k).Item("InvoiceNo").ToString = sInvNo Then

                decCreditNoteAmount = Math.Abs(.Item(k).Item("Amount"))

              End If

            Next
          Else

            If sInvNo <> .Item(i).Item("InvoiceNo").ToString Then

              sInvNo = .Item(i).Item("InvoiceNo").ToString
              decCreditNoteAmount = 0

              For k As Integer = 0 To .Count - 1

                If lTaxGLAcctID = CDbl(.Item(k).Item("GL_AccountID").ToString) And .Item(k).Item("InvoiceNo").ToString = sInvNo Then

                  decCreditNoteAmount = Math.Abs(.Item(k).Item("Amount"))

                End If

              Next


            End If


          End If

          ' Example: invoice INV1 with a 100.00 freight row and a 10.00 tax row gives one line,
          ' with GST Amount 10.00 and Dist Amount 100.00.
          If CDbl(.Item(i).Item("GL_AccountID").ToString) <> lTaxGLAcctID Then

            GetSampleFile = GetSampleFile + sDocTypeInvoice
            ' The date is always wrapped in quotes and written as day, month, four-digit year.
            GetSampleFile = GetSampleFile + ",""" + Format(.Item(i).Item("InvoiceDate"), "dd/MM/yyyy").ToString + """"
            ' Description, creditor code and invoice number pass through CsvField; the doc type
            ' and line reference are written as they stand.
            GetSampleFile = GetSampleFile + "," + CsvField(Microsoft.VisualBasic.Left(sDescInvoice, 30))
            GetSampleFile = GetSampleFile + "," & CsvField(.Item(i).Item("CreditorCode").ToString)
            GetSampleFile = GetSampleFile + "," & CsvField(.Item(i).Item("InvoiceNo").ToString)

            GetSampleFile = GetSampleFile + "," + gcmlFunction.GetValue(.Item(i).Item("TotalAmount"), -1).ToString

            GetSampleFile = GetSampleFile + "," + gcmlFunction.GetValue(decCreditNoteAmount, -1).ToString

            ' An empty concatenation means the mapping join found no line, so the account column
            ' carries a message in place of a code and the row is still written.
            If Len(.Item(i).Item("Extrend_GL_Loc").ToString & .Item(i).Item("Extrend_GL_Acct").ToString) = 0 Then
              GetSampleFile = GetSampleFile + ",No data match in the mapping list."
              ' Only the first ten unmapped rows are listed in the warning, but every one is
              ' counted.
              If iErrorCount < 10 Then
                sErrorLineDetail = sErrorLineDetail & .Item(i).Item("GL_Location") & " " & .Item(i).Item("GL_AccountNo") & vbNewLine
              End If
              iErrorCount += 1
            Else
              GetSampleFile = GetSampleFile + "," + .Item(i).Item("Extrend_GL_Loc").ToString & .Item(i).Item("Extrend_GL_Acct").ToString
            End If

            GetSampleFile = GetSampleFile + "," + gcmlFunction.GetValue(.Item(i).Item("Amount"), -1).ToString
            GetSampleFile = GetSampleFile + "," + Microsoft.VisualBasic.Left(sLineReference, 30) + vbNewLine
          End If

        Next

      End With

      If iErrorCount > 0 Then
        typConnection.chlHandler.MLMsg_Handler("frmCreditorInvoiceExport_1", MsgBoxStyle.Exclamation, sFileName, sErrorLineDetail)
      End If

    Catch ex As Exception
      GetSampleFile = ""
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Quotes a value only when it holds a comma, double quote, carriage return or line feed, and
  ''' doubles any inner quotes: Smith, Co becomes "Smith, Co" and 12"A becomes "12""A". An empty or
  ''' plain value comes back unchanged.
  ''' </summary>
  Private Shared Function CsvField(ByVal sValue As String) As String
    If sValue.Contains(",") OrElse sValue.Contains("""") OrElse sValue.Contains(vbCr) OrElse sValue.Contains(vbLf) Then
      Return """" & sValue.Replace("""", """""") & """"
    End If
    Return sValue
  End Function
End Class
