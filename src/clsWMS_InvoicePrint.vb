' Builds the printed pages of a warehouse invoice or adjustment as XML strings from section
' templates stored in the WMS_INVOICE_PRINT_FORMAT parameters, then previews them, writes them to
' PDF, or returns them for batch printing. The shared entry points load the invoice and construct
' an instance. The constructor fills class-wide caches of templates, translated labels and charge
' code IDs, and the entry point then calls PrintDocument. PrintDocument can add a one-page
' summary, then builds one page per pass: the header, as many invoice lines (with sub lines and
' storage products) as fit, the grand total on the last page, and the footer. Position counters
' and flags kept in instance fields let a line, its sub lines or its storage products stop at a
' page break and resume on the next page, so the section builders must be called in the order
' PrintDocument uses. Placeholders such as %LineY1% are replaced with running heights, and most
' values are HTML-encoded before substitution.
Imports CentralHandlerLibrary
Imports System.Text
Imports ManageParameters
Imports AdvancedTextBox
Imports Print_Preview
Imports System.Drawing.Printing
Imports System.Web

''' <summary>
''' An instance is used for one document. PrintDocument never resets the page number or the line,
''' sub line and storage counters, so a second call on the same instance would continue from where
''' the first stopped. IDisposable lets callers drop the cached page strings, images and invoice.
''' </summary>
Public Class clsWMS_InvoicePrint
	Implements IDisposable
#Region "Contants"
	''' <summary>
	''' Total page height. Every page's header, lines, grand total and footer heights are budgeted
	''' against it, and the template heights are subtracted from it directly.
	''' </summary>
	Private Const dPageHeight As Double = 297
#End Region

#Region "Variables"

	''' <summary>
	''' Class-wide caches shared by every instance: templates by section code, invoice messages,
	''' translated labels, and the IDs of charge codes and service code types. The first constructor
	''' call fills them, and later calls refresh them only when the constructor's language check or
	''' format update check says so.
	''' </summary>
	Private Shared _hstPrintFormats As Hashtable
	''' <summary>
	''' Newest LastUpdated among the loaded format rows. The constructor compares the database
	''' against it to decide whether LoadFormats must run again.
	''' </summary>
	Private Shared _dteLastUpdated As Date
	''' <summary>
	''' Invoice message parameters. Only TextField4 of the first row is printed, in both the summary
	''' footer and the page footer.
	''' </summary>
	Private Shared _dtsMessages As DataSet
	''' <summary>
	''' Text looked up in TRANSLATIONS. It is shown in the charge zone column when a line is printed
	''' again at the top of a new page because its sub lines or storage products were cut off.
	''' </summary>
	Private Shared _sContinued As String
	Private Shared _sReprint As String
	''' <summary>
	''' When True, and the invoice is not an accessorial invoice, PrintDocument builds a summary
	''' page before the detail pages.
	''' </summary>
	Private Shared _bPrintSummaryPage As Boolean
	''' <summary>
	''' When True, the transport row is left out of the summary page.
	''' </summary>
	Private Shared _bHideTransportLine As Boolean
	Private Shared _bPrintSummaryTotals As Boolean = False
	''' <summary>
	''' Language the shared caches were loaded for. If the current language differs, the constructor
	''' does a full reload.
	''' </summary>
	Private Shared _lCurrentLanguageID As Long
	''' <summary>
	''' Charge type IDs that GetSummarisedData counts as storage. The same four IDs are excluded
	''' from the handling and transport totals.
	''' </summary>
	Private Shared _lDGStorageChargeID As Long
	Private Shared _lNonDGStorageChargeID As Long
	Private Shared _lActualPalletStorageChargeID As Long
	Private Shared _lMinStorageChargeID As Long
	''' <summary>
	''' Param IDs of the warehouse and transport service code types, found by matching NumField1 of
	''' the SERVICE_CODE_TYPE rows. They decide which rows go into the handling and transport
	''' totals.
	''' </summary>
	Private Shared _lWarehouseTypeID As Long
	Private Shared _lTransportTypeID As Long
	''' <summary>
	''' Charge type of the fuel levy. It is read only while it is still 0, so once set it survives
	''' later reloads. While it is 0, no fuel levy total is computed.
	''' </summary>
	Private Shared _lFuelLevyTypeID As Long
	Private Shared _bUseFuelLevy As Boolean
	''' <summary>
	''' Translated labels placed in the document type and invoice label placeholders, chosen by
	''' whether the invoice is an adjustment.
	''' </summary>
	Private Shared _sInvoice As String
	Private Shared _sAdjustment As String
	Private Shared _sTaxInvoice As String
	Private Shared _sAdjustmentNote As String
	''' <summary>
	''' Created once for the INVOICE defaults group and reused by every later instance, including
	''' for the storage products switch.
	''' </summary>
	Private Shared _typInvoiceDefaults As clsDefaultValueVar

	' Common Variables for all the Print Preview methods
	Private _sLineDocumentDate As String
	''' <summary>
	''' These _sLine fields carry the current invoice line's header values from GetLines into
	''' GetSubLines. GetSubLines repeats them on the first sub line it prints.
	''' </summary>
	Private _sLineDocumentNo As String
	Private _sLineCustomerRef As String
	Private _sLineLocation As String
	Private _sLineShipTo As String
	''' <summary>
	''' Warehouse of the current line, used as the key into the per-instance warehouse description
	''' cache.
	''' </summary>
	Private _lWarehouseID As Long = 0
	''' <summary>
	''' Notes of a service charge or credit line. GetLines resets this for every line, so notes
	''' never carry over onto the next line's sub lines.
	''' </summary>
	Private _sLineExtraChargeNotes As String
	''' <summary>
	''' True when the InvoiceLine template has no height, so no line header row is printed.
	''' GetSubLines then shows the line's notes in the service description.
	''' </summary>
	Private _bSubLinesOnly As Boolean = False
	''' <summary>
	''' Set in the constructor from the INVOICE defaults. When True, GetLines lists the storage
	''' products under each service charge line.
	''' </summary>
	Private _bPrintStorageProducts As Boolean = False

	' Normal Print_Preview execution - full document
	Private _stbCurrentPage As New StringBuilder
	''' <summary>
	''' Finished page strings. A page is appended when the next page starts or after the loop ends,
	''' and %PageNo% is filled in only at the very end.
	''' </summary>
	Private _sPages() As String
	''' <summary>
	''' Pages started so far. The summary page counts, which is why the first loop pass pushes it
	''' into _sPages.
	''' </summary>
	Private _iPageNumber As Integer
	Private _lCurrentID As Long
	''' <summary>
	''' Resume positions kept across pages: the invoice line, the sub line within it, and the
	''' storage product row that the next page starts from. Each returns to 0 once its level is
	''' finished.
	''' </summary>
	Private _iLineCounter As Integer
	Private _iSubLineCounter As Integer
	Private _iStorageLineCounter As Integer
	''' <summary>
	''' Set when sub lines or storage products overflow. The line header printed again on the next
	''' page then shows the continued label instead of its charge zone.
	''' </summary>
	Private _bLineContinued As Boolean
	''' <summary>
	''' Set by any section builder that runs out of room. PrintDocument clears it at the start of
	''' each page and keeps looping while a pass ends with it True.
	''' </summary>
	Private _bMoreToCome As Boolean
	''' <summary>
	''' Height already used on the page being built. Section builders take it as their starting Y
	''' position.
	''' </summary>
	Private _iCurrPageHeight As Integer
	Private _typInvoice As cls_FMS_InvoiceHeader
	Private _decCurTotal As Decimal
	Private _decGSTTotal As Decimal
	Private _lLastLineID As Long
	''' <summary>
	''' True when a line's body was printed but its footer did not fit. The next page then prints
	''' only that footer before moving on.
	''' </summary>
	Private _bPrintLineFooter As Boolean
	''' <summary>
	''' Images referenced by the pages, filled after all pages are numbered and passed to the
	''' preview, PDF or printer call.
	''' </summary>
	Private _hstImages As New Hashtable

	Private _typCompanyInfo As cls_CompanyInfo
	''' <summary>
	''' When True, the summary page is never built, though the totals are still computed for the
	''' grand total.
	''' </summary>
	Private _bIsIMSInvoice As Boolean
#End Region

#Region "Constructor"
	''' <summary>
	''' Leaves the invoice, connection and company details unset. PrintDocument relies on all of
	''' them, so the shared print methods here use only the other constructor.
	''' </summary>
	Public Sub New()

	End Sub

	''' <summary>
	''' Stores the invoice and connection, then brings the shared caches up to date. A full reload
	''' runs when no templates are loaded yet or the language differs; otherwise only the templates
	''' are reloaded, and only if their parameter group changed since _dteLastUpdated. Errors are
	''' reported through the handler and the instance is still returned.
	''' </summary>
	Public Sub New(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As clsConnectionVars, Optional ByVal bIsIMSInvoice As Boolean = False)
		Try
			_typInvoice = typInvoice
			' Assigned before any cache loading, because LoadFormats and the message and
			' translation lookups read the connection through this field.
			Me._typConnection = typConnection
			_typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
			_bIsIMSInvoice = bIsIMSInvoice

			' Make sure the Defaults object has been instantiated.
			If _typInvoiceDefaults Is Nothing Then _typInvoiceDefaults = New clsDefaultValueVar(typConnection, "INVOICE")

			' Should we print the storage products
			_bPrintStorageProducts = (Val(_typInvoiceDefaults.GetValue("WMSINV_PRINT_STORAGEPRODUCTS", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ReturnTypes.ID))

			' Reload the Data and Format Parameters if the language has changed.
			If _hstPrintFormats Is Nothing Or _lCurrentLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
				' Get all the Service Charges defaults
				Dim typServiceChargeDefaults As clsDefaultValueVar = New clsDefaultValueVar(typConnection, "SERVICE_CHARGES")

				' Load Formats
				LoadFormats()

				' Load messages
				_dtsMessages = _typConnection.prmParameters.GetParamDataset("INVOICE_MESSAGE", True, True)
				' An empty message set is accepted and only a query error is reported. The footers
				' then print no message.
				If _typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = DBConnector.TrueFalseErrorType.Error Then
					_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				End If

				' Get the Translated Words
				_sContinued = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "(Cont.)")
				_sReprint = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Reprint")

				' Get the Charge Code Types
				Dim dtsChargeCodes As DataSet
				' Each SERVICE_CODE_TYPE row whose NumField1 matches a known enum value supplies
				' an ID for the handling and transport filters. Other rows are ignored, and a
				' later matching row overwrites an earlier one.
				dtsChargeCodes = typConnection.prmParameters.GetParamDataset("SERVICE_CODE_TYPE", True, False)
				Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsChargeCodes)
					Case DBConnector.TrueFalseErrorType.Error
						typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Case DBConnector.TrueFalseErrorType.False
						For lRow As Integer = 0 To dtsChargeCodes.Tables(0).Rows.Count - 1
							With dtsChargeCodes.Tables(0).Rows(lRow)
								Select Case .Item("NumField1")
									Case eServiceCodeType.Warehouse_Services
										_lWarehouseTypeID = .Item("ID")
									Case eServiceCodeType.Transport_Services
										_lTransportTypeID = .Item("ID")
								End Select
							End With
						Next
				End Select
				' A stored 0, or an empty setting (which Val reads as 0), turns the summary page
				' on.
				_bPrintSummaryPage = (Val(typServiceChargeDefaults.GetValue("PRINT_SUMMARY_PAGE", clsDefaultValueVar.EnumReturnValue.Hide)) = 0)
				' A stored value of 1 hides the transport row on the summary page.
				_bHideTransportLine = (Val(typServiceChargeDefaults.GetValue("PRINT_SUMMARY_PAGE", clsDefaultValueVar.EnumReturnValue.Mandatory)) = 1)
				' Val turns an unset or non-numeric default into 0, so the storage filters then
				' compare against charge type 0.
				_lDGStorageChargeID = Val(typServiceChargeDefaults.GetValue("DG_STORAGE_CODE", clsDefaultValueVar.EnumReturnValue.DefaultValue))
				_lNonDGStorageChargeID = Val(typServiceChargeDefaults.GetValue("NON_DG_STORAGE_CODE", clsDefaultValueVar.EnumReturnValue.DefaultValue))

				' Get the Actual Pallet Service Code
				_lActualPalletStorageChargeID = clsClientPreferences.GetClientPrefDefaultID("ACTUAL_PALLET_SERVICE_CODE", typConnection)
				' Get the Minimum Cubic Metre CHarge
				_lMinStorageChargeID = CLng(_typConnection.prmParameters.GetParamID("SERVICE_CODE", SearchParam_Types.Code, "MS", SearchParam_SortByTypes.NumField6))

				' Check if we need to use fuel levy.
				If _lFuelLevyTypeID = 0 Then
					' Read only when no fuel levy ID is cached yet. The charge ID and the
					' calculate flag are therefore taken the first time they are available and
					' kept after that.
					_lFuelLevyTypeID = Val(typServiceChargeDefaults.GetValue("FUEL_LEVY_CHARGE", clsDefaultValueVar.EnumReturnValue.DefaultValue))
					' if Yes (1) in the Default variable then we need to calculate fuel levy.
					If CLng(Val(typServiceChargeDefaults.GetValue("CALCULATE_FUEL_LEVY", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ReturnTypes.ID) Then
						_bUseFuelLevy = True
					End If
				End If
				' Labels used by the headers and footers to tell an adjustment note from a tax
				' invoice.
				_sInvoice = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Invoice")
				_sAdjustment = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Adjustment")
				_sTaxInvoice = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "TAX INVOICE")
				_sAdjustmentNote = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "ADJUSTMENT NOTE")

				' Get default which will enable us to determine if we should the fuel levy for Wh. Invoices only. TI-5536
				Dim iAddFLAndTransport As Integer = Val(typServiceChargeDefaults.GetValue("ADD_FL_AND_TRANSPORT_FOR_WH_INV", clsDefaultValueVar.EnumReturnValue.DefaultValue))
				' Compared with the ID of the Yes row of YESNO, looked up by NumField1. A match
				' makes GetSummarisedData add the fuel levy to the transport total instead of
				' showing it separately.
				_bAddFLAndTransport = (iAddFLAndTransport = _typConnection.prmParameters.GetParamID("YESNO", SearchParam_Types.NumField1, CStr(DBConnector.YesNoType.Yes), SearchParam_SortByTypes.NumField6))
			ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "WMS_INVOICE_PRINT_FORMAT", typConnection) Then
				' Reload the Formats
				LoadFormats()
			End If
		Catch ex As Exception
			' Any failure while loading is reported and swallowed. Caches filled before the
			' failure stay in place.
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub
#End Region

