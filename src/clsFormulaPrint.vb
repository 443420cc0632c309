' Builds a multi-page formula print from XML templates stored as parameters and shows it in a
' print preview. The private constructor gathers the formula, the product, the default procedures
' and a parts DataView flattened from the formula lines, including lines of any added formulas,
' and it fills the shared template cache. PrintDocument then lays out one page at a time as
' header, product-line section, procedure section and footer. Each section is given the height
' still free and reports the height it used back through a ByRef argument. When a section runs out
' of room it sets _bMoreToCome and leaves its counter field on the next unprinted item, so the
' next page resumes there. Page-number placeholders are filled only after every page exists.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Text
Imports System.Web.HttpUtility
Imports CommonLibrary
Imports DBConnector
Imports DevExpress.XtraPrinting
Imports ICS_Enums
Imports ICS_Security
Imports ManageParameters
Imports Multilingual
Imports Print_Preview

''' <summary>
''' Created Form  : BatchCard
''' Purpose             : Print Formula
''' </summary>
Public Class clsFormulaPrint

	''' <summary>
	''' Page height that the layout is measured against. Each section gets this minus the height
	''' already used on the page and minus the footer height, in the same units as the template
	''' heights.
	''' </summary>
	Private Const dPortraitHeight As Double = 297.0#

	''' <summary>
	''' Text of the page being built. PrintDocument moves it into _sPages and starts a new builder
	''' when a new page begins.
	''' </summary>
	Private _stbCurrentPage As New System.Text.StringBuilder
	''' <summary>
	''' Finished page texts in order. The array grows by one slot per page through ReDim Preserve,
	''' and its pages are later patched with page numbers.
	''' </summary>
	Private _sPages() As String

	''' <summary>Printed on page/notes that continued to next page(s)</summary>
	Private _sContinued As String
	''' <summary>The current page number, incremented for every page</summary>
	Private _iPageNumber As Integer
	''' <summary>The height of the footer section</summary>
	Private _iFooterHeight As Integer
	''' <summary>Which Line are we processing on Lines SubReport</summary>
	Private _iLineCounter As Integer

	''' <summary>Which Line are we processing on Notes SubReport</summary>
	Private _iProcedureLineCounter As Integer
	''' <summary>Set to true if only some of the lines were printed due to space</summary>
	Private _bMoreToCome As Boolean

	''' <summary>
	''' Height used so far on the current page. It is the Y position where the next section starts
	''' and is reset to zero for each new page.
	''' </summary>
	Private _iCurrPageHeight As Integer

	Private _typFormula As cls_FML_Formula
	Private _typCompanyInfo As cls_CompanyInfo
	''' <summary>
	''' Images referenced by the page text, handed to the print preview together with the pages.
	''' </summary>
	Private _hstImages As New Hashtable

	Private _typPrintCriteria As cls_FormulaPrintCriteria
	Private _typProduct As cls_Product

	''' <summary>Keep track of all procedures that are to be printed, including the one for our main Formula</summary>
	Private _dicProcedures As New Dictionary(Of Long, cls_FML_Procedure)

	''' <summary>
	''' Dictionary that contains the totals for the formula level - used to populate the footers for the lines.
	''' </summary>
	Private _dicFormulaTotals As New Dictionary(Of Long, Decimal)
	''' <summary>
	''' Running sum of formula percentages per FormulaID, built alongside _dicFormulaTotals and
	''' printed in the formula subtotal lines.
	''' </summary>
	Private _dicFormulaPercs As New Dictionary(Of Long, Decimal)

	''' <summary>
	''' Parts rows in print order, built by PopulatePartsList. _iLineCounter indexes into it, and
	''' the storage columns of a row may be filled in later by PopulateLineStorageFields.
	''' </summary>
	Private _dtvPartsList As DataView
	''' <summary>List of all Procedure lines that are to be printed.</summary>
	Private _lstProcLines As New List(Of cls_FML_ProcedureLine)

	''' <summary>
	''' Set once the product section's footer is placed. After that, GetProductLines returns an
	''' empty string on every later page.
	''' </summary>
	Private _bLinesPrinted As Boolean
	''' <summary>
	''' Wastage rows for the main formula. Rows for added formulas and sub-formulas are merged in as
	''' GetProductPartsList meets them.
	''' </summary>
	Private _dtvWastage As DataView
	Private _bExcludeConsumables As Boolean
	''' <summary>
	''' Default target amount for the printed product, used as the target UOM for lines of the main
	''' formula.
	''' </summary>
	Private _typTargetWeight As New cls_ProdAltUOM

	''' <summary>
	''' Mix name of the last mix label printed, empty before the first label. When the next row's
	''' MixName differs from it, a new label is printed.
	''' </summary>
	Private _sLastMix As String = ""

	''' <summary>
	''' Grand total of Quantity over counted rows (rows that are neither pre-pack nor packaging),
	''' shown in the line footer.
	''' </summary>
	Private _decTotalLineQty As Decimal
	''' <summary>
	''' Grand total of formula percentages over the same counted rows.
	''' </summary>
	Private _decTotalFormulaLineQty As Decimal

	''' <summary>
	''' Text of a procedure line that did not fit on the previous page. The next page prints this
	''' text first instead of the line's own text.
	''' </summary>
	Private _sRemainingText As String = ""

	''' <summary>
	''' Entry point that builds the print data and opens the preview. Any exception goes to the
	''' connection's error handler, so nothing is thrown to the caller.
	''' </summary>
	Public Shared Sub PrintFormula(typCriteria As cls_FormulaPrintCriteria, typConnection As clsConnectionVars)
		Try
			Dim clsPrint As New clsFormulaPrint(typCriteria, typConnection)
			clsPrint.PrintDocument(True, typConnection)
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Template cache keyed by parameter Code. Because it is shared by all instances, later prints
	''' reuse it unless a reload is triggered.
	''' </summary>
	Private Shared _hstFormats As Hashtable
	''' <summary>
	''' Newest LastUpdated among the loaded template parameters, compared against the database to
	''' decide whether the cache is stale.
	''' </summary>
	Private Shared _dteLastUpdated As DateTime
	Private Shared _lLastLanguageID As Long

	''' <summary>
	''' Rebuilds the shared template cache from the FORMULA_PRINT_FORMAT parameters. On a dataset
	''' error the handler is called; on an empty dataset the existing cache is left as it was.
	''' </summary>
	Private Sub LoadFormats(typConnection As clsConnectionVars)
		Try
			Dim dstParams As DataSet = typConnection.prmParameters.GetParamDataset("FORMULA_PRINT_FORMAT", True, False)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dstParams)
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Exit Sub
				Case DBConnector.TrueFalseErrorType.True
					Exit Sub
			End Select

			' A new table replaces the old one, so codes removed from the parameters drop out of
			' the cache. If a code appears twice, the later row overwrites the earlier one.
			_hstFormats = New Hashtable
			Dim iLoop As Integer
			Dim typParam As cls_Param
			For iLoop = 0 To dstParams.Tables(0).Rows.Count - 1
				typParam = typConnection.prmParameters.PopulateParam(dstParams, iLoop)
				_hstFormats(dstParams.Tables(0).Rows(iLoop).Item("Code")) = typParam
			Next

			' Sorting newest first makes row 0 the latest change. For rows updated on two
			' different days, the later day is kept, so editing any single template is enough to
			' trigger a reload next time.
			Dim dtmParams = New DataView(dstParams.Tables(0)) With {.Sort = "LastUpdated DESC"}
			_dteLastUpdated = dtmParams(0)("LastUpdated")
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' The order of steps matters. The main formula's procedure and its lines are stored before
	''' PopulatePartsList runs, because that call appends added-formula procedures after them, and
	''' _typTargetWeight must be filled before the parts list uses it.
	''' </summary>
	Private Sub New(typCriteria As cls_FormulaPrintCriteria, typConnection As clsConnectionVars)
		Try
			Dim defBatchCardPrint As New clsDefaultValueVar(typConnection, "BATCH_CARD")
			_typPrintCriteria = typCriteria
			'Populate formula
			If typCriteria.Formula Is Nothing OrElse typCriteria.Formula.ID = 0 Then
				' A formula that is missing or has ID 0 is loaded by FormulaID and written back
				' into the criteria object, which PopulatePartsList later reads through
				' _typPrintCriteria.Formula.
				typCriteria.Formula = clsFormula.GetFML_Formula(typCriteria.FormulaID, typConnection, False, False)
			End If
			_typFormula = typCriteria.Formula

			_typProduct = clsProduct.GetProduct(typConnection, typCriteria.ProductID, False, True)
			' Only the procedure marked as the formula's default entry is used. It is keyed by
			' formula ID so that procedures of added formulas can be stored next to it.
			_dicProcedures.Add(_typFormula.ID, clsProcedure.GetFML_Procedure("WHERE FormulaID = " & _typFormula.ID & " AND DefaultEntry = " & DBConnector.YesNoType.Yes, typConnection, True))

			' The main procedure's lines go into _lstProcLines first, so they print before the
			' procedure lines of any added formula.
			_lstProcLines.AddRange(clsProcedureLine.GetProcedureLinesStruct(_dicProcedures(_typFormula.ID).ID, typConnection))

			If defBatchCardPrint.GetValue("AUTO_ISSUE_CONSUME", clsDefaultValueVar.EnumReturnValue.DefaultValue) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ReturnTypes.Code) Then _bExcludeConsumables = True

			' Translated continued-text, appended to section headers and mix labels that carry on
			' from an earlier page.
			_sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "(Cont.)", SearchParam_SortByTypes.None)
			Call clsProduct.GetDefaultProductTargetAmount(-1, _typPrintCriteria.ProductID, _typTargetWeight, typConnection)
			Call PopulatePartsList(typConnection)

			_typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
			' Templates are loaded when nothing is cached or the language test fails. Otherwise
			' they are reloaded only if the parameters changed after _dteLastUpdated.
			If _hstFormats Is Nothing Or _lLastLanguageID <> sysInfo.CurrentLanguageID Then
				Call LoadFormats(typConnection)
			Else
				If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "FORMULA_PRINT_FORMAT", typConnection) Then
					Call LoadFormats(typConnection)
				End If
			End If
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Returns the header text populated with information.
	''' </summary>
	Private Function GetHeader(ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
		' Starting empty means an exception yields an empty header rather than a partial one.
		GetHeader = ""

		Try
			Dim stbContents As New StringBuilder
			' The DocumentHeader template also returns its height to the caller through the ByRef
			' argument.
			stbContents.Append(GetReportXML("DocumentHeader", iSectionHeight, typConnection))

			' Free text is HTML-encoded before going into the template, so characters such as & or
			' < do not break the XML. Numbers and dates are inserted already formatted.
			stbContents.Replace("%FormulaCode%", HtmlEncode(_typFormula.Code))
			stbContents.Replace("%FormulaDesc%", HtmlEncode(_typFormula.Description))
			stbContents.Replace("%ProductCode%", HtmlEncode(_typProduct.Code))
			stbContents.Replace("%ProductDesc%", HtmlEncode(_typProduct.LongDescription))
			stbContents.Replace("%Version%", _typFormula.Version)
			stbContents.Replace("%Quantity%", typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(_typPrintCriteria.Quantity), "Decimal"))
			stbContents.Replace("%UOMCode%", HtmlEncode(_typPrintCriteria._UOMCode))
			stbContents.Replace("%UOMDesc%", HtmlEncode(_typPrintCriteria._UOMDesc))
			stbContents.Replace("%CompanyName%", HtmlEncode(_typCompanyInfo.Name))
			stbContents.Replace("%User%", HtmlEncode(typConnection.chlHandler.UserName))
			stbContents.Replace("%PrintDate%", typConnection.mlpProcessor.FormatDate(Now, "DATE_Short"))
			stbContents.Replace("%IssueNo%", HtmlEncode(_dicProcedures(_typFormula.ID).IssueNo))

			GetHeader = stbContents.ToString

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Returns the details of the card that will become the footer.
	''' </summary>
	Private Function GetFooter(ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
		GetFooter = ""

		Try
			Dim stbContents As New StringBuilder
			' The footer height comes back through iSectionHeight. PrintDocument calls this once
			' before layout only to learn that height.
			stbContents.Append(GetReportXML("DocumentFooter", iSectionHeight, typConnection))

			stbContents.Replace("%PrintedByName%", HtmlEncode(typConnection.chlHandler.UserName))
			' The print time is taken at every call, so each page's footer carries the time that
			' page was built.
			stbContents.Replace("%PrintWhen%", HtmlEncode(typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")))

			GetFooter = stbContents.ToString

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Returns the page layout for each page. 
	''' </summary>
	Private Function PrintDocument(bPreview As Boolean, typConnection As clsConnectionVars) As String()
		Try
			Dim sHeader As String = ""
			Dim hstImages As New Hashtable
			Dim iPage As Integer

			' Starts as an empty array so that ReDim Preserve can add one slot per finished page.
			ReDim _sPages(-1)
			Dim iHeaderHeight As Integer
			sHeader = GetHeader(iHeaderHeight, typConnection)

			' Only the height is wanted here. Every section's free space is reduced by the footer
			' height, so it must be known before the first page is laid out.
			GetFooter(_iFooterHeight, typConnection)

			_bMoreToCome = True
			Dim iSectionHeight As Integer
			Do While _bMoreToCome

				' Cleared on each pass. A section that runs out of room sets it again, which makes
				' the loop build another page.
				_bMoreToCome = False

				' From the second pass on, the previous page is complete, so it is stored and the
				' builder and the used height restart.
				If _iPageNumber > 0 Then
					ReDim Preserve _sPages(_sPages.Length)
					_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
					_stbCurrentPage = New StringBuilder
					_iCurrPageHeight = 0
				End If

				_iPageNumber += 1

				_stbCurrentPage.Append(sHeader)
				_iCurrPageHeight += iHeaderHeight

				iSectionHeight = 0
				' Free space for the product section is the page height minus the height already
				' used minus the footer height.
				_stbCurrentPage.Append(GetProductLines(dPortraitHeight - _iCurrPageHeight - _iFooterHeight, iSectionHeight, typConnection))

				_iCurrPageHeight += iSectionHeight
				iSectionHeight = 0

				' Procedure lines are placed only after the product section finishes. On pages
				' after the product footer is placed, GetProductLines returns nothing and the
				' procedures get the whole space.
				If _bMoreToCome = False Then
					_stbCurrentPage.Append(GetProcedureLines(dPortraitHeight - _iCurrPageHeight - _iFooterHeight, iSectionHeight, typConnection))

					_iCurrPageHeight += iSectionHeight
					iSectionHeight = 0
				End If

				_stbCurrentPage.Append(GetFooter(_iFooterHeight, typConnection))
			Loop

			' The last page is still in the builder when the loop ends, so it is stored here.
			ReDim Preserve _sPages(_sPages.Length)
			_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
			' Page numbers can only be filled in once the page count is known. For example, with
			' three pages, page two gets %PageNo% 2 and %NumPages% 3.
			For iPage = 0 To _sPages.Length - 1

				_stbCurrentPage = New StringBuilder(_sPages(iPage))
				_stbCurrentPage.Replace("%PageNo%", CInt(iPage + 1))
				_stbCurrentPage.Replace("%NumPages%", _sPages.Length)

				_sPages(iPage) = _stbCurrentPage.ToString

			Next iPage

			Call clsPrinting.GetPrintingImages(_stbCurrentPage.ToString(), _hstImages, typConnection)

			Dim appPreview As New Print_Preview.PrintPreview(False)
			If bPreview Then

				' Super users get the preview in editing mode.
				If typConnection.chlHandler.SecurityObject.IsSuperUser Then
					appPreview.EditingMode = True
				End If
				appPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
			End If

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

		' The array is returned even after an error, holding whatever pages were stored by then.
		PrintDocument = _sPages
	End Function

	''' <summary>
	''' Places parts rows from _iLineCounter onward until space runs out, adding mix labels, formula
	''' subtotals and finally the line footer. Because the loop variable is the _iLineCounter field,
	''' a row that does not fit remains the next row to print on the following page.
	''' </summary>
	Private Function GetProductLines(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
		Dim stbContents As New StringBuilder
		Try

			' Once the footer is placed, later pages get no product section at all.
			If _bLinesPrinted = True Then Exit Try

			Dim iHeaderHeight As Integer
			Dim sLineHeader As String = ""

			Dim iLineHeight As Integer
			Dim sLineContents As String = ""

			Dim iSOHQtyHeight As Integer
			Dim sMixXML As String = ""

			Dim iStockHeight As Integer
			Dim sSubtotalXML As String = ""

			Dim sLineFooterXml As String = ""

			sLineHeader = GetReportXML("LineHeader", iHeaderHeight, typConnection)
			sLineContents = GetReportXML("ProductLine", iLineHeight, typConnection)
			' Both this call and the SubtotalLine call write iSOHQtyHeight. The later SubtotalLine
			' height is therefore the one used for both mix labels and subtotals.
			sMixXML = GetReportXML("MixLabel", iSOHQtyHeight, typConnection)
			' The LineFooter height is held in iStockHeight and is also used as the room test
			' before the trailing subtotal.
			sLineFooterXml = GetReportXML("LineFooter", iStockHeight, typConnection)
			sSubtotalXML = GetReportXML("SubtotalLine", iSOHQtyHeight, typConnection)

			stbContents.Append(sLineHeader)

			clsCommonFunctions.SetXMLPosition(stbContents, "LineYPlus", _iCurrPageHeight, typConnection)
			stbContents.Replace("%LineY1%", _iCurrPageHeight)
			' A counter above zero means rows were already printed on an earlier page, so the
			' header shows the continued text.
			If _iLineCounter > 0 Then
				stbContents.Replace("%CONT%", HtmlEncode(_sContinued))
			Else
				stbContents.Replace("%CONT%", "")
			End If

			iSectionHeight += iHeaderHeight

			' iHeight is the absolute Y of the next element: the page height used before this
			' section plus what this section has added so far.
			Dim iHeight As Integer = _iCurrPageHeight + iSectionHeight
			iAvailable = iAvailable - iHeaderHeight

			Dim bMixContinued As Boolean
			' If the next row belongs to the mix whose label was printed last, that mix began on
			' an earlier page. Its label is then repeated here with the continued text.
			If _iLineCounter < _dtvPartsList.Count AndAlso _sLastMix = _dtvPartsList(_iLineCounter).Item("MixName").ToString And _sLastMix <> "" Then
				bMixContinued = True
			End If

			For _iLineCounter = _iLineCounter To _dtvPartsList.Count - 1
				' Each row needs at least one line height of room; otherwise the page ends at this
				' row.
				If iAvailable < iLineHeight Then
					_bMoreToCome = True
					Exit For
				Else
					Dim dvrPart As DataRowView = _dtvPartsList(_iLineCounter)

					' A mix label is needed when the mix name changes, or for the first row of a
					' mix continued from the previous page.
					If _sLastMix <> dvrPart("MixName").ToString() Or bMixContinued Then
						' The label and the first row under it must fit together, so a label is
						' never left alone at the bottom of a page.
						If iAvailable < iSOHQtyHeight + iLineHeight Then
							_bMoreToCome = True
							Exit For

						Else
							' When the previous row closed a formula, that formula's subtotal is
							' placed before the next mix label, but only if its accumulated total
							' is above zero.
							If _iLineCounter > 0 AndAlso CBool(_dtvPartsList(_iLineCounter - 1)("IsLastLineOfFormula")) Then
								If _dicFormulaTotals(CLng(_dtvPartsList(_iLineCounter - 1)("FormulaID"))) > 0 Then
									stbContents.Append(sSubtotalXML)

									clsCommonFunctions.SetXMLPosition(stbContents, "%LineYPlus%", iHeight, typConnection)

									stbContents.Replace("%LineY1%", iHeight)
									stbContents.Replace("%FormulaCode%", HtmlEncode("[" & _dtvPartsList(_iLineCounter - 1)("FormulaCode").ToString & "]"))
									stbContents.Replace("%TotalQuantity%", typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(_dicFormulaTotals(CLng(_dtvPartsList(_iLineCounter - 1)("FormulaID")))), "Round_3"))
									stbContents.Replace("%Total_Percent%", typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(_dicFormulaPercs(CLng(_dtvPartsList(_iLineCounter - 1)("FormulaID")))), "Round_4"))

									iSectionHeight += iSOHQtyHeight
									iHeight = iHeight + iSOHQtyHeight
									iAvailable = iAvailable - iSOHQtyHeight

								End If
							End If

							stbContents.Append(GetMixLine(sMixXML, iSOHQtyHeight, bMixContinued, iHeight, iAvailable, iSectionHeight, typConnection))


							' Remembering the mix stops the later rows of the same mix from
							' getting another label.
							_sLastMix = dvrPart("MixName").ToString()

						End If
					End If

					' GetProductLine also adds the row to the running totals, so each row must be
					' rendered exactly once for the subtotals and footer to be right.
					stbContents.Append(GetProductLine(sLineContents, iLineHeight, iHeight, iAvailable, iSectionHeight, typConnection))
				End If
			Next

			If _bMoreToCome = False Then
				' Once all rows are placed, a trailing formula other than the main one still needs
				' its subtotal, because no following mix label triggered it. Here _iLineCounter -
				' 1 is the last row.
				If _dtvPartsList(_iLineCounter - 1).Item("FormulaID") <> _typFormula.ID Then
					If iAvailable < iStockHeight Then
						_bMoreToCome = True
					Else
						stbContents.Append(sSubtotalXML)

						clsCommonFunctions.SetXMLPosition(stbContents, "%LineYPlus%", iHeight, typConnection)

						stbContents.Replace("%LineY1%", iHeight)
						stbContents.Replace("%FormulaCode%", HtmlEncode("[" & _dtvPartsList(_iLineCounter - 1)("FormulaCode").ToString & "]"))
						stbContents.Replace("%TotalQuantity%", typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(_dicFormulaTotals(CLng(_dtvPartsList(_iLineCounter - 1)("FormulaID")))), "Round_3"))
						stbContents.Replace("%Total_Percent%", typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(_dicFormulaPercs(CLng(_dtvPartsList(_iLineCounter - 1)("FormulaID")))), "Round_4"))

						iSectionHeight += iSOHQtyHeight
						iHeight = iHeight + iSOHQtyHeight
						iAvailable = iAvailable - iSOHQtyHeight
					End If

				End If

				' The footer needs room of its own. If it does not fit, the section is tried again
				' on the next page with no rows left to place.
				If iAvailable < iStockHeight Then
					_bMoreToCome = True
				Else
					stbContents.Append(sLineFooterXml)

					clsCommonFunctions.SetXMLPosition(stbContents, "%LineYPlus%", iHeight, typConnection)

					stbContents.Replace("%TotalQuantity%", typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(_decTotalLineQty), "Round_3"))
					stbContents.Replace("%TotalFML_Percent%", typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(_decTotalFormulaLineQty), "Round_4"))

					iSectionHeight += iStockHeight
					iHeight = iHeight + iStockHeight
					iAvailable = iAvailable - iStockHeight

					' Adds 4 units of spacing below the footer, before the procedure section
					' starts.
					iSectionHeight += 4

					' From here on, GetProductLines returns nothing on later pages.
					_bLinesPrinted = True
				End If
			End If
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try
		GetProductLines = stbContents.ToString
	End Function

	''' <summary>
	''' Renders the row at _iLineCounter at position iHeight and moves iHeight, iAvailable and
	''' iSectionHeight on by iLineHeight through their ByRef arguments.
	''' </summary>
	Private Function GetProductLine(sLineXML As String, iLineHeight As Integer, ByRef iHeight As Integer, ByRef iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
		Dim stbContents As New StringBuilder

		Try

			stbContents.Append(sLineXML)

			Dim dvrPart As DataRowView = _dtvPartsList(_iLineCounter)
			' The percentage comes from the matching formula line, not from the parts row.
			Dim _dceFormulaPercentage As Decimal = GetFormulaLineQty(_iLineCounter, typConnection)

			Dim decStorageWholeQty As Decimal
			Dim decStorageExtraQty As Decimal

			' Only rows that are neither pre-pack nor packaging count toward the per-formula
			' totals and grand totals, and a formula's first counted row creates its entries at
			' zero. For example, two counted rows of formula 12 with Quantity 3 and 4 leave
			' _dicFormulaTotals(12) at 7.
			If Val(dvrPart("IsPrePack").ToString) = 0 And Val(dvrPart("IsPackaging").ToString) = 0 Then
				If Not _dicFormulaTotals.ContainsKey(CLng(dvrPart("FormulaID"))) Then
					_dicFormulaTotals.Add(CLng(dvrPart("FormulaID")), 0)
					_dicFormulaPercs.Add(CLng(dvrPart("FormulaID")), 0)
				End If
				_dicFormulaTotals(CLng(dvrPart("FormulaID"))) += dvrPart("Quantity")
				_dicFormulaPercs(CLng(dvrPart("FormulaID"))) += _dceFormulaPercentage

				_decTotalLineQty += dvrPart("Quantity")
				_decTotalFormulaLineQty += _dceFormulaPercentage
			End If

			clsCommonFunctions.SetXMLPosition(stbContents, "LineYPlus", iHeight, typConnection)

			' Rows with no SOH UOM get their storage UOM and conversion from the product now,
			' before the breakdown below reads those columns.
			If Val(dvrPart("SOH_UOMID").ToString) = 0 Then Call PopulateLineStorageFields(typConnection)

			' Storage breakdown. With the same storage and stock UOM, or no conversion to the
			' storage UOM, the whole stock quantity shows as extra. Otherwise it splits into
			' whole storage units and a remainder, e.g. SOHQuantity 25 with StorageConversionQty
			' 10 gives 2 whole and 5 extra.
			If dvrPart("Storage_UOMID") = dvrPart("SOH_UOMID") OrElse dvrPart("StorageConversionQty") = 0 Then
				decStorageWholeQty = 0
				decStorageExtraQty = CDec(dvrPart("SOHQuantity"))
			Else
				decStorageExtraQty = CDec(dvrPart("SOHQuantity")) Mod dvrPart("StorageConversionQty")
				decStorageWholeQty = (CDec(dvrPart("SOHQuantity")) - (decStorageExtraQty)) / dvrPart("StorageConversionQty")
			End If

			stbContents.Replace("%LineY1%", iHeight)

			stbContents.Replace("%Product%", HtmlEncode(dvrPart("ProductCode").ToString))
			stbContents.Replace("%Description%", HtmlEncode(dvrPart("ProductDesc").ToString))
			stbContents.Replace("%MixName%", HtmlEncode(dvrPart("MixName").ToString))
			stbContents.Replace("%UOM%", HtmlEncode(dvrPart("UOMCode").ToString))

			stbContents.Replace("%FML_Percent%", typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(_dceFormulaPercentage), "Round_4"))

			stbContents.Replace("%StorageQty%", HtmlEncode(typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(decStorageWholeQty), "Integer")))
			' The row's Storage_UOMID is looked up in the UNIT_OF_MEASURE parameters and printed
			' as its code.
			stbContents.Replace("%STORAGE_UOM%", HtmlEncode(clsParamVar.GetValue(typConnection, "UNIT_OF_MEASURE", ReturnTypes.ID, dvrPart("Storage_UOMID"), ReturnTypes.Code, False, False)))

			stbContents.Replace("%SOHExtraQty%", HtmlEncode(typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(decStorageExtraQty), "Round_3")))
			stbContents.Replace("%StorageConversionQty%", HtmlEncode(typConnection.mlpProcessor.FormatNumber(dvrPart("StorageConversionQty"), "Decimal")))
			stbContents.Replace("%Quantity%", HtmlEncode(typConnection.mlpProcessor.FormatNumber(dvrPart("Quantity"), "Round_3")))

			dvrPart = Nothing

			iSectionHeight += iLineHeight
			iHeight = iHeight + iLineHeight
			iAvailable = iAvailable - iLineHeight

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try
		GetProductLine = stbContents.ToString
	End Function

	''' <summary>
	''' Renders a mix label for the row at _iLineCounter at iHeight and advances the ByRef heights
	''' by the label height.
	''' </summary>
	Private Function GetMixLine(sMixLineXML As String, iMixLineHeight As Integer, ByRef bMixContinued As Boolean, ByRef iHeight As Integer, ByRef iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
		Dim stbContents As New StringBuilder

		Try
			Dim sProductCode As String = ""
			Dim dvrPart As DataRowView = _dtvPartsList(_iLineCounter)

			stbContents.Append(sMixLineXML)

			clsCommonFunctions.SetXMLPosition(stbContents, "LineYPlus", iHeight, typConnection)

			stbContents.Replace("%LineY1%", iHeight)

			' The formula code is shown in brackets only for rows of added formulas. Rows of the
			' main formula, or rows without a code, show nothing.
			If dvrPart("FormulaCode").ToString <> "" Then

				If dvrPart("FormulaID") <> _typFormula.ID Then
					sProductCode = "[" & dvrPart("FormulaCode").ToString & "]"
				Else
					sProductCode = ""
				End If

			Else
				sProductCode = ""
			End If

			' Only the first label after a page break gets the continued suffix. Resetting the
			' ByRef flag keeps later labels on the same page plain.
			If bMixContinued Then
				stbContents.Replace("%MixName%", HtmlEncode(dvrPart("MixName").ToString & " " & _sContinued))
				stbContents.Replace("%ProductCode%", HtmlEncode(sProductCode))
				bMixContinued = False
			Else
				stbContents.Replace("%MixName%", HtmlEncode(dvrPart("MixName").ToString))
				stbContents.Replace("%ProductCode%", HtmlEncode(sProductCode))
			End If

			iSectionHeight += iMixLineHeight
			iHeight = iHeight + iMixLineHeight

			iAvailable = iAvailable - iMixLineHeight

			dvrPart = Nothing
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try
		GetMixLine = stbContents.ToString
	End Function

	''' <summary>
	''' Returns the formula percentage for the row at the given index. It uses the first formula
	''' line that is neither top level nor a mix heading and matches the row's ProductID, with the
	''' row's MixName as its parent mix. If no line matches, it returns 0.
	''' </summary>
	Private Function GetFormulaLineQty(iPickJobLineNo As Integer, typConnection As clsConnectionVars) As Decimal
		Dim dceFormulaPercentage As Decimal

		Try

			Dim ProductID As Long
			Dim sParentMixName As String = ""

			Dim dvrPart As DataRowView = _dtvPartsList(iPickJobLineNo)

			ProductID = CLng(dvrPart("ProductID"))
			sParentMixName = dvrPart("MixName").ToString

			For iLoop As Integer = 0 To _typFormula.FormulaLines.Count - 1
				With _typFormula.FormulaLines(iLoop)
					If .TopLevel = 0 And .MixHeading = DBConnector.YesNoType.No Then
						' The parent mix name is computed once and stored on the formula line, so
						' later calls reuse it.
						If ._ParentMixName = "" Then ._ParentMixName = clsBatchCard.GetParentMixName(_typFormula.FormulaLines(iLoop), _typFormula.FormulaLines, typConnection)

						If .ProductID = ProductID And ._ParentMixName = sParentMixName Then
							dceFormulaPercentage = _typFormula.FormulaLines(iLoop).Quantity
							Exit For
						End If

					End If
				End With
			Next
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

		GetFormulaLineQty = dceFormulaPercentage

	End Function

	''' <summary>
	''' Fills the current row's SOH UOM, storage UOM and storage conversion quantity from the
	''' product. It reads _iLineCounter, so it must be called while that counter points at the row
	''' being printed.
	''' </summary>
	Private Sub PopulateLineStorageFields(typConnection As clsConnectionVars)
		Dim sSQLQuery As String = ""
		Try

			Dim dstValues As DataSet
			Dim dvrPart As DataRowView = _dtvPartsList(_iLineCounter)
			sSQLQuery = "SELECT Product.SOH_UOMID, Product.Storage_UOMID "
			sSQLQuery += " , ProdAltUOM.ConversionQty "
			sSQLQuery += " FROM Product "
			' The LEFT JOIN keeps the product even when it has no alternative UOM for its storage
			' UOM.
			sSQLQuery += " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID "
			sSQLQuery += " AND ProdAltUOM.UOMID = Product.Storage_UOMID "

			sSQLQuery += " WHERE Product.ID = " & dvrPart("ProductID")

			dstValues = typConnection.dbcConnector.GetDataSet(sSQLQuery)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dstValues)
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Exit Try
				Case DBConnector.TrueFalseErrorType.True
					' An empty result leaves the row's storage columns as they were.
					Exit Try
			End Select

			' Writing into the row lets the storage breakdown in GetProductLine use these values.
			dvrPart("SOH_UOMID") = dstValues.Tables(0).Rows(0)("SOH_UOMID")
			dvrPart("Storage_UOMID") = dstValues.Tables(0).Rows(0)("Storage_UOMID")

			dvrPart("StorageConversionQty") = gcmlFunction.GetValue(dstValues.Tables(0).Rows(0)("ConversionQty").ToString, 6)

			dvrPart = Nothing

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Places procedure lines from _iProcedureLineCounter onward, wrapping long text and splitting
	''' a line across pages when it does not fit. It uses the same height contract as
	''' GetProductLines.
	''' </summary>
	Private Function GetProcedureLines(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
		Dim stbContents As New StringBuilder
		Try

			Dim sLineHeader As String = ""
			Dim iHeaderHeight As Integer
			Dim sProcLine As String = ""
			Dim iProcLineH As Integer

			Dim sProcHeading As String = ""
			Dim iProcHeadingH As Integer

			Dim iHeight As Integer

			Dim sMinRowText As String = ""
			Dim iMinHeight As Double

			Dim dRowHeight As Double
			Dim dWrapHeight As Double
			Dim sRowText As String = ""

			Dim iCurChar As Integer

			Dim sizWrapArea As New SizeF

			Dim DocumentBrickGraphics As BrickGraphics
			Dim ProcLineFont As System.Drawing.Font

			' A PrintingSystem graphics object in millimetres and an Arial 9 font are used only to
			' measure how the text wraps.
			DocumentBrickGraphics = (New PrintingSystem).Graph
			DocumentBrickGraphics.PageUnit = GraphicsUnit.Millimeter
			ProcLineFont = New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Regular)

			' NumField2 of the ProcedureLine template is read as the wrap width, and 84 is used
			' when it is zero.
			sProcLine = GetReportXML("ProcedureLine", iProcLineH, typConnection, iMinHeight)
			sLineHeader = GetReportXML("ProcedureHeader", iHeaderHeight, typConnection)
			sProcHeading = GetReportXML("OtherProcHeading", iProcHeadingH, typConnection)

			If iMinHeight = 0 Then iMinHeight = 84

			' If the header and one line do not both fit, the whole section moves to the next
			' page.
			If iAvailable < iHeaderHeight + iProcLineH Then
				_bMoreToCome = True
				Exit Try
			End If

			stbContents.Append(sLineHeader)

			clsCommonFunctions.SetXMLPosition(stbContents, "LineYPlus", _iCurrPageHeight, typConnection)

			' When resuming on a later page inside an added formula's procedure, the header shows
			' that procedure's version and issue number. Otherwise it shows the main formula's.
			If _iProcedureLineCounter > 0 AndAlso _lstProcLines(_iProcedureLineCounter).ProcedureID <> _dicProcedures(_typFormula.ID).ID Then
				stbContents.Replace("%Version%", _lstProcLines(_iProcedureLineCounter)._VersionNo)
				stbContents.Replace("%IssueNo%", _lstProcLines(_iProcedureLineCounter)._IssueNo)
			Else
				stbContents.Replace("%Version%", _typFormula.Version)
				stbContents.Replace("%IssueNo%", _dicProcedures(_typFormula.ID).IssueNo)
			End If

			stbContents.Replace("%LineY1%", _iCurrPageHeight)

			If _iProcedureLineCounter > 0 Then
				stbContents.Replace("%CONT%", HtmlEncode(_sContinued))
			Else
				stbContents.Replace("%CONT%", "")
			End If

			iSectionHeight += iHeaderHeight

			iHeight = _iCurrPageHeight + iSectionHeight

			iAvailable = iAvailable - iHeaderHeight

			For _iProcedureLineCounter = _iProcedureLineCounter To _lstProcLines.Count - 1
				If iAvailable < iProcLineH Then
					_bMoreToCome = True
					Exit For
				End If

				With _lstProcLines(_iProcedureLineCounter)

					If ._IsHeadingLine = True Then
						stbContents.Append(sProcHeading)
					Else
						stbContents.Append(sProcLine)
					End If

					' Leftover text from a split line is printed before anything else, and it is
					' cleared so it is used once.
					If _sRemainingText <> "" Then
						sRowText = _sRemainingText
						_sRemainingText = ""
					Else
						sRowText = ._ReferenceDesc

						If ._DisplayBlockText <> "" Then
							sRowText &= vbCrLf & ._DisplayBlockText
						End If
					End If

					dRowHeight = 0
					iCurChar = 0

					' Empty text takes a single line height without being measured.
					If sRowText.Length = 0 Then
						sMinRowText = sRowText
						dRowHeight = iProcLineH
						GoTo RecalcRowHeight
					End If

