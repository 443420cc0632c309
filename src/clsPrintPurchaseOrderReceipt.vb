' Lays out a purchase order receipt as paged markup and sends it to a printer through the print
' preview component. Markup snippets and their heights come from the
' PURCHASE_ORDER_RECEIPT_PRINT_FORMAT parameters, cached in shared fields and reloaded when the
' language or the parameters change. PrintDocument repeatedly calls GetHeader, GetLines and
' GetFooter to fill one page at a time. GetLines calls GetBatchLines for each order line, and
' GetBatchLines calls GetQAQuestions for each batch. Line, batch and question counters persist in
' fields, so when a page fills up the next page resumes at the unfinished item.
Imports System.Text
Imports System.Drawing
Imports Print_Preview
Imports ICS_Security.clsUser
Imports DBConnector.TrueFalseErrorType
Imports CentralHandlerLibrary
Imports ManageParameters

Imports ManageParameters.ReturnTypes
Imports ManageParameters.SearchParam_Types
Imports DBConnector
Imports ManageParameters.clsParam
Imports CommonLibrary

Public Class clsPrintPurchaseOrderReceipt

#Region " Properties "
	''' <summary>
	''' Page height used for layout. It is replaced by the DocumentHeader format's NumField2 when
	''' that value is positive, which GetHeader does before any lines are placed.
	''' </summary>
	Private _decPageHeight As Double = 210
	''' <summary>
	''' Markup of the page being filled. It is pushed into _sPages when the next page starts.
	''' </summary>
	Private _stbCurrentPage As New StringBuilder
	Private _sPages As String()
	Private _iPageNumber As Integer
	''' <summary>
	''' Loop positions in the lines, batches and QA questions. Because they are fields and serve
	''' directly as For loop variables, a loop that exits early leaves the unfinished index in place
	''' for the next page.
	''' </summary>
	Private _iLineCounter As Integer
	Private _iBatchLineCounter As Integer
	Private _iQuestionCounter As Integer
	''' <summary>
	''' Set when a line ran out of room mid-batches, so the resumed line shows the "(Cont.)" text
	''' instead of a quantity.
	''' </summary>
	Private _bLineContinued As Boolean
	''' <summary>
	''' Set by any nested builder that could not fit its next item. It keeps PrintDocument adding
	''' pages.
	''' </summary>
	Private _bMoreToCome As Boolean
	Private _iCurrPageHeight As Integer
	Private _typPurchaseOrder As cls_PurchaseOrder
	Private _hstImages As New Hashtable
	Private _typCompanyInfo As cls_CompanyInfo
	Private _dtvLines As DataView
	Private _dtvQAQuestions As DataView
	Private _bUseQA As Boolean
	''' <summary>
	''' Number of batch rows to print per purchase order line, keyed by the line's ID.
	''' </summary>
	Private _dicNumBatches As Dictionary(Of Long, Integer)
	''' <summary>
	''' Set when QA questions overflowed a page, so the resumed batch starts with the
	''' BatchLineContinued snippet.
	''' </summary>
	Private _bBatchContinuedOverPage As Boolean
	Private _dteReceiptDate As Date

	''' <summary>
	''' Format parameters keyed by their Code. They are shared by all instances and reused until the
	''' language changes or the parameters are updated.
	''' </summary>
	Private Shared _hstPrintFormats As Hashtable
	''' <summary>
	''' Newest LastUpdated among the loaded formats. The constructor compares it against the
	''' database to decide whether to reload.
	''' </summary>
	Private Shared _dteLastUpdated As Date
	Private Shared _lLastLanguageID As Long
	''' <summary>
	''' Translated "(Cont.)" text. It is fetched only when the formats are loaded for a first time
	''' or a new language.
	''' </summary>
	Private Shared _sContinued As String
	Private Shared _typDefaultValueVar As clsDefaultValueVar

#End Region

	' *****************************************************************************
	' Purpose : Shared function that can be called from elsewhere in application to actually print this document
	' *****************************************************************************
	Public Shared Sub PrintReceiptDocument(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal dicNumBatches As Dictionary(Of Long, Integer), ByVal sPrinterName As String, dteReceiptDate As Date, ByVal typConnection As clsConnectionVars)
		' Entry point for callers: builds the layout state for one receipt and prints it. Any
		' exception goes to the central error handler rather than to the caller.
		Try

			Dim objPurchaseOrderReceiptReport As New clsPrintPurchaseOrderReceipt(typPurchaseOrder, dicNumBatches, dteReceiptDate, typConnection)
			objPurchaseOrderReceiptReport.PrintDocument(sPrinterName, typConnection)
		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	' *****************************************************************************
	' Purpose : Load formats hashtable with print formats
	' *****************************************************************************
	Private Sub LoadFormats(ByVal typConnection As clsConnectionVars)
		Try

			Dim dtsFormats As DataSet
			Dim objFormat As cls_Param

			' Loads every format row for this report. On an empty result nothing changes, so the
			' previous cache, if any, stays in use.
			dtsFormats = typConnection.prmParameters.GetParamDataset("PURCHASE_ORDER_RECEIPT_PRINT_FORMAT", True, False)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFormats)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Exit Sub
				Case TrueFalseErrorType.True
					'do nothing
				Case TrueFalseErrorType.False
					' Records the language the cache was built for, so the constructor can detect
					' a language switch.
					_lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
					_hstPrintFormats = New Hashtable

					For iLoop As Integer = 0 To dtsFormats.Tables(0).Rows.Count - 1

						objFormat = typConnection.prmParameters.PopulateParam(dtsFormats, iLoop)
						' The last row with a given Code wins if codes repeat.
						_hstPrintFormats(dtsFormats.Tables(0).Rows(iLoop).Item("Code")) = objFormat

					Next

					' Sorting descending and taking the first row gives the latest modification
					' time across all formats.
					_dteLastUpdated = New DataView(dtsFormats.Tables(0)) With {.Sort = "LastUpdated DESC"}(0)("LastUpdated")
			End Select
		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	' *****************************************************************************
	' Purpose : Constructor, establishes defaults
	' *****************************************************************************
	Public Sub New(ByVal typPurchaseOrder As cls_PurchaseOrder, dicNumBatches As Dictionary(Of Long, Integer), ByVal dteReceiptDate As Date, ByVal typConnection As clsConnectionVars)
		' Collects everything the layout needs before PrintDocument runs. This includes company
		' info, the QA setting, the shared format cache and the order lines.
		Try

			_typPurchaseOrder = typPurchaseOrder
			_dicNumBatches = dicNumBatches
			_typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
			_dteReceiptDate = dteReceiptDate

			If _typDefaultValueVar Is Nothing Then
				' Created once and shared, so later receipts reuse the same default-value lookup.
				_typDefaultValueVar = New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
			End If

			' QA questions are printed only when the PURCHASE_ORDER UseQA default equals the ID of
			' the Yes option.
			If CLng(Val(_typDefaultValueVar.GetValue("UseQA", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) Then
				_bUseQA = True
			End If

			If _hstPrintFormats Is Nothing Or typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then
				'Not initialised yet
				LoadFormats(typConnection)
				' The continuation text is refreshed together with the formats, because it depends
				' on the current language.
				_sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Description, "(Cont.)", SearchParam_SortByTypes.Description)

			ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PURCHASE_ORDER_RECEIPT_PRINT_FORMAT", typConnection) Then
				LoadFormats(typConnection)
				'Loaded in formats
			End If

			' Rows of this view drive GetLines. Their position is tracked across pages by
			' _iLineCounter.
			_dtvLines = clsPurchaseOrderLine.GetPurchaseOrderLines(typPurchaseOrder.ID, False, typConnection, "grdPurchaseOrderProduct")

		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	' *****************************************************************************
	' Purpose : Build up the document pages
	' *****************************************************************************
	Private Sub PrintDocument(ByVal sPrinterName As String, ByVal typConnection As clsConnectionVars)
		Dim sPageHeader As String = ""
		Dim iFooterHeight As Integer
		Dim iHeaderHeight As Integer
		Dim iLineHeight As Integer
		Try

			Dim iPageLoop As Integer
			Dim objPrintedCopy As New Printing.PrinterSettings
			objPrintedCopy.PrinterName = sPrinterName

			' Starts with an empty page array. Each completed page is appended by growing it one
			' slot at a time.
			ReDim _sPages(-1)

			' Must run before the loop: besides returning the header markup once for reuse on
			' every page, it may change _decPageHeight.
			sPageHeader = GetHeader(iHeaderHeight, typConnection)
			' Called here only to learn the footer height, which is needed to compute the room
			' left for lines.
			GetFooter(iFooterHeight, typConnection)
			_bMoreToCome = True

			While _bMoreToCome

				' Cleared before each page; any builder that runs out of room sets it again.
				_bMoreToCome = False

				' From the second pass on, the page built in the previous pass is stored, and a
				' fresh buffer and height are started.
				If _iPageNumber > 0 Then
					ReDim Preserve _sPages(_sPages.Length)
					_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
					_stbCurrentPage = New StringBuilder
					_iCurrPageHeight = 0
				End If

				_iPageNumber += 1
				_stbCurrentPage.Append(sPageHeader)
				_iCurrPageHeight += iHeaderHeight
				iLineHeight = 0
				' Room for lines is page height minus header and footer. For example, 210 - 45 -
				' 25 gives 140 units for lines, batches and questions.
				_stbCurrentPage.Append(GetLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight, typConnection))
				_iCurrPageHeight += iLineHeight
				iLineHeight = 0
				_stbCurrentPage.Append(GetFooter(iFooterHeight, typConnection))

			End While

			' The final page is never stored inside the loop, so it is stored here.
			ReDim Preserve _sPages(_sPages.Length)
			_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

			' Page numbers are filled in only now, because the total is known only after layout.
			' With 3 pages, page 2 gets %PageNo% 2 and %NumPages% 3.
			For iPageLoop = 0 To _sPages.Length - 1
				_stbCurrentPage = New StringBuilder(_sPages(iPageLoop))
				_stbCurrentPage.Replace("%PageNo%", iPageLoop + 1)
				_stbCurrentPage.Replace("%NumPages%", _sPages.Length)
				_sPages(iPageLoop) = _stbCurrentPage.ToString()
			Next

			' Images are collected from the first page's markup only.
			clsPrinting.GetPrintingImages(_sPages(0), _hstImages, typConnection)

			Dim objPrintPreview As New PrintPreview(False)
			' Super users get the preview in editing mode.
			If typConnection.chlHandler.SecurityObject.IsSuperUser Then objPrintPreview.EditingMode = True
			objPrintPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, objPrintedCopy, _hstImages)

		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	' *****************************************************************************
	' Purpose : Build up the document header
	' *****************************************************************************
	Private Function GetHeader(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String

		' Returns an empty string if building fails. The height reported through iSectionHeight is
		' whatever GetReportXML already set.
		Dim sResult As String = ""

		Try

			Dim stbHeader As New StringBuilder
			Dim objCreditor As New clsCreditor
			Dim sCreditorNo As String = ""
			Dim sCreditorName As String = ""
			Dim objUser As New ICS_Security.clsUser
			Dim sUserName As String = ""
			Dim decPageHeight As Decimal

			' Besides the markup and height, this reads the format's page height into
			' decPageHeight.
			stbHeader.Append(GetReportXML("DocumentHeader", typConnection, iSectionHeight, decPageHeight))
			If decPageHeight > 0 Then
				_decPageHeight = decPageHeight
			End If

			With _typPurchaseOrder
				' Looks up supplier number and name, and the entering user's name, by their IDs
				' for the placeholders below.
				objCreditor.GetDetails(.SupplierID, sCreditorNo, sCreditorName, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
				objUser.GetDetails(.EnteredByID, "", sUserName, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)

				' Text values are HTML-encoded so that characters such as & or < do not break the
				' template markup.
				stbHeader.Replace("%CompanyName%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.Name))
				' The order number is printed joined to its back order number, for example 1001
				' and 2 give "1001-2".
				stbHeader.Replace("%OrderNo%", .OrderNo & "-" & .BackOrderNo)
				stbHeader.Replace("%OrderDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(.OrderDate, "DATE_Short")))
				stbHeader.Replace("%ReceiptDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_dteReceiptDate, "DATE_Short")))
				stbHeader.Replace("%ABN%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
				stbHeader.Replace("%SupplierNo%", System.Web.HttpUtility.HtmlEncode(sCreditorNo))
				stbHeader.Replace("%SupplierName%", System.Web.HttpUtility.HtmlEncode(sCreditorName))
				stbHeader.Replace("%EnteredByName%", System.Web.HttpUtility.HtmlEncode(sUserName))
				stbHeader.Replace("%OrderWantedBy%", typConnection.mlpProcessor.FormatDate(.DateWanted, "DATE_Short"))
				stbHeader.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode(.Reference))
				stbHeader.Replace("%DeliveryDocketNo%", System.Web.HttpUtility.HtmlEncode(.DeliveryDocketNo))
			End With

			sResult = stbHeader.ToString

		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
		End Try

		Return sResult

	End Function

	' *****************************************************************************
	' Purpose : Build up the document footer
	' *****************************************************************************
	Private Function GetFooter(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String

		Dim sResult As String = ""

		Try

			Dim stbDocumentFooter As New StringBuilder

			' Also reports the footer height through iSectionHeight, which PrintDocument uses for
			' its space calculation.
			stbDocumentFooter.Append(GetReportXML("DocumentFooter", typConnection, iSectionHeight))

			sResult = stbDocumentFooter.ToString

		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
		End Try

		Return sResult

	End Function


	' *****************************************************************************
	' Purpose : Build up the order lines
	' *****************************************************************************
	Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String

		Dim sResult As String = ""
		Try

			Dim stbLines As New StringBuilder
			Dim sLineSnippet As String = ""
			Dim iLineHeight As Integer
			Dim iBatchHeight As Integer
			' Lines are positioned from the current page height, which already includes the
			' header.
			Dim iLineY As Integer = _iCurrPageHeight

			' The LineDetails snippet is read once and appended for each line. Only the single
			' BatchLine row height is needed here.
			sLineSnippet = GetReportXML("LineDetails", typConnection, iLineHeight)
			GetReportXML("BatchLine", typConnection, iBatchHeight)


			' Starts at the line where the previous page stopped. After all lines are done, the
			' counter equals the row count, and no further page is requested.
			For _iLineCounter = _iLineCounter To _dtvLines.Count - 1

				' A line is started only if it and at least one batch row fit. For example, with
				' 25 units left, a 20-unit line and 10-unit batch row wait for the next page.
				If iAvailable < iLineHeight + iBatchHeight Then
					_bMoreToCome = True
					Exit For
				End If

				stbLines.Append(sLineSnippet)

				With _dtvLines(_iLineCounter)

					' A line resumed on a new page shows the continuation text in place of its
					' quantity. The flag is cleared so later lines show quantities again.
					If _bLineContinued Then

						stbLines.Replace("%Quantity%", System.Web.HttpUtility.HtmlEncode(_sContinued))
						_bLineContinued = False

					Else

						stbLines.Replace("%Quantity%", typConnection.mlpProcessor.FormatNumber(.Item("QtyOrdered"), "Decimal"))

					End If

					' Replace runs over the whole builder, but earlier lines' placeholders were
					' already consumed, so only the newly appended snippet receives these values.
					stbLines.Replace("%LineY1%", iLineY)
					stbLines.Replace("%LineNo%", System.Web.HttpUtility.HtmlEncode(.Item("LineNumber").ToString))
					stbLines.Replace("%ProductCode%", System.Web.HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
					stbLines.Replace("%ProductDescription%", System.Web.HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
					stbLines.Replace("%ProductShortDescription%", System.Web.HttpUtility.HtmlEncode(.Item("ProductShortDesc").ToString))
					stbLines.Replace("%ProductUOMCode%", System.Web.HttpUtility.HtmlEncode(.Item("ProductUOMCode").ToString))
					stbLines.Replace("%Notes%", System.Web.HttpUtility.HtmlEncode(.Item("Notes").ToString))
					iLineY += iLineHeight
					iAvailable -= iLineHeight
					iSectionHeight += iLineHeight


					' GetBatchLines overwrites iBatchHeight with the total height of its batches
					' and questions, which is what the next three lines advance by.
					stbLines.Append(GetBatchLines(iLineY, iBatchHeight, iAvailable, typConnection))
					iLineY += iBatchHeight
					iSectionHeight += iBatchHeight
					iAvailable -= iBatchHeight
					' Restores iBatchHeight to one BatchLine row's height, so the fit check for
					' the next line is correct again.
					GetReportXML("BatchLine", typConnection, iBatchHeight)

				End With

				' If batches or questions overflowed, this line is resumed on the next page,
				' keeping _iLineCounter and _iBatchLineCounter where they stopped.
				If _bMoreToCome = True Then
					_bLineContinued = True
					Exit For
				End If

				' A fully printed line resets the batch position so the next line starts at batch
				' 0.
				_iBatchLineCounter = 0


			Next

			sResult = stbLines.ToString

		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
		End Try


		Return sResult

	End Function

	''' <summary>
	''' Fills %BatchNumber% with an asterisk when the field is required, and with the batch number
	''' only when there are several batches. For one batch the result is "*" or empty; for batch 2
	''' of 3 it is " *2" or " 2".
	''' </summary>
	Private Function GetRequiredBatchLineNumber(ByVal sSnippetIn As String, ByVal bRequired As Boolean, ByVal iBatchNumber As Integer, ByVal iNumberOfBatches As Integer, ByVal typConnection As clsConnectionVars) As String

		Try

			Dim sSnippet As String = ""

			If iNumberOfBatches <= 1 Then
				If bRequired Then
					sSnippet = sSnippetIn.Replace("%BatchNumber%", "*")
				Else
					sSnippet = sSnippetIn.Replace("%BatchNumber%", "")
				End If
			Else
				If bRequired Then
					sSnippet = sSnippetIn.Replace("%BatchNumber%", " *" & iBatchNumber.ToString)
				Else
					sSnippet = sSnippetIn.Replace("%BatchNumber%", " " & iBatchNumber.ToString)

				End If
			End If

			GetRequiredBatchLineNumber = sSnippet

		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Emits the batch rows for the current line, starting at _iBatchLineCounter. It returns their
	''' total height, including QA questions, through iSectionHeight.
	''' </summary>
	Private Function GetBatchLines(ByVal iHeight As Integer, ByRef iSectionHeight As Integer, ByVal iAvailable As Integer, ByVal typConnection As clsConnectionVars) As String

		Dim stbBatches As New StringBuilder
		Try

			Dim iNumberOfBatches As Integer
			Dim sBatchSnippet As String = ""
			Dim iBatchHeight As Integer
			Dim iQuestionHeight As Integer
			Dim typTraceabilityRule As cls_ProductTraceability

			' The line's traceability rule decides which extra batch fields (serial, use-by,
			' manufacture date) are printed.
			typTraceabilityRule = clsProductTraceability.GetProductTraceabilityRule(_dtvLines(_iLineCounter)("TraceabilityID"), typConnection)

			Dim bContinued As Boolean = False
			' The first batch row after a page break uses the BatchLineContinued snippet and its
			' height. The extra traceability fields are skipped for that row.
			If _bBatchContinuedOverPage Then
				sBatchSnippet = GetReportXML("BatchLineContinued", typConnection, iBatchHeight)
				_bBatchContinuedOverPage = False
				bContinued = True
			Else
				sBatchSnippet = GetReportXML("BatchLine", typConnection, iBatchHeight)
			End If

			' A line with no entry in the dictionary has 0 batches, so the loop below does nothing
			' and an empty string with height 0 is returned.
			If _dicNumBatches.ContainsKey(_dtvLines(_iLineCounter)("ID")) Then
				iNumberOfBatches = _dicNumBatches(_dtvLines(_iLineCounter)("ID"))
			End If

			iSectionHeight = 0

			' Resumes at the batch where the previous page stopped.
			For _iBatchLineCounter = _iBatchLineCounter To iNumberOfBatches - 1
				If iAvailable < iBatchHeight Then
					_bMoreToCome = True
					Exit For
				End If

				stbBatches.Append(sBatchSnippet)

				If Not bContinued Then

					If typTraceabilityRule.BatchSerialEnterable Then
						sBatchSnippet = GetReportXML("BatchLine_Serial", typConnection)
						' Batch numbers are shown one-based, so counter 0 prints as batch 1.
						stbBatches.Append(GetRequiredBatchLineNumber(sBatchSnippet, typTraceabilityRule.BatchSerialRequired, _iBatchLineCounter + 1, iNumberOfBatches, typConnection))
					End If

					If typTraceabilityRule.UseByDateEnterable Then
						sBatchSnippet = GetReportXML("BatchLine_UseBy", typConnection)
						stbBatches.Append(GetRequiredBatchLineNumber(sBatchSnippet, typTraceabilityRule.UseByDateRequired, _iBatchLineCounter + 1, iNumberOfBatches, typConnection))

					End If

					If typTraceabilityRule.ManufactureDateEnterable Then
						sBatchSnippet = GetReportXML("BatchLine_MfgDate", typConnection)
						stbBatches.Append(GetRequiredBatchLineNumber(sBatchSnippet, typTraceabilityRule.ManufactureDateRequired, _iBatchLineCounter + 1, iNumberOfBatches, typConnection))
					End If

					sBatchSnippet = GetReportXML("BatchLine", typConnection)

				End If

				' Only the newest batch row still holds these placeholders, since earlier ones
				' were replaced in previous passes.
				stbBatches.Replace("%LineY1%", iHeight)
				stbBatches.Replace("%LineY2%", iHeight + 4) 'added because function not quite right, but needs to stay consistent
				iSectionHeight += iBatchHeight
				iHeight += iBatchHeight
				iAvailable -= iBatchHeight
				If bContinued Then
					' After the continued row, following batches go back to the normal snippet and
					' its own height.
					sBatchSnippet = GetReportXML("BatchLine", typConnection, iBatchHeight)
					bContinued = False
				End If


				stbBatches.Append(GetQAQuestions(iHeight, iQuestionHeight, iAvailable, typConnection))
				iSectionHeight += iQuestionHeight
				iHeight += iQuestionHeight
				iAvailable -= iQuestionHeight
				iQuestionHeight = 0

				' A batch whose questions all fit resets the question position. Otherwise the
				' batch is marked to resume on the next page with its remaining questions.
				If _bMoreToCome = False Then
					_iQuestionCounter = 0
				Else
					_bBatchContinuedOverPage = True
					Exit For
				End If
			Next

		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
		End Try

		Return stbBatches.ToString

	End Function

	' *****************************************************************************
	' Purpose : Retrieve the QA Questions
	' *****************************************************************************
	Private Function GetQAQuestions(ByVal iHeight As Integer, ByRef iSectionHeight As Integer, ByVal iAvailable As Integer, ByVal typConnection As clsConnectionVars) As String

		' Returns the question markup for the current line's question set. It starts at
		' _iQuestionCounter, and returns nothing when QA is off or the line has no set.
		Dim stbLines As New StringBuilder

		Try

			Dim Ds As DataSet
			Dim iExcess As Integer
			Dim lLine As Long

			Dim iNumLines As Integer
			Dim iCurrentMarker As Integer

			Dim sQuestion As String = ""
			Dim curFont As New Font("Arial", 10, FontStyle.Regular)
			' Questions wrap within 140 millimetres in 10-point Arial, measured with the
			' DevExpress printing graphics set to millimetres.
			Dim decWrapWidth As Double = 140 'width that our text should fill
			Dim sizReturnSize As New SizeF
			Dim psPrintingSystem As New DevExpress.XtraPrinting.PrintingSystem
			Dim brWrap As DevExpress.XtraPrinting.BrickGraphics
			brWrap = psPrintingSystem.Graph
			brWrap.PageUnit = Drawing.GraphicsUnit.Millimeter
			Dim sSnippet As String = ""

			lLine = _dtvLines(_iLineCounter)("QuestionSetID")
			' QuestionSetID 0 means the line has no questions. Returning here also skips the extra
			' 3 units added at the end.
			If _bUseQA = False Or lLine = 0 Then
				Return ""
			End If

			' Questions from every set met so far are kept in one table, and the view is filtered
			' to the current set.
			If _dtvQAQuestions IsNot Nothing Then
				_dtvQAQuestions.RowFilter = "QuestionSetID = " & lLine
			End If

			If _dtvQAQuestions Is Nothing OrElse _dtvQAQuestions.Count = 0 Then
				Ds = clsQA_QuestionSet.GetQA_QuestionSetQuestions(lLine, typConnection)
				If _dtvQAQuestions Is Nothing Then
					_dtvQAQuestions = New DataView(Ds.Tables(0))
				Else
					' A set not yet cached is merged into the shared table. Because the filter is
					' already set, its rows then appear in the view.
					_dtvQAQuestions.Table.Merge(Ds.Tables(0))
					_dtvQAQuestions.Table.AcceptChanges()
				End If
			End If

			For _iQuestionCounter = _iQuestionCounter To _dtvQAQuestions.Count - 1
				' The snippet depends on the answer type. The format's NumField1 here gives the
				' height of one wrapped text row.
				Select Case _dtvQAQuestions(_iQuestionCounter).Item("AnswerType")
					Case eAnswerType.Numeric, eAnswerType.Range
						sSnippet = GetReportXML("NumericQuestion", typConnection, iNumLines)

					Case eAnswerType.YesNo
						sSnippet = GetReportXML("YesNoQuestion", typConnection, iNumLines)

					Case Else
						sSnippet = GetReportXML("TextQuestion", typConnection, iNumLines)
				End Select

				If iAvailable < iNumLines Then
					_bMoreToCome = True
					Exit For
				End If

				iCurrentMarker = 0

				iExcess = 0
				sQuestion = _dtvQAQuestions(_iQuestionCounter).Item("Question").ToString

				' Each pass reserves one more text row and lets the wrap helper advance iExcess
				' through the question. This stops when the text is used up or the next row would
				' not fit on the page.
				While iExcess < sQuestion.Length And Not _bMoreToCome

					iCurrentMarker += iNumLines
					PrintPreview_CommonFunction.GetWrapText(sizReturnSize, sQuestion, decWrapWidth, iCurrentMarker, brWrap, curFont, iExcess)
					If iExcess < sQuestion.Length Then
						If (iAvailable - iCurrentMarker) < iNumLines Then
							_bMoreToCome = True
							' Leaves the question counter on this question, so the whole question
							' is laid out again on the next page.
							Exit For
						End If
					End If
				End While

				' An empty question never enters the wrap loop, so it still gets one row of
				' height.
				If iCurrentMarker = 0 Then iCurrentMarker = iNumLines

				stbLines.Append(sSnippet)
				stbLines.Replace("%LineY1%", iHeight)
				stbLines.Replace("%LineY2%", iHeight + 4)
				stbLines.Replace("%LineHeight%", iCurrentMarker)
				stbLines.Replace("%QuestionText%", System.Web.HttpUtility.HtmlEncode(_dtvQAQuestions(_iQuestionCounter).Item("Question").ToString))
				iHeight += iCurrentMarker
				iSectionHeight += iCurrentMarker
				iAvailable -= iCurrentMarker

			Next
			' Adds a fixed 3 units of height after the last question of the batch.
			iSectionHeight += 3

		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
		End Try

		Return stbLines.ToString

	End Function

#Region " Read format from database "

	' *****************************************************************************
	' Purpose : Retrieve Format
	' *****************************************************************************
	Private Function GetReportXML(ByVal sReportName As String, ByVal typConnection As clsConnectionVars, Optional ByRef iSectionHeight As Integer = Nothing, Optional ByRef iPageHeight As Integer = Nothing) As String

		' An unknown format name returns an empty string and leaves both ByRef heights unchanged.
		' Callers therefore keep whatever value they passed in.
		Dim sResult As String = ""
		Try

			Dim objParam As cls_Param = _hstPrintFormats(sReportName)
			If objParam IsNot Nothing Then
				' For each format, TextField4 holds the snippet markup, NumField1 its height and
				' NumField2 a page height.
				sResult = objParam.TextField4
				iSectionHeight = objParam.NumField1
				iPageHeight = objParam.NumField2
			End If

		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
		End Try

		Return sResult

	End Function

#End Region

End Class
