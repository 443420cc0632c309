' Lays out a purchase credit request as paginated print markup from layout templates stored as
' parameters, then previews or prints it and updates the credit's printed flag. The constructor
' loads the credit's company info, lines, batch details and extra charges, and reloads the cached
' formats and translated labels when needed. PrintDocument builds one page per pass: header, then
' as many lines as fit (GetLines), then extra charges once all lines are placed, then the footer.
' The line, batch and extra-charge counters are fields, so each pass resumes where the previous
' page stopped. Shared fields keep the formats' timestamp, language and labels across instances.
' PrintBatchPurchaseCredit joins the pages of many credits and sends them to the printer in
' chunks.
Imports ICS_Enums
Imports System.Text
Imports System.Xml
Imports System.Web
Imports System.Windows.Forms
Imports ICS_Security
Imports Print_Preview
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports System.Drawing.Printing
Imports DBConnector
Imports ManageParameters

Public Class clsPrintPurchaseCreditRequest
	''' <summary>
	''' Page height in layout units that line placement budgets against. GetHeader replaces it when
	''' the DOCUMENT_HEADER format has a positive NumField2.
	''' </summary>
	Private _decPageHeight As Double = 210
	''' <summary>
	''' Markup of the page being built. PrintDocument moves it into _sPages when the next page
	''' starts.
	''' </summary>
	Private _stbCurrentPage As New StringBuilder
	Private _sPages() As String
	''' <summary>
	''' Pages started by this instance. Zero means no finished page is waiting to be flushed.
	''' </summary>
	Private _iPageNumber As Integer
	''' <summary>
	''' Resume positions used as the counters of the For loops in GetLines and GetExtraChargeLines,
	''' so a later page continues from the row that did not fit. _iBatchLineCounter goes back to 0
	''' only after a whole line has been placed.
	''' </summary>
	Private _iLineCounter As Integer
	Private _iExtraChargeLineCounter As Integer
	Private _iBatchLineCounter As Integer
	''' <summary>
	''' Set when a line's batches or notes, or an extra charge, did not fit. On the next page the
	''' repeated line shows the "continued" label instead of its quantity. It also stops
	''' GetExtraChargeLines from reserving its leading gap.
	''' </summary>
	Private _bLineContinued As Boolean
	''' <summary>
	''' Set by GetLines or GetExtraChargeLines when content is left over. It keeps PrintDocument's
	''' page loop running and makes GetFooter print "continued" instead of totals.
	''' </summary>
	Private _bMoreToCome As Boolean
	''' <summary>
	''' Vertical offset already used on the current page. Row Y positions start from here.
	''' </summary>
	Private _iCurrPageHeight As Integer
	Private _typPurchaseCredit As cls_PurchaseCredit
	Private _hstImages As New Hashtable
	Private _typCompanyInfo As cls_CompanyInfo
	Private _dtvLines As DataView
	Private _dtvBatches As DataView
	Private _dtsExtraCharges As DataSet
	Private _typSupplierProduct As New cls_WMS_SupplierProduct
	Private _iNoteCharStart As Integer
	''' <summary>
	''' Format parameters keyed by their Code. GetReportXML reads TextField4 as markup, NumField1 as
	''' section height and NumField2 as page height.
	''' </summary>
	Private _hstPrintFormats As Hashtable
	''' <summary>
	''' Newest LastUpdated value among the loaded formats, compared by IsUpdatedSince in the
	''' constructor.
	''' </summary>
	Private Shared _dteLastUpdated As Date
	''' <summary>
	''' Language the formats and labels were loaded for. A language change forces a reload.
	''' </summary>
	Private Shared _lLastLanguageID As Long
	Private Shared _sTelephoneNo As String
	Private Shared _sFaxNumber As String
	Private Shared _sRePrinted As String
	Private Shared _sContinued As String

#Region " Mimic ICS 2 Defaults "
	''' <summary>
	''' Shared, so it is created by the first instance only, with the PURCHASE_CREDIT category.
	''' </summary>
	Private Shared _typDefaultValueVar As clsDefaultValueVar