' Each pass grows the row by one line height and measures how much text fits. iCurChar is then
' read as the number of characters that fit.
GetNextChar:
					dRowHeight = dRowHeight + iProcLineH
					dWrapHeight = dRowHeight

					sMinRowText = Print_Preview.PrintPreview_CommonFunction.GetWrapText(sizWrapArea, sRowText, iMinHeight, dWrapHeight, DocumentBrickGraphics, ProcLineFont, iCurChar)

					' If nothing fits even after the row has grown past 10 units, growing stops.
					If iCurChar = 0 And dRowHeight > 10 Then GoTo SetRowHeight

					If iCurChar < sRowText.Length Then
						' When text remains but another line would not fit, the row is split: the
						' part that fits prints now, the rest goes to _sRemainingText, and the
						' page ends. For example, with line height 5 and 30 free, the row grows 5,
						' 10, up to 30, and only at 30 does 30 - 30 fall below 5.
						If iAvailable - dRowHeight < iProcLineH Then
							sMinRowText = sRowText.Substring(0, iCurChar)
							_sRemainingText = sRowText.Substring(iCurChar)
							_bMoreToCome = True
						End If
					Else
						sMinRowText = sRowText
					End If

RecalcRowHeight:
					' The row keeps growing while text remains and the page is not yet full.
					If iCurChar < sRowText.Length And Not _bMoreToCome Then
						GoTo GetNextChar
					End If

