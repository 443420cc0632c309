' Builds the printable pages of a purchase credit as either a picking slip or a despatch
' (delivery) docket, by putting HTML-encoded values into markup templates read from the
' PURCHASE_CREDIT_PICKSLIP_PRINT_FORMAT parameters, where each template gives its text, a section
' height and optionally a page height. The shared entry points create an instance, and its
' constructor loads the templates, translations and the credit's lines, batches and extra charges;
' they then call PrintDocument. PrintDocument lays out pages in a loop: the same header on every
' page, then lines with their batches and notes, then credit notes and extra charges, then a
' footer. Cursor fields on the instance record where each section stopped, so a page that runs out
' of room resumes on the next page, and _bMoreToCome links the sections to the footer. Page-number
' placeholders are filled once all pages exist; the pages are then previewed or returned, and the
' credit's printed flag is set.
#Region "Imports Statements"

Imports DBConnector
Imports ManageParameters
Imports Print_Preview
Imports DevExpress.XtraPrinting
Imports ICS_Enums
Imports System.Web.HttpUtility


#End Region

''' <summary>
''' PrintDocument resets only the note cursor and the page list, so the page, line, batch and
''' extra-charge cursors carry on from any earlier call. Each entry point here builds a fresh
''' instance per credit.
''' </summary>
Public Class clsPrintPurchaseCreditPickSlip

#Region "Member Variables"

	''' <summary>
	''' Newest LastUpdated value among the loaded formats. The constructor passes it to
	''' IsUpdatedSince to decide whether to reload; being Shared, it is one value for all instances.
	''' </summary>
	Private Shared _dteLastUpdated As Date
	''' <summary>
	''' Language ID that was current when the formats were last loaded. A different current language
	''' makes the constructor reload the formats and the translated strings.
	''' </summary>
	Private Shared _lLastLanguageID As Long

	''' <summary>
	''' Page height in the templates' layout units. It stays 210 unless the DOCUMENT_HEADER format
	''' gives a positive page height, which GetHeader writes here before any line is laid out.
	''' </summary>
	Private _decPageHeight As Double = 210
	''' <summary>
	''' Markup of the page being built. PrintDocument moves it into _sPages and starts a new builder
	''' at each page break.
	''' </summary>
	Private _stbCurrentPage As New System.Text.StringBuilder
	Private _sPages() As String

	''' <summary>
	''' Pages started so far. PrintDocument only stores the previous page when this is above zero,
	''' so the first pass stores nothing.
	''' </summary>
	Private _iPageNumber As Integer
	''' <summary>
	''' Index into _dtvLines of the next line to print. It is the For loop variable in GetLines, so
	''' an early exit leaves it on the unfinished line for the next page.
	''' </summary>
	Private _iLineCounter As Integer
	''' <summary>
	''' Same role as the line cursor, for the rows of the extra-charges table.
	''' </summary>
	Private _iExtraChargeLineCounter As Integer
	''' <summary>
	''' Index into the current line's filtered batches. It is kept when a page breaks mid-line and
	''' reset to 0 once a line is finished.
	''' </summary>
	Private _iBatchLineCounter As Integer
	''' <summary>
	''' Set when a section broke off mid-item, so the next page prints a continued form (blank
	''' quantities, or the continued notes title) instead of repeating the start of the item.
	''' </summary>
	Private _bLineContinued As Boolean
	''' <summary>
	''' Set by any section that ran out of room. It keeps the page loop going, stops the later
	''' sections on that page, and makes the footer show the continued text instead of totals.
	''' </summary>
	Private _bMoreToCome As Boolean
	''' <summary>
	''' Height already used on the current page; each section starts its Y positions from it.
	''' </summary>
	Private _iCurrPageHeight As Integer

	Private _typPurchaseCredit As cls_PurchaseCredit

	''' <summary>
	''' Images found in the first page's markup, passed with the pages to preview and print.
	''' </summary>
	Private _hstImages As New Hashtable

	Private _typCompanyInfo As cls_CompanyInfo
	Private _dtvLines As DataView
	Private _dtvBatches As DataView
	Private _dtsExtraCharges As DataSet
	Private _typSupplierProduct As New cls_WMS_SupplierProduct
	''' <summary>
	''' 1-based character position in the credit's Notes where the next note line starts. Mid needs
	''' 1-based positions, so PrintDocument resets it to 1 rather than 0.
	''' </summary>
	Private _iNoteCharStart As Integer
	Private _bDespatchDocket As Boolean
	Private _bPrintZeroLines As Boolean
	Private _typCarrier As New cls_Param
	''' <summary>
	''' Templates keyed by the format row's Code; GetReportXML reads the text, section height and
	''' page height from these.
	''' </summary>
	Private _hstPrintFormats As Hashtable


	Private Shared _sTelephoneNo As String
	Private Shared _sFaxNumber As String
	''' <summary>
	''' Translated reprint and continued strings, shared by all instances and reloaded along with
	''' the formats.
	''' </summary>
	Private Shared _sRePrinted As String
	Private Shared _sContinued As String
	''' <summary>
	''' Defaults in the PURCHASE_CREDIT group, created by the first constructor. The static entry
	''' points read it only after constructing an instance, so it is set by then.
	''' </summary>
	Private Shared _typDefaultValueVar As clsDefaultValueVar
#End Region

#Region "Class Properties"
	Public Property Images() As Hashtable
		Get
			Images = _hstImages
		End Get
		Set(ByVal Value As Hashtable)
			_hstImages = Value
		End Set
	End Property

	''' <summary>
	''' Selects despatch docket (True) or picking slip (False) templates, title, date and printed
	''' flag; it is False unless set.
	''' </summary>
	Public WriteOnly Property IsDespatch() As Boolean
		Set(ByVal Value As Boolean)
			_bDespatchDocket = Value
		End Set
	End Property

	''' <summary>
	''' When True, lines with zero despatched quantity are printed as well; it is False unless set.
	''' </summary>
	Public WriteOnly Property PrintZeroLines() As Boolean
		Set(ByVal Value As Boolean)
			_bPrintZeroLines = Value
		End Set
	End Property
#End Region

#Region "Class functions"
	''' <summary>
	''' Previews a picking slip, loading the credit by ID only when no object is passed. The
	''' zero-lines default is read after the constructor has created _typDefaultValueVar, and its
	''' numeric value is compared with the ID of the Yes value, so any other stored value means
	''' zero-quantity lines are skipped.
	''' </summary>
	Public Shared Sub PrintPurchaseCreditPickSlip(ByVal lPurchaseCreditID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal typPurchaseCredit As cls_PurchaseCredit = Nothing)
		Try

			If typPurchaseCredit Is Nothing Then typPurchaseCredit = clsPurchaseCredit.GetPurchaseCreditDetails(lPurchaseCreditID, typConnection)

			Dim S As New clsPrintPurchaseCreditPickSlip(typPurchaseCredit, typConnection)
			S.IsDespatch = False
			S.PrintZeroLines = (Val(_typDefaultValueVar.GetValue("PC_PRINTZEROLINES_PS", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID))
			S.PrintDocument(True, typConnection)
		Catch E As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, E, MsgBoxStyle.Critical)

		End Try

	End Sub

	''' <summary>
	''' Follows the picking slip path, but with the despatch templates and the PC_PRINTZEROLINES_DD
	''' default.
	''' </summary>
	Public Shared Sub PrintPurchaseCreditDespatch(ByVal lPurchaseCreditID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal typPurchaseCredit As cls_PurchaseCredit = Nothing)
		Try

			If typPurchaseCredit Is Nothing Then typPurchaseCredit = clsPurchaseCredit.GetPurchaseCreditDetails(lPurchaseCreditID, typConnection)

			Dim S As New clsPrintPurchaseCreditPickSlip(typPurchaseCredit, typConnection)
			S.IsDespatch = True
			S.PrintZeroLines = (Val(_typDefaultValueVar.GetValue("PC_PRINTZEROLINES_DD", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID))
			S.PrintDocument(True, typConnection)
		Catch E As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, E, MsgBoxStyle.Critical)

		End Try

	End Sub

	''' <summary>
	''' Prints many credits straight to one chosen printer without preview, grouping pages into jobs
	''' of about MaxPagePerPrintJob pages. Only the dictionary's keys are read, and the instances
	''' keep their default flags, so each credit prints as a picking slip without zero-quantity
	''' lines.
	''' </summary>
	Public Shared Sub PrintBatchPurchaseCredit(ByVal dicCreditIDs As Generic.Dictionary(Of Long, String), ByVal prgProgress As System.Windows.Forms.ProgressBar, ByVal lblProgress As System.Windows.Forms.Label, ByVal typConnection As clsConnectionVars)
		Try
			Dim hstImages As New Hashtable
			Dim psSet As New System.Drawing.Printing.PrinterSettings
			Dim prvPreview As New Print_Preview.PrintPreview(False)
			Dim typPurchaseCredit As cls_PurchaseCredit
			Dim iTempCount As Integer
			Dim sTemp() As String
			Dim j As Integer
			Dim i As Integer
			Dim typDefaultValueVar As clsDefaultValueVar

			typDefaultValueVar = New clsDefaultValueVar(typConnection, "PRINTING")
			' Cancelling the printer dialog ends the method before any credit is loaded or marked
			' printed.
			If prvPreview.ShowPrintDialog(psSet) <> DialogResult.OK Then Exit Sub

			Dim iMaxPage As Integer = CInt(Val(typDefaultValueVar.GetValue("MaxPagePerPrintJob", clsDefaultValueVar.EnumReturnValue.DefaultValue)))

			' A missing or zero setting falls back to 10 pages per job.
			If iMaxPage = 0 Then iMaxPage = 10

			' ReDim to -1 gives an empty array, so Length is 0 and the first credit's pages start
			' at index 0.
			ReDim sTemp(-1)
			j = 0

			prgProgress.Value = 0
			prgProgress.Maximum = dicCreditIDs.Count
			prgProgress.Visible = True
			lblProgress.Visible = True

			lblProgress.Text = "0 / " & CStr(dicCreditIDs.Count)
			Dim iCount As Integer = 0

			For Each lPurchaseCreditID As Long In dicCreditIDs.Keys
				j += 1

				typPurchaseCredit = clsPurchaseCredit.GetPurchaseCreditDetails(lPurchaseCreditID, typConnection)

				Dim S As New clsPrintPurchaseCreditPickSlip(typPurchaseCredit, typConnection)
				Dim sPages() As String = S.PrintDocument(False, typConnection)
				' The images come from the most recent credit only, and that table goes with the
				' whole pending job.
				hstImages = S.Images
				iTempCount = sTemp.Length

				' Grows the pending job by this credit's page count; the loop below copies its
				' pages after the existing ones.
				ReDim Preserve sTemp((sTemp.Length + sPages.Length) - 1)

				For i = 0 To sPages.Length - 1
					sTemp(iTempCount + i) = sPages(i)
				Next

				' The limit is checked only after whole credits, so credits are never split and a
				' job can exceed it. With a limit of 10 and credits of 4 pages each, the job
				' prints at 12 pages.
				If sTemp.Length >= iMaxPage Then
					prvPreview.PrintToPrinter(sTemp, Nothing, psSet, hstImages)
					ReDim sTemp(-1)
				End If

				prgProgress.Increment(1)
				iCount = iCount + 1
				lblProgress.Text = CStr(iCount) & " / " & CStr(dicCreditIDs.Count)
				' DoEvents lets the progress bar and label repaint between credits.
				Application.DoEvents()

			Next

			prgProgress.Value = prgProgress.Maximum
			' Pages left below the limit print last; only this final call passes the application
			' object.
			If sTemp.Length > 0 Then prvPreview.PrintToPrinter(sTemp, typConnection.chlHandler.ApplicationObject, psSet, hstImages)

		Catch E As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, E, MsgBoxStyle.Critical)

		End Try
	End Sub

#End Region

#Region "Private Functions"

	''' <summary>
	''' Loads in custom print formats for purchase credit picking slip
	''' </summary>
	''' <param name="typConnection">the Connection object</param>
	''' <remarks></remarks>
	Private Sub LoadFormats(ByVal typConnection As clsConnectionVars)

		' Reads every print format row into a fresh table keyed by Code, so a later row with the
		' same Code replaces an earlier one. On a database error it reports the error and leaves
		' the existing table; on an empty dataset it changes nothing.
		Try

			Dim dsFormats As DataSet = typConnection.prmParameters.GetParamDataset("PURCHASE_CREDIT_PICKSLIP_PRINT_FORMAT", True, False)
			Dim i As Integer
			Dim typPrintFormat As cls_Param
			Dim enuEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsFormats)

			If enuEmpty = TrueFalseErrorType.Error Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			ElseIf enuEmpty = TrueFalseErrorType.False Then

				' The language is recorded with the load, so the constructor's language check
				' matches the formats now in the table.
				_lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
				_hstPrintFormats = New Hashtable

				For i = 0 To dsFormats.Tables(0).Rows.Count - 1
					typPrintFormat = typConnection.prmParameters.PopulateParam(dsFormats, i)
					_hstPrintFormats(dsFormats.Tables(0).Rows(i).Item("Code")) = typPrintFormat
				Next

				' Sorting a view by LastUpdated descending and taking row 0 gives the newest
				' timestamp across all rows.
				_dteLastUpdated = (New DataView(dsFormats.Tables(0)) With {.Sort = "LastUpdated DESC"})(0).Item("LastUpdated")

			End If

		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

		End Try

	End Sub


	''' <summary>
	''' Constructor for the purchase credit print job
	''' </summary>
	''' <param name="typPurchaseCredit">the purchase credit object</param>
	''' <param name="typConnection">the current database connection</param>
	''' <remarks></remarks>
	Public Sub New(ByVal typPurchaseCredit As cls_PurchaseCredit, ByVal typConnection As clsConnectionVars)
		' Loads everything the layout methods read, so it must finish before PrintDocument runs.
		' Errors are reported and swallowed, leaving any later fields unset.
		Try
			_typPurchaseCredit = typPurchaseCredit

			'gets the company info
			_typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

			' Created once and shared by all instances.
			If _typDefaultValueVar Is Nothing Then _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PURCHASE_CREDIT")

			'checks whether we need to reload the print formats
			If Me._hstPrintFormats Is Nothing Or typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then

				' A new instance starts with _hstPrintFormats empty, so construction takes this
				' branch and also reloads the four shared translations. The ElseIf applies only
				' when the table is already set.
				LoadFormats(typConnection)

				_sTelephoneNo = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Telephone", SearchParam_SortByTypes.DESCRIPTION)
				_sFaxNumber = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Fax", SearchParam_SortByTypes.DESCRIPTION)
				_sRePrinted = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Reprint", SearchParam_SortByTypes.DESCRIPTION)
				_sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "(Cont.)", SearchParam_SortByTypes.DESCRIPTION)

			ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PURCHASE_ORDER_PRINT_FORMAT", typConnection) Then

				LoadFormats(typConnection)
			End If

			' Lines, batches and extra charges are read once here; GetLines later narrows
			' _dtvBatches to each line with RowFilter.
			_dtvLines = clsPurchaseCreditLine.GetPurchaseCreditLines(typPurchaseCredit.ID, typConnection)
			_dtvBatches = clsPurchaseCreditBatchDetail.GetPurchaseCreditBatchDetails(typPurchaseCredit.ID, typConnection)
			_dtsExtraCharges = clsPurchaseCreditExtraCharges.GetPurchaseCreditExtraCharges(typPurchaseCredit.ID, typConnection)

			' The carrier parameter supplies the header's %Carrier% and %CarrierName% values.
			_typCarrier = typConnection.prmParameters.GetParamClass("CARRIER", typPurchaseCredit.CarrierID)


		Catch E As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, E, MsgBoxStyle.Critical)

		End Try

	End Sub

	''' <summary>
	''' Prints the document - should loop thru all the pages or allow the preview of document.
	''' </summary>
	''' <param name="bPreview"></param>
	''' <param name="typConnection"></param>
	''' <remarks></remarks>
	Private Function PrintDocument(ByVal bPreview As Boolean, ByVal typConnection As clsConnectionVars) As String()


		' Builds all pages and returns them, showing a preview first when bPreview is True.
		' Whatever pages exist are returned even if an error is reported part way.
		Dim iCount As Integer
		Dim iFooterHeight As Integer
		Dim iHeaderHeight As Integer
		Dim sHeader As String

		Try

			sHeader = "" : _iNoteCharStart = 1
			ReDim _sPages(-1)

			' The header is built once and reused on every page. Its page-specific values come
			' from %PageNo% and %NumPages%, which are filled later.
			sHeader = GetHeader(iHeaderHeight, typConnection)
			' Called here only for its height: every page reserves that height for the footer
			' before lines are placed. The returned text is discarded.
			GetFooter(iFooterHeight, typConnection)
			_bMoreToCome = True

			While _bMoreToCome

				' Cleared at the start of each page; a section that runs out of room sets it again
				' to request another page.
				_bMoreToCome = False

				' From the second pass on, the previous page is stored and a new one is started
				' with its height reset.
				If _iPageNumber > 0 Then
					ReDim Preserve _sPages(_sPages.Length)
					_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
					_stbCurrentPage = New System.Text.StringBuilder
					_iCurrPageHeight = 0
				End If

				_iPageNumber += 1

				_stbCurrentPage.Append(sHeader)
				_iCurrPageHeight += iHeaderHeight

				iCount = 0
				' Space for lines is the page height less the height used and the footer. With a
				' page height of 210, a header of 60 and a footer of 30, the lines get 120.
				_stbCurrentPage.Append(GetLines(CInt(_decPageHeight - _iCurrPageHeight - iFooterHeight), iCount, typConnection))
				_iCurrPageHeight += iCount

				iCount = 0
				' Notes, and then extra charges, are only placed once every line has fitted, each
				' using what is left of the same page.
				If Not _bMoreToCome Then
					_stbCurrentPage.Append(GetNotes(CInt(_decPageHeight - _iCurrPageHeight - iFooterHeight), iCount, typConnection))
					_iCurrPageHeight += iCount
					iCount = 0
				End If

				If Not _bMoreToCome Then
					_stbCurrentPage.Append(GetExtraChargeLines(CInt(Me._decPageHeight - _iCurrPageHeight - iFooterHeight), iCount, typConnection))
					_iCurrPageHeight += iCount
					iCount = 0
				End If

				' The footer is built after the sections, so it sees the final _bMoreToCome value
				' for this page.
				_stbCurrentPage.Append(GetFooter(iFooterHeight, typConnection))
			End While

			' The last page is still in the builder when the loop ends, so it is stored here.
			ReDim Preserve _sPages(_sPages.Length)
			_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString()

			' The page count is only known now. With three pages, the second page gets 2 for
			' %PageNo% and 3 for %NumPages%.
			For i As Integer = 0 To _sPages.Length - 1
				_stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
				_stbCurrentPage.Replace("%PageNo%", CStr(i + 1))
				_stbCurrentPage.Replace("%NumPages%", CStr(_sPages.Length))
				_sPages(i) = _stbCurrentPage.ToString()
			Next

			' Only the first page's markup is scanned for images.
			clsPrinting.GetPrintingImages(_sPages(0), _hstImages, typConnection)
			Dim prvPreview As New Print_Preview.PrintPreview(False)

			If typConnection.chlHandler.SecurityObject.IsSuperUser Then
				prvPreview.EditingMode = True
			End If

			If bPreview Then
				prvPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
			End If

			Dim sFieldName As String = ""
			If _bDespatchDocket Then
				sFieldName = "DespatchDocketPrinted"
			Else
				sFieldName = "PickingSlipPrinted"
			End If

			' The printed flag is set whenever this point is reached, whether the pages were
			' previewed or only returned to the batch path.
			clsPurchaseCredit.UpdatePrintedFlag(_typPurchaseCredit.ID, sFieldName, typConnection, ePurchaseCreditStatus.None)
		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

		End Try

		Return _sPages

	End Function

	''' <summary>
	''' Prints the header section of the pick slip
	''' </summary>
	''' <param name="iSectionHeight">the height of the section</param>
	''' <param name="typConnection">the connection object</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetHeader(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String

		' Fills the DOCUMENT_HEADER template with company, charged party, credit, receiver, user,
		' carrier, reason and order details. It also returns the section height through
		' iSectionHeight and may change _decPageHeight, so PrintDocument must call it before
		' laying out lines.
		Dim sSectionString As String = ""

		Try

			Dim stbSection As New System.Text.StringBuilder
			Dim sCompanyAddress As String = ""
			Dim sDestination As String = ""
			Dim sSupplierAddress As String = ""
			Dim sChargedCode As String = ""
			Dim sChargedDetails As String = ""
			Dim skUseridClass As New ICS_Security.clsUser
			Dim sUser As String = ""
			Dim dblPageHeight As Decimal = 0.0
			Dim sCopyType As String = ""
			Dim lngCopyType As Long
			Dim typAddress As New cls_Address

			With _typPurchaseCredit

				' A customer-charged credit shows the debtor, and any other value shows the
				' supplier; in both cases the postal address is loaded into typAddress.
				If .Charged = ePurchaseCreditCharged.Customer Then
					sChargedCode = .Customer.DebtorNo
					sChargedDetails = .Customer.DebtorName
					clsAddress.GetAddress(typConnection, .Customer.PostalAddressID, typAddress)
				Else
					sChargedCode = .Supplier.Code
					sChargedDetails = .Supplier.Name
					clsAddress.GetAddress(typConnection, .Supplier.PostalAddressID, typAddress)
				End If

			End With
			'when the cash register module is installed the state description is used
			If clsModulesInstalled.IsModuleInst(enumICSModules.SA_CashRegister, typConnection, False) Then

				' With the cash register module the addresses use the state description, otherwise
				' the state code. Both forms are the address, a new line, then suburb, state and
				' postcode.
				With _typCompanyInfo.PostalAddress
					sCompanyAddress = .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode & vbCrLf
				End With

				sSupplierAddress = sChargedDetails & vbCrLf

				With typAddress
					sSupplierAddress = sSupplierAddress & .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode

				End With

				sDestination = _typPurchaseCredit.ReceiverName & vbCrLf
				With _typPurchaseCredit.ReceiverAddress
					sDestination = sDestination & .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
				End With

				'else we just do the things we would anyway
			Else
				With _typCompanyInfo.PostalAddress
					sCompanyAddress = .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode & vbCrLf
				End With

				sSupplierAddress = sChargedDetails & vbCrLf

				With typAddress
					sSupplierAddress = sSupplierAddress & .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode

				End With

				sDestination = _typPurchaseCredit.ReceiverName & vbCrLf
				With _typPurchaseCredit.ReceiverAddress
					sDestination = sDestination & .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
				End With
			End If

			stbSection.Append(GetReportXML("DOCUMENT_HEADER", iSectionHeight, typConnection, dblPageHeight))
			' Only a positive page height from the template replaces the default.
			If dblPageHeight > 0 Then _decPageHeight = CDbl(dblPageHeight)

			' The reprint marker follows the flag for the document being printed: the despatch
			' flag for dockets, the picking flag for slips.
			If (_bDespatchDocket And _typPurchaseCredit.DespatchDocketPrinted) Or (Not _bDespatchDocket And _typPurchaseCredit.PickingSlipPrinted) Then
				stbSection.Replace("%Reprint%", HtmlEncode(_sRePrinted))
			Else
				stbSection.Replace("%Reprint%", "")
			End If

			If _bDespatchDocket = True Then
				stbSection.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Delivery Docket", SearchParam_SortByTypes.DESCRIPTION))
			Else
				stbSection.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Picking Slip", SearchParam_SortByTypes.DESCRIPTION))
			End If

			If Not _bDespatchDocket Then
				' Copy type text is looked up only for picking slips, and only when the default
				' holds a positive translation ID; otherwise the placeholder is cleared.
				lngCopyType = CLng(Val(_typDefaultValueVar.GetValue("PC_PICKING_COPY_TYPE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
				If lngCopyType > 0 Then
					sCopyType = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.ID, CStr(lngCopyType), SearchParam_SortByTypes.DESCRIPTION)
				End If
			End If

			stbSection.Replace("%CopyType%", sCopyType)

			'gets the relevant company info details
			With _typCompanyInfo
				stbSection.Replace("%CompanyName%", HtmlEncode(.Name))
				stbSection.Replace("%CompanyAddress%", HtmlEncode(sCompanyAddress))
				stbSection.Replace("%TelephoneNo%", HtmlEncode(.TelephoneNo))
				stbSection.Replace("%FaxNumber%", HtmlEncode(.FaxNo))
				stbSection.Replace("%CompanyABN%", HtmlEncode(.ABN))
				stbSection.Replace("%WEBAddress%", HtmlEncode(.WebAddress))
			End With

			'enters the information for the current purchase credit
			With _typPurchaseCredit
				stbSection.Replace("%CreditNo%", .CreditNo)
				stbSection.Replace("%CreditDate%", typConnection.mlpProcessor.FormatDate(.CreditDate, "DATE_Short"))
				stbSection.Replace("%PrintDate%", HtmlEncode(Today))

				If _bDespatchDocket Then
					stbSection.Replace("%DelDate%", HtmlEncode(typConnection.mlpProcessor.FormatDate(.DespatchDate, "DATE_Short")))
				Else
					stbSection.Replace("%DelDate%", HtmlEncode(typConnection.mlpProcessor.FormatDate(.DeliverByDate, "DATE_Short")))
				End If

				stbSection.Replace("%ChargedCode%", HtmlEncode(sChargedCode))
				stbSection.Replace("%ChargedDetails%", HtmlEncode(sSupplierAddress))
				stbSection.Replace("%Reference%", HtmlEncode(.Reference))

				stbSection.Replace("%DestinationDetails%", HtmlEncode(sDestination))
				stbSection.Replace("%ReceiverContact%", HtmlEncode(.ReceiverContactName))
				stbSection.Replace("%ReceiverTelephone%", HtmlEncode(.ReceiverTelephoneNo))
				stbSection.Replace("%Instructions%", HtmlEncode(.Instructions))
				stbSection.Replace("%Reference%", HtmlEncode(.Reference))

				' GetDetails fills sUser for the given user ID; the same variable is reused for
				' the requester.
				skUseridClass.GetDetails(.EnteredByID, "", sUser, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
				stbSection.Replace("%EnteredByName%", HtmlEncode(sUser))

				skUseridClass.GetDetails(.RequestedByID, "", sUser, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
				stbSection.Replace("%RequestedByName%", HtmlEncode(sUser))

				stbSection.Replace("%Carrier%", HtmlEncode(_typCarrier.Code))
				stbSection.Replace("%CarrierName%", HtmlEncode(_typCarrier.Description))

				stbSection.Replace("%ConsignmentNo%", HtmlEncode(.ConsignmentRef))

				' Reason and original order text are fetched only when their IDs are positive, and
				' cleared otherwise, so no raw placeholder is left in the header.
				If .ReasonID > 0 Then

					stbSection.Replace("%CreditReasonDesc%", HtmlEncode(typConnection.prmParameters.GetParamID("PURCHASE_CREDIT_REASON", SearchParam_Types.ID, CStr(.ReasonID), SearchParam_SortByTypes.DESCRIPTION)))
				Else
					stbSection.Replace("%CreditReasonDesc%", "")

				End If

				If .PurchaseOrderID > 0 Then
					Dim typPurchaseOrder As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(.PurchaseOrderID, typConnection, True)
					stbSection.Replace("%OriginalPurchaseOrder%", HtmlEncode(typPurchaseOrder.OrderNo))
				Else
					stbSection.Replace("%OriginalPurchaseOrder%", "")
				End If

				sSectionString = stbSection.ToString

			End With

		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

		End Try

		Return sSectionString
	End Function

	''' <summary>
	''' Prints section containing the footee of the pick slip
	''' </summary>
	''' <param name="iSectionHeight">the height of the section</param>
	''' <param name="typConnection">the connection object</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetFooter(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String

		' Fills the footer template. PrintDocument calls it once for the height and then once per
		' page.
		Dim sSectionString As String = ""

		Try

			Dim stbSection As New System.Text.StringBuilder
			Dim sSectionText As String = ""
			Dim sDestination As String = ""
			Dim decSubTotalExtras As Decimal

			'We get the correct layout depending on pick slip or delivery docket printing
			If _bDespatchDocket Then

				' A despatch docket uses DOCUMENT_FOOTER_DD when it is defined and falls back to
				' the common footer.
				sSectionText = GetReportXML("DOCUMENT_FOOTER_DD", iSectionHeight, typConnection)

				If sSectionText = "" Then
					sSectionText = GetReportXML("DOCUMENT_FOOTER", iSectionHeight, typConnection)
				End If

			Else
				sSectionText = GetReportXML("DOCUMENT_FOOTER", iSectionHeight, typConnection)
			End If

			stbSection.Append(sSectionText)

			sDestination = _typPurchaseCredit.ReceiverName & vbCrLf

			'with the cash register module installed the receiver address uses the state description
			If clsModulesInstalled.IsModuleInst(enumICSModules.SA_CashRegister, typConnection, False) Then
				With _typPurchaseCredit.ReceiverAddress
					sDestination = sDestination & .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
				End With
			Else
				With _typPurchaseCredit.ReceiverAddress
					sDestination = sDestination & .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
				End With
			End If

			stbSection.Replace("%DestinationDetails%", HtmlEncode(sDestination))
			stbSection.Replace("%Instructions%", HtmlEncode(_typPurchaseCredit.Instructions))

			' Pages before the last show no money values and put the continued text in the total.
			' The last page shows the totals, with SubTotalExtras as SubTotal plus
			' TotalExtraCharges, so 100 and 15 give 115.
			If _bMoreToCome Then
				stbSection.Replace("%SubTotal%", "")
				stbSection.Replace("%ExtraCharges%", "")
				stbSection.Replace("%SubTotalExtras%", "")
				stbSection.Replace("%TaxAmount%", "")
				stbSection.Replace("%TotalAmount%", HtmlEncode(_sContinued))
			Else
				With _typPurchaseCredit
					stbSection.Replace("%SubTotal%", typConnection.mlpProcessor.FormatNumber(.SubTotal, "Currency"))
					stbSection.Replace("%ExtraCharges%", typConnection.mlpProcessor.FormatNumber(.TotalExtraCharges, "Currency"))
					decSubTotalExtras = CDec(.SubTotal + .TotalExtraCharges)
					stbSection.Replace("%SubTotalExtras%", typConnection.mlpProcessor.FormatNumber(decSubTotalExtras, "Currency"))

					stbSection.Replace("%TaxAmount%", typConnection.mlpProcessor.FormatNumber(.Tax, "Currency"))
					stbSection.Replace("%TotalAmount%", typConnection.mlpProcessor.FormatNumber(.TotalAmount, "Currency"))
				End With
			End If

			sSectionString = stbSection.ToString

		Catch E As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, E, MsgBoxStyle.Critical)

		End Try

		Return sSectionString
	End Function

	''' <summary>
	''' Prints section containing the purchase credit lines
	''' </summary>
	''' <param name="iAvailable">the available height for the line lines</param>
	''' <param name="iSectionHeight">the height of the section</param>
	''' <param name="typConnection">the connection object</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
		' Appends line rows, each followed by its batch rows and note rows, starting at
		' _iLineCounter, until the lines end or iAvailable is too small. The height used is
		' returned through iSectionHeight. Y positions start at _iCurrPageHeight, so they are
		' absolute on the page.
		Dim sSectionString As String = ""

		Try

			Dim stbSection As New System.Text.StringBuilder
			Dim iCurrentY As Integer
			Dim sLineSection As String = ""
			Dim sBatchLineSection As String = ""
			Dim sLineNotesSection As String = ""
			Dim iProductNameHeight As Integer
			Dim iProductCodeHeight As Integer
			Dim iCharCount As Integer
			Dim iCharMaxLength As Integer
			Dim sNoteText As String = ""
			Dim sNote As String = ""
			Dim decNoteLength As Decimal
			Dim sText As String = ""
			Dim iLineNoteLines As Integer

			Dim iHeight As Double
			Dim iCurrentY2 As Double
			Dim iTextLen As Integer
			Dim sSizeF As SizeF = New SizeF()
			' A printing system in millimetres and a 10-point Arial font are used only to measure
			' how the description wraps; both are disposed after the loop.
			Dim psGraphics As New PrintingSystem()
			Dim BrickGraphics As BrickGraphics = psGraphics.Graph
			BrickGraphics.PageUnit = GraphicsUnit.Millimeter
			Dim Print_Font As Font = New Font("Arial", 10, FontStyle.Regular)
			Dim hres As Double = 72.0
			iCurrentY = _iCurrPageHeight

			'gets the section layouts
			If _bDespatchDocket Then
				' The type-specific line and batch templates are tried first, then the common
				' ones; their heights go into iProductNameHeight and iProductCodeHeight.
				sLineSection = GetReportXML("LINE_DETAILS_DD", iProductNameHeight, typConnection)
				sBatchLineSection = GetReportXML("BATCH_LINE_DETAILS_DD", iProductCodeHeight, typConnection)
			Else
				sLineSection = GetReportXML("LINE_DETAILS_PS", iProductNameHeight, typConnection)
				sBatchLineSection = GetReportXML("BATCH_LINE_DETAILS_PS", iProductCodeHeight, typConnection)
			End If

			If sLineSection = "" Then sLineSection = GetReportXML("LINE_DETAILS", iProductNameHeight, typConnection)

			If sBatchLineSection = "" Then sBatchLineSection = GetReportXML("BATCH_LINE_DETAILS", iProductCodeHeight, typConnection)

			' Row height for each note chunk.
			sLineNotesSection = GetReportXML("LINE_NOTES", iLineNoteLines, typConnection)

			With Me

				' Looping on the field itself means the counter keeps its value after Exit For, so
				' the next call resumes at the unfinished line. After the last line it reaches
				' Count, so later pages skip the loop.
				For ._iLineCounter = ._iLineCounter To ._dtvLines.Count - 1

					'not enough room - so set flag to process on next page
					If iAvailable < iProductNameHeight Then
						._bMoreToCome = True
						Exit For
					End If


					With ._dtvLines(._iLineCounter)
						' Only lines with a positive despatched quantity, or every line when zero
						' lines are to be printed, are measured and filled in.
						If .Item("QtyDespatched") > 0 Or _bPrintZeroLines Then

							'need to convert back to mm
							iHeight = 0
							iTextLen = 0
							sText = .Item("ProductDesc").ToString()

							' The row height grows until iTextLen, set by GetWrapText, reaches the
							' description length. The first pass uses the line template height and
							' each later pass adds 3, so a template height of 5 tries 5, 8, 11 and
							' so on.
							While iTextLen < sText.Length And Not Me._bMoreToCome

								If iHeight = 0 Then
									iHeight = iHeight + iProductNameHeight
								Else
									iHeight = iHeight + 3
								End If

								iCurrentY2 = iHeight
								PrintPreview_CommonFunction.GetWrapText(sSizeF, sText, hres, iCurrentY2, BrickGraphics, Print_Font, iTextLen)

								' When no characters fit, the height stops growing.
								If iTextLen = 0 Then
									Exit While

								ElseIf iTextLen < sText.Length Then

									' When text remains and the grown row would leave less than
									' one row height, the whole line moves to the next page.
									If iAvailable - iHeight < iProductNameHeight Then
										'not enough room for remainder of text
										Me._bMoreToCome = True
										Exit For
									End If
								End If
							End While

							' An empty description still takes one row height.
							If iHeight = 0 Then iHeight = iProductNameHeight

							' Each template is appended and then Replace runs over the whole
							' builder. This fills only the new copy because every earlier copy
							' already had all its placeholders replaced, so each template's
							' placeholders must all be filled before the next one is appended.
							stbSection.Append(sLineSection)

							stbSection.Replace("%LineHeight%", CStr(iHeight))

							' A line resumed after a page break shows a blank credited quantity
							' and the continued text, instead of repeating its quantities.
							If Me._bLineContinued Then
								stbSection.Replace("%QtyCredited%", "")
								stbSection.Replace("%QtyDespatched%", HtmlEncode(_sContinued))
								Me._bLineContinued = False

							Else
								stbSection.Replace("%QtyCredited%", typConnection.mlpProcessor.FormatNumber(CDbl(.Item("QtyCredited")), "Decimal"))
								stbSection.Replace("%QtyDespatched%", typConnection.mlpProcessor.FormatNumber(CDbl(.Item("QtyDespatched")), "Decimal"))
							End If

							stbSection.Replace("%LineY1%", CStr(iCurrentY))
							stbSection.Replace("%LineNo%", HtmlEncode(.Item("LineNumber").ToString))

							stbSection.Replace("%ProductCode%", HtmlEncode(.Item("ProductCode").ToString))
							stbSection.Replace("%ProductDescription%", HtmlEncode(.Item("ProductDesc").ToString))
							stbSection.Replace("%ProductShortDescription%", HtmlEncode(.Item("ProductShortDesc").ToString))
							stbSection.Replace("%UnitOfMeasure%", HtmlEncode(.Item("ProductUOMCode").ToString))

							iCurrentY = iCurrentY + CInt(iHeight)
							iAvailable = iAvailable - CInt(iHeight)
							iSectionHeight = iSectionHeight + CInt(iHeight)

							'now we display the batch information for this line
							Me._dtvBatches.RowFilter = "PurchaseCreditLineID = " & .Item("ID")

							' RowFilter has narrowed the batch view to this line's ID; the batch
							' loop then resumes at _iBatchLineCounter.
							If Me._dtvBatches.Count > 0 Then

								For Me._iBatchLineCounter = Me._iBatchLineCounter To Me._dtvBatches.Count - 1

									'not enough room - so set flag to process on next page
									If iAvailable < iProductCodeHeight Then
										Me._bMoreToCome = True
										Me._bLineContinued = True
										Exit For
									End If

									stbSection.Append(sBatchLineSection)

									With Me._dtvBatches(Me._iBatchLineCounter)

										stbSection.Replace("%LineY1%", CStr(iCurrentY))

										stbSection.Replace("%QtyCredited%", typConnection.mlpProcessor.FormatNumber(CDbl(.Item("QtyCredited")), "Decimal"))
										stbSection.Replace("%QtyDespatched%", typConnection.mlpProcessor.FormatNumber(CDbl(.Item("QtyDespatched")), "Decimal"))

										stbSection.Replace("%BatchNo%", HtmlEncode(.Item("SerialBatch").ToString))
										stbSection.Replace("%BatchNo%", HtmlEncode(.Item("SerialBatch").ToString))

										If Not IsDBNull(.Item("UseByDate")) Then
											stbSection.Replace("%UseByDate%", typConnection.mlpProcessor.FormatDate(CDate(.Item("UseByDate")), "DATE_Short"))
										Else
											stbSection.Replace("%UseByDate%", "")
										End If

										If Not IsDBNull(.Item("MfgDate")) Then
											stbSection.Replace("%MfgDate%", typConnection.mlpProcessor.FormatDate(CDate(.Item("MfgDate")), "DATE_Short"))
										Else
											stbSection.Replace("%MfgDate%", "")
										End If
										stbSection.Replace("%GradeCode%", HtmlEncode(.Item("GradeCode").ToString))
										stbSection.Replace("%BinCode%", HtmlEncode(.Item("BinLocationCode").ToString))

										iCurrentY = iCurrentY + iProductCodeHeight
										iAvailable = iAvailable - iProductCodeHeight
										iSectionHeight = iSectionHeight + iProductCodeHeight

									End With

								Next

							End If

							'gets notes for line
							sNote = Trim(.Item("Notes").ToString)

							' Note chunks are 85 characters wide.
							iCharCount = 1
							iCharMaxLength = 85

							If Len(sNote) > 0 Then

								' The number of note rows is the length divided by 85, rounded up:
								' 200 characters give 2.35, so 3 rows. All of them must fit at
								' once, or the line stops here.
								decNoteLength = Len(sNote) / iCharMaxLength
								If Fix(decNoteLength) < decNoteLength Then
									decNoteLength = Fix(decNoteLength) + 1
								Else
									decNoteLength = Fix(decNoteLength)
								End If

								If iAvailable < (iLineNoteLines * decNoteLength) Then
									Me._bMoreToCome = True
									Me._bLineContinued = True
									Exit For
								End If

								' Each pass takes the first 85 characters and drops them, so 200
								' characters print as chunks of 85, 85 and 30.
								While Len(sNote) > 0

									sNoteText = Mid(sNote, iCharCount, iCharMaxLength)
									sNote = Mid(sNote, iCharMaxLength + 1)

									If sNoteText <> "" Then

										stbSection.Append(sLineNotesSection)

										stbSection.Replace("%LineY1%", CStr(iCurrentY))
										stbSection.Replace("%LineNotes%", HtmlEncode(sNoteText))

										iSectionHeight = iSectionHeight + iLineNoteLines
										iCurrentY = iCurrentY + iLineNoteLines
										iAvailable = iAvailable - iLineNoteLines

									End If

								End While

							End If

							' Leaves the line loop if anything on this line ran out of room. This
							' skips the batch reset below, so the batch position survives for the
							' next page.
							If Me._bMoreToCome Then Exit For

						End If
					End With

					' A finished or skipped line resets the batch position for the next line.
					._iBatchLineCounter = 0

				Next

			End With

			sSectionString = stbSection.ToString

			Print_Font.Dispose()
			psGraphics.Dispose()

		Catch E As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, E, MsgBoxStyle.Critical)

		End Try

		Return sSectionString
	End Function

	''' <summary>
	''' Appends one EXTRA_CHG_DETAILS row per extra charge, starting at _iExtraChargeLineCounter,
	''' until the rows end or space runs out; the height used is returned through iSectionHeight.
	''' </summary>
	Private Function GetExtraChargeLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
		Dim sSectionReturn As String = ""

		Try
			Dim stbSection As New System.Text.StringBuilder
			Dim sSection As String = ""
			Dim iCurrentY As Integer
			Dim iSectionY As Integer

			iCurrentY = _iCurrPageHeight

			'gets the section layout
			sSection = GetReportXML("EXTRA_CHG_DETAILS", iSectionY, typConnection)

			' Before new charges, when there are any and more than two row heights remain, one row
			' height is left blank as a gap. For example, 30 available with rows of 5 gives 6, so
			' the gap is added.
			If Not _bLineContinued And _dtsExtraCharges.Tables(0).Rows.Count > 0 Then

				If iAvailable / iSectionY > 2 Then
					iCurrentY = iCurrentY + iSectionY
					iAvailable = iAvailable - iSectionY
					iSectionHeight = iSectionHeight + iSectionY
				End If
			End If

			With Me

				' As in GetLines, the field used as loop variable keeps its position across pages.
				For ._iExtraChargeLineCounter = ._iExtraChargeLineCounter To ._dtsExtraCharges.Tables(0).Rows.Count - 1

					'not enough room - so set flag to process on next page
					If iAvailable < iSectionY Then
						._bMoreToCome = True
						._bLineContinued = True
						Exit For
					End If

					stbSection.Append(sSection)

					With ._dtsExtraCharges.Tables(0).Rows(._iExtraChargeLineCounter)

						stbSection.Replace("%LineY1%", CStr(iCurrentY))
						stbSection.Replace("%ChargeCode%", HtmlEncode(.Item("ChargeCode").ToString))
						stbSection.Replace("%ChargeDescription%", HtmlEncode(.Item("ChargeDesc").ToString))
						stbSection.Replace("%Tax%", typConnection.mlpProcessor.FormatNumber(CDbl(.Item("Tax")), "Currency"))
						stbSection.Replace("%ChargeTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(.Item("ChargeTotal")), "Currency"))
						' The line total is the charge plus its tax, so 20 and 2 give 22.
						stbSection.Replace("%LineTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(.Item("ChargeTotal") + .Item("Tax")), "Currency"))
						iCurrentY = iCurrentY + iSectionY
						iAvailable = iAvailable - iSectionY
						iSectionHeight = iSectionHeight + iSectionY

						If Me._bMoreToCome Then Exit For

					End With

				Next

			End With

			sSectionReturn = stbSection.ToString

		Catch E As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, E, MsgBoxStyle.Critical)

		End Try

		Return sSectionReturn
	End Function

	''' <summary>
	''' Prints the notes section
	''' </summary>
	''' <param name="iAvailable">the available height for the notes</param>
	''' <param name="iSectionHeight">the height of the section</param>
	''' <param name="typConnection">the connection object</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetNotes(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
		' Lays out the credit's Notes from _iNoteCharStart, using NOTES_HEADER for the title and
		' NOTES for each text line, and stops when space runs out.
		Dim sSectionString As String = ""

		Try
			Dim stbSection As New System.Text.StringBuilder
			Dim sSection As String = ""
			Dim iCurrentY As Integer
			Dim iSectionY As Integer
			Dim sText As String = ""
			Dim iCharCount As Integer
			Dim decNumberLines As Decimal
			Dim sLine As String = ""

			iCharCount = 85
			iCurrentY = _iCurrPageHeight

			'trims off the spare bits in the notes section
			sText = Trim(Mid(_typPurchaseCredit.Notes, _iNoteCharStart))
			' No remaining text means no title and zero height.
			If Len(sText) = 0 Then Return ""

			'gets the section layout
			sSection = GetReportXML("NOTES_HEADER", iSectionY, typConnection)
			decNumberLines = GetNumberLines(sText, vbCrLf, iCharCount, typConnection)

			If Not _bLineContinued Then

				If Len(sText) > 0 Then

					' A fresh notes block needs more than three header heights free; it then uses
					' one header height as a gap and one for the "Notes:" title. With less room
					' the title is left out, but the note lines still follow.
					If iAvailable / iSectionY > 3 Then

						iCurrentY = iCurrentY + iSectionY
						iSectionHeight = iSectionHeight + iSectionY
						iAvailable = iAvailable - iSectionY

						stbSection.Append(sSection)
						stbSection.Replace("%LineY1%", CStr(iCurrentY))
						stbSection.Replace("%NotesTitle%", HtmlEncode("Notes:"))

						iCurrentY = iCurrentY + iSectionY
						iSectionHeight = iSectionHeight + iSectionY
						iAvailable = iAvailable - iSectionY

					End If
				End If

			Else

				'prints notes title as (cont...)
				stbSection.Append(sSection)
				' A block resumed from an earlier page gets the continued title directly, without
				' the gap or the space test.
				stbSection.Replace("%LineY1%", CStr(iCurrentY))
				stbSection.Replace("%NotesTitle%", HtmlEncode("Notes (cont...):"))

				iCurrentY = iCurrentY + iSectionY
				iSectionHeight = iSectionHeight + iSectionY
				iAvailable = iAvailable - iSectionY

			End If

			_bLineContinued = False
			' The flag is cleared once the title is placed, and iSectionY now holds the note line
			' height.
			sSection = GetReportXML("NOTES", iSectionY, typConnection)

			'there are notes
			While Len(sText) > 0

				' A break here marks the notes as continued, so the next page prints the continued
				' title.
				If iAvailable < iSectionY Then
					_bMoreToCome = True
					_bLineContinued = True
					Exit While
				End If

				Dim iIncPos As Integer
				' GetEndLine returns the line's length and how many extra characters to skip. For
				' "ab" & vbCrLf & "cd" it returns 3 with iIncPos 1, so the line is the first 3
				' characters and the cursor moves 4, to "cd".
				Dim iStart As Integer = GetEndLine(sText, vbCrLf, iCharCount, iIncPos, typConnection)
				sLine = Left(sText, iStart)
				_iNoteCharStart += iStart + iIncPos
				' The remaining text is cut from the full Notes at the advanced cursor, not from
				' sText.
				sText = Trim(Mid(_typPurchaseCredit.Notes, Me._iNoteCharStart))

				If sLine <> "" Then
					stbSection.Append(sSection)

					stbSection.Replace("%LineY1%", CStr(iCurrentY))
					stbSection.Replace("%Notes%", HtmlEncode(sLine))

					iCurrentY = iCurrentY + iSectionY
					iSectionHeight = iSectionHeight + iSectionY
					iAvailable = iAvailable - iSectionY

				End If

			End While

			sSectionString = stbSection.ToString

		Catch E As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, E, MsgBoxStyle.Critical)

		End Try

		Return sSectionString
	End Function

	''' <summary>
	''' Looks up a template by Code. Hashtable returns Nothing for a missing key, so the result is
	''' then "" and the ByRef heights keep the values the caller passed. Otherwise it returns
	''' TextField4, with NumField1 as the section height and NumField2 as the page height.
	''' </summary>
	Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars, Optional ByRef iPageHeight As Integer = 0) As String
		Dim sRes As String = ""

		Try

			Dim typPrintFormat As cls_Param

			typPrintFormat = _hstPrintFormats(sReportName)
			If Not typPrintFormat Is Nothing Then
				sRes = typPrintFormat.TextField4
				iSectionHeight = CInt(typPrintFormat.NumField1)
				iPageHeight = CInt(typPrintFormat.NumField2)
			End If

		Catch E As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, E, MsgBoxStyle.Critical)

		End Try

		Return sRes
	End Function

	''' <summary>
	''' Return the number of lines that will need to be printed given a predetermined maximum length of characters per line.
	''' </summary>
	''' <param name="sStr">String to be checked.</param>
	''' <param name="sStrChar">Portion to strip out.</param>
	''' <param name="iMaxLength">Maximum length of a character string.</param>
	''' <param name="typConnection">typConnection.</param>
	''' <returns>Number of lines of type integer.</returns>
	''' <remarks></remarks>
	Private Function GetNumberLines(ByVal sStr As String, ByVal sStrChar As String, ByVal iMaxLength As Integer, ByVal typConnection As clsConnectionVars) As Integer

		' Counts rows by repeatedly cutting at the first break or at iMaxLength, whichever comes
		' first, and stops once the rest is shorter than iMaxLength. A 200-character text with no
		' breaks and a limit of 85 is seen as 200, then 115, then 30 characters, giving 3.
		Dim iCount As Integer = 0

		Try

			Dim iPos As Integer = 0

			While Len(sStr) > 0

				iPos = InStr(sStr, sStrChar)

				If iPos = 0 Then
					iPos = iMaxLength
				End If

				If iPos > iMaxLength Then
					iPos = iMaxLength
				End If

				If iPos > Len(sStr) Then
					iPos = Len(sStr) + 1
				End If

				iCount = iCount + 1

				If Len(sStr) < iMaxLength Then
					Exit While
				Else
					sStr = Mid(sStr, iPos + 1)
				End If
			End While
		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

			Return iCount

		End Try

		Return iCount

	End Function

	''' <summary>
	''' Returns the end line position of a string depending on the found occurance of a specified character and its relation to the maximum length of a string.
	''' </summary>
	''' <param name="sStr">String to be checked.</param>
	''' <param name="sStrChar">Portion to strip out.</param>
	''' <param name="iMaxLength">Maximum length of a character string.</param>
	''' <param name="iIncPos"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetEndLine(ByVal sStr As String, ByVal sStrChar As String, ByVal iMaxLength As Integer, ByRef iIncPos As Integer, ByVal typConnection As clsConnectionVars) As Integer
		' Returns where to cut sStr: at the first sStrChar when it lies within iMaxLength, or at
		' the end of the string when there is none and the string fits. In both of those cases
		' iIncPos is 1, so the caller skips one more character.
		Dim iPos As Integer

		Try
			'finds the last place before the cutoff that there is a space
			iPos = InStr(sStr, sStrChar)

			' InStr gives 0 when the break is not found, so the whole string becomes the candidate
			' line.
			If iPos > Len(sStr) Or iPos = 0 Then
				iPos = Len(sStr)
			End If

			' A break too far away cuts at the last space within iMaxLength characters, or at
			' iMaxLength when there is none, and iIncPos is 0 because no break is skipped.
			If iPos > iMaxLength Then

				iPos = iMaxLength
				iIncPos = 0
				' InStrRev over the first iMaxLength characters finds the last space. That space
				' stays at the end of the line, since nothing is skipped.
				iPos = InStrRev(Left(sStr, iMaxLength), " ")
				If iPos = 0 Then iPos = iMaxLength

			Else
				iIncPos = 1
			End If

			If iPos < 0 Then iPos = 0

		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

			Return iPos

		End Try

		Return iPos

	End Function

#End Region

End Class