#End Region

	Public Property Images() As Hashtable
		Get
			Return _hstImages
		End Get
		Set(ByVal Value As Hashtable)
			_hstImages = Value
		End Set
	End Property


	''' <summary>
	''' Loads the credit details only when the caller did not supply them, then builds the pages
	''' with preview enabled. Errors are reported through Err_Handler, not thrown.
	''' </summary>
	Public Shared Sub PrintPurchaseCredit(ByVal lPurchaseCreditID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal typPurchaseCredit As cls_PurchaseCredit = Nothing)
		Try
			If typPurchaseCredit Is Nothing Then
				typPurchaseCredit = clsPurchaseCredit.GetPurchaseCreditDetails(lPurchaseCreditID, typConnection)
			End If

			Dim clsPrint As New clsPrintPurchaseCreditRequest(typPurchaseCredit, typConnection)
			clsPrint.PrintDocument(True, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub
	''' <summary>
	''' Prints every credit whose ID is a key of dicCreditIDs; the dictionary values are not read.
	''' The print dialog is shown once, and cancelling it returns before any credit is loaded.
	''' </summary>
	Public Shared Sub PrintBatchPurchaseCredit(ByVal dicCreditIDs As Dictionary(Of Long, String), ByVal prgProgress As ProgressBar, ByVal lblProgress As Label,
	 ByVal typConnection As clsConnectionVars)
		Try
			Dim iNoOfPagesPrinted As Integer
			Dim iPageCount As Integer
			Dim sPages() As String
			Dim typPrintPurchaseCreditRequest As clsPrintPurchaseCreditRequest
			Dim typPurchaseCredit As cls_PurchaseCredit
			Dim sNewPages() As String

			Dim iCount As Integer
			Dim iNoOfPagesPerJob As Integer
			Dim lPurchaseCreditID As Long
			Dim iDD As Integer
			Dim hstImages As New Hashtable
			Dim typPrinterSettings As New Drawing.Printing.PrinterSettings
			Dim frmPrintPreview As Print_Preview.PrintPreview

			frmPrintPreview = New Print_Preview.PrintPreview(False)
			Dim typDefaulValueVar As New clsDefaultValueVar(typConnection, "PRINTING")
			If frmPrintPreview.ShowPrintDialog(typPrinterSettings) <> DialogResult.OK Then
				Exit Sub
			End If

			' Val turns a missing or non-numeric setting into 0, which falls back to 10 pages per
			' job.
			iNoOfPagesPerJob = CInt(Val(typDefaulValueVar.GetValue("MaxPagePerPrintJob", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
			If iNoOfPagesPerJob = 0 Then
				iNoOfPagesPerJob = 10
			End If

			' Starts empty so that Length is 0 for the first append below.
			sPages = {}
			iNoOfPagesPrinted = 0
			prgProgress.Value = 0
			prgProgress.Maximum = dicCreditIDs.Count
			prgProgress.Visible = True
			lblProgress.Visible = True
			lblProgress.Text = "0 / " & CStr(dicCreditIDs.Count)
			iCount = 0

			For Each lPurchaseCreditID In dicCreditIDs.Keys
				iNoOfPagesPrinted += 1
				typPurchaseCredit = clsPurchaseCredit.GetPurchaseCreditDetails(lPurchaseCreditID, typConnection)
				typPrintPurchaseCreditRequest = New clsPrintPurchaseCreditRequest(typPurchaseCredit, typConnection)
				' Builds the pages without preview. PrintDocument still updates each credit's
				' RequestPrinted flag.
				sNewPages = typPrintPurchaseCreditRequest.PrintDocument(False, typConnection)
				hstImages = typPrintPurchaseCreditRequest.Images
				iPageCount = sPages.Length
				' Grows the array to old length plus new length. For example, 3 existing pages and
				' 2 new ones give upper bound 4, which is 5 slots. With no new pages the length
				' stays the same.
				ReDim Preserve sPages(sPages.Length + (sNewPages.Length - 1))
				For iDD = 0 To sNewPages.Length - 1
					sPages(iPageCount + iDD) = sNewPages(iDD)
				Next
				' A job is sent once the total reaches the limit, so one job can exceed it by the
				' last credit's pages. For example, with a limit of 10 and 4 pages per credit, the
				' third credit triggers a 12-page job.
				If sPages.Length >= iNoOfPagesPerJob Then
					frmPrintPreview.PrintToPrinter(sPages, Nothing, typPrinterSettings, hstImages)
					sPages = {}
				End If

				prgProgress.Increment(1)
				iCount += 1
				lblProgress.Text = CStr(iCount) & " / " & CStr(dicCreditIDs.Count)
				' Lets the progress bar and label repaint while the loop runs on the UI thread.
				Application.DoEvents()
			Next

			prgProgress.Value = prgProgress.Maximum

			' Sends whatever is left after the final chunk. Only this last job passes the
			' application object.
			If sPages.Length > 0 Then
				frmPrintPreview.PrintToPrinter(sPages, typConnection.chlHandler.ApplicationObject, typPrinterSettings, hstImages)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Rebuilds the format table only when the parameter dataset has rows. An empty result leaves
	''' the previous table as it was, or Nothing, in which case GetReportXML reports an error and
	''' returns an empty string.
	''' </summary>
	Private Sub LoadFormats(ByVal typConnection As clsConnectionVars)
		Dim dtsPrintFormats As DataSet
		Dim iCount As Integer
		Dim typParam As cls_Param

		Try
			dtsPrintFormats = typConnection.prmParameters.GetParamDataset("PURCHASE_CREDIT_REQUEST_PRINT_FORMAT", True, False)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPrintFormats)
				Case TrueFalseErrorType.False
					' The language is recorded here so the constructor can detect a later change.
					_lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
					_hstPrintFormats = New Hashtable
					For iCount = 0 To dtsPrintFormats.Tables(0).Rows.Count - 1
						typParam = typConnection.prmParameters.PopulateParam(dtsPrintFormats, iCount)
						_hstPrintFormats(dtsPrintFormats.Tables(0).Rows(iCount).Item("Code")) = typParam
					Next

					' Sorting a view by LastUpdated descending puts the newest timestamp in row 0.
					_dteLastUpdated = CDate(New DataView(dtsPrintFormats.Tables(0)) With {
					 .Sort = "LastUpdated DESC"
					}(0).Item("LastUpdated"))

				Case TrueFalseErrorType.Error
					Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Public Sub New(ByVal typPurchaseCredit As cls_PurchaseCredit, ByVal typConnection As clsConnectionVars)
		Try
			_typPurchaseCredit = typPurchaseCredit
			_typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

			' Created only once per process, because the field is shared.
			If _typDefaultValueVar Is Nothing Then
				_typDefaultValueVar = New clsDefaultValueVar(typConnection, "PURCHASE_CREDIT")
			End If

			' _hstPrintFormats is an instance field, so it is Nothing on a newly constructed
			' object. The translated labels are refreshed along with the formats in this branch.
			If (_hstPrintFormats Is Nothing) Or (typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID) Then
				LoadFormats(typConnection)
				_sTelephoneNo = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Telephone")
				_sFaxNumber = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Fax")
				_sRePrinted = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Reprint")
				_sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "(Cont.)")
			Else
				' Otherwise the formats are reloaded only if IsUpdatedSince reports a change after
				' _dteLastUpdated.
				If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PURCHASE_ORDER_PRINT_FORMAT", typConnection) Then
					LoadFormats(typConnection)
				End If
			End If

			' Line, batch and extra-charge data are read once here. The page builders only walk
			' them by their resume counters.
			_dtvLines = clsPurchaseCreditLine.GetPurchaseCreditLines(typPurchaseCredit.ID, typConnection)
			_dtvBatches = clsPurchaseCreditBatchDetail.GetPurchaseCreditBatchDetails(typPurchaseCredit.ID, typConnection)
			_dtsExtraCharges = clsPurchaseCreditExtraCharges.GetPurchaseCreditExtraCharges(typPurchaseCredit.ID, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' The header and footer are each built once before the loop to learn their heights. Each pass
	''' gives GetLines the space between the header and the footer. For example, a page height of
	''' 210, a header of 50 and a footer of 30 leave 130 for lines. Extra charges are added only on
	''' a pass where GetLines placed every line, and the footer is rebuilt every pass so it can show
	''' totals or "continued".
	''' </summary>
	Private Function PrintDocument(ByVal bPreview As Boolean, ByVal typConnection As clsConnectionVars) As String()
		Dim iLineSectionHeight As Integer
		Dim iHeaderSectionHeight As Integer
		Dim iFooterSectionHeight As Integer
		Dim sHeader As String
		Dim lCount As Integer

		Try
			sHeader = ""
			_iNoteCharStart = 1

			' An upper bound of -1 gives an empty array.
			ReDim _sPages(-1)
			'Get header XML and height
			sHeader = GetHeader(iHeaderSectionHeight, typConnection)

			'Get footer XML and height
			Call GetFooter(iFooterSectionHeight, typConnection)

			_bMoreToCome = True
			While _bMoreToCome
				_bMoreToCome = False
				' Flushes the previous pass's page before starting a new one. The first pass
				' starts with a height of 0 already.
				If _iPageNumber > 0 Then
					ReDim Preserve _sPages(_sPages.Length)
					_sPages((_sPages.Length) - 1) = _stbCurrentPage.ToString
					_stbCurrentPage = New StringBuilder
					_iCurrPageHeight = 0
				End If

				_iPageNumber += 1
				_stbCurrentPage.Append(sHeader)
				_iCurrPageHeight += iHeaderSectionHeight

				'Get Items
				iLineSectionHeight = 0
				_stbCurrentPage.Append(GetLines(CInt(_decPageHeight - _iCurrPageHeight - iFooterSectionHeight), iLineSectionHeight, typConnection))
				_iCurrPageHeight += iLineSectionHeight

				iLineSectionHeight = 0
				If Not _bMoreToCome Then
					_stbCurrentPage.Append(GetExtraChargeLines(CInt(_decPageHeight - _iCurrPageHeight - iFooterSectionHeight), iLineSectionHeight, typConnection))
					_iCurrPageHeight += iLineSectionHeight
					iLineSectionHeight = 0
				End If
				' Called after the line and charge builders, so _bMoreToCome already tells the
				' footer whether this is the last page.
				_stbCurrentPage.Append(GetFooter(iFooterSectionHeight, typConnection))
			End While
			' The last page is never flushed inside the loop, so it is added here.
			ReDim Preserve _sPages(_sPages.Length)
			_sPages((_sPages.Length) - 1) = _stbCurrentPage.ToString

			'Swap in the Page no and Num Pages
			For lCount = 0 To _sPages.Length - 1
				_stbCurrentPage = New StringBuilder(_sPages(lCount))
				_stbCurrentPage.Replace("%PageNo%", CStr(lCount + 1))
				_stbCurrentPage.Replace("%NumPages%", CStr(_sPages.Length))
				_sPages(lCount) = _stbCurrentPage.ToString
			Next lCount

			' Collects the images referenced by the first page's markup into _hstImages, which
			' callers read back through Images.
			clsPrinting.GetPrintingImages(_sPages(0), _hstImages, typConnection)
			Dim frmPrintPreview As New Print_Preview.PrintPreview(False)
			If typConnection.chlHandler.SecurityObject.IsSuperUser Then
				frmPrintPreview.EditingMode = True
			End If
			If bPreview Then
				frmPrintPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
			End If

			' When the credit is still in Entered status, Requested is also passed to
			' UpdatePrintedFlag. This runs whether or not a preview was shown.
			If _typPurchaseCredit.StatusID = clsPurchaseCreditStatusVar.GetValue(ePurchaseCreditStatus.Entered, typConnection, ManageParameters.ReturnTypes.ID) Then
				clsPurchaseCredit.UpdatePrintedFlag(_typPurchaseCredit.ID, "RequestPrinted", typConnection, ePurchaseCreditStatus.Requested)
			Else
				clsPurchaseCredit.UpdatePrintedFlag(_typPurchaseCredit.ID, "RequestPrinted", typConnection)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		' Returns whatever pages exist, even after an error was reported.
		Return _sPages
	End Function

	''' <summary>
	''' The charged party, whether customer or supplier, supplies the code, name and postal address.
	''' Addresses show the state description when the address management module is installed,
	''' otherwise the state code. The header format's page height comes back through dPageHeight,
	''' which the Integer ByRef parameter copies back into the Decimal.
	''' </summary>
	Private Function GetHeader(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
		Dim sBuffer As String = ""
		Dim sHeader As New StringBuilder
		Dim sSupplierAddress As String
		Dim sCompanyAddress As String
		Dim sDestinationDetails As String
		Dim sChargedCode As String
		Dim sChargedBy As String
		Dim dPageHeight As Decimal
		Dim typReason As ManageParameters.cls_Param
		Dim typSupplieraddress As New cls_Address

		Try
			dPageHeight = 0
			sCompanyAddress = ""
			sDestinationDetails = ""
			sSupplierAddress = ""
			sChargedBy = ""
			sChargedCode = ""

			Dim typUser As New ICS_Security.clsUser
			Dim sTemp As String = ""

			With _typPurchaseCredit
				If .Charged = ePurchaseCreditCharged.Customer Then
					sChargedCode = .Customer.DebtorNo
					sChargedBy = .Customer.DebtorName

					Call clsAddress.GetAddress(typConnection, .Customer.PostalAddressID, typSupplieraddress)
				Else
					sChargedCode = .Supplier.Code
					sChargedBy = .Supplier.Name
					Call clsAddress.GetAddress(typConnection, .Supplier.PostalAddressID, typSupplieraddress)
				End If
			End With

			If clsModulesInstalled.IsModuleInst(enumICSModules.AddressMng, typConnection, False) Then
				With _typCompanyInfo.PostalAddress
					sCompanyAddress = .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode & vbCrLf
				End With
				sSupplierAddress = sChargedBy & vbCrLf
				With typSupplieraddress
					sSupplierAddress = sSupplierAddress & .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
				End With
				sDestinationDetails = _typPurchaseCredit.ReceiverName & vbCrLf
				With _typPurchaseCredit.ReceiverAddress
					sDestinationDetails = sDestinationDetails & .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
				End With
			Else
				With _typCompanyInfo.PostalAddress
					sCompanyAddress = .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode & vbCrLf
				End With
				sSupplierAddress = sChargedBy & vbCrLf
				With typSupplieraddress
					sSupplierAddress = sSupplierAddress & .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
				End With
				sDestinationDetails = _typPurchaseCredit.ReceiverName & vbCrLf
				With _typPurchaseCredit.ReceiverAddress
					sDestinationDetails = sDestinationDetails & .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
				End With
			End If

			Call sHeader.Append(GetReportXML("DOCUMENT_HEADER", iSectionHeight, typConnection, dPageHeight))
			If dPageHeight > 0 Then
				_decPageHeight = CDbl(dPageHeight)
			End If

			' The reprint label appears only when the request has been printed before.
			If _typPurchaseCredit.RequestPrinted Then
				sHeader.Replace("%RePrint%", HttpUtility.HtmlEncode(_sRePrinted))
			Else
				sHeader.Replace("%RePrint%", "")
			End If

			With _typCompanyInfo
				sHeader.Replace("%CompanyName%", HttpUtility.HtmlEncode(.Name))
				sHeader.Replace("%CompanyAddress%", HttpUtility.HtmlEncode(sCompanyAddress))
				sHeader.Replace("%TelephoneNo%", HttpUtility.HtmlEncode(.TelephoneNo))
				sHeader.Replace("%FaxNumber%", HttpUtility.HtmlEncode(.FaxNo))
				sHeader.Replace("%CompanyABN%", HttpUtility.HtmlEncode(.ABN))
				sHeader.Replace("%WEBAddress%", HttpUtility.HtmlEncode(.WebAddress))
			End With

			With _typPurchaseCredit
				sHeader.Replace("%CreditNo%", .CreditNo)
				sHeader.Replace("%CreditDate%", typConnection.mlpProcessor.FormatDate(.CreditDate, "DATE_Short"))
				sHeader.Replace("%ChargedCode%", HttpUtility.HtmlEncode(sChargedCode))
				sHeader.Replace("%ChargedDetails%", HttpUtility.HtmlEncode(sSupplierAddress))
				sHeader.Replace("%DestinationDetails%", HttpUtility.HtmlEncode(sDestinationDetails))
				sHeader.Replace("%ReceiverContact%", HttpUtility.HtmlEncode(.ReceiverContactName))
				sHeader.Replace("%DeliverBy%", typConnection.mlpProcessor.FormatDate(.DeliverByDate, "DATE_Short"))
				sHeader.Replace("%Reference%", HttpUtility.HtmlEncode(.Reference))

				' sTemp is passed to GetDetails, and its value after each call fills the matching
				' name placeholder.
				typUser.GetDetails(.EnteredByID, "", sTemp, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
				sHeader.Replace("%EnteredByName%", HttpUtility.HtmlEncode(sTemp))

				typUser.GetDetails(.RequestedByID, "", sTemp, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
				sHeader.Replace("%RequestedByName%", HttpUtility.HtmlEncode(sTemp))

				typReason = typConnection.prmParameters.GetParamClass("PURCHASE_CREDIT_REASON", .ReasonID)
				sHeader.Replace("%Reason%", HttpUtility.HtmlEncode(typReason.Description))

				sHeader.Replace("%CreditNotes%", HttpUtility.HtmlEncode(.Notes))
				' The purchase order is loaded only to show its order number.
				Dim typPurchaseOrder As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(.PurchaseOrderID, typConnection, True)
				sHeader.Replace("%PurchaseOrderNo%", HttpUtility.HtmlEncode(typPurchaseOrder.OrderNo))
				sBuffer = sHeader.ToString
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		' Returns an empty string if any step failed.
		Return sBuffer
	End Function

	''' <summary>
	''' The section height comes back through iSectionHeight. When more pages follow, the total
	''' placeholders are blanked and the total shows the "continued" label.
	''' </summary>
	Private Function GetFooter(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
		Dim sBuffer As String
		Dim sFooter As New StringBuilder
		Dim sDestinationDetails As String

		Try
			sBuffer = ""
			sFooter.Append(GetReportXML("DOCUMENT_FOOTER", iSectionHeight, typConnection))

			Dim dSubTotalExtras As Decimal

			sDestinationDetails = _typPurchaseCredit.ReceiverName & vbCrLf
			If clsModulesInstalled.IsModuleInst(enumICSModules.AddressMng, typConnection, False) Then
				With _typPurchaseCredit.ReceiverAddress
					sDestinationDetails = sDestinationDetails & .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
				End With
			Else
				With _typPurchaseCredit.ReceiverAddress
					sDestinationDetails = sDestinationDetails & .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
				End With

			End If
			sFooter.Replace("%DestinationDetails%", HttpUtility.HtmlEncode(sDestinationDetails))
			sFooter.Replace("%Instructions%", HttpUtility.HtmlEncode(_typPurchaseCredit.Instructions))

			If _bMoreToCome Then
				sFooter.Replace("%SubTotal%", "")
				sFooter.Replace("%ExtraCharges%", "")
				sFooter.Replace("%SubTotalExtras%", "")
				sFooter.Replace("%TaxAmount%", "")
				sFooter.Replace("%TotalAmount%", HttpUtility.HtmlEncode(_sContinued))
			Else
				With _typPurchaseCredit
					sFooter.Replace("%SubTotal%", typConnection.mlpProcessor.FormatNumber(.SubTotal, "Currency"))
					sFooter.Replace("%ExtraCharges%", typConnection.mlpProcessor.FormatNumber(.TotalExtraCharges, "Currency"))
					' Subtotal plus extra charges, for example 100 + 15 = 115, before tax.
					dSubTotalExtras = CDec(.SubTotal + .TotalExtraCharges)
					sFooter.Replace("%SubTotalExtras%", typConnection.mlpProcessor.FormatNumber(CDbl(dSubTotalExtras), "Currency"))
					sFooter.Replace("%TaxAmount%", typConnection.mlpProcessor.FormatNumber(.Tax, "Currency"))
					sFooter.Replace("%TotalAmount%", typConnection.mlpProcessor.FormatNumber(.TotalAmount, "Currency"))
				End With
			End If
			sBuffer = sFooter.ToString
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sBuffer
	End Function

	''' <summary>
	''' Every Replace runs on the whole builder. Earlier rows have already had their placeholders
	''' consumed, so only the template just appended is affected. Lines, batches and notes each
	''' check the remaining budget first. A line whose batches or notes do not fit keeps
	''' _iLineCounter where it is, so the next page repeats that line with the "continued" label and
	''' resumes its batches.
	''' </summary>
	Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
		Dim iLineHeight, iBatchLineHeight, iNoteLineHeight As Integer, sBuffer As String = ""
		Dim sLines As New StringBuilder, iLineY1 As Integer
		Dim sLine As String = "", sBatchLine As String = "", sNoteLine As String = ""
		Dim sNoteBuffer As String = "", sNotes As String = ""

		Try
			iLineY1 = _iCurrPageHeight
			' Template heights default to 0 when a format code is missing, because GetReportXML
			' then leaves the height untouched.
			sLine = GetReportXML("LINE_DETAILS", iLineHeight, typConnection)
			sBatchLine = GetReportXML("BATCH_LINE_DETAILS", iBatchLineHeight, typConnection)
			sNoteLine = GetReportXML("LINE_NOTES", iNoteLineHeight, typConnection)
			For _iLineCounter = _iLineCounter To _dtvLines.Count - 1
				' A line that does not fit ends the page without touching any counter.
				If iAvailable < iLineHeight Then
					_bMoreToCome = True
					Exit For
				End If
				sLines.Append(sLine)
				Dim drwRow As DataRowView = _dtvLines(_iLineCounter)

				If _bLineContinued Then
					sLines.Replace("%QtyCredited%", HttpUtility.HtmlEncode(_sContinued))
					_bLineContinued = False
				Else
					sLines.Replace("%QtyCredited%", typConnection.mlpProcessor.FormatNumber(CDbl(drwRow.Item("QtyCredited")), "Decimal"))
				End If
				sLines.Replace("%LineY1%", CStr(iLineY1))
				sLines.Replace("%LineNo%", HttpUtility.HtmlEncode(drwRow.Item("LineNumber").ToString))
				sLines.Replace("%ProductCode%", HttpUtility.HtmlEncode(drwRow.Item("ProductCode").ToString))
				sLines.Replace("%ProductDescription%", HttpUtility.HtmlEncode(drwRow.Item("ProductDesc").ToString))
				sLines.Replace("%ProductShortDescription%", HttpUtility.HtmlEncode(drwRow.Item("ProductShortDesc").ToString))
				sLines.Replace("%UnitOfMeasure%", HttpUtility.HtmlEncode(drwRow.Item("ProductUOMCode").ToString))

				Dim lTaxID As Long = CLng(drwRow.Item("TaxID"))
				' NumField1 holds a percentage. For example, 10 gives a rate of 0.1, so a unit
				' cost of 20 gives a unit tax of 2 and 22 including tax.
				Dim dTaxRate As Decimal = CDec(typConnection.prmParameters.GetParamClass("TAX", lTaxID).NumField1 / 100)

				Dim dUnitCost As Decimal = CDec(drwRow.Item("UnitCost"))
				Dim dTax As Decimal = dUnitCost * dTaxRate
				Dim dUnitCostIncTax As Decimal = dUnitCost + dTax
				sLines.Replace("%UnitCost%", typConnection.mlpProcessor.FormatNumber(CDbl(dUnitCost), clsFormat.FormatNumericValue("PURCRED_UNITCOST", typConnection, "Decimal")))
				sLines.Replace("%UnitTax%", typConnection.mlpProcessor.FormatNumber(CDbl(dTax), clsFormat.FormatNumericValue("PURCRED_UNITTAX", typConnection, "Currency")))
				sLines.Replace("%UnitCostInclTax%", typConnection.mlpProcessor.FormatNumber(CDbl(dUnitCostIncTax), clsFormat.FormatNumericValue("PURCRED_UNITCOSTINCLTAX", typConnection, "Currency")))

				sLines.Replace("%Tax%", typConnection.mlpProcessor.FormatNumber(CDbl(drwRow.Item("Tax")), clsFormat.FormatNumericValue("PURCRED_TAX", typConnection, "Currency")))
				sLines.Replace("%LineExtCost%", typConnection.mlpProcessor.FormatNumber(CDbl(drwRow.Item("LineExtendedCost")), clsFormat.FormatNumericValue("PURCRED_EXTCOST", typConnection, "Currency")))
				sLines.Replace("%LineTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(drwRow.Item("LineTotal")), clsFormat.FormatNumericValue("PURCRED_LINETOTAL", typConnection, "Currency")))
				iLineY1 += iLineHeight
				iAvailable -= iLineHeight
				iSectionHeight += iLineHeight

				' Limits the batch view to the current line's rows. _iBatchLineCounter indexes
				' into this filtered view.
				_dtvBatches.RowFilter = "PurchaseCreditLineID = " & drwRow.Item("ID")
				If _dtvBatches.Count > 0 Then
					For _iBatchLineCounter = _iBatchLineCounter To _dtvBatches.Count - 1
						If iAvailable < iBatchLineHeight Then
							_bMoreToCome = True
							_bLineContinued = True
							Exit For
						End If
						sLines.Append(sBatchLine)
						Dim drwBatchRow As DataRowView = _dtvBatches(_iBatchLineCounter)
						sLines.Replace("%LineY1%", CStr(iLineY1))

						sLines.Replace("%QtyCredited%", typConnection.mlpProcessor.FormatNumber(CDbl(drwBatchRow.Item("QtyCredited")), "Decimal"))
						sLines.Replace("%BatchNo%", HttpUtility.HtmlEncode(drwBatchRow.Item("SerialBatch").ToString))
						If Not IsDBNull(drwBatchRow.Item("UseByDate")) Then
							sLines.Replace("%UseByDate%", typConnection.mlpProcessor.FormatDate(CDate(drwBatchRow.Item("UseByDate")), "DATE_Short"))
						Else
							sLines.Replace("%UseByDate%", "")
						End If
						If Not IsDBNull(drwBatchRow.Item("MfgDate")) Then
							sLines.Replace("%MfgDate%", typConnection.mlpProcessor.FormatDate(CDate(drwBatchRow.Item("MfgDate")), "DATE_Short"))
						Else
							sLines.Replace("%MfgDate%", "")
						End If

						sLines.Replace("%GradeCode%", HttpUtility.HtmlEncode(drwBatchRow.Item("GradeCode").ToString))
						iLineY1 += iBatchLineHeight
						iAvailable -= iBatchLineHeight
						iSectionHeight += iBatchLineHeight
						drwBatchRow = Nothing
					Next _iBatchLineCounter
				End If

				' Notes are cut into 85-character chunks, one note row each. The row count is the
				' rounded-up quotient, so 200 characters give 2.35, which becomes 3 rows.
				Dim dNoOfLines As Decimal, iCharStart As Integer, iCharsReq As Integer
				sNotes = Trim(drwRow.Item("Notes").ToString)
				iCharStart = 1
				iCharsReq = 85
				If Len(sNotes) > 0 Then
					dNoOfLines = CDec(Len(sNotes) / iCharsReq)
					If Fix(dNoOfLines) < dNoOfLines Then
						dNoOfLines = Fix(dNoOfLines) + 1
					Else
						dNoOfLines = Fix(dNoOfLines)
					End If

					' The whole note block must fit. If it does not, the page ends with the line
					' marked as continued, and the next page repeats it with no batches left to
					' place.
					If iAvailable < (iNoteLineHeight * dNoOfLines) Then
						_bMoreToCome = True
						_bLineContinued = True
						Exit For
					End If

					Do While Len(sNotes) > 0
						sNoteBuffer = Mid(sNotes, iCharStart, iCharsReq)
						' Drops the chunk just taken, so iCharStart can stay at 1.
						sNotes = Mid(sNotes, iCharsReq + 1)

						If sNoteBuffer <> "" Then
							sLines.Append(sNoteLine)
							sLines.Replace("%LineY1%", CStr(iLineY1))
							sLines.Replace("%LineNotes%", HttpUtility.HtmlEncode(sNoteBuffer))
							iSectionHeight += iNoteLineHeight
							iLineY1 += iNoteLineHeight
							iAvailable -= iNoteLineHeight
						End If
					Loop
				End If
				' Leaves the loop without advancing _iLineCounter when a batch overflow was
				' flagged, so this line resumes on the next page.
				If _bMoreToCome Then Exit For
				drwRow = Nothing
				' Resets the batch counter only after a line has been placed completely.
				_iBatchLineCounter = 0
			Next _iLineCounter
			sBuffer = sLines.ToString
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sBuffer
	End Function

	''' <summary>
	''' Places extra-charge rows in the remaining budget, resuming from _iExtraChargeLineCounter on
	''' later pages.
	''' </summary>
	Private Function GetExtraChargeLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
		Dim iExtChgHeight As Integer
		Dim sExtraChargeLines As StringBuilder
		Dim sLine As String
		Dim iChargeY1 As Integer

		GetExtraChargeLines = ""
		Try
			sExtraChargeLines = New StringBuilder
			sLine = ""
			iChargeY1 = _iCurrPageHeight
			sLine = GetReportXML("EXTRA_CHG_DETAILS", iExtChgHeight, typConnection)

			' On a fresh start with charges to show and room for more than two rows, one row
			' height is reserved as a gap before the first charge. For example, 100 available with
			' a row height of 20 gives 5, so the gap is reserved.
			If Not _bLineContinued Then
				If _dtsExtraCharges.Tables(0).Rows.Count > 0 AndAlso iAvailable / iExtChgHeight > 2 Then
					iChargeY1 += iExtChgHeight
					iAvailable -= iExtChgHeight
					iSectionHeight += iExtChgHeight
				End If
			End If

			For _iExtraChargeLineCounter = _iExtraChargeLineCounter To _dtsExtraCharges.Tables(0).Rows.Count - 1
				If iAvailable < iExtChgHeight Then
					_bMoreToCome = True
					_bLineContinued = True
					Exit For
				End If

				sExtraChargeLines.Append(sLine)
				With _dtsExtraCharges.Tables(0).Rows(_iExtraChargeLineCounter)
					sExtraChargeLines.Replace("%LineY1%", CStr(iChargeY1))
					sExtraChargeLines.Replace("%ChargeCode%", HttpUtility.HtmlEncode(.Item("ChargeCode").ToString))
					sExtraChargeLines.Replace("%ChargeDescription%", HttpUtility.HtmlEncode(.Item("ChargeDesc").ToString))

					sExtraChargeLines.Replace("%Tax%", typConnection.mlpProcessor.FormatNumber(CDbl(.Item("Tax")), "Currency"))
					sExtraChargeLines.Replace("%ChargeTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(.Item("ChargeTotal")), "Currency"))
					' The row total is charge plus tax, for example 50 + 5 = 55.
					sExtraChargeLines.Replace("%LineTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(.Item("ChargeTotal") + .Item("Tax")), "Currency"))

					iChargeY1 += iExtChgHeight
					iAvailable -= iExtChgHeight
					iSectionHeight += iExtChgHeight
					If _bMoreToCome Then Exit For
				End With
			Next _iExtraChargeLineCounter
			GetExtraChargeLines = sExtraChargeLines.ToString
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Returns the format's markup and sets the section height and page height from its numeric
	''' fields. An unknown code returns an empty string and leaves both ByRef values as they were.
	''' </summary>
	Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars,
	 Optional ByRef iPageHeight As Integer = 0) As String

		Dim typParam As cls_Param

		Try
			GetReportXML = ""
			typParam = _hstPrintFormats.Item(sReportName)
			If typParam IsNot Nothing Then
				GetReportXML = typParam.TextField4
				iSectionHeight = CInt(typParam.NumField1)
				iPageHeight = CInt(typParam.NumField2)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Counts how many rows a string needs when it is split at the separator or at iMaxLength.
	''' Counting stops as soon as the remainder is shorter than iMaxLength. For example, 25
	''' characters with no separator and a maximum of 10 split into 10, 10 and 5, which is 3 rows.
	''' </summary>
	Private Function GetNumberLines(ByVal sStr As String, ByVal sStrChar As String, ByVal iMaxLength As Integer, ByVal typConnection As clsConnectionVars) As Integer

		Dim iPos As Integer
		Dim iLines As Integer

		Try
			iLines = 0
			iPos = 0
			Do While Len(sStr) > 0
				iPos = InStr(sStr, sStrChar)
				If iPos = 0 Then iPos = iMaxLength
				If iPos > iMaxLength Then iPos = iMaxLength
				If iPos > Len(sStr) Then iPos = Len(sStr) + 1
				iLines += 1
				If Len(sStr) < iMaxLength Then Exit Do
				sStr = Mid(sStr, iPos + 1)
			Loop

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return iLines
		End Try
		Return iLines

	End Function
	''' <summary>
	''' Finds where a row should end. It returns the separator's position if that is within
	''' iMaxLength, with iIncPos 1 to skip the separator. Otherwise it returns the last space within
	''' the first iMaxLength characters, with iIncPos 0. For example, "hello world foo" with a
	''' maximum of 8 gives 6, and text with no space in that range gives 0.
	''' </summary>
	Private Function GetEndLine(ByVal sStr As String, ByVal sStrChar As String, ByVal iMaxLength As Integer, ByRef iIncPos As Integer, ByVal typConnection As clsConnectionVars) As Integer

		Dim iPos As Integer

		Try
			iPos = InStr(sStr, sStrChar)
			' With no separator, the end of the string is used as the break.
			If iPos > Len(sStr) Or iPos = 0 Then
				iPos = Len(sStr)
			End If
			If iPos > iMaxLength Then
				iPos = iMaxLength
				iIncPos = 0
				iPos = InStrRev(Left(sStr, iMaxLength), " ", -1, CompareMethod.Binary)
			Else
				iIncPos = 1
			End If
			If iPos < 0 Then iPos = 0
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return iPos
		End Try
		Return iPos

	End Function

End Class