SetRowHeight:
					' A heading line is at least as tall as the heading template.
					If ._IsHeadingLine = True Then
						If dRowHeight < iProcHeadingH Then dRowHeight = iProcHeadingH
					End If

					stbContents.Replace("%WrapHeight%", dRowHeight)
					stbContents.Replace("%LineHeight%", dRowHeight)


					clsCommonFunctions.SetXMLPosition(stbContents, "LineYPlus", iHeight, typConnection)

					stbContents.Replace("%LineY1%", iHeight)

					' Line numbers print with two digits, so 7 prints as 07.
					stbContents.Replace("%ProcCode%", .LineNumber.ToString("00"))
					stbContents.Replace("%RefCode%", HtmlEncode(._ReferenceCode))
					stbContents.Replace("%RefDescription%", HtmlEncode(sMinRowText))

					stbContents.Replace("%Version%", HtmlEncode(._VersionNo))
					stbContents.Replace("%IssueNo%", HtmlEncode(._IssueNo))
					' A zero or negative quantity is left blank.
					If .Quantity > 0 Then
						stbContents.Replace("%Quantity%", HtmlEncode(typConnection.mlpProcessor.FormatNumber(.Quantity, "DecimalTwo")))
					Else
						stbContents.Replace("%Quantity%", HtmlEncode(""))
					End If

					iSectionHeight += dRowHeight

					iHeight = iHeight + dRowHeight

					iAvailable = iAvailable - dRowHeight
				End With

				' After a split, the loop exits before the counter increments. The next page
				' therefore resumes the same procedure line with its remaining text.
				If _bMoreToCome Then Exit For
			Next
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

		GetProcedureLines = stbContents.ToString
	End Function

	''' <summary>
	''' Returns the XML for the section name and sets the height to the height set on the formatting parameter.
	''' </summary>
	''' <param name="sReportName">The Parameter Code for the XML text.</param>
	''' <param name="iSectionHeight">The Height of the XML text set on the formatting parameter.</param>
	''' <param name="dWordWrapWidth">Used to determine the height required depending on the word wrapping length</param>
	''' <returns>String,  of the XML string for the line to be printed</returns>
	Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars, Optional ByRef dWordWrapWidth As Decimal = 0) As String
		' If the cache or the code is missing, the function returns an empty string and leaves the
		' ByRef height and wrap width as the caller passed them.
		GetReportXML = ""

		Try

			If _hstFormats Is Nothing Then Exit Try

			Dim cParam = CType(_hstFormats(sReportName), ManageParameters.cls_Param)

			If cParam IsNot Nothing Then
				GetReportXML = cParam.TextField4
				' NumField1 holds the section height and NumField2 the wrap width.
				iSectionHeight = cParam.NumField1
				dWordWrapWidth = cParam.NumField2
			End If

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Creates a temporary datatable thats the same as the 'Parts' datatable, except it additionally SOH to allow determine the amount of SOH required. 
	''' </summary>
	Private Sub PopulatePartsList(typConnection As clsConnectionVars)

		Try
			Dim defBatchCardPrint As New clsDefaultValueVar(typConnection, "BATCH_CARD")
			Dim decFormulaQty As Decimal

			Dim typFormPrintUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(_typPrintCriteria.UOMID, typConnection)

			' *** Populate some global hashtables and variables for later use ***
			_dtvWastage = clsFML_Wastage.GetFML_WastageLinesForFormula(_typPrintCriteria.FormulaID, typConnection)

			' *** Populate the datatable with the data ***

			Dim dtvParts As DataView = clsBatchCardLine.InitialisePartsDataview(typConnection)
			' Columns used by the printing are added with defaults, so rows that never set them
			' still read False, empty or 0.
			dtvParts.Table.Columns.Add("IsLastLineOfFormula", GetType(Boolean))
			dtvParts.Table.Columns("IsLastLineOfFormula").DefaultValue = False
			dtvParts.Table.Columns.Add("FormulaCode", GetType(String))
			dtvParts.Table.Columns("FormulaCode").DefaultValue = ""
			dtvParts.Table.Columns.Add("FormulaID", GetType(Long))
			dtvParts.Table.Columns("FormulaID").DefaultValue = 0
			dtvParts.Table.Columns.Add("StorageConversionQty", GetType(Decimal))
			dtvParts.Table.Columns("StorageConversionQty").DefaultValue = 0

			_dtvPartsList = dtvParts

			' The print quantity is converted into the formula's UOM when the printing UOM
			' differs.
			If typFormPrintUOM.UOMID = _typFormula.UOMID Then
				decFormulaQty = _typPrintCriteria.Quantity
			Else
				decFormulaQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typFormPrintUOM.UOMID, _typPrintCriteria.Formula.UOMID, _typPrintCriteria.ProductID, _typPrintCriteria.Quantity, typConnection)
				gcmlFunction.RoundNumber(decFormulaQty, 2)
			End If


			Dim bCalculateExcludedConsumables As Boolean
			If defBatchCardPrint.GetValue("AUTO_ISSUE_CONSUME", clsDefaultValueVar.EnumReturnValue.DefaultValue) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ReturnTypes.Code) Then bCalculateExcludedConsumables = True


			' *** OK, any products that are in the actual Formula ***

			GetProductPartsList(typFormPrintUOM, decFormulaQty, typConnection)

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try
	End Sub
	''' <summary>
	''' Walks the formula lines in order, collecting procedures and wastage for added formulas and
	''' adding parts rows through PopulatePartsLine. Lines of an added formula take their quantity
	''' from the multiplier stored on the line that references that formula, so the referencing line
	''' must come first.
	''' </summary>
	Public Sub GetProductPartsList(typProdAltUOM As cls_ProdAltUOM, decPassedQuantity As Decimal, typConnection As clsConnectionVars)

		Try

			Dim dtvWasteLevels As DataView
			Dim decFormulaPercent As Decimal
			Dim typTempProdAltUOM As New cls_ProdAltUOM
			Dim lGroupProductID As Long = -1
			Dim dicFormulaLine As New Dictionary(Of Long, cls_FML_FormulaLine)
			Dim lParentProductID As Long
			Dim decParentQty As Decimal
			Dim decPercentFormulaQty As Decimal
			Dim lTopLevelProductID As Long

			' The print quantity in the stock-on-hand UOM, used as the parent quantity for lines
			' of the main formula.
			Dim decWasteFormulaQty As Decimal = clsUnitOfMeasure.GetStockOnHandUOMQty(_typPrintCriteria.UOMID, _typPrintCriteria.Quantity, typConnection)
			typTempProdAltUOM = _typTargetWeight
			lTopLevelProductID = _typPrintCriteria.ProductID
			decParentQty = decWasteFormulaQty
			decPercentFormulaQty = decPassedQuantity


			For iFormLineLoop As Integer = 0 To _typFormula.FormulaLines.Count - 1
				With _typFormula.FormulaLines(iFormLineLoop)
					' Each other formula's procedure is loaded once, since its ID becomes a key in
					' _dicProcedures.
					If .OtherFormulaID > 0 AndAlso Not _dicProcedures.ContainsKey(.OtherFormulaID) Then
						' Populate the procedure for that formula if its an added formula
						_dicProcedures(.OtherFormulaID) = clsProcedure.GetFML_Procedure("WHERE FormulaID = " & .OtherFormulaID & " AND DefaultEntry = " & DBConnector.YesNoType.Yes, typConnection, True)
						Dim lProcLines() As cls_FML_ProcedureLine = clsProcedureLine.GetProcedureLinesStruct(_dicProcedures(.OtherFormulaID).ID, typConnection)
						' A heading line showing the referencing line's product and the other
						' formula's version and issue number precedes that formula's procedure
						' lines. Nothing is added when the procedure has no lines.
						If lProcLines.Length > 0 Then
							Dim typProcLine As New cls_FML_ProcedureLine

							typProcLine._ReferenceCode = ._ProductCode
							typProcLine._ReferenceDesc = ._ProductDesc
							typProcLine._VersionNo = ._OtherFormulaVersion
							typProcLine._IssueNo = _dicProcedures(.OtherFormulaID).IssueNo
							typProcLine._IsHeadingLine = True
							_lstProcLines.Add(typProcLine)
							_lstProcLines.AddRange(lProcLines)
						End If


						' Populate the istock wastage for the added formula
						Dim dtvAddFormWasteLevels As DataView = clsFML_Wastage.GetFML_WastageLinesForFormula(.OtherFormulaID, typConnection)
						_dtvWastage.Table.Merge(dtvAddFormWasteLevels.Table)
					End If

					' When FormulaID changes between consecutive lines, the target UOM is reset.
					' Added-formula lines use the default target of the referencing line's
					' product; other lines use the printed product's target.
					If iFormLineLoop > 0 AndAlso .FormulaID <> _typFormula.FormulaLines(iFormLineLoop - 1).FormulaID Then
						typTempProdAltUOM = New cls_ProdAltUOM

						If ._IsAddedFormula Then
							Call clsProduct.GetDefaultProductTargetAmount(lGroupProductID, dicFormulaLine(.FormulaID).ProductID, typTempProdAltUOM, typConnection)
						Else
							typTempProdAltUOM = _typTargetWeight
						End If
					End If

					If .OtherFormulaID > 0 Then

						' If adding added formula, remove the formula line so it can be added on the end of processing the other formula (just to help keep everything in the correct order).
						If dicFormulaLine.ContainsKey(.OtherFormulaID) Then
							dicFormulaLine.Remove(.OtherFormulaID)
						End If
						' If a formula is referenced again, the latest referencing line replaces
						' the earlier one for that formula ID.
						dicFormulaLine.Add(.OtherFormulaID, _typFormula.FormulaLines(iFormLineLoop))

						' Keep the SOH Qty and Target Qty globally, so the multiplyer for the quantity can be picked up if a product is added directly to the added formula
						If ._SOHConversionQty <= 0 Then ._SOHConversionQty = CDec(clsProdAltUOM.GetProdAltUOM(typConnection, lGroupProductID, .ProductID, .UOMID).ConversionQty)
						If ._TargetConversionQty <= 0 Then ._TargetConversionQty = CDec(clsProdAltUOM.GetProdAltUOM(typConnection, lGroupProductID, .ProductID, ._FormulaUOMID).ConversionQty)
						' This uses the _ParentMultiplyer currently stored on the line.
						' PopulatePartsLine sets it for this line later in the same pass, and that
						' value is what the added formula's lines read.
						decWasteFormulaQty = ._ParentMultiplyer * ._SOHConversionQty
						decWasteFormulaQty = gcmlFunction.RoundNumber(decWasteFormulaQty, 4)

					End If

					' A line needs a product. Packaging and pre-pack lines are taken only when
					' they sit directly under the printed product.
					If .ProductID > 0 And ((.IsPackaging = DBConnector.YesNoType.No And .IsPrePack = DBConnector.YesNoType.No) Or (.ParentProductID = lTopLevelProductID)) Then

						' Special processing if the line is a sub-formula line. Populate the wastage for the sub-formula, and use the target amount multiplier as the
						' parent quantity and use the target UOM that is for this formula for the finishing product.
						_dtvWastage.RowFilter = "FormulaID = " & .FormulaID
						' Wastage for the line's formula is loaded once, when the filtered view
						' has no rows for it.
						If _dtvWastage.Count = 0 Then
							Dim dtvFormWasteLevels As DataView = clsFML_Wastage.GetFML_WastageLinesForFormula(.FormulaID, typConnection)
							_dtvWastage.Table.Merge(dtvFormWasteLevels.Table)
						End If

						If ._IsAddedFormula Then

							' Its an added formula line - use the added formula's parent multipler instead of the bottom level products multiple.
							With dicFormulaLine(.FormulaID)
								' For example, a multiplier of 2.5 and an SOH conversion of 4 give
								' a waste quantity of 10; with a target conversion of 5, the
								' percent quantity is 2.
								lParentProductID = .ProductID
								decWasteFormulaQty = ._ParentMultiplyer * ._SOHConversionQty
								decWasteFormulaQty = gcmlFunction.RoundNumber(decWasteFormulaQty, 4)
								decPercentFormulaQty = decWasteFormulaQty / ._TargetConversionQty
								decPercentFormulaQty = gcmlFunction.RoundNumber(decPercentFormulaQty, 4)

							End With

						Else

							' Use the Passed global variables for the parent quantity and (for stockonhand UOM) the target quantity
							lParentProductID = _typPrintCriteria.ProductID
							decWasteFormulaQty = decParentQty
							decPercentFormulaQty = decPassedQuantity

						End If

						' If it is NOT a sub-formula, the multipler will be zero, so just use the wastage formula qty, parent qty and targetamount.
						._ParentMixName = clsBatchCard.GetParentMixName(_typFormula.FormulaLines(iFormLineLoop), _typFormula.FormulaLines, typConnection)
						Call PopulatePartsLine(iFormLineLoop, _typFormula, decPercentFormulaQty, decWasteFormulaQty, typTempProdAltUOM, lParentProductID, _dtvWastage, _typPrintCriteria.ProductID, typConnection)

					End If
				End With
			Next

			' Both filters are cleared so later readers see every row.
			_dtvWastage.RowFilter = ""
			_dtvPartsList.RowFilter = ""
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

	End Sub

	'''<summary>
	'''  Determine the Quantities based on the passed formula line, and add a part to the datatable
	'''</summary>
	Private Sub PopulatePartsLine(iFormulaLine As Integer, typFormula As cls_FML_Formula, decFormulaQty As Decimal, decProductQty As Decimal, typTargetUOM As cls_ProdAltUOM, lFinProductID As Long, dtvWastage As DataView, lTopProductID As Long, typConnection As clsConnectionVars)

		Try
			Dim dvrPart As DataRow
			Dim decFormulaPercentage As Decimal
			Dim dtvParts As DataView
			Dim lGroupProductID As Long = -1
			Dim typFormulaLine As cls_FML_FormulaLine = typFormula.FormulaLines(iFormulaLine)

			' The line's percentage is computed to 6 decimals from the formula quantity, the
			' product quantity, the target UOM and the wastage.
			decFormulaPercentage = clsBatchCard.GetFormulaLineQty(typFormulaLine._FormulaQty, decFormulaQty, decProductQty, typTargetUOM, dtvWastage, lFinProductID, typFormula.FormulaLines(iFormulaLine), typConnection, 6, False, Nothing)

			' For a line that references another formula, this value becomes the multiplier that
			' the added formula's lines read in GetProductPartsList.
			If typFormulaLine.OtherFormulaID > 0 Then
				typFormulaLine._ParentMultiplyer = decFormulaPercentage
			End If

			' The SOH conversion is 1 when the line's UOM is its SOH UOM; otherwise it is looked
			' up once and kept on the line.
			If typFormulaLine._SOHConversionQty <= 0 Then
				If typFormulaLine.UOMID = typFormulaLine._SOH_UOMID Then
					typFormulaLine._SOHConversionQty = 1
				Else
					typFormulaLine._SOHConversionQty = CDec(clsProdAltUOM.GetProdAltUOM(typConnection, lGroupProductID, typFormulaLine.ProductID, typFormulaLine.UOMID).ConversionQty)
				End If

			End If

			dtvParts = _dtvPartsList

			' Only real part lines become rows. Top-level lines, lines referencing other formulas
			' and mix headings only feed quantities.
			If typFormulaLine.TopLevel = DBConnector.YesNoType.No And typFormulaLine.OtherFormulaID = 0 And typFormulaLine.MixHeading = DBConnector.YesNoType.No Then
				Dim lProductGroupID As Long = clsProduct.GetProductGroupID(typFormulaLine.ProductID, typConnection)

				dvrPart = dtvParts.Table.NewRow
				clsBatchCardLine.PopulatePartsLine(dvrPart, typFormula.FormulaLines(iFormulaLine), decFormulaPercentage, 99.0#, typConnection)
				dvrPart("IsLastLineOfFormula") = typFormulaLine._IsLastLineOfFormula
				dvrPart("FormulaCode") = typFormulaLine._FormulaCode
				dvrPart("FormulaID") = typFormulaLine.FormulaID

				' The standard quantities are copied into Quantity and SOHQuantity, which the
				' printing and the totals read.
				If _dtvPartsList.Table.Columns.Contains("Quantity") Then
					dvrPart("Quantity") = dvrPart("StdQuantity")
					dvrPart("SOHQuantity") = dvrPart("SOHStdQuantity")
				End If

				dtvParts.Table.Rows.Add(dvrPart)

			End If

			typFormulaLine = Nothing

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

	End Sub
End Class
'CLASS : End --------------------------------------------------------------------------------------------