#Region "Properties"
	''' <summary>
	''' Images used by the printed pages.
	''' </summary>
	Public ReadOnly Property Images As Hashtable
		Get
			' Filled by PrintDocument from the image references found in each numbered page.
			' PrintBatchInvoices reads it after each invoice to pass it to the printer.
			Return _hstImages
		End Get
	End Property
#End Region

#Region "Print Invoice"

	''' <summary>
	''' Prints the customer invoice or credit note. Very similar to how Customer Delivery Dockets are printed.
	''' </summary>
	''' <param name="lInvoiceID">Specific invoiceID to print.</param>
	''' <param name="typConnection">clsConnectionVars object</param>
	''' <param name="typInvoice">Optional object to reduce database calls as all data needed will be placed here rather than extracted from database - BL-74</param>
	Public Shared Sub PrintInvoice(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal typInvoice As cls_FMS_InvoiceHeader = Nothing)
		Try
			' The invoice is fetched only when the caller did not pass one, which avoids a second
			' database read when the caller already holds it.
			If typInvoice Is Nothing Then
				typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
			End If

			' A new instance per call, so the page and line counters start from zero. bPreview
			' True shows the preview, and the invoice is marked printed as a side effect.
			Dim typWMSInvoicePrint As New clsWMS_InvoicePrint(typInvoice, typConnection)
			typWMSInvoicePrint.PrintDocument(True)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Prints the customer invoice or credit note. Very similar to how Customer Delivery Dockets are printed.
	''' </summary>
	''' <param name="lInvoiceID">Specific invoiceID to print.</param>
	''' <param name="typConnection">clsConnectionVars object</param>
	''' <param name="typInvoice">Optional object to reduce database calls as all data needed will be placed here rather than extracted from database - BL-74</param>
	Public Shared Sub PrintInvoice(ByVal lInvoiceID As Long, bIsIMSInvoice As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal typInvoice As cls_FMS_InvoiceHeader = Nothing)
		Try
			If typInvoice Is Nothing Then
				typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
			End If
			' Same as the overload above except for the IMS flag, which stops the summary page
			' from being built.
			Dim typWMSInvoicePrint As New clsWMS_InvoicePrint(typInvoice, typConnection, bIsIMSInvoice)
			typWMSInvoicePrint.PrintDocument(True)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Prints the customer invoice to pdf.
	''' </summary>
	''' <param name="lInvoiceID">Dblink invoice id</param>
	''' <param name="bIsIMSInvoice">bool - true if this is an invoice for accessorials in warehouse</param>
	''' <param name="sPdfOutputFolder">string - full path to folder where invoice should be saved a pdf</param>
	''' <param name="sFilename">string - filename without extension</param>
	''' <param name="typConnection"></param>
	''' <returns>boolean - true/false</returns>
	Public Shared Function PrintInvoiceToPDF(ByVal lInvoiceID As Long, bIsIMSInvoice As Boolean, ByVal sPdfOutputFolder As String, ByVal sFilename As String, ByVal typConnection As clsConnectionVars, Optional ByVal typInvoice As cls_FMS_InvoiceHeader = Nothing) As Boolean
		PrintInvoiceToPDF = False

		Try
			If ReferenceEquals(typInvoice, Nothing) Then
				typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
			End If
			Dim typWMSInvoicePrint As New clsWMS_InvoicePrint(typInvoice, typConnection, bIsIMSInvoice)
			' The folder and file name are joined with no separator or extension added, so the
			' folder must end with a separator. Success means PrintDocument returned at least one
			' page.
			If typWMSInvoicePrint.PrintDocument(False, sPdfOutputFolder & sFilename).Length > 0 Then
				PrintInvoiceToPDF = True
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Prints a batch of invoices straight to the printer, in print jobs of a limited number of pages.
	''' </summary>
	''' <param name="dicInvoiceIDs">Invoices to print</param>
	''' <param name="prgProgress">Progress bar to update</param>
	''' <param name="lblProgress">Label showing the progress</param>
	''' <param name="bIsIMSInvoice">bool - true if these are invoices for accessorials in warehouse</param>
	''' <param name="typConnection">clsConnectionVars object</param>
	''' <param name="pstSettings">Printer settings, the print dialog is shown if not supplied</param>
	Public Shared Sub PrintBatchInvoices(ByVal dicInvoiceIDs As Dictionary(Of Long, String), ByVal prgProgress As System.Windows.Forms.ProgressBar, ByVal lblProgress As System.Windows.Forms.Label, ByVal bIsIMSInvoice As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal pstSettings As PrinterSettings = Nothing)
		' Dimension some variables
		Dim sAllPages() As String
		Dim iStart As Integer
		Dim typInvoice As cls_FMS_InvoiceHeader
		Dim sPages() As String
		Dim iPage As Integer
		Dim hstImages As Hashtable
		Dim pPreview As PrintPreview
		Dim iInvoiceCount As Integer
		Dim iMaxPages As Integer
		Dim typPrintingDefaults As clsDefaultValueVar
		Dim iPrinted As Integer

		Try
			hstImages = New Hashtable
			pPreview = New PrintPreview(False)
			typPrintingDefaults = New clsDefaultValueVar(typConnection, "PRINTING")

			' Ask for the printer if no settings were given
			If pstSettings Is Nothing AndAlso pPreview.ShowPrintDialog(pstSettings) <> System.Windows.Forms.DialogResult.OK Then
				Exit Sub
			End If

			' Get the maximum number of pages per print job
			iMaxPages = CInt(Val(typPrintingDefaults.GetValue("MaxPagePerPrintJob", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
			If iMaxPages = 0 Then
				iMaxPages = 10
			End If

			' The job buffer starts empty, and the progress bar runs from 0 to the number of
			' invoices.
			sAllPages = New String() {}
			iInvoiceCount = 0
			prgProgress.Value = 0
			prgProgress.Maximum = dicInvoiceIDs.Count
			prgProgress.Visible = True
			lblProgress.Visible = True
			lblProgress.Text = "0 / " & dicInvoiceIDs.Count
			iPrinted = 0

			' Only the keys are used; the dictionary's string values are not read here.
			For Each lInvoiceID As Long In dicInvoiceIDs.Keys
				iInvoiceCount += 1
				typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
				Dim typWMSInvoicePrint As New clsWMS_InvoicePrint(typInvoice, typConnection, bIsIMSInvoice)
				' With bPreview False and no PDF path, PrintDocument only builds and returns the
				' pages. It still marks the invoice printed.
				sPages = typWMSInvoicePrint.PrintDocument(False)
				hstImages = typWMSInvoicePrint.Images

				' Add the pages of this invoice to the print job
				iStart = sAllPages.Length
				' Grows the job buffer to fit this invoice's pages. For example, 7 pages held plus
				' 4 new pages gives indices 0 to 10, and the new pages are copied starting at
				' index 7.
				ReDim Preserve sAllPages(sAllPages.Length + sPages.Length - 1)
				For iPage = 0 To sPages.Length - 1
					sAllPages(iStart + iPage) = sPages(iPage)
				Next

				' Send the print job once it is big enough
				If sAllPages.Length >= iMaxPages Then
					pPreview.PrintToPrinter(sAllPages, Nothing, pstSettings, hstImages)
					sAllPages = New String() {}
				End If

				prgProgress.Increment(1)
				iPrinted += 1
				lblProgress.Text = iPrinted & " / " & dicInvoiceIDs.Count
				' Lets the form repaint the progress bar and label between invoices.
				System.Windows.Forms.Application.DoEvents()
			Next

			prgProgress.Value = prgProgress.Maximum

			' Print the remaining pages
			If sAllPages.Length > 0 Then
				' Pages left below the limit after the last invoice go out as a final, smaller
				' job.
				pPreview.PrintToPrinter(sAllPages, typConnection.chlHandler.ApplicationObject, pstSettings, hstImages)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Loads the Print Formats
	''' </summary>
	Private Sub LoadFormats()
		Try
			Dim dtsFormats As DataSet
			' Each WMS_INVOICE_PRINT_FORMAT row is one section template. GetReportXML later reads
			' its TextField4 as the XML and its NumField1 as the section height.
			dtsFormats = _typConnection.prmParameters.GetParamDataset("WMS_INVOICE_PRINT_FORMAT", True, False)
			Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsFormats)
				Case DBConnector.TrueFalseErrorType.Error
					_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case DBConnector.TrueFalseErrorType.False
					' Dimension some variables
					Dim typParam As cls_Param
					' A fresh table replaces the shared one only when rows exist, so after an
					' empty or failed query the previous templates stay in use. A duplicate Code
					' keeps the last row read. The newest LastUpdated is then stored for the
					' constructor's change check.
					_hstPrintFormats = New Hashtable
					For lRow As Integer = 0 To dtsFormats.Tables(0).Rows.Count - 1
						' Get the rows
						typParam = _typConnection.prmParameters.PopulateParam(dtsFormats, lRow)
						' Load the hashtable
						_hstPrintFormats.Item(dtsFormats.Tables(0).Rows(lRow).Item("Code")) = typParam
					Next
					' Get the last updated
					_dteLastUpdated = CDate((New DataView(dtsFormats.Tables(0)) With {.Sort = "LastUpdated DESC"})(0).Item("LastUpdated"))
			End Select
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Prints the Invoice document.
	''' </summary>
	Public Function PrintDocument(bPreview As Boolean, Optional ByVal sPDFPath As String = "") As String()
		Try
			Dim sPage As String = ""
			Dim iFooterHeight As Integer
			Dim iHeaderHeight As Integer
			' _sPages starts empty. The header string is built once and reused unchanged on every
			' page, so the only per-page value it can hold is %PageNo%, which is filled in at the
			' end. The footer is built once before the loop only to measure its height.
			_sPages = New String() {}

			' Get the header
			sPage = GetHeader(iHeaderHeight)

			' Get the last footer
			GetFooter(iFooterHeight)

			' Start the first page of data
			_bMoreToCome = True

			' Assume that each new page will not have a pending line footer (Grand Total etc...)
			_bPrintLineFooter = False

			' Loop printing until there is no more data
			If _bIsIMSInvoice = False And _bPrintSummaryPage Then
				' Print the first Summarised page
				PrintSummarisedPage()
			Else
				' With no summary page the totals are still needed by GetGrandTotal, so they are
				' computed here.
				GetSummarisedData()
			End If

			' Each pass builds one page. Example with header 60 and footer 40: the lines get 297 -
			' 60 - 40 = 197. If they use 150, the grand total gets 297 - 210 - 40 = 47. If it is
			' taller than that, one more pass runs with a page holding only the header, the grand
			' total and the footer, because GetLines finds no lines left.
			Do Until _bMoreToCome = False

				' Assume no more data
				_bMoreToCome = False

				' add previous page to array
				If _iPageNumber > 0 Then
					' Pushes the finished previous page. When a summary page was built,
					' _iPageNumber is already 1, so the first pass pushes that summary page.
					ReDim Preserve _sPages(_sPages.Length)
					_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
					_stbCurrentPage = New StringBuilder
					_iCurrPageHeight = 0
				End If
				' add header
				_iPageNumber += 1
				_stbCurrentPage.Append(sPage)
				_iCurrPageHeight += iHeaderHeight

				' Get each of the lines and the page footer
				Dim iLinesHeight As Integer = 0
				' Lines start at Y equal to the header height and may use whatever is left after
				' the footer is reserved. They advance the line counters and may set _bMoreToCome.
				_stbCurrentPage.Append(GetLines(dPageHeight - _iCurrPageHeight - iFooterHeight, iLinesHeight))
				_iCurrPageHeight += iLinesHeight

				' Get the footer
				iLinesHeight = 0
				If _bMoreToCome = False Then
					' The grand total goes only on the page where every line has been placed. If
					' it does not fit, it sets _bMoreToCome and returns nothing.
					_stbCurrentPage.Append(GetGrandTotal(iLinesHeight, dPageHeight - _iCurrPageHeight - iFooterHeight))
					_iCurrPageHeight += iLinesHeight
				End If

				' The footer is rebuilt for each page, but its height was measured before the
				' loop.
				_stbCurrentPage.Append(GetFooter(iFooterHeight))
			Loop

			' Add the last page
			ReDim Preserve _sPages(_sPages.Length)
			' The last page is pushed after the loop, so the result holds at least one page unless
			' an exception occurs.
			_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
			Dim iPage As Integer

			' Replace all the Page Numbers and print
			For iPage = 0 To _sPages.Length - 1
				_stbCurrentPage = New StringBuilder(_sPages(iPage))
				' Numbering counts the summary page as page 1 when there is one.
				_stbCurrentPage.Replace("%PageNo%", iPage + 1)
				_sPages(iPage) = _stbCurrentPage.ToString

				' Get the images of every page
				clsPrinting.GetPrintingImages(_sPages(iPage), _hstImages, _typConnection)
			Next

			' Update the PrintFlag
			clsInvoice.UpdatePrintedFlag(_typInvoice.ID, DBConnector.YesNoType.Yes, _typConnection)

			' Print the document
			Dim pPreview As New PrintPreview(False)

			' Do not show any errors if SuppressMessages is TRUE - TI-5507
			If _typConnection.chlHandler.SuppressMessages = True Then
				' SuppressErrors is set on the PrintPreview type itself and is only ever set to
				' True here, so it stays set for later prints in the process.
				PrintPreview.SuppressErrors = True
			End If

			' The header was built before the printed flag was updated, so the Reprint label
			' reflects the state before this print. The flag is set on the preview, PDF and batch
			' paths alike, even if the user then closes the preview without printing.
			If bPreview Then
				' Enable editing mode for superusers when previewing
				If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
					pPreview.EditingMode = True
				End If

				' Get the printing options for the invoice/credit notes from their correct source(s)
				' TI-4762
				Dim typPrintingOption As PrintingOptions = New PrintingOptions
				' Invoices and credit notes read their printing options from different sources.
				' Any other record type keeps the default options.
				Select Case clsInvoice.GetInvoiceRecordType_ByTypeID(_typInvoice.Type_InvCred, _typConnection)
					Case eInvoiceRecordType.Invoice
						typPrintingOption = clsPrintingOption.GetDebtorInvoicePrintingOption(_typInvoice.ID, _typConnection)
					Case eInvoiceRecordType.CreditNotes
						typPrintingOption = clsPrintingOption.GetDebtorCreditNotesPrintingOption(_typInvoice.ID, _typConnection)
				End Select

				' Preview the Printing
				pPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, typPrintingOption)
			ElseIf sPDFPath <> "" Then
				' Print to PDF 
				pPreview.PrintToPDF(sPDFPath, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
			End If

			' ErrorException is held on the PrintPreview type. It is reported and then cleared so
			' a later print does not report it again.
			If PrintPreview.ErrorException IsNot Nothing Then
				_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
			End If
			PrintPreview.ErrorException = Nothing
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		' Returned even after an error, in which case it may hold only the pages built so far.
		Return _sPages
	End Function

	''' <summary>
	''' Print the Summarised page, storage etc.. and should return one page only.
	''' </summary>
	Private Sub PrintSummarisedPage()
		Try
			Dim iFooterHeight As Integer
			Dim iSectionHeight As Integer
			' sPage holds the summary footer. It is built first so its height can be reserved
			' before the detail is laid out.
			Dim sPage As String = ""


			' Get the last footer
			sPage = GetSummarisedFooter(iFooterHeight)

			' Get the header
			_stbCurrentPage.Append(GetSummarisedHeader(iSectionHeight))
			' The header starts at the top, since _iCurrPageHeight is still 0 on a new instance.
			' Its height is added before the detail, which uses the total as its first Y position.
			_iCurrPageHeight += iSectionHeight
			iSectionHeight = 0

			' Print the summarised detail
			_stbCurrentPage.Append(GetSummarisedDetail(dPageHeight - _iCurrPageHeight - iFooterHeight, iSectionHeight))
			_iCurrPageHeight += iSectionHeight
			iSectionHeight = 0

			' Add the footer
			_stbCurrentPage.Append(sPage)
			' The page is left in _stbCurrentPage. PrintDocument's first loop pass pushes it into
			' _sPages because of the page number incremented below.
			_iCurrPageHeight += iFooterHeight

			' increment the page number by one.
			_iPageNumber += 1

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Gets the Report Header for the Summarised page
	''' </summary>
	''' <param name="iSectionHeight">Will be returned with the heigth in Pixels, ideally this should be standarised for all reports.</param>
	''' <returns>String - XML String</returns>
	Private Function GetSummarisedHeader(ByRef iSectionHeight As Integer) As String

		GetSummarisedHeader = ""
		Try

			' Dimension some variables
			Dim stbPage As New StringBuilder
			Dim sCustAddress As String = ""
			Dim typCustAddress As cls_Address

			' Get the Customer Details, use the Postal address
			typCustAddress = New cls_Address
			' Fills typCustAddress from the invoice's customer address ID. The lines are joined
			' with newlines and encoded only when substituted.
			clsAddress.GetAddress(_typConnection, _typInvoice.CustAddrID, typCustAddress)

			' Compile Address
			With typCustAddress
				sCustAddress &= .Address & vbNewLine & .Suburb & vbNewLine & ._StateCode
				sCustAddress &= " " & .Postcode
			End With

			' Append the Header 
			stbPage.Append(GetReportXML("SummaryHeader", iSectionHeight))
			' The %CustCopy% placeholder is always blanked.
			stbPage.Replace("%CustCopy%", "")

			' CREDIT NOTES CANNOT BE GENERATED, ONLY ADJUSTMENTS CAN BE. TI-4787
			If _typInvoice.NumField4 = eInvoiceType.ADJ Then
				' Adjustments (NumField4 = ADJ) get the adjustment labels; every other invoice
				' type prints as a tax invoice.
				stbPage.Replace("%InvoiceLabel%", HttpUtility.HtmlEncode(_sAdjustment))
				stbPage.Replace("%DocumentType%", HttpUtility.HtmlEncode(_sAdjustmentNote))
			Else
				stbPage.Replace("%InvoiceLabel%", HttpUtility.HtmlEncode(_sInvoice))
				stbPage.Replace("%DocumentType%", HttpUtility.HtmlEncode(_sTaxInvoice))
			End If

			' The Reprint label shows only when the invoice was already marked printed before this
			' print.
			If _typInvoice.InvoicePrintedFlag = DBConnector.YesNoType.Yes Then
				stbPage.Replace("%Reprint%", HttpUtility.HtmlEncode(_sReprint))
			Else
				stbPage.Replace("%Reprint%", "")
			End If

			stbPage.Replace("%CompName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))
			stbPage.Replace("%CompABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))

			With _typCompanyInfo.PostalAddress
				stbPage.Replace("%CompanyAddress%", HttpUtility.HtmlEncode(.Address))
				stbPage.Replace("%CompanySuburb%", HttpUtility.HtmlEncode(.Suburb & "  " & ._StateCode))
				stbPage.Replace("%CompanyPostcode%", HttpUtility.HtmlEncode(.Postcode))
			End With

			stbPage.Replace("%CompanyPhone%", HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
			stbPage.Replace("%CompanyFax%", HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))

			stbPage.Replace("%InvNo%", HttpUtility.HtmlEncode(_typInvoice.InvoiceNo))
			stbPage.Replace("%InvDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField1, "DATE_Short")))
			stbPage.Replace("%CustName%", HttpUtility.HtmlEncode(_typInvoice.CustName))
			stbPage.Replace("%CustAddressDetails%", HttpUtility.HtmlEncode(sCustAddress))
			stbPage.Replace("%PostContact%", HttpUtility.HtmlEncode(_typInvoice.CustContact))

			GetSummarisedHeader = stbPage.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Gets the Report Footer for the Summarised page
	''' </summary>
	''' <param name="iSectionHeight">Will be returned with the heigth in Pixels, ideally this should be standarised for all reports.</param>
	''' <returns>String - XML String</returns>
	Private Function GetSummarisedFooter(ByRef iSectionHeight As Integer) As String
		GetSummarisedFooter = ""
		Try

			' Dimension some variables
			Dim stbPage As New StringBuilder
			' Bank details printed in the footer come from the company's bank account record.
			Dim typAccount As cls_FMS_BankAccount = clsBankAccount.GetFMS_BankAccount(_typCompanyInfo.BankAccountID, _typConnection)

			' A negative total selects the adjustment footer template. Zero counts as a normal
			' invoice.
			If _typInvoice.TotalAmount >= 0 Then
				stbPage.Append(GetReportXML("SummaryFooter", iSectionHeight))
			Else
				stbPage.Append(GetReportXML("AdjustmentSummaryFooter", iSectionHeight))
			End If

			' The subtotal shown is SubTotal plus TotalExtras, for example 200 + 15 = 215.
			' TotalTax and TotalAmount are printed as stored.
			stbPage.Replace("%SubTotal%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typInvoice.SubTotal + _typInvoice.TotalExtras, "Currency")))
			stbPage.Replace("%GST%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typInvoice.TotalTax, "Currency")))
			stbPage.Replace("%Total%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typInvoice.TotalAmount, "Currency")))
			If _typInvoice.NumField4 = eInvoiceType.ADJ Then
				stbPage.Replace("%InvoiceLabel%", HttpUtility.HtmlEncode(_sAdjustment))
			Else
				stbPage.Replace("%InvoiceLabel%", HttpUtility.HtmlEncode(_sInvoice))
			End If

			' Only the first message row is used. With no rows the placeholder is blanked.
			If _typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = DBConnector.TrueFalseErrorType.False Then
				stbPage.Replace("%InvMessage%", HttpUtility.HtmlEncode(_dtsMessages.Tables(0).Rows(0).Item("TextField4").ToString))
			Else
				stbPage.Replace("%InvMessage%", "")
			End If

			stbPage.Replace("%InvNo%", HttpUtility.HtmlEncode(_typInvoice.InvoiceNo))
			' The bank name is looked up in FMS_BANK by the account's BankID.
			stbPage.Replace("%CompBankName%", HttpUtility.HtmlEncode(_typConnection.prmParameters.GetParamID("FMS_BANK", SearchParam_Types.ID, typAccount.BankID, SearchParam_SortByTypes.TextField1)))
			stbPage.Replace("%CompAccountName%", HttpUtility.HtmlEncode(typAccount.AccountName))
			stbPage.Replace("%CompBSB%", HttpUtility.HtmlEncode(typAccount.BSBNo))
			stbPage.Replace("%CompBankAccount%", HttpUtility.HtmlEncode(typAccount.AccountNo))

			stbPage.Replace("%CompanyFax%", HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))


			GetSummarisedFooter = stbPage.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Gets the Report Details for the Summarised page
	''' </summary>
	''' <param name="iAvailable">Available Page height</param>
	''' <param name="iSectionHeight">Will be returned with the heigth in Pixels, ideally this should be standarised for all reports.</param>
	''' <returns>String - XML String</returns>
	Private Function GetSummarisedDetail(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
		GetSummarisedDetail = ""
		Try
			' Dimension some variables
			Dim stbPage As New StringBuilder
			Dim iHeight As Integer
			Dim iLineHeight As Integer
			Dim sLine As String = ""


			' Get the data needed for the summary page
			GetSummarisedData()

			' Rows start at the current page height, just below the summary header.
			iHeight = _iCurrPageHeight
			' The same row template is appended for each row. Replacing across the whole builder
			' touches only the new row, because earlier rows' placeholders are already gone.
			sLine = GetReportXML("SummaryLineDetail", iLineHeight)

			' get the storage line first
			stbPage.Append(sLine)
			stbPage.Replace("%LineY1%", iHeight)
			stbPage.Replace("%RefDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField1, "Date_Short")))
			stbPage.Replace("%Reference%", HttpUtility.HtmlEncode("STO"))
			stbPage.Replace("%Details%", HttpUtility.HtmlEncode("Storage"))
			stbPage.Replace("%UOM%", HttpUtility.HtmlEncode(""))
			stbPage.Replace("%Quantity%", "1")
			' Storage and handling are printed with quantity 1, so the unit price and the extended
			' price are the same total.
			stbPage.Replace("%UnitPrice%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decTotalStorage, "Currency")))
			stbPage.Replace("%ExtPrice%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decTotalStorage, "Currency")))

			' go to the next line
			iHeight += iLineHeight
			iSectionHeight += iLineHeight

			' get the handling line
			stbPage.Append(sLine)
			stbPage.Replace("%LineY1%", iHeight)
			stbPage.Replace("%RefDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField1, "Date_Short")))
			stbPage.Replace("%Reference%", HttpUtility.HtmlEncode("HAND"))
			stbPage.Replace("%Details%", HttpUtility.HtmlEncode("Handling"))
			stbPage.Replace("%UOM%", HttpUtility.HtmlEncode(""))
			stbPage.Replace("%Quantity%", "1")
			stbPage.Replace("%UnitPrice%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decTotalHandling, "Currency")))
			stbPage.Replace("%ExtPrice%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decTotalHandling, "Currency")))

			' go to the next line
			iHeight += iLineHeight
			iSectionHeight += iLineHeight

			' get the transport line if not hidden
			If _bHideTransportLine = False Then
				stbPage.Append(sLine)
				stbPage.Replace("%LineY1%", iHeight)
				stbPage.Replace("%RefDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField1, "Date_Short")))
				stbPage.Replace("%Reference%", HttpUtility.HtmlEncode(clsCommonFunctions.GetTranslation("TRANS", _typConnection)))
				stbPage.Replace("%Details%", HttpUtility.HtmlEncode(clsCommonFunctions.GetTranslation("Transport", _typConnection)))
				stbPage.Replace("%UOM%", HttpUtility.HtmlEncode(""))
				stbPage.Replace("%Quantity%", "1")
				stbPage.Replace("%UnitPrice%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decTotalTransport, "Currency")))
				stbPage.Replace("%ExtPrice%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decTotalTransport, "Currency")))

				' go to the next line
				iHeight += iLineHeight
				iSectionHeight += iLineHeight
			End If

			' get the fuel levy line
			If _decTotalFuelLevy > 0 Then
				Dim sDescFL As String = ""
				stbPage.Append(sLine)
				stbPage.Replace("%LineY1%", iHeight)
				stbPage.Replace("%RefDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField1, "Date_Short")))
				stbPage.Replace("%Reference%", HttpUtility.HtmlEncode("FL"))

				' The description is a multilingual message with the invoice's NumField5 formatted
				' as a percentage.
				sDescFL = _typConnection.chlHandler.GetMLMessage("WMSInvoice_FuelLevyMessage", {_typConnection.mlpProcessor.FormatNumber(_typInvoice.NumField5, "Percentage")})

				stbPage.Replace("%Details%", HttpUtility.HtmlEncode(sDescFL))
				stbPage.Replace("%UOM%", HttpUtility.HtmlEncode(""))
				stbPage.Replace("%Quantity%", "1")
				stbPage.Replace("%UnitPrice%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decTotalFuelLevy, "Currency")))
				stbPage.Replace("%ExtPrice%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decTotalFuelLevy, "Currency")))

				' go to the next line
				iHeight += iLineHeight
				iSectionHeight += iLineHeight
			End If

			' For an invoice that adjusts another one, a message naming the original invoice
			' number is placed 30 units below the last row. The template height is added to the
			' section height.
			If _typInvoice.CreditNotesInvoiceID > 0 Then
				Dim typInvoice As New clsInvoice
				Dim sInvoiceNo As String = ""
				Dim iNoLines As Integer

				stbPage.Append(GetReportXML("AdjustmentSummaryMessage", iNoLines))
				' GetDetails returns the original invoice's number through sInvoiceNo.
				typInvoice.GetDetails(_typInvoice.CreditNotesInvoiceID, sInvoiceNo, "", "", "", eSearchField.ID, _typConnection.chlHandler)
				stbPage.Replace("%LineY1%", iHeight + 30)
				stbPage.Replace("%InvoiceNo%", HttpUtility.HtmlEncode(sInvoiceNo))

				iHeight += iNoLines
				iSectionHeight += iNoLines
			End If

			GetSummarisedDetail = stbPage.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	' totals 

	Private _decTotalStorage As Decimal
	''' <summary>
	''' The totals below are filled by GetSummarisedData and read by the summary detail and the
	''' grand total.
	''' </summary>
	Private _decTotalHandling As Decimal
	Private _decTotalTransport As Decimal
	Private _decTotalFuelLevy As Decimal
	Private _bAddFLAndTransport As Boolean
	''' <summary>
	''' Gets the total for the Invoice
	''' </summary>
	Private Sub GetSummarisedData()
		Try
			' Dimension some variables
			Dim dtsData As DataSet
			Dim dastTemp As DataSet
			Dim dviData As DataView
			Dim sFilter As String = ""
			Dim decTotal As Decimal

			' Charges of all four document types on this invoice are merged into one dataset so
			' the filters below run across them all. The shared column aliases in the detail
			' queries make the rows line up.
			dtsData = GetCustomerOrderDetails()
			dastTemp = GetStockReceiptDetails()
			dtsData.Merge(dastTemp)

			dastTemp = GetServiceChargeDetails()
			dtsData.Merge(dastTemp)

			dastTemp = GetServiceCreditDetails()
			dtsData.Merge(dastTemp)

			dviData = New DataView(dtsData.Tables(0))

			' Storage is any row with one of the four storage charge IDs, whatever its service
			' code type.
			sFilter = "ChargeTypeID = " & _lNonDGStorageChargeID
			sFilter &= " OR ChargeTypeID = " & _lDGStorageChargeID
			sFilter &= " OR ChargeTypeID = " & _lMinStorageChargeID
			sFilter &= " OR ChargeTypeID = " & _lActualPalletStorageChargeID

			dviData.RowFilter = sFilter
			With dviData
				For iRow As Integer = 0 To .Count - 1
					decTotal += .Item(iRow).Item("LineTotal")
				Next
			End With
			_decTotalStorage = decTotal

			decTotal = 0
			' Handling is warehouse-type rows minus storage and fuel levy. For example, rows of
			' 100 DG storage, 20 picking (warehouse type), 50 delivery (transport type) and 5 fuel
			' levy give storage 100, handling 20 and transport 50.
			sFilter = "ServiceCodeTypeID = " & _lWarehouseTypeID
			sFilter &= " AND ChargeTypeID <> " & _lDGStorageChargeID
			sFilter &= " AND ChargeTypeID <> " & _lNonDGStorageChargeID
			sFilter &= " AND ChargeTypeID <> " & _lActualPalletStorageChargeID
			sFilter &= " AND ChargeTypeID <> " & _lMinStorageChargeID
			sFilter &= " AND ChargeTypeID <> " & _lFuelLevyTypeID

			dviData.RowFilter = sFilter
			With dviData
				For iRow As Integer = 0 To .Count - 1
					decTotal += .Item(iRow).Item("LineTotal")
				Next
			End With
			_decTotalHandling = decTotal

			decTotal = 0
			sFilter = "ServiceCodeTypeID = " & _lTransportTypeID
			sFilter &= " AND ChargeTypeID <> " & _lDGStorageChargeID
			sFilter &= " AND ChargeTypeID <> " & _lNonDGStorageChargeID
			sFilter &= " AND ChargeTypeID <> " & _lActualPalletStorageChargeID
			sFilter &= " AND ChargeTypeID <> " & _lMinStorageChargeID
			sFilter &= " AND ChargeTypeID <> " & _lFuelLevyTypeID

			dviData.RowFilter = sFilter
			With dviData
				For iRow As Integer = 0 To .Count - 1
					decTotal += .Item(iRow).Item("LineTotal")
				Next
			End With
			_decTotalTransport = decTotal

			' Fuel levy is totalled only when an ID is configured. In the example above the 5
			' becomes a separate fuel levy of 5; with _bAddFLAndTransport set, transport becomes
			' 55 and the fuel levy 0. Because the transport filter excludes the fuel levy ID, the
			' levy is never counted twice.
			If _lFuelLevyTypeID > 0 Then
				decTotal = 0
				dviData.RowFilter = " ChargeTypeID = " & _lFuelLevyTypeID
				With dviData
					For iRow As Integer = 0 To .Count - 1
						decTotal += .Item(iRow).Item("LineTotal")
					Next
				End With
				If _bAddFLAndTransport = True Then
					_decTotalTransport += decTotal
					_decTotalFuelLevy = 0
				Else
					_decTotalFuelLevy = decTotal
				End If
			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Gets the Report header for the Invoice
	''' </summary>
	''' <param name="iSectionHeight">Will be returned with the heigth in Pixels, ideally this should be standarised for all reports.</param>
	''' <returns></returns>
	Private Function GetHeader(ByRef iSectionHeight As Integer) As String

		GetHeader = ""
		Try
			' Dimension variables
			Dim stbPage As New StringBuilder
			Dim sCustAddress As String = ""
			Dim sCompAddress As String = ""
			Dim typCustAddress As New cls_Address
			Dim typCustomer As cls_Debtor
			Dim typParam As cls_Param

			' Append the Header 
			stbPage.Append(GetReportXML("DocumentHeader", iSectionHeight))

			With _typCompanyInfo.PostalAddress
				' Company name, postal address and ABN are assembled as one multi-line block for
				' %CompanyDetails%.
				sCompAddress = _typCompanyInfo.Name & vbNewLine
				sCompAddress &= .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
				sCompAddress &= vbNewLine & "ABN : " & _typCompanyInfo.ABN
			End With

			' Get the Customer Details, use the Postal address
			clsAddress.GetAddress(_typConnection, _typInvoice.CustAddrID, typCustAddress)
			' Compile Address
			With typCustAddress
				sCustAddress = _typInvoice.CustName & vbNewLine
				sCustAddress &= .Address & vbNewLine & .Suburb & " " & ._StateCode
				sCustAddress &= " " & .Postcode
			End With

			' The trading terms description comes from the TRADING_TERMS parameter matching the
			' debtor's TermsID.
			typCustomer = clsDebtor.GetDebtor(_typInvoice.CustID, _typConnection, True, False)
			typParam = _typConnection.prmParameters.GetParamClass("TRADING_TERMS", typCustomer.TermsID)

			stbPage.Replace("%CompanyABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
			stbPage.Replace("%CompanyDetails%", HttpUtility.HtmlEncode(sCompAddress))
			stbPage.Replace("%CustNo%", HttpUtility.HtmlEncode(_typInvoice.CustCode))
			stbPage.Replace("%CustName%", HttpUtility.HtmlEncode(sCustAddress))
			stbPage.Replace("%InvoiceNo%", HttpUtility.HtmlEncode(_typInvoice.InvoiceNo))
			stbPage.Replace("%InvoiceDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField1, "DATE_Short")))
			' The %CustCopy% placeholder is always blanked on detail pages as well.
			stbPage.Replace("%CustCopy%", "")
			stbPage.Replace("%TermsDesc%", HttpUtility.HtmlEncode(typParam.Description))


			' CREDIT NOTES CANNOT BE GENERATED, ONLY ADJUSTMENTS CAN BE. TI-4787
			If _typInvoice.NumField4 = eInvoiceType.ADJ Then
				stbPage.Replace("%InvoiceLabel%", HttpUtility.HtmlEncode(_sAdjustment))
				stbPage.Replace("%DocumentType%", HttpUtility.HtmlEncode(_sAdjustmentNote))
			Else
				stbPage.Replace("%InvoiceLabel%", HttpUtility.HtmlEncode(_sInvoice))
				stbPage.Replace("%DocumentType%", HttpUtility.HtmlEncode(_sTaxInvoice))
			End If

			If _typInvoice.InvoicePrintedFlag = DBConnector.YesNoType.Yes Then
				stbPage.Replace("%Reprint%", HttpUtility.HtmlEncode(_sReprint))
			Else
				stbPage.Replace("%Reprint%", "")
			End If

			stbPage.Replace("%CompName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))

			With _typCompanyInfo.PostalAddress
				stbPage.Replace("%CompanyAddress%", HttpUtility.HtmlEncode(.Address))
				stbPage.Replace("%CompanySuburb%", HttpUtility.HtmlEncode(.Suburb & "  " & ._StateCode))
				stbPage.Replace("%CompanyPostcode%", HttpUtility.HtmlEncode(.Postcode))
			End With

			stbPage.Replace("%CompanyPhone%", HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
			stbPage.Replace("%CompanyFax%", HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))

			stbPage.Replace("%CustAddressDetails%", HttpUtility.HtmlEncode(sCustAddress))
			stbPage.Replace("%PostContact%", HttpUtility.HtmlEncode(_typInvoice.CustContact))


			GetHeader = stbPage.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Gets the Footer for the INvoice
	''' </summary>
	''' <param name="iSectionHeight">Will be returned with the heigth in Pixels, ideally this should be standarised for all reports.</param>
	''' <returns></returns>
	Private Function GetFooter(ByRef iSectionHeight As Integer) As String
		GetFooter = ""
		' Fetched before the Try, so a failure here is not caught by this method. It goes to the
		' caller's handler instead.
		Dim typAccount As cls_FMS_BankAccount = clsBankAccount.GetFMS_BankAccount(_typCompanyInfo.BankAccountID, _typConnection)

		Try
			' Dimension some variables
			Dim stbPage As New StringBuilder

			' Append the Header 
			stbPage.Append(GetReportXML("DocumentFooter", iSectionHeight))

			' Uses the same first-row message rule as the summary footer.
			If _typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = DBConnector.TrueFalseErrorType.False Then
				stbPage.Replace("%InvMessage%", HttpUtility.HtmlEncode(_dtsMessages.Tables(0).Rows(0).Item("TextField4").ToString))
			Else
				stbPage.Replace("%InvMessage%", "")
			End If

			stbPage.Replace("%InvNo%", HttpUtility.HtmlEncode(_typInvoice.InvoiceNo))
			stbPage.Replace("%CompBankName%", HttpUtility.HtmlEncode(_typConnection.prmParameters.GetParamID("FMS_BANK", SearchParam_Types.ID, typAccount.BankID, SearchParam_SortByTypes.TextField1)))
			stbPage.Replace("%CompBSB%", HttpUtility.HtmlEncode(typAccount.BSBNo))
			stbPage.Replace("%CompBankAccount%", HttpUtility.HtmlEncode(typAccount.AccountNo))
			stbPage.Replace("%CompanyFax%", HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))

			GetFooter = stbPage.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Gets the Grand Total section for the Invoice
	''' </summary>
	''' <param name="iSectionHeight">Will be returned with the heigth in Pixels, ideally this should be standarised for all reports.</param>
	''' <param name="iAvailable">Available Page height</param>
	''' <returns>String - XML String</returns>
	Private Function GetGrandTotal(ByRef iSectionHeight As Integer, ByVal iAvailable As Integer) As String
		Dim sGrandTotal As String = ""
		' Fixed Y offsets below the current height. For example, at height 200 the rows fall at
		' 200, 201 and 205, then every 4 units up to 265 for %LineY18%.
		Dim iLineY1 As Integer = _iCurrPageHeight
		Dim iLineY2 As Integer = iLineY1 + 1
		Dim iLineY3 As Integer = iLineY1 + 5
		Dim iLineY4 As Integer = iLineY3 + 4
		Dim iLineY5 As Integer = iLineY4 + 4
		Dim iLineY6 As Integer = iLineY5 + 4
		Dim iLineY7 As Integer = iLineY6 + 4
		Dim iLineY8 As Integer = iLineY7 + 4
		Dim iLineY9 As Integer = iLineY8 + 4
		Dim iLineY10 As Integer = iLineY9 + 4
		Dim iLineY11 As Integer = iLineY10 + 4
		Dim iLineY12 As Integer = iLineY11 + 4
		Dim iLineY13 As Integer = iLineY12 + 4
		Dim iLineY14 As Integer = iLineY13 + 4
		Dim iLineY15 As Integer = iLineY14 + 4
		Dim iLineY16 As Integer = iLineY15 + 4
		Dim iLineY17 As Integer = iLineY16 + 4
		Dim iLineY18 As Integer = iLineY17 + 4

		Try
			' Dimension some variables
			Dim stbPage As New StringBuilder

			' An invoice that adjusts another invoice uses the GrandTotalAdjust template, which
			' also shows the adjusted invoice's number.
			If _typInvoice.CreditNotesInvoiceID > 0 Then
				stbPage.Append(GetReportXML("GrandTotalAdjust", iSectionHeight))
			Else
				stbPage.Append(GetReportXML("GrandTotal", iSectionHeight))
			End If

			' make sure we have enough space, otherwise print it on the next page
			If iSectionHeight > iAvailable Then
				iSectionHeight = 0
				_bMoreToCome = True
				Return ""
			End If

			stbPage.Replace("%LineY1%", iLineY1)
			stbPage.Replace("%LineY2%", iLineY2)
			stbPage.Replace("%LineY3%", iLineY3)
			stbPage.Replace("%LineY4%", iLineY4)
			stbPage.Replace("%LineY5%", iLineY5)
			stbPage.Replace("%LineY6%", iLineY6)
			stbPage.Replace("%LineY7%", iLineY7)
			stbPage.Replace("%LineY8%", iLineY8)
			stbPage.Replace("%LineY9%", iLineY9)
			stbPage.Replace("%LineY10%", iLineY10)
			stbPage.Replace("%LineY11%", iLineY11)
			stbPage.Replace("%LineY12%", iLineY12)
			stbPage.Replace("%LineY13%", iLineY13)
			stbPage.Replace("%LineY14%", iLineY14)
			stbPage.Replace("%LineY15%", iLineY15)
			stbPage.Replace("%LineY16%", iLineY16)
			stbPage.Replace("%LineY17%", iLineY17)
			stbPage.Replace("%LineY18%", iLineY18)

			' The section titles are fixed English text, not translations.
			stbPage.Replace("%TotalStorageTitle%", HttpUtility.HtmlEncode("STORAGE"))
			stbPage.Replace("%TotalStorage%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decTotalStorage, "Currency")))
			stbPage.Replace("%TotalHandlingTitle%", HttpUtility.HtmlEncode("HANDLING IN/OUT"))
			stbPage.Replace("%TotalHandling%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decTotalHandling, "Currency")))
			stbPage.Replace("%TotalTransportTitle%", HttpUtility.HtmlEncode("TRANSPORT"))
			stbPage.Replace("%TotalTransport%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decTotalTransport, "Currency")))
			' The net amount is SubTotal plus TotalExtras, matching the summary footer's subtotal.
			stbPage.Replace("%NettAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typInvoice.SubTotal + _typInvoice.TotalExtras, "Currency")))
			stbPage.Replace("%TotalGST%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typInvoice.TotalTax, "Currency")))
			stbPage.Replace("%TotalAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typInvoice.TotalAmount, "Currency")))

			' Show the invoice being adjusted
			If _typInvoice.CreditNotesInvoiceID > 0 Then
				Dim typInvoice As New clsInvoice
				Dim sInvoiceNo As String = ""
				typInvoice.GetDetails(_typInvoice.CreditNotesInvoiceID, sInvoiceNo, "", "", "", eSearchField.ID, _typConnection.chlHandler)
				stbPage.Replace("%InvoiceNo%", HttpUtility.HtmlEncode(sInvoiceNo))
			End If

			sGrandTotal = stbPage.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sGrandTotal
	End Function

	''' <summary>
	''' Gets the lines for the Invoice Print
	''' </summary>
	''' <param name="iAvailable">Available Page height</param>
	''' <param name="iSectionHeight">Will be returned with the heigth in Pixels, ideally this should be standarised for all reports.</param>
	''' <returns></returns>
	Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
		GetLines = ""
		Try
			' Dimension the variables
			Dim stbPage As New StringBuilder
			Dim sLine As String = ""
			Dim iLineHeight As Integer
			Dim iHeight As Integer
			Dim iSubHeight As Integer
			Dim iFooterHeight As Integer
			Dim iStorageHeight As Integer
			Dim sFooter As String = ""

			Dim typSubLineDefaultVar As clsDefaultValueVar

			' Set Defaults
			typSubLineDefaultVar = New clsDefaultValueVar(_typConnection, "CUSTOMER_ORDER")
			' The first line starts at the height already used by the page header.
			iHeight = _iCurrPageHeight

			' Get the line.
			sLine = GetReportXML("InvoiceLine", iLineHeight)
			' A missing template leaves its height at 0, because GetReportXML does not touch it.
			' That is what lets an empty InvoiceLine switch on sub-lines-only mode.
			sFooter = GetReportXML("LineFooter", iFooterHeight)

			' Get the sub lines
			For _iLineCounter = _iLineCounter To _typInvoice.InvoiceLines.Length - 1

				' make sure we have enough space
				If iAvailable < iLineHeight Then
					' The loop uses the field as its counter, so it resumes at the line where the
					' previous page stopped. Exit For keeps that line for the next page; Next
					' advances only after the line's footer is printed.
					_bMoreToCome = True
					Exit For
				End If

				' if we are not printing the line footer, make sure
				If _bPrintLineFooter = False Then
					' With no height for the line header, the sub lines carry the line's details
					' themselves.
					If iLineHeight > 0 Then
						' Add the Line and Footers
						stbPage.Append(sLine)
						_bSubLinesOnly = False
					Else
						_bSubLinesOnly = True
					End If
				End If

				With _typInvoice.InvoiceLines(_iLineCounter)
					' When only this line's pending footer remains, its header, sub lines and
					' storage products are skipped.
					If Not _bPrintLineFooter Then

						' Document page values of a line
						_sLineDocumentDate = _typConnection.mlpProcessor.FormatDate(.DateField1, "DATE_Short")
						_sLineDocumentNo = .TextField1
						_lWarehouseID = .NumField8

						' Warehouse descriptions are cached per instance, so each warehouse is
						' read once per document.
						If Not _dicWarehouseDesc.ContainsKey(_lWarehouseID) Then
							_dicWarehouseDesc.Add(_lWarehouseID, clsWarehouse.GetWarehouse(_typConnection, _lWarehouseID, False, False).Description)
						End If

						_sLineLocation = _dicWarehouseDesc(_lWarehouseID)
						_sLineShipTo = .TextField7
						_sLineExtraChargeNotes = "" ' We need to reset it everytime

						' Add the Lines
						stbPage.Replace("%LineY1%", iHeight)
						stbPage.Replace("%DocumentDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(.DateField1, "DATE_Short")))
						stbPage.Replace("%DocumentNo%", HttpUtility.HtmlEncode(.TextField1))

						' Use the Customer Reference in two different variables of % which gives user a chance to chhose which reference should be used on Invoices
						If .NumField7 = eWMS_DocumentType.CustomerOrder And Val(typSubLineDefaultVar.GetValue("USE_REFERENCE_FIELD_ON_PRINT_INVOICE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(_typConnection, DBConnector.YesNoType.Yes, ReturnTypes.ID) Then
							stbPage.Replace("%CustomerRef%", HttpUtility.HtmlEncode(.TextField6))
							_sLineCustomerRef = .TextField6
						Else
							stbPage.Replace("%CustomerRef%", HttpUtility.HtmlEncode(.TextField5))
							_sLineCustomerRef = .TextField5
						End If

						stbPage.Replace("%ShipTo%", HttpUtility.HtmlEncode(.TextField7))
						stbPage.Replace("%Suburb%", HttpUtility.HtmlEncode(.TextField8))

						Select Case .NumField7

							Case eWMS_DocumentType.ServiceCharge, eWMS_DocumentType.ServiceCredit
								stbPage.Replace("%ExtraChargeNotes%", HttpUtility.HtmlEncode(.Notes))
								_sLineExtraChargeNotes = .Notes
							Case Else
								stbPage.Replace("%ExtraChargeNotes%", "")

						End Select


						' A line resumed from the previous page shows the continued label once,
						' then the flag is cleared.
						If _bLineContinued Then
							stbPage.Replace("%ChargeZone%", HttpUtility.HtmlEncode(_sContinued))
							_bLineContinued = False
						Else
							stbPage.Replace("%ChargeZone%", HttpUtility.HtmlEncode(.TextField3))
						End If

						' Update the counters
						iSectionHeight += iLineHeight
						iHeight += iLineHeight
						iAvailable -= iLineHeight

						' add the charges
						iSubHeight = 0
						' Sub lines start below the line header. GetSubLines may stop early,
						' leaving _iSubLineCounter at the next sub line still to print.
						stbPage.Append(GetSubLines(iAvailable, iHeight, iSubHeight))

						' Update the counters
						iSectionHeight += iSubHeight
						iHeight += iSubHeight
						iAvailable -= iSubHeight

						' Leaving here keeps _iLineCounter on this line, so the next page prints
						' its header again and continues its sub lines.
						If _bMoreToCome Then Exit For

						' get the storage products if any
						If _bPrintStorageProducts = True AndAlso .NumField7 = eWMS_DocumentType.ServiceCharge Then

							' Storage products are listed only for service charge lines, looked up
							' by the line's NumField1 as the service charge ID.
							iStorageHeight = 0
							stbPage.Append(GetStorageProducts(.NumField1, iAvailable, iHeight, iStorageHeight))
							' Update the counters
							iSectionHeight += iStorageHeight
							iHeight += iStorageHeight
							iAvailable -= iStorageHeight
							If _bMoreToCome Then
								' The sub-lines are done, so the next page resumes with the storage products only.
								_iSubLineCounter = .InvoiceSublines.Length
								Exit For
							End If

						End If
					End If

					' The footer needs its own room. If it does not fit, the next page prints only
					' this footer (see _bPrintLineFooter).
					If iAvailable >= iFooterHeight Then
						_bPrintLineFooter = False
						stbPage.Append(sFooter)
						stbPage.Replace("%LineY1%", iHeight)
						stbPage.Replace("%LineY2%", iHeight + 1)
						stbPage.Replace("%LineY3%", iHeight + 5)

						' Total amounts for the Ship To level
						Dim decTotalLineAmount As Decimal
						Dim decTotaGSTAmount As Decimal

						' Line totals example: NumField2 of 100 plus NumField4 of 10 gives 110,
						' GST from NumField3 is 11, and the total including GST is 121.
						decTotalLineAmount = .NumField2
						decTotalLineAmount += .NumField4

						decTotaGSTAmount = .NumField3

						stbPage.Replace("%TotalAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(decTotalLineAmount, "Currency")))
						stbPage.Replace("%TotalGST%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(decTotaGSTAmount, "Currency")))
						stbPage.Replace("%TotalIncGST%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(decTotaGSTAmount + decTotalLineAmount, "Currency")))
						iSectionHeight += iFooterHeight
						iHeight += iFooterHeight
						iAvailable -= iFooterHeight
						' The sub line position is reset so the next line starts from its first
						' sub line.
						_iSubLineCounter = 0
					Else
						_bMoreToCome = True
						_bPrintLineFooter = True
						Exit For
					End If
				End With
			Next

			GetLines = stbPage.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Gets the Sublines for the Invoice
	''' </summary>
	''' <param name="iAvailable">Available Page height</param>
	''' <param name="iHeight">Current Hight of the page</param>
	''' <param name="iSectionHeight">Will be returned with the heigth in Pixels, ideally this should be standarised for all reports.</param>
	''' <returns></returns>
	Private Function GetSubLines(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer) As String
		Dim iLineHeight As Integer
		GetSubLines = ""
		Try
			' Dimension the variables
			Dim stbPage As New StringBuilder
			Dim sSubLine As String = ""
			Dim sProductGroup As String = ""
			Dim sDefault As String = ""
			Dim dtsDocDetails As DataSet
			Dim typChargeZone As New clsChargeZone
			Dim lChargeZoneID As Long
			Dim bLineAddded As Boolean = False

			sSubLine = GetReportXML("SubLine", iLineHeight)

			With _typInvoice.InvoiceLines(_iLineCounter)
				' Detail rows come from the document the line refers to (type NumField7, ID
				' NumField1). They are read at the same index as the sub line, so their order must
				' match the sub lines.
				dtsDocDetails = GetDocumentDetails(.NumField7, .NumField1)
			End With
			' Resumes at the sub line where the previous page stopped.
			For _iSubLineCounter = _iSubLineCounter To _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines.Length - 1

				' Running out of room marks the line as continued, so GetLines shows the continued
				' label on the next page.
				If iAvailable < iLineHeight Then
					_bMoreToCome = True
					_bLineContinued = True
					Exit For
				End If

				sDefault = ""

				Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDocDetails)
					Case DBConnector.TrueFalseErrorType.Error
						_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Case DBConnector.TrueFalseErrorType.False

						' The Get Zone id
						lChargeZoneID = dtsDocDetails.Tables(0).Rows(_iSubLineCounter).Item("ChargeZoneID")

						' Charge zone text is cached per instance by zone ID. The value comes back
						' through the third argument of GetDetails.
						If Not _dicChargeZone.ContainsKey(lChargeZoneID) Then
							typChargeZone.GetDetails(lChargeZoneID, "", sDefault, "", "", eSearchField.ID, _typConnection.chlHandler)
							_dicChargeZone.Add(lChargeZoneID, sDefault)
						Else
							sDefault = _dicChargeZone(lChargeZoneID)
						End If

				End Select

				With _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines(_iSubLineCounter)

					' The product group description is looked up from an ID held as text in
					' TextField5. Val reads blank text as 0.
					sProductGroup = _typConnection.prmParameters.GetParamID("PRODUCT_GROUP", ManageParameters.SearchParam_Types.ID, Val(.TextField5), SearchParam_SortByTypes.Description)

					stbPage.Append(sSubLine)

					' Only the first sub line printed in each call carries the document details. A
					' line continued on a new page therefore repeats them on its first sub line
					' there.
					If Not bLineAddded Then
						stbPage.Replace("%DocumentDate%", HttpUtility.HtmlEncode(_sLineDocumentDate))
						stbPage.Replace("%DocumentNo%", HttpUtility.HtmlEncode(_sLineDocumentNo))
						stbPage.Replace("%CustomerRef%", HttpUtility.HtmlEncode(_sLineCustomerRef))
						stbPage.Replace("%Location%", HttpUtility.HtmlEncode(_sLineLocation))
						stbPage.Replace("%ShipTo%", HttpUtility.HtmlEncode(_sLineShipTo))
						bLineAddded = True
					Else
						stbPage.Replace("%DocumentDate%", HttpUtility.HtmlEncode(" "))
						stbPage.Replace("%DocumentNo%", HttpUtility.HtmlEncode(" "))
						stbPage.Replace("%CustomerRef%", HttpUtility.HtmlEncode(" "))
						stbPage.Replace("%Location%", HttpUtility.HtmlEncode(" "))
						stbPage.Replace("%ShipTo%", HttpUtility.HtmlEncode(" "))
					End If

					' Get the Delivery line
					stbPage.Replace("%LineY1%", iHeight)
					stbPage.Replace("%Reference%", HttpUtility.HtmlEncode(.TextField1))
					stbPage.Replace("%Description%", HttpUtility.HtmlEncode(.TextField2))
					stbPage.Replace("%ProductGroup%", HttpUtility.HtmlEncode(sProductGroup))

					' The quantity is shown only when NumField5 is positive.
					If .NumField5 > 0 Then
						stbPage.Replace("%Qty%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField3, "Decimal")))
					Else
						stbPage.Replace("%Qty%", "")
					End If

					stbPage.Replace("%ProductUOM%", HttpUtility.HtmlEncode(.TextField3))

					' In sub-lines-only mode, non-blank line notes fill the service description,
					' with the storage period wording shortened. That replacement removes the
					' placeholder, so the TextField4 text below is not used for that row.
					If _bSubLinesOnly And _sLineExtraChargeNotes.Trim > "" Then

						If _sLineExtraChargeNotes.Contains("Storage charges for period from") = True Then
							_sLineExtraChargeNotes = _sLineExtraChargeNotes.Replace("Storage charges for period from", "Storage from")
						End If

						stbPage.Replace("%ServiceDesc%", HttpUtility.HtmlEncode(_sLineExtraChargeNotes))
					End If

					' When the charge zone has a value, the description is cut to its first 18
					' characters.
					If sDefault <> "" Then
						stbPage.Replace("%ServiceDesc%", HttpUtility.HtmlEncode(Left(.TextField4, 18)))
					Else
						stbPage.Replace("%ServiceDesc%", HttpUtility.HtmlEncode(.TextField4))
					End If

					' The charge quantity shows when there is a description or a nonzero quantity.
					' The amount also shows when only the amount is nonzero.
					If .TextField4 <> "" Or .NumField6 <> 0 Then
						stbPage.Replace("%ChargeQuantity%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField6, "Decimal")))
					Else
						stbPage.Replace("%ChargeQuantity%", "")
					End If

					' The unit of measure code is looked up from the ID in NumField4.
					stbPage.Replace("%ChargeUOM%", HttpUtility.HtmlEncode(clsParamVar.GetValue(_typConnection, "UNIT_OF_MEASURE", ReturnTypes.ID, .NumField4, ReturnTypes.Code, False, False)))

					If .TextField4 <> "" Or .NumField6 <> 0 Or .NumField1 <> 0 Then
						stbPage.Replace("%Amount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField1, "Currency")))
					Else
						stbPage.Replace("%Amount%", "")
					End If

					stbPage.Replace("%ChargeZone%", HttpUtility.HtmlEncode(sDefault))

					stbPage.Replace("%Notes%", HttpUtility.HtmlEncode(dtsDocDetails.Tables(0).Rows(_iSubLineCounter).Item("Notes").ToString))
					stbPage.Replace("%ChargeTypeCode%", HttpUtility.HtmlEncode(dtsDocDetails.Tables(0).Rows(_iSubLineCounter).Item("ChargeTypeCode").ToString))
					stbPage.Replace("%ChargeRate%", _typConnection.mlpProcessor.FormatNumber(CDbl(dtsDocDetails.Tables(0).Rows(_iSubLineCounter).Item("ChargeRate")), "Currency"))

					iSectionHeight += iLineHeight
					iHeight += iLineHeight
					iAvailable -= iLineHeight

				End With

				If _bMoreToCome Then Exit For
			Next
			' The sub line position returns to 0 only when every sub line of the line has been
			' printed.
			If _bMoreToCome = False Then _iSubLineCounter = 0
			GetSubLines = stbPage.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Gets the storange products for the specific service charge sent though.
	''' </summary>
	''' <param name="lServiceChargeID">ID of the Record in WMS_ServiceCharge table.</param>
	''' <returns></returns>
	Private Function GetStorageProducts(ByVal lServiceChargeID As Long, ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer) As String
		GetStorageProducts = ""
		Try

			' Dimension the variables
			Dim stbPage As New StringBuilder
			Dim iSummaryLineHeight As Integer
			Dim iDetailLineHeight As Integer
			Dim iHeaderHeight As Integer
			Dim sHeaderLine As String = ""
			Dim sSummayLine As String = ""
			Dim sDetailLine As String = ""
			Dim dtsStorage As DataSet
			Dim lLastSummaryID As Long = 0

			' Get the Storage Products
			dtsStorage = GetStorageProductDetails(lServiceChargeID)

			Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsStorage)
				Case DBConnector.TrueFalseErrorType.Error
					_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				' With no rows, nothing is added and the caller's counters stay unchanged.
				Case DBConnector.TrueFalseErrorType.True
					Exit Function
			End Select

			sHeaderLine = GetReportXML("StorageProductHeader", iHeaderHeight)
			sSummayLine = GetReportXML("StorageSummaryLine", iSummaryLineHeight)
			sDetailLine = GetReportXML("StorageProductLine", iDetailLineHeight)

			' make sure we have enough space
			If iAvailable < (iHeaderHeight + iSummaryLineHeight + iDetailLineHeight) Then
				_bMoreToCome = True
				_bLineContinued = True
				Exit Function
			End If

			' Add the header
			stbPage.Append(sHeaderLine)

			' Fills the header's Y placeholders from the current height.
			clsCommonFunctions.SetXMLPosition(stbPage, "%LineY@%", iHeight, _typConnection)

			' Update the counters
			iSectionHeight += iHeaderHeight
			iHeight += iHeaderHeight
			iAvailable -= iHeaderHeight

			' Resumes at the storage row where the previous page stopped. The header is repeated
			' on each page that continues the block.
			For _iStorageLineCounter = _iStorageLineCounter To dtsStorage.Tables(0).Rows.Count - 1

				' make sure we have enough space for the product line
				If iAvailable < iDetailLineHeight Then
					_bMoreToCome = True
					_bLineContinued = True
					Exit For
				End If

				' A summary line is added whenever SummaryID changes. lLastSummaryID starts at 0
				' on each call, so the first row on a continuation page repeats its summary. Rows
				' with a blank SummaryID, which Val reads as 0, get no summary line.
				Dim dataRow As DataRow = dtsStorage.Tables(0).Rows(_iStorageLineCounter)

				' Add the summary lines
				If lLastSummaryID <> Val(dataRow("SummaryID").ToString) Then

					' check if enough space for the Summary and at least one line of the product details
					If iAvailable < (iDetailLineHeight + iSummaryLineHeight) Then
						' A summary line is never left alone at the bottom of a page; it needs
						' room for itself plus one product line.
						_bMoreToCome = True
						_bLineContinued = True
						Exit For
					End If

					stbPage.Append(sSummayLine)

					stbPage.Replace("%LineY1%", iHeight)

					stbPage.Replace("%BinCode%", HttpUtility.HtmlEncode(dataRow("BinCode").ToString))
					stbPage.Replace("%BinDesc%", HttpUtility.HtmlEncode(dataRow("BinDesc").ToString))
					stbPage.Replace("%BinClassCode%", HttpUtility.HtmlEncode(dataRow("BinClassCode").ToString))
					stbPage.Replace("%BinClassDesc%", HttpUtility.HtmlEncode(dataRow("BinClassDesc").ToString))
					stbPage.Replace("%ProdGrpCode%", HttpUtility.HtmlEncode(dataRow("ProdGrpCode").ToString))
					stbPage.Replace("%ProdGrpDesc%", HttpUtility.HtmlEncode(dataRow("ProdGrpDesc").ToString))
					stbPage.Replace("%SOHQuantity%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Val(dataRow("SOHQuantity").ToString), "Decimal")))
					stbPage.Replace("%Pallets%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Val(dataRow("Pallets").ToString), "Decimal")))
					stbPage.Replace("%ChargePallets%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Val(dataRow("ChargePallets").ToString), "Decimal")))
					stbPage.Replace("%DespPallets%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Val(dataRow("DespPallets").ToString), "Decimal")))
					stbPage.Replace("%TotalCubic%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Val(dataRow("TotalCubic").ToString), "Decimal")))
					stbPage.Replace("%ChargeRate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Val(dataRow("ChargeRate").ToString), "Currency")))
					stbPage.Replace("%ChargeTotal%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Val(dataRow("ChargeTotal").ToString), "Currency")))

					' Update the counters
					iSectionHeight += iSummaryLineHeight
					iHeight += iSummaryLineHeight
					iAvailable -= iSummaryLineHeight

					lLastSummaryID = Val(dataRow("SummaryID").ToString)
				End If

				stbPage.Append(sDetailLine)

				stbPage.Replace("%LineY1%", iHeight)
				stbPage.Replace("%ProductCode%", HttpUtility.HtmlEncode(dataRow("Code").ToString))
				stbPage.Replace("%LongDescription%", HttpUtility.HtmlEncode(dataRow("LongDescription").ToString))
				stbPage.Replace("%ShortDescription%", HttpUtility.HtmlEncode(dataRow("ShortDescription").ToString))

				stbPage.Replace("%SOHQty%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Val(dataRow("SOHQty").ToString), "Decimal")))
				stbPage.Replace("%CalcPallets%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Val(dataRow("CalcPallets").ToString), "Decimal")))
				stbPage.Replace("%DespatchSOHQty%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Val(dataRow("DespatchSOHQty").ToString), "Decimal")))
				stbPage.Replace("%DespatchPallets%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(Val(dataRow("DespatchPallets").ToString), "Decimal")))

				' Update the counters
				iSectionHeight += iDetailLineHeight
				iHeight += iDetailLineHeight
				iAvailable -= iDetailLineHeight

				If _bMoreToCome Then Exit For

			Next

			' The storage row position returns to 0 only after every row has been printed.
			If _bMoreToCome = False Then _iStorageLineCounter = 0

			GetStorageProducts = stbPage.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Gets the Report section XML 
	''' </summary>
	''' <param name="sReportName">Code of the section that need to be returned</param>
	''' <param name="iSectionHeight">Will be returned with the heigth in Pixels, ideally this should be standarised for all reports.</param>
	''' <returns></returns>
	Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer) As String
		GetReportXML = ""
		Try
			' Looks up the section by code. A missing code returns an empty string and leaves
			' iSectionHeight as the caller passed it. With no templates loaded at all, the lookup
			' throws, the error is reported, and the result is empty.
			Dim typFormat As cls_Param = CType(_hstPrintFormats.Item(sReportName), cls_Param)

			If typFormat IsNot Nothing Then
				GetReportXML = typFormat.TextField4
				iSectionHeight = CInt(typFormat.NumField1)
			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
#End Region

	''' <summary>
	''' Gets the Details of the Invoice Document
	''' </summary>
	''' <param name="iDocumentType"></param>
	''' <param name="lDocumentID"></param>
	''' <returns></returns>
	Private Function GetDocumentDetails(ByVal iDocumentType As eWMS_DocumentType, ByVal lDocumentID As Long) As DataSet
		Try

			Dim dtsDocument As New DataSet

			' Each document type reads only that document's charges. Any other type gets a new
			' DataSet with no tables.
			Select Case iDocumentType

				Case eWMS_DocumentType.ServiceCharge

					dtsDocument = GetServiceChargeDetails(lDocumentID)

				Case eWMS_DocumentType.ServiceCredit

					dtsDocument = GetServiceCreditDetails(lDocumentID)

				Case eWMS_DocumentType.CustomerOrder

					dtsDocument = GetCustomerOrderDetails(lDocumentID)

				Case eWMS_DocumentType.StockReceipt

					dtsDocument = GetStockReceiptDetails(lDocumentID)

			End Select

			Return dtsDocument

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Returns the charges of customer orders on this invoice as LineTotal, ChargeTypeID,
	''' ServiceCodeTypeID, ChargeZoneID, ChargeTypeCode, ChargeRate and Notes, the same columns as
	''' the other detail queries so the results can be merged. An ID of 0 or less, including the
	''' default -1, returns every customer order on the invoice.
	''' </summary>
	Private Function GetCustomerOrderDetails(Optional ByVal lCustomerOrderID As Long = -1) As DataSet

		Try
			' Dimenstion Funcitonal variables
			Dim sSQL As String = ""
			Dim dtsCharges As DataSet

			sSQL = "SELECT CustomerOrderLine.LineTotal"
			sSQL &= ", CustomerOrderLine.ChargingMethodID AS ChargeTypeID "
			sSQL &= ", Param.NumField2 AS ServiceCodeTypeID "
			sSQL &= ", CustomerOrder.ChargeZoneID "
			sSQL &= ", Param.Code AS ChargeTypeCode "
			sSQL &= ", CustomerOrderLine.ChargeRate "
			sSQL &= ", CustomerOrderLine.Comment AS Notes "
			sSQL &= "FROM "
			sSQL &= " FMS_InvoiceLines "
			sSQL &= " INNER JOIN CustomerOrderLine ON ("
			sSQL &= " FMS_InvoiceLines.NumField1 = CustomerOrderLine.CustomerOrderID "
			' The NumField7 test makes an invoice line's NumField1 count as a customer order ID
			' only on customer order lines.
			sSQL &= " AND FMS_InvoiceLines.NumField7 = " & eWMS_DocumentType.CustomerOrder & ")"
			' Order lines keep their row when the charging method has no Param row, leaving the
			' type columns null. The extra charges part below uses an inner join and needs a Param
			' row.
			sSQL &= " LEFT JOIN Param ON Param.ID = CustomerOrderLine.ChargingMethodID "
			sSQL &= " INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID "
			sSQL &= " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & _typInvoice.ID
			If lCustomerOrderID > 0 Then
				sSQL &= " AND CustomerOrder.ID = " & lCustomerOrderID
			End If

			' Add the Extra Charges
			sSQL &= " UNION ALL "
			' UNION ALL keeps duplicate rows, so two identical charges both count in the totals.
			sSQL &= "SELECT CustomerOrderExtraCharges.ChargeTotal AS LineTotal"
			sSQL &= ", CustomerOrderExtraCharges.ChargeID AS ChargeTypeID "
			sSQL &= ", Param.NumField2 AS ServiceCodeTypeID "
			sSQL &= ", CustomerOrder.ChargeZoneID "
			sSQL &= ", Param.Code AS ChargeTypeCode "
			sSQL &= ", CustomerOrderExtraCharges.ChargeRate "
			sSQL &= ", CustomerOrderExtraCharges.Comment AS Notes "
			sSQL &= "FROM "
			sSQL &= " FMS_InvoiceLines "
			sSQL &= " INNER JOIN CustomerOrderExtraCharges ON ("
			sSQL &= " FMS_InvoiceLines.NumField1 = CustomerOrderExtraCharges.CustomerOrderID "
			sSQL &= " AND FMS_InvoiceLines.NumField7 = " & eWMS_DocumentType.CustomerOrder & ")"
			sSQL &= " INNER JOIN Param ON Param.ID = CustomerOrderExtraCharges.ChargeID "
			sSQL &= " INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderExtraCharges.CustomerOrderID "
			sSQL &= " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & _typInvoice.ID
			If lCustomerOrderID > 0 Then
				sSQL &= " AND CustomerOrder.ID = " & lCustomerOrderID
			End If

			dtsCharges = _typConnection.dbcConnector.GetDataSet(sSQL)

			' Only a query error is reported, and the dataset is returned either way. On an
			' exception the function returns Nothing.
			If _typConnection.dbcConnector.DatasetIsEmpty(dtsCharges) = DBConnector.TrueFalseErrorType.Error Then
				_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

			Return dtsCharges

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Same shape for stock receipts. Order lines supply ServiceID and ServiceRate as the charge
	''' type and rate; extra charges supply their own ChargeID and ChargeRate.
	''' </summary>
	Private Function GetStockReceiptDetails(Optional ByVal lStockReceiptID As Long = -1) As DataSet

		Dim dtsCharges As DataSet
		Dim sSQLStr As String = ""

		Try
			sSQLStr = "SELECT StockOrderLine.LineTotal "
			sSQLStr = sSQLStr & ", StockOrderLine.ServiceID AS ChargeTypeID "
			sSQLStr = sSQLStr & ", Param.NumField2 AS ServiceCodeTypeID "
			sSQLStr = sSQLStr & ", StockOrder.ChargeZoneID "
			sSQLStr = sSQLStr & ", Param.Code AS ChargeTypeCode "
			sSQLStr = sSQLStr & ", StockOrderLine.ServiceRate AS ChargeRate "
			sSQLStr = sSQLStr & ", StockOrderLine.Notes "
			sSQLStr = sSQLStr & "FROM "
			sSQLStr = sSQLStr & " FMS_InvoiceLines "
			sSQLStr = sSQLStr & " INNER JOIN StockOrderLine ON ("
			sSQLStr = sSQLStr & " FMS_InvoiceLines.NumField1 = StockOrderLine.StockOrderID "
			' As with customer orders, the document type test limits the join to stock receipt
			' lines of the invoice.
			sSQLStr = sSQLStr & " AND FMS_InvoiceLines.NumField7 = " & eWMS_DocumentType.StockReceipt & ")"
			sSQLStr = sSQLStr & " LEFT JOIN Param ON Param.ID = StockOrderLine.ServiceID "
			sSQLStr = sSQLStr & " INNER JOIN Stockorder ON StockOrder.ID = StockOrderLine.StockOrderID "
			sSQLStr = sSQLStr & " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & _typInvoice.ID
			If lStockReceiptID > 0 Then
				sSQLStr &= " AND StockOrder.ID = " & lStockReceiptID
			End If

			sSQLStr = sSQLStr & " UNION ALL "
			sSQLStr = sSQLStr & "SELECT StockOrderExtraCharges.ChargeTotal AS LineTotal "
			sSQLStr = sSQLStr & " , StockOrderExtraCharges.ChargeID AS ChargeTypeID "
			sSQLStr = sSQLStr & " , Param.NumField2 AS ServiceCodeTypeID "
			sSQLStr = sSQLStr & " , StockOrder.ChargeZoneID "
			sSQLStr = sSQLStr & " , Param.Code AS ChargeTypeCode "
			sSQLStr = sSQLStr & " , StockOrderExtraCharges.ChargeRate "
			sSQLStr = sSQLStr & " , StockOrderExtraCharges.Comment as Notes "
			sSQLStr = sSQLStr & " FROM "
			sSQLStr = sSQLStr & " FMS_InvoiceLines "
			sSQLStr = sSQLStr & " INNER JOIN StockOrderExtraCharges ON ( "
			sSQLStr = sSQLStr & " FMS_InvoiceLines.NumField1 = StockOrderExtraCharges.StockOrderID "
			sSQLStr = sSQLStr & " AND FMS_InvoiceLines.NumField7 = " & eWMS_DocumentType.StockReceipt & ")"
			sSQLStr = sSQLStr & " INNER JOIN Param ON Param.ID = StockOrderExtraCharges.ChargeID "
			sSQLStr = sSQLStr & " INNER JOIN StockOrder ON StockOrder.ID = StockOrderExtraCharges.StockorderID "
			sSQLStr = sSQLStr & " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & _typInvoice.ID
			If lStockReceiptID > 0 Then
				sSQLStr &= " AND StockOrder.ID = " & lStockReceiptID
			End If

			dtsCharges = _typConnection.dbcConnector.GetDataSet(sSQLStr)

			If _typConnection.dbcConnector.DatasetIsEmpty(dtsCharges) = DBConnector.TrueFalseErrorType.Error Then
				_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

			Return dtsCharges

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Service charge lines only, each with its own charge zone; there is no extra charges part. An
	''' ID above 0 limits the rows to one service charge.
	''' </summary>
	Private Function GetServiceChargeDetails(Optional ByVal lServiceChargeID As Long = -1) As DataSet

		' Dimension some variables
		Dim sSQL As String = ""
		Dim dtsData As DataSet

		Try

			sSQL = "SELECT WMS_ServiceChargeLine.LineTotal "
			sSQL &= " , WMS_ServiceChargeLine.ChargeTypeID "
			sSQL &= " , Param.Numfield2 AS ServiceCodeTypeID "
			sSQL &= " , WMS_ServiceChargeLine.ChargeZoneID "
			sSQL &= " , Param.Code AS ChargeTypeCode "
			sSQL &= " , WMS_ServiceChargeLine.ChargeRate "
			sSQL &= " , WMS_ServiceChargeLine.Notes "
			sSQL &= "FROM "
			sSQL &= " FMS_InvoiceLines "
			sSQL &= " INNER JOIN WMS_ServiceChargeLine ON ("
			sSQL &= " FMS_InvoiceLines.NumField1 = WMS_ServiceChargeLine.ServiceChargeID "
			' The document type test limits the join to service charge lines of the invoice.
			sSQL &= " AND FMS_InvoiceLines.NumField7 = " & eWMS_DocumentType.ServiceCharge & ")"
			sSQL &= " LEFT JOIN Param ON Param.ID = WMS_ServiceChargeLine.ChargeTypeID "
			sSQL &= " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & _typInvoice.ID
			If lServiceChargeID > 0 Then
				sSQL &= " AND WMS_ServiceChargeLine.ServiceChargeID = " & lServiceChargeID
			End If

			dtsData = _typConnection.dbcConnector.GetDataSet(sSQL)

			If _typConnection.dbcConnector.DatasetIsEmpty(dtsData) = DBConnector.TrueFalseErrorType.Error Then
				_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

			Return dtsData

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Mirrors the service charge query for service credit lines, so credits merge into the same
	''' totals. Their LineTotal is summed as stored.
	''' </summary>
	Private Function GetServiceCreditDetails(Optional ByVal lServiceCreditID As Long = -1) As DataSet

		' Dimension some variables
		Dim sSQL As String = ""
		Dim dtsData As DataSet

		Try

			sSQL = "SELECT WMS_ServiceCreditLine.LineTotal "
			sSQL &= " , WMS_ServiceCreditLine.ChargeTypeID "
			sSQL &= " , Param.Numfield2 AS ServiceCodeTypeID "
			sSQL &= " , WMS_ServiceCreditLine.ChargeZoneID "
			sSQL &= " , Param.Code AS ChargeTypeCode "
			sSQL &= " , WMS_ServiceCreditLine.ChargeRate "
			sSQL &= " , WMS_ServiceCreditLine.Notes "
			sSQL &= "FROM "
			sSQL &= " FMS_InvoiceLines "
			sSQL &= " INNER JOIN WMS_ServiceCreditLine ON ("
			sSQL &= " FMS_InvoiceLines.NumField1 = WMS_ServiceCreditLine.ServiceCreditID "
			' The document type test limits the join to service credit lines of the invoice.
			sSQL &= " AND FMS_InvoiceLines.NumField7 = " & eWMS_DocumentType.ServiceCredit & ")"
			sSQL &= " LEFT JOIN Param ON Param.ID = WMS_ServiceCreditLine.ChargeTypeID  "
			sSQL &= " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & _typInvoice.ID
			If lServiceCreditID > 0 Then
				sSQL &= " AND WMS_ServiceCreditLine.ServiceCreditID = " & lServiceCreditID
			End If

			dtsData = _typConnection.dbcConnector.GetDataSet(sSQL)

			If _typConnection.dbcConnector.DatasetIsEmpty(dtsData) = DBConnector.TrueFalseErrorType.Error Then
				_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

			Return dtsData

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Gets the Calculation type used for the Customer
	''' </summary>
	''' <returns>eSorageCalcType enum</returns>
	Private Function GetStorageCalculationType() As eStorageCalcType
		' The default is returned if the principal or parameter lookup fails.
		GetStorageCalculationType = eStorageCalcType.VirtualPalletByProductBin

		Try
			' Dimension some variables
			Dim sWhere As String = ""
			Dim typPrincipal As cls_WMS_Principal

			' Get the Calculaton type used for current customer
			sWhere = " WHERE CustomerID = " & _typInvoice.CustID
			typPrincipal = clsPrincipal.GetPrincipal(_typConnection, sWhere, True)

			' Maps the principal's method ID to the enum through NumField1 of STORAGE_CALC_TYPE. A
			' lookup result of -9999 falls back to VirtualPalletByProductBin.
			GetStorageCalculationType = clsParamVar.GetEnum(_typConnection, "STORAGE_CALC_TYPE", typPrincipal.StorageCalcMethodID, ReturnTypes.NumField1, False)
			If GetStorageCalculationType = -9999 Then GetStorageCalculationType = eStorageCalcType.VirtualPalletByProductBin

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Gets the Storage products for the given Service Charge ID
	''' </summary>
	''' <param name="lServiceChargeID">ID of the Record in WMS_ServiceCharge table.</param>
	''' <returns>DataSet data object</returns>
	Private Function GetStorageProductDetails(lServiceChargeID As Long) As DataSet

		' Dimension some variables
		Dim sSQL As String = ""
		Dim dtsData As DataSet

		Try
			' Depending on the Calulation type of the customer, get the details type.
			Dim eStorageType As eStorageCalcType = GetStorageCalculationType()
			Dim sGroupBy As String = ""

			' The grouping column sets the sort order: bin code for the default method, bin class
			' code for BinClass, and product group code for any other method.
			Select Case eStorageType
				Case -9999, eStorageCalcType.VirtualPalletByProductBin
					sGroupBy = "BinCode"
				Case eStorageCalcType.BinClass
					sGroupBy = "BinClassCode"
				Case Else
					sGroupBy = "ProdGrpCode"
			End Select

			' The inner query is wrapped so ORDER BY can refer to its column aliases.
			sSQL &= " SELECT * FROM ( " & vbNewLine
			sSQL &= " SELECT " & vbNewLine
			sSQL &= " 	  SSS.ID AS SummaryID " & vbNewLine
			sSQL &= " 	, P.Code " & vbNewLine
			sSQL &= " 	, P.LongDescription " & vbNewLine
			sSQL &= " 	, P.ShortDescription " & vbNewLine
			sSQL &= " 	, SSD.SOHQty " & vbNewLine
			sSQL &= " 	, SSD.CalcPallets " & vbNewLine
			sSQL &= " 	, SSD.DespatchSOHQty " & vbNewLine
			sSQL &= " 	, SSD.DespatchPallets " & vbNewLine
			sSQL &= " 	, SSS.SOHQuantity " & vbNewLine
			sSQL &= " 	, SSS.Pallets " & vbNewLine
			sSQL &= " 	, SSS.ChargePallets " & vbNewLine
			sSQL &= " 	, SSS.DespPallets " & vbNewLine
			sSQL &= " 	, SSS.TotalCubic " & vbNewLine
			sSQL &= " 	, SSS.ChargeRate " & vbNewLine
			sSQL &= " 	, SSS.ChargeTotal " & vbNewLine
			sSQL &= " 	, BinLoc.Code AS BinCode " & vbNewLine
			sSQL &= " 	, BinLoc.Description AS BinDesc " & vbNewLine
			sSQL &= " 	, BinClass.Code AS BinClassCode " & vbNewLine
			sSQL &= " 	, BinClass.Description AS BinClassDesc " & vbNewLine
			sSQL &= " 	, ProdGrp.Code AS ProdGrpCode " & vbNewLine
			sSQL &= " 	, ProdGrp.Description AS ProdGrpDesc " & vbNewLine
			sSQL &= " FROM WMS_ServiceCharge SC " & vbNewLine
			' Snapshot principal rows link the service charge to its stock snapshot.
			sSQL &= " INNER JOIN WMS_StockSnapshotPrincipal SSP ON SSP.ServiceChargeID = SC.ID " & vbNewLine
			sSQL &= " LEFT JOIN WMS_StockSnapshotSummary SSS " & vbNewLine
			sSQL &= " 		ON SSS.StockSnapshotID = SSP.StockSnapshotID " & vbNewLine
			sSQL &= " 		AND SSS.PrincipalID = SSP.PrincipalID " & vbNewLine
			sSQL &= " LEFT JOIN WMS_StockSnapshotDetail SSD " & vbNewLine
			sSQL &= " 		ON SSD.StockSnapshotID = SSS.StockSnapshotID " & vbNewLine
			sSQL &= " 		AND SSD.PrincipalID = SSS.PrincipalID " & vbNewLine
			' A summary dimension of 0 matches any detail value. A summary kept per bin alone
			' therefore takes every product group and bin class in that bin.
			sSQL &= " 		AND (SSD.ProductGroupID = SSS.ProductGroupID OR SSS.ProductGroupID = 0) " & vbNewLine
			sSQL &= " 		AND (SSD.BinClassID = SSS.BinClassID OR SSS.BinClassID = 0) " & vbNewLine
			sSQL &= " 		AND (SSD.BinLocationID = SSS.BinLocationID OR SSS.BinLocationID = 0) " & vbNewLine
			sSQL &= " LEFT JOIN Product P ON P.ID = SSD.ProductID " & vbNewLine
			sSQL &= " LEFT Join WMS_BinLocation BinLoc ON BinLoc.ID = SSS.BinLocationID " & vbNewLine
			sSQL &= " LEFT Join Param BinClass ON BinClass.ID = SSS.BinClassID " & vbNewLine
			sSQL &= " LEFT Join Param ProdGrp ON ProdGrp.ID = SSS.ProductGroupID " & vbNewLine
			sSQL &= " WHERE SC.ID =  " & lServiceChargeID & vbNewLine
			' Restricting to this invoice's ID keeps out products of a service charge billed on a
			' different invoice.
			sSQL &= " AND   SC.InvoiceID =  " & _typInvoice.ID & vbNewLine
			sSQL &= " ) AS StorageData " & vbNewLine
			sSQL &= " ORDER BY " & sGroupBy & ", SummaryID " & vbNewLine

			dtsData = _typConnection.dbcConnector.GetDataSet(sSQL)

			If _typConnection.dbcConnector.DatasetIsEmpty(dtsData) = DBConnector.TrueFalseErrorType.Error Then
				_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

			Return dtsData

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

#Region " IDisposable Support "
	Private _typConnection As clsConnectionVars

	''' <summary>
	''' Per-instance caches of warehouse descriptions and charge zone text, filled while lines and
	''' sub lines are printed.
	''' </summary>
	Private _dicWarehouseDesc As New Dictionary(Of Long, String)

	Private _dicChargeZone As New Dictionary(Of Long, String)

	Private disposedValue As Boolean = False

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not disposedValue Then
			' Also clears the shared template table, so the next instance of this class reloads
			' all the shared data.
			_hstPrintFormats = Nothing
			_stbCurrentPage = Nothing
			_sPages = Nothing
			_typInvoice = Nothing
			_hstImages.Clear()
			_hstImages = Nothing
			_typCompanyInfo = Nothing
		End If
		' Marked disposed either way, so a second Dispose call does nothing.
		disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
