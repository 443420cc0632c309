' Builds a printable tally sheet for one manifest as a list of XML page strings, then shows them
' in print preview or sends them straight to a printer. The constructor loads the manifest row and
' its consignment rows through stored, named SQL statements, and makes sure a shared table of
' layout templates is loaded. PrintDocument then fills pages from top to bottom: a header,
' credit-note lines on the first page, account-customer lines, COD-customer lines, a cash tally
' block and a footer, checking each section's height against the room left above the footer.
' Counters and "printed" flags kept in fields let a section that runs out of room carry on from
' where it stopped on the next page. Page-number tokens are filled in only after every page
' exists.
Imports CentralHandlerLibrary
Imports ICSGrid.clsGridInfo
Imports ICSGrid.clsGridInfo.cls_SQLStatements
Imports DBConnector.DBConnector
Imports ManageParameters
Imports DBConnector
Imports Print_Preview
Imports System.Drawing.Printing
Imports System.Text

''' <summary>
''' Each template fragment carries %Name% placeholders that are replaced with HTML-encoded values,
''' and its vertical offset is passed to clsCommonFunctions.SetXMLPosition right after the fragment
''' is appended.
''' </summary>
Public Class clsPrintManifestTallySheet

	''' <summary>
	''' Page height in template units. It comes from the DocumentHeader format's NumField2 when the
	''' header is built, and 297 is used when that value is zero.
	''' </summary>
	Private _dPageHeight As Double
	''' <summary>
	''' Markup of the page being built. It moves into _sPages when the next page starts, and is
	''' later reused as a scratch buffer for the page-number substitution.
	''' </summary>
	Private _stbCurrentPage As New StringBuilder
	''' <summary>
	''' Finished pages in print order; each time a page is closed, the array grows by one slot with
	''' ReDim Preserve.
	''' </summary>
	Private _sPages() As String
	Private _iPageNumber As Integer
	''' <summary>
	''' Position, in the consignment view filtered to account customers, of the next row to print.
	''' It survives across pages, so a section cut by a page break resumes at the first row that did
	''' not fit.
	''' </summary>
	Private _iAccountConsignCounter As Integer
	''' <summary>
	''' Same resume position as above, for the view filtered to COD customers.
	''' </summary>
	Private _iCODConsignCounter As Integer
	''' <summary>
	''' Set by any section that runs out of room. PrintDocument keeps adding pages while it is True
	''' and clears it at the start of each page.
	''' </summary>
	Private _bMoreToCome As Boolean
	''' <summary>
	''' Once a section's total line has been printed, or the section turned out to have no rows,
	''' that section adds nothing on later pages.
	''' </summary>
	Private _bPrintedAccountTotal As Boolean
	Private _bPrintedCODTotal As Boolean
	Private _bContinued As Boolean
	''' <summary>
	''' Height already used on the current page, measured from its top; each section places its
	''' first fragment at this offset.
	''' </summary>
	Private _dCurrPageHeight As Double
	Private _dtvManifest As DataView
	Private _dtvConsignments As DataView
	Private _lManifestID As Int64
	Private _typCompanyInfo As cls_CompanyInfo
	Private _sContinued As String
	''' <summary>
	''' Running totals over the rows printed so far; they are written into the section's total line.
	''' </summary>
	Private _iTotalAccountItems As Integer
	Private _decTotalAccountInvAmount As Decimal
	Private _iTotalCODItems As Integer
	Private _decTotalCODInvAmount As Decimal
	Private _hstImages As Hashtable
	''' <summary>
	''' Templates keyed by the Code column of the DRIVER_TALLY_PRINTING_FORMAT parameter. Because
	''' the table is Shared, every instance reuses one loaded copy until LoadFormats replaces it.
	''' </summary>
	Private Shared _hstFormats As Hashtable
	Private Shared _lLastLanguageID As Int64
	''' <summary>
	''' Newest LastUpdated value among the loaded formats, used to decide whether the parameter has
	''' changed since the load.
	''' </summary>
	Private Shared _dteLastUpdated As Date
	''' <summary>
	''' Number of blank credit-note lines drawn under the credit-note header.
	''' </summary>
	Private _iMaxCreditNoteLines As Integer = 4

	''' <summary>
	''' Rebuilds the shared template table. DatasetIsEmpty answers True, False or Error, and only
	''' False (rows exist) replaces the table, so an empty parameter set leaves any earlier table in
	''' place. Failures are reported through Err_Handler and are not thrown to the caller.
	''' </summary>
	Private Sub LoadFormats(typConnection As clsConnectionVars)
		Dim dsFormats As DataSet
		Dim typQuoteParam As ManageParameters.cls_Param
		Dim iType As Integer
		Dim iReturn As TrueFalseErrorType

		Try
			dsFormats = typConnection.prmParameters.GetParamDataset("DRIVER_TALLY_PRINTING_FORMAT", True, False)
			iReturn = typConnection.dbcConnector.DatasetIsEmpty(dsFormats)
			If iReturn <> TrueFalseErrorType.Error Then
				If iReturn = TrueFalseErrorType.False Then
					_hstFormats = New Hashtable
					For iType = 0 To dsFormats.Tables(0).Rows.Count - 1
						typQuoteParam = typConnection.prmParameters.PopulateParam(dsFormats, iType)
						' The Code value is the section name that GetReportXML looks up, such as
						' "PageHeader" or "CashTally". If a Code appears twice, the later row
						' wins. The line after the loop sorts by LastUpdated descending, so row 0
						' holds the newest timestamp.
						_hstFormats(dsFormats.Tables(0).Rows.Item(iType).Item("Code")) = typQuoteParam
					Next iType
					' Store the datetime of the parameter (now on index 0 of the DV)
					_dteLastUpdated = New DataView(dsFormats.Tables(0)) With {.Sort = "LastUpdated DESC"}(0).Item("LastUpdated")
				End If
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
					ref_exException:=typConnection.dbcConnector.GetErrorException, _
				   ref_enmMessageStyle:=vbCritical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ref_exException:=ex, ref_enmMessageStyle:=vbCritical)
		End Try
	End Sub

	''' <summary>
	''' Fills both data views for the manifest. When a SQL statement is missing or a query fails, it
	''' reports the problem and exits early, leaving the views Nothing so that PrintDocument returns
	''' without printing.
	''' </summary>
	Public Sub New(lManifestID As Int64, typConnection As clsConnectionVars)

		Try
			Dim typSQLStatement As New cls_SQLStatements 'Get SQL statemnent object
			Dim sSQL As String = ""
			typSQLStatement = clsGridInfo.GetSQLStatement("WHERE [NAME] = 'prnTallySheetManifestPrintQuery'", typConnection)
			If typSQLStatement.SQL_Statement = "" Then
				typConnection.chlHandler.MLMsg_Handler("clsPrintManifestTallySheet_1", MsgBoxStyle.Exclamation)
				Exit Sub
			End If
			' The stored SQL text carries %ManifestID% and %LangID% tokens. For manifest 1234,
			' %ManifestID% becomes 1234, and %LangID% becomes the current language ID.
			sSQL = typSQLStatement.SQL_Statement.Replace("%ManifestID%", lManifestID.ToString)
			sSQL = sSQL.Replace("%LangID%", sysInfo.CurrentLanguageID.ToString)

			_dtvManifest = typConnection.dbcConnector.GetDataView(sSQL)

			If _dtvManifest Is Nothing OrElse _dtvManifest.Table Is Nothing Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ref_exException:=typConnection.dbcConnector.GetErrorException, ref_enmMessageStyle:=vbCritical)
				Exit Sub
			End If

			typSQLStatement = clsGridInfo.GetSQLStatement("WHERE [Name] = 'prnTallySheetConsignmentPrintQuery'", typConnection)
			If typSQLStatement.SQL_Statement = "" Then
				typConnection.chlHandler.MLMsg_Handler("clsPrintManifestTallySheet_2", MsgBoxStyle.Exclamation)
				Exit Sub
			End If
			sSQL = typSQLStatement.SQL_Statement.Replace("%ManifestID%", lManifestID.ToString)
			sSQL = sSQL.Replace("%LangID%", sysInfo.CurrentLanguageID.ToString)

			_dtvConsignments = typConnection.dbcConnector.GetDataView(sSQL)

			If _dtvConsignments Is Nothing OrElse _dtvConsignments.Table Is Nothing Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ref_exException:=typConnection.dbcConnector.GetErrorException, ref_enmMessageStyle:=vbCritical)
				Exit Sub
			End If
			' Stored only once both views have loaded.
			_lManifestID = lManifestID
			' Looks up the translated "(Cont.)" text and keeps it in _sContinued.
			_sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.ID, "(Cont.)", SearchParam_SortByTypes.Description)
			' Formats are reloaded when none are loaded yet or the language differs from
			' _lLastLanguageID. Otherwise they are reloaded only when the parameter has changed
			' since _dteLastUpdated.
			If _hstFormats Is Nothing Or _lLastLanguageID <> sysInfo.CurrentLanguageID Then
				LoadFormats(typConnection)
			Else
				If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "DRIVER_TALLY_PRINTING_FORMAT", typConnection) Then LoadFormats(typConnection)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Shared entry point. Passing printer settings sends the pages straight to that printer;
	''' leaving them out opens the preview instead. Errors during construction or printing are
	''' reported, not thrown.
	''' </summary>
	Public Shared Sub PrintTallySheet(lManifestID As Int64, typConnection As clsConnectionVars, Optional pstSettings As PrinterSettings = Nothing)
		Try
			Dim ptsPrintTallySheet As New clsPrintManifestTallySheet(lManifestID, typConnection)
			Dim bPrintDirectlyToPrinter As Boolean
			If pstSettings IsNot Nothing Then bPrintDirectlyToPrinter = True
			ptsPrintTallySheet.PrintDocument(bPrintDirectlyToPrinter, pstSettings, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ref_exException:=ex, ref_enmMessageStyle:=vbCritical)
		End Try
	End Sub

	Public Sub PrintDocument(bPrintDirectlyToPrinter As Boolean, pstSettings As PrinterSettings, typConnection As clsConnectionVars)
		Try
			' The constructor leaves these views Nothing when a query fails, so nothing is printed
			' and the manifest is not marked as printed.
			If _dtvManifest Is Nothing OrElse _dtvManifest.Table Is Nothing OrElse _dtvConsignments Is Nothing OrElse _dtvConsignments.Table Is Nothing Then Exit Sub
			Dim sPageHeader As String = ""
			Dim sPageFooter As String = ""
			Dim sDetailLine As String = ""
			Dim dHeaderHeight As Double
			Dim dFooterHeight As Double
			Dim dDetailLineHeight As Double
			Dim dAvailableRoom As Double
			' Empties the page list so that its length grows from zero as pages are closed.
			ReDim _sPages(-1)

			' GetHeader runs once here, while _iPageNumber is still 0, so it uses the
			' DocumentHeader template and also sets _dPageHeight. The same header text is then
			' appended at the top of every page. These calls must come before the loop, because
			' every room check needs _dPageHeight and the section heights.
			sPageHeader = GetHeader(dHeaderHeight, typConnection)
			sPageFooter = GetFooter(dFooterHeight, typConnection)
			sDetailLine = GetReportXML("CashTally", dDetailLineHeight, typConnection)
			' Forces the first pass; each pass of the loop builds exactly one page.
			_bMoreToCome = True

			Do While _bMoreToCome
				_bMoreToCome = False
				' Nothing is stored on the first pass. Later passes store the finished page and
				' start an empty buffer at height zero.
				If _iPageNumber > 0 Then
					' Start a new page
					ReDim Preserve _sPages(_sPages.Length)
					_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
					_stbCurrentPage = New StringBuilder
					_dCurrPageHeight = 0
				End If
				_iPageNumber += 1
				_stbCurrentPage.Append(sPageHeader)
				_dCurrPageHeight += dHeaderHeight
				dAvailableRoom = 0
				' Each section gets the room left above the footer and reports the height it used
				' through the ByRef argument. That argument is reset to 0 before each call because
				' the sections add to it rather than assign it. For example, with page 297, header
				' 40 and footer 15, the credit-note block is offered 242.
				If _iPageNumber = 1 Then
					_stbCurrentPage.Append(GetCreditNoteDetails(_dPageHeight - _dCurrPageHeight - dFooterHeight, dAvailableRoom, typConnection))
					_dCurrPageHeight += dAvailableRoom
					dAvailableRoom = 0
				End If

				' Once one section has set _bMoreToCome, the sections after it are skipped on this
				' page, so their rows only start after the earlier section has finished on a later
				' page.
				If _bMoreToCome = False Then
					_stbCurrentPage.Append(GetAccountDetails(_dPageHeight - _dCurrPageHeight - dFooterHeight, dAvailableRoom, typConnection))
					_dCurrPageHeight += dAvailableRoom
					dAvailableRoom = 0
				End If

				If _bMoreToCome = False Then
					_stbCurrentPage.Append(GetCODDetails(_dPageHeight - _dCurrPageHeight - dFooterHeight, dAvailableRoom, typConnection))
					_dCurrPageHeight += dAvailableRoom
					dAvailableRoom = 0
				End If

				If _bMoreToCome = False Then
					' Print the detail lines
					If _dPageHeight - _dCurrPageHeight - dFooterHeight < dDetailLineHeight Then
						_bMoreToCome = True
					Else
						_stbCurrentPage.Append(sDetailLine)
						' The tally block is placed 2 units below the last section.
						clsCommonFunctions.SetXMLPosition(_stbCurrentPage, "LineYPlus", CInt(_dCurrPageHeight + 2), typConnection)
					End If
				End If
				' The footer is appended to every page, including pages that end at a page break.
				_stbCurrentPage.Append(sPageFooter)
			Loop
			' The last page is still in the buffer when the loop ends, so it is stored here.
			ReDim Preserve _sPages(_sPages.Length)
			_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
			Dim iCounter As Integer
			' Page tokens can only be filled in now, because the page count is unknown until every
			' page is built. With 3 pages, the second page gets %PageNo% 2 and %NumPages% 3.
			For iCounter = 0 To _sPages.Length - 1
				_stbCurrentPage = New StringBuilder(_sPages(iCounter))
				_stbCurrentPage.Replace("%PageNo%", CStr(iCounter + 1))
				_stbCurrentPage.Replace("%NumPages%", CStr(_sPages.Length))
				_sPages(iCounter) = _stbCurrentPage.ToString
			Next

			For iCounter = 0 To _sPages.Length - 1
				' Collects the images each page refers to into _hstImages, which is then handed to
				' the preview or printer together with the pages.
				clsPrinting.GetPrintingImages(_sPages(iCounter), _hstImages, typConnection)
			Next

			Dim ppvPreView As New PrintPreview(False)
			' Super users get an editable preview.
			If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
				ppvPreView.EditingMode = True
			End If

			If typConnection.chlHandler.SuppressMessages Then
				PrintPreview.SuppressErrors = True
			End If

			' Direct printing always silences PrintPreview errors; any ErrorException left
			' afterwards is logged instead of being shown.
			If bPrintDirectlyToPrinter Then
				PrintPreview.SuppressErrors = True
				ppvPreView.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstSettings, _hstImages)
				If PrintPreview.ErrorException IsNot Nothing Then
					typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, PrintPreview.ErrorException.ToString)
				End If
			Else
				ppvPreView.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
			End If
			' The manifest is marked as printed in both paths, once the preview or print call
			' returns.
			clsTMS_Manifest.UpdatePrintedFlag(_lManifestID, YesNoType.Yes, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ref_exException:=ex, ref_enmMessageStyle:=vbCritical)
		End Try
	End Sub

	''' <summary>
	''' Builds the header from the DocumentHeader template (when _iPageNumber is 0 or 1) or from the
	''' PageHeader template. It fills in the user, the print time, the company name and values from
	''' the manifest row, and returns the section height through dSectionHeight. Company details are
	''' fetched once and kept.
	''' </summary>
	Private Function GetHeader(ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String
		Dim stbBuff As New StringBuilder
		Try
			If _typCompanyInfo Is Nothing Then _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
			If _iPageNumber <= 1 Then
				' Passing _dPageHeight ByRef lets GetReportXML set the page height from this
				' template.
				stbBuff.Append(GetReportXML("DocumentHeader", dSectionHeight, typConnection, _dPageHeight))
			Else
				stbBuff.Append(GetReportXML("PageHeader", dSectionHeight, typConnection))
			End If
			' Fallback for when the template's page height is zero or the template is missing.
			If _dPageHeight = 0 Then _dPageHeight = 297
			stbBuff.Replace("%PrintedByName%", System.Web.HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))
			stbBuff.Replace("%PrintWhen%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")))
			stbBuff.Replace("%CompanyName%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.Name))
			' Only the first manifest row is used. If the view has no rows, an exception is
			' raised; the Catch reports it, and whatever was built so far is returned.
			With _dtvManifest.Item(0)
				stbBuff.Replace("%FromDepotName%", System.Web.HttpUtility.HtmlEncode(.Item("FromDepotName").ToString))
				stbBuff.Replace("%DeliveryRunCodes%", System.Web.HttpUtility.HtmlEncode(.Item("DeliveryRunCodes").ToString))
				stbBuff.Replace("%DeliveryRunDescs%", System.Web.HttpUtility.HtmlEncode(.Item("DeliveryRunDescs").ToString))
				stbBuff.Replace("%NumDrops%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("NumDrops").ToString, 0), "Integer")))
				stbBuff.Replace("%NumCons%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("NumCons").ToString, 0), "Integer")))
				stbBuff.Replace("%Note%", System.Web.HttpUtility.HtmlEncode(.Item("Note").ToString))
				stbBuff.Replace("%DriverName%", System.Web.HttpUtility.HtmlEncode(.Item("DriverName").ToString))
				stbBuff.Replace("%Fleets%", System.Web.HttpUtility.HtmlEncode(.Item("FleetCodes").ToString))
				stbBuff.Replace("%FleetRegos%", System.Web.HttpUtility.HtmlEncode(.Item("FleetRego").ToString))
				' The weights are formatted as numbers but are not HTML-encoded, unlike the text
				' fields.
				stbBuff.Replace("%TotalWeight%", typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalWeight").ToString, 2), "Decimal"))
				stbBuff.Replace("%MaxWeight%", typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("MaxWeight").ToString, 2), "Decimal"))

				stbBuff.Replace("%ManifestNumber%", System.Web.HttpUtility.HtmlEncode(.Item("ManifestNumber").ToString))
				stbBuff.Replace("%ManifestDay%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate((CDate(.Item("ManifestDate"))), "DATE_FullDay")))
				stbBuff.Replace("%ManifestDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate((CDate(.Item("ManifestDate"))), "DATE_Short")))
				stbBuff.Replace("%Note%", System.Web.HttpUtility.HtmlEncode(.Item("Note").ToString))
				stbBuff.Replace("%FromDepotAddress%", System.Web.HttpUtility.HtmlEncode(.Item("FromDepotAddress").ToString))
				stbBuff.Replace("%FromDepotSubStatePost%", System.Web.HttpUtility.HtmlEncode(.Item("FromDepotSubStatePost").ToString))
				stbBuff.Replace("%SubcontractorName%", System.Web.HttpUtility.HtmlEncode(.Item("SubcontractorName").ToString))
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ref_exException:=ex, ref_enmMessageStyle:=vbCritical)
		End Try

		Return stbBuff.ToString
	End Function

	''' <summary>
	''' Footer with the user and print time; its height is returned through dSectionHeight.
	''' </summary>
	Private Function GetFooter(ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String
		Dim stbBuff As New StringBuilder
		Try
			stbBuff.Append(GetReportXML("DocumentFooter", dSectionHeight, typConnection))
			stbBuff.Replace("%PrintedByName%", System.Web.HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))
			stbBuff.Replace("%PrintWhen%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")))
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ref_exException:=ex, ref_enmMessageStyle:=vbCritical)
		End Try
		Return stbBuff.ToString
	End Function

	Private Function GetCreditNoteDetails(dAvail As Double, ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String
		Dim stbBuff As New StringBuilder
		Try
			Dim sDetailLine As String = ""
			Dim dDetailLineHeight As Double
			Dim dStartPos As Double
			Dim sHeader As String = ""
			Dim dHeaderHeight As Double
			Dim iCounter As Integer

			' On page 1, the only page that calls this method, _bPrintedCODTotal is still False at
			' this point.
			If _bPrintedCODTotal Then Return stbBuff.ToString
			dStartPos = _dCurrPageHeight

			sDetailLine = GetReportXML("CreditNoteLine", dDetailLineHeight, typConnection)
			sHeader = GetReportXML("CreditNoteHeader", dHeaderHeight, typConnection)

			' When the header does not fit, the method returns empty without setting _bMoreToCome,
			' so the credit block is not carried over to a later page.
			If dAvail < dHeaderHeight Then Return stbBuff.ToString
			stbBuff.Append(sHeader)
			clsCommonFunctions.SetXMLPosition(stbBuff, "LineYPlus", CInt(dStartPos), typConnection)
			dStartPos += dHeaderHeight
			dAvail = dAvail - dHeaderHeight
			dSectionHeight += dHeaderHeight
			For iCounter = 0 To _iMaxCreditNoteLines - 1
				If dAvail < dDetailLineHeight Then
					_bMoreToCome = True
					Exit For
				End If
				stbBuff.Append(sDetailLine)
				clsCommonFunctions.SetXMLPosition(stbBuff, "LineYPlus", CInt(dStartPos), typConnection)
				dStartPos += dDetailLineHeight
				dAvail = dAvail - dDetailLineHeight
				dSectionHeight += dDetailLineHeight
			Next
			sDetailLine = GetReportXML("CreditNoteTotal", dDetailLineHeight, typConnection)
			stbBuff.Append(sDetailLine)
			clsCommonFunctions.SetXMLPosition(stbBuff, "LineYPlus", CInt(dStartPos), typConnection)
			dSectionHeight += dDetailLineHeight
			dAvail -= dDetailLineHeight
			dStartPos += dDetailLineHeight
			' The end position, just below the total line, goes into the template's
			' %EndOfCreditLines% token.
			stbBuff.Replace("%EndOfCreditLines%", dStartPos)
			' A 3-unit gap separates the block from the next section.
			dSectionHeight += 3

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ref_exException:=ex, ref_enmMessageStyle:=vbCritical)
		End Try

		Return stbBuff.ToString
	End Function

	''' <summary>
	''' Account-customer section: a header, one line per non-COD consignment and a total line,
	''' resuming across pages through _iAccountConsignCounter and ending once _bPrintedAccountTotal
	''' is set.
	''' </summary>
	Private Function GetAccountDetails(dAvail As Double, ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String
		Dim stbBuff As New StringBuilder
		Try
			Dim sDetailLine As String = ""
			Dim dDetailLineHeight As Double
			Dim dStartPos As Double
			Dim sHeader As String = ""
			Dim dHeaderHeight As Double

			If _bPrintedAccountTotal Then Return stbBuff.ToString
			dStartPos = _dCurrPageHeight

			sDetailLine = GetReportXML("AccountCustomerLine", dDetailLineHeight, typConnection)
			sHeader = GetReportXML("AccountCustomerHeader", dHeaderHeight, typConnection)

			' When the header does not fit, the section returns empty and sets _bMoreToCome, so
			' it is tried again on the next page.
			If dAvail < dHeaderHeight Then
				_bMoreToCome = True
				Return stbBuff.ToString
			End If
			' The filter is set on every call because GetCODDetails switches the same view to
			' IsCODCust = 1, and the row counter indexes the filtered view.
			_dtvConsignments.RowFilter = "IsCODCust = 0"
			' With no account rows, the section is marked done and uses no height, so the 22-unit
			' minimum below does not apply.
			If _dtvConsignments.Count = 0 Then
				_bPrintedAccountTotal = True
				Return stbBuff.ToString
			End If
			stbBuff.Append(sHeader)
			clsCommonFunctions.SetXMLPosition(stbBuff, "LineYPlus", CInt(dStartPos), typConnection)
			dStartPos += dHeaderHeight
			dAvail = dAvail - dHeaderHeight
			dSectionHeight += dHeaderHeight
			' The field itself is the loop variable. After Exit For it holds the row that did not
			' fit; after a full run it equals Count, so a later page draws only the header and
			' then the total.
			For _iAccountConsignCounter = _iAccountConsignCounter To _dtvConsignments.Count - 1
				If dAvail < dDetailLineHeight Then
					_bMoreToCome = True
					Exit For
				End If
				stbBuff.Append(sDetailLine)
				clsCommonFunctions.SetXMLPosition(stbBuff, "LineYPlus", CInt(dStartPos), typConnection)
				With _dtvConsignments.Item(_iAccountConsignCounter)
					stbBuff.Replace("%InvoiceNo%", System.Web.HttpUtility.HtmlEncode(.Item("SalesInvNo").ToString))
					stbBuff.Replace("%ConsignmentNumber%", System.Web.HttpUtility.HtmlEncode(.Item("Consignment_Number").ToString))
					stbBuff.Replace("%ConsignmentReference%", System.Web.HttpUtility.HtmlEncode(.Item("Consignment_Reference").ToString))
					stbBuff.Replace("%ConsignInstructions%", System.Web.HttpUtility.HtmlEncode(.Item("Consignment_Instructions").ToString))
					If IsDBNull(.Item("PickupDate")) Then
						stbBuff.Replace("%PickupDate%", "")
					Else
						stbBuff.Replace("%PickupDate%", typConnection.mlpProcessor.FormatDate(CDate(.Item("PickupDate")), "DATE_Short"))
					End If
					If IsDBNull(.Item("DeliveryDate")) Then
						stbBuff.Replace("%DeliveryDate%", "")
					Else
						stbBuff.Replace("%DeliveryDate%", typConnection.mlpProcessor.FormatDate(CDate(.Item("DeliveryDate")), "DATE_Short"))
					End If
					stbBuff.Replace("%CustomerCode%", System.Web.HttpUtility.HtmlEncode(.Item("DebtorNo").ToString))
					stbBuff.Replace("%CustomerName%", System.Web.HttpUtility.HtmlEncode(.Item("DebtorName").ToString))
					stbBuff.Replace("%DebtorNo%", System.Web.HttpUtility.HtmlEncode(.Item("DebtorNo").ToString))
					stbBuff.Replace("%ReceiverSuburb%", System.Web.HttpUtility.HtmlEncode(.Item("ReceiverSuburb").ToString))
					stbBuff.Replace("%SalesInvTotal%", typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("SalesInvTotal").ToString, 2), "Currency"))
					stbBuff.Replace("%CODTerms%", System.Web.HttpUtility.HtmlEncode(.Item("CODTerms").ToString))
					stbBuff.Replace("%NumItems%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("NumItems")), "Integer")))
					' The item count is added through late binding, and the invoice amount through
					' the same two-decimal value that was printed.
					_iTotalAccountItems += .Item("NumItems")
					_decTotalAccountInvAmount += gcmlFunction.GetValue(.Item("SalesInvTotal").ToString, 2)
				End With

				dStartPos += dDetailLineHeight
				dAvail = dAvail - dDetailLineHeight
				dSectionHeight += dDetailLineHeight
			Next

			' The total is printed only after every row has fit. If the total itself does not fit,
			' the next page repeats the header with no rows and then prints the total.
			If Not _bMoreToCome And Not _bPrintedAccountTotal Then
				sDetailLine = GetReportXML("AccountCustomerTotal", dDetailLineHeight, typConnection)
				If dAvail < dDetailLineHeight Then
					_bMoreToCome = True
				Else
					stbBuff.Append(sDetailLine)
					clsCommonFunctions.SetXMLPosition(stbBuff, "LineYPlus", CInt(dStartPos), typConnection)
					stbBuff.Replace("%TotalItems%", typConnection.mlpProcessor.FormatNumber(_iTotalAccountItems, "Integer"))
					stbBuff.Replace("%TotalInvoiceAmount%", typConnection.mlpProcessor.FormatNumber(_decTotalAccountInvAmount, "Currency"))
					dSectionHeight += dDetailLineHeight
					dAvail = dAvail - dDetailLineHeight
					dStartPos += dDetailLineHeight
					_bPrintedAccountTotal = True
				End If
			End If
			' The section never reports less than 22 units. For example, header 8 plus one line of
			' 6 plus a total of 6 gives 20, which is raised to 22; starting at 100,
			' %EndOfAccountLines% becomes 122.
			If dSectionHeight < 22 Then dSectionHeight = 22
			stbBuff.Replace("%EndOfAccountLines%", _dCurrPageHeight + dSectionHeight)
			' The 3-unit gap is added only once the section has finished, so a page that breaks
			' inside the section reports its height without the gap.
			If Not _bMoreToCome Then dSectionHeight += 3
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ref_exException:=ex, ref_enmMessageStyle:=vbCritical)
		End Try

		Return stbBuff.ToString
	End Function

	''' <summary>
	''' COD-customer section. It works like GetAccountDetails, using the IsCODCust = 1 filter, its
	''' own counter, totals and flag, and %EndOfCODLines%, but it adds no 3-unit gap at the end.
	''' </summary>
	Private Function GetCODDetails(dAvail As Double, ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String
		Dim stbBuff As New StringBuilder
		Try
			Dim sDetailLine As String = ""
			Dim dDetailLineHeight As Double
			Dim dStartPos As Double
			Dim sHeader As String = ""
			Dim dHeaderHeight As Double

			If _bPrintedCODTotal Then Return stbBuff.ToString
			dStartPos = _dCurrPageHeight

			sDetailLine = GetReportXML("CODCustomerLine", dDetailLineHeight, typConnection)
			sHeader = GetReportXML("CODCustomerHeader", dHeaderHeight, typConnection)

			If dAvail < dHeaderHeight Then
				_bMoreToCome = True
				Return stbBuff.ToString
			End If
			' Resets the shared view's filter, which GetAccountDetails left at IsCODCust = 0.
			_dtvConsignments.RowFilter = "IsCODCust = 1"
			If _dtvConsignments.Count = 0 Then
				_bPrintedCODTotal = True
				Return stbBuff.ToString
			End If
			stbBuff.Append(sHeader)
			clsCommonFunctions.SetXMLPosition(stbBuff, "LineYPlus", CInt(dStartPos), typConnection)
			dStartPos += dHeaderHeight
			dAvail = dAvail - dHeaderHeight
			dSectionHeight += dHeaderHeight

			For _iCODConsignCounter = _iCODConsignCounter To _dtvConsignments.Count - 1
				If dAvail < dDetailLineHeight Then
					_bMoreToCome = True
					Exit For
				End If
				stbBuff.Append(sDetailLine)
				clsCommonFunctions.SetXMLPosition(stbBuff, "LineYPlus", CInt(dStartPos), typConnection)
				With _dtvConsignments.Item(_iCODConsignCounter)
					stbBuff.Replace("%InvoiceNo%", System.Web.HttpUtility.HtmlEncode(.Item("SalesInvNo").ToString))
					stbBuff.Replace("%ConsignmentNumber%", System.Web.HttpUtility.HtmlEncode(.Item("Consignment_Number").ToString))
					stbBuff.Replace("%ConsignmentReference%", System.Web.HttpUtility.HtmlEncode(.Item("Consignment_Reference").ToString))
					stbBuff.Replace("%ConsignInstructions%", System.Web.HttpUtility.HtmlEncode(.Item("Consignment_Instructions").ToString))
					If IsDBNull(.Item("PickupDate")) Then
						stbBuff.Replace("%PickupDate%", "")
					Else
						stbBuff.Replace("%PickupDate%", typConnection.mlpProcessor.FormatDate(CDate(.Item("PickupDate")), "DATE_Short"))
					End If
					If IsDBNull(.Item("DeliveryDate")) Then
						stbBuff.Replace("%DeliveryDate%", "")
					Else
						stbBuff.Replace("%DeliveryDate%", typConnection.mlpProcessor.FormatDate(CDate(.Item("DeliveryDate")), "DATE_Short"))
					End If
					stbBuff.Replace("%CustomerCode%", System.Web.HttpUtility.HtmlEncode(.Item("DebtorNo").ToString))
					stbBuff.Replace("%CustomerName%", System.Web.HttpUtility.HtmlEncode(.Item("DebtorName").ToString))
					stbBuff.Replace("%DebtorNo%", System.Web.HttpUtility.HtmlEncode(.Item("DebtorNo").ToString))
					stbBuff.Replace("%ReceiverSuburb%", System.Web.HttpUtility.HtmlEncode(.Item("ReceiverSuburb").ToString))
					stbBuff.Replace("%SalesInvTotal%", typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("SalesInvTotal").ToString, 2), "Currency"))
					stbBuff.Replace("%CODTerms%", System.Web.HttpUtility.HtmlEncode(.Item("CODTerms").ToString))
					stbBuff.Replace("%NumItems%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("NumItems")), "Integer")))
					_iTotalCODItems += .Item("NumItems")
					_decTotalCODInvAmount += gcmlFunction.GetValue(.Item("SalesInvTotal").ToString, 2)
				End With

				dStartPos += dDetailLineHeight
				dAvail = dAvail - dDetailLineHeight
				dSectionHeight += dDetailLineHeight
			Next

			If Not _bMoreToCome And Not _bPrintedCODTotal Then
				sDetailLine = GetReportXML("CODCustomerTotal", dDetailLineHeight, typConnection)
				If dAvail < dDetailLineHeight Then
					_bMoreToCome = True
				Else
					stbBuff.Append(sDetailLine)
					clsCommonFunctions.SetXMLPosition(stbBuff, "LineYPlus", CInt(dStartPos), typConnection)
					stbBuff.Replace("%TotalItems%", typConnection.mlpProcessor.FormatNumber(_iTotalCODItems, "Integer"))
					stbBuff.Replace("%TotalInvoiceAmount%", typConnection.mlpProcessor.FormatNumber(_decTotalCODInvAmount, "Currency"))
					dSectionHeight += dDetailLineHeight
					dAvail = dAvail - dDetailLineHeight
					dStartPos += dDetailLineHeight
					_bPrintedCODTotal = True
				End If
			End If
			' Same 22-unit minimum as the account section.
			If dSectionHeight < 22 Then dSectionHeight = 22
			stbBuff.Replace("%EndOfCODLines%", _dCurrPageHeight + dSectionHeight)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ref_exException:=ex, ref_enmMessageStyle:=vbCritical)
		End Try

		Return stbBuff.ToString
	End Function

	''' <summary>
	''' Returns the markup (TextField4) of the named template and passes back its section height
	''' (NumField1) and page height (NumField2). For an unknown name, the Hashtable returns Nothing,
	''' so "" is returned and the ByRef values keep whatever the caller passed in. If no table is
	''' loaded, the resulting exception is reported and "" is returned.
	''' </summary>
	Private Function GetReportXML(sReportName As String, ByRef dSectionHeight As Double, typConnection As clsConnectionVars, Optional ByRef dPageHeight As Double = 0) As String
		Dim sReturn As String = ""
		Try
			Dim typFormat As ManageParameters.cls_Param = _hstFormats.Item(sReportName)

			If typFormat IsNot Nothing Then
				sReturn = typFormat.TextField4
				dSectionHeight = typFormat.NumField1
				' dPageHeight is passed ByRef, so this assignment reaches the caller.
				dPageHeight = typFormat.NumField2
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ref_exException:=ex, ref_enmMessageStyle:=vbCritical)
		End Try
		Return sReturn
	End Function

End Class
