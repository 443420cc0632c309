' Builds a paginated bank deposit slip from a set of cash receipt IDs, shows it in a print
' preview, and can then record the deposit in the database after the user confirms. The shared
' entry point creates an instance, whose constructor loads the bank account and fills shared
' caches of layout templates and payment method IDs. PrintDocument then assembles each page from a
' header, as many cheque lines as fit, an optional totals block and a footer. Templates are markup
' strings with %Name% placeholders, each with a height taken from its parameter record. The
' running page height, receipt index and totals live in instance fields shared by the
' page-building methods, while the shared caches outlive each instance and are reused by later
' prints.
Option Explicit On
Imports System.Text
Imports Print_Preview
Imports ManageParameters
Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Only PrintBankDeposit is public and the constructor is private, so each print goes through that
''' method with a fresh instance whose counters, page number and totals start at zero.
''' </summary>
Public Class clsBankDepositPrint

#Region "Declarations"

	Private Const dPageHeight As Double = 297       'Height of an A4 page in mm

	''' <summary>
	''' Markup of the page being built; PrintDocument moves it into _sPages when a new page starts
	''' and replaces it with a fresh builder.
	''' </summary>
	Private _stbCurrentPage As New StringBuilder
	''' <summary>
	''' Finished pages in order, grown one slot at a time with ReDim Preserve; its final length
	''' becomes the %NumPages% value.
	''' </summary>
	Private _sPages() As String
	Private _iPageNumber As Integer
	''' <summary>
	''' Set by GetFooter through its ByRef argument and subtracted from the page height to find the
	''' space left for lines and totals.
	''' </summary>
	Private _iFooterHeight As Integer
	''' <summary>
	''' Index of the next receipt to process; it is the GetLines loop variable itself, so it
	''' survives between pages and lets the next page resume at the receipt that did not fit.
	''' </summary>
	Private _iLineCounter As Integer
	''' <summary>
	''' Set to True by GetLines or GetTotals when content did not fit, which makes PrintDocument
	''' build another page.
	''' </summary>
	Private _bMoreToCome As Boolean
	''' <summary>
	''' Vertical position used so far on the current page, in the same units as the template
	''' heights; reset to zero at each new page.
	''' </summary>
	Private _iCurrPageHeight As Integer

	''' <summary>
	''' Running totals per payment kind, added to by GetLines and printed once by GetTotals; nothing
	''' resets them, so an instance prints one document.
	''' </summary>
	Private _decTotalCheque As Decimal
	Private _decTotalCash As Decimal
	Private _decTotalCreditCard As Decimal
	Private _decTotalDirectDeposit As Decimal

	' Available Images in the XML Document
	Private _hstImages As New Hashtable

	'Information for the Printing of Records
	Private _typCashReceipt As New cls_FMS_CashReceiptsHeader
	Private _lCashReceiptHeaders() As Long
	Private _typBankAccount As cls_FMS_BankAccount
	Private _typDebtor As New clsDebtor
	'-------------------------------------------------------------------------------
	' Class Form Variables
	'-------------------------------------------------------------------------------
	Private _typConnection As clsConnectionVars

	'-------------------------------------------------------------------------------
	' Class Form Shared variables - these variables will not get re-initialised
	' each time the class is instantiated.  
	'-------------------------------------------------------------------------------
	Private Shared _lLastLanguageID As Long
	''' <summary>
	''' Templates keyed by the Code column of BANK_DEPOSIT_PRINT_FORMAT; each value is a cls_Param
	''' whose TextField4 holds the markup and NumField1 the section height.
	''' </summary>
	Private Shared _hstFormats As Hashtable
	''' <summary>
	''' Newest LastUpdated among the loaded formats, compared by the constructor to decide whether
	''' the formats must be reloaded.
	''' </summary>
	Private Shared _dteLastUpdated As Date

	Private Shared _typCompanyInfo As cls_CompanyInfo

	''' <summary>
	''' Row IDs of the PAYMENT_TYPE parameters, matched against each receipt's PaymentMethodID in
	''' GetLines; each stays zero until the constructor finds its row.
	''' </summary>
	Private Shared _lPaymentMethodID_Cash As Long
	Private Shared _lPaymentMethodID_CreditCard As Long
	Private Shared _lPaymentMethodID_Cheque_Manual As Long
	Private Shared _lPaymentMethodID_Cheque_Auto As Long
	Private Shared _lPaymentMethodID_EFT_Manual As Long
	Private Shared _lPaymentMethodID_EFT_Auto As Long

#End Region

#Region "Public Shared Methods"

	''' <summary>
	''' Previews the deposit for the given receipts and, when bCreateDeposit is set and the user
	''' answers Yes, inserts a deposit record linking the same receipt IDs to the bank account.
	''' </summary>
	Public Shared Sub PrintBankDeposit(ByVal lCashReceiptID() As Long, ByVal lBankAccountID As Long, ByVal bCreateDeposit As Boolean, ByVal typConnection As clsConnectionVars)
		Try

			Dim deposit As New clsBankDepositPrint(lCashReceiptID, lBankAccountID, typConnection)
			deposit.PrintDocument(True)

			'-------------------------------------------------------------------------------
			'now print a record of the deposit that has been created
			'-------------------------------------------------------------------------------
			If bCreateDeposit Then
				'insert a Deposit record into the DB.
				Dim typDeposit As New cls_FMS_BankDeposit

				' Answering No leaves the preview already shown but records nothing.
				If typConnection.chlHandler.MLMsg_Handler("clsBankDepositPrint_1", vbYesNo Or vbQuestion) = vbNo Then
					Exit Sub
				End If

				typDeposit.BankAccountID = lBankAccountID
				typDeposit.UserID = typConnection.chlHandler.UserID
				typDeposit._CashReceiptIDs = lCashReceiptID
				' The message with the new deposit number appears only when the insert returns
				' True, reading DepositNo from typDeposit after the call.
				If clsBankDeposit.InsertFMS_BankDeposit(typDeposit, typConnection) Then
					typConnection.chlHandler.MLMsg_Handler("clsBankDepositPrint_2", vbInformation, typDeposit.DepositNo)
				End If
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)
		End Try
	End Sub

#End Region

#Region "Private Methods"

	''' <summary>
	''' Reloads the shared template table. On a dataset error it only reports; on an empty dataset
	''' it changes nothing, so the earlier table, or Nothing, stays in place.
	''' </summary>
	Private Sub LoadFormats()
		Try
			Dim dsFormats As DataSet = _typConnection.prmParameters.GetParamDataset("BANK_DEPOSIT_PRINT_FORMAT", True, False)

			Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsFormats)
				Case TrueFalseErrorType.Error
					_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), _typConnection.dbcConnector.GetErrorException, vbCritical)
				Case TrueFalseErrorType.False
					' A new table replaces the shared one instead of being merged into it, so
					' codes removed from the parameters disappear.
					_hstFormats = New Hashtable
					Dim typFormat As cls_Param

					For i As Integer = 0 To dsFormats.Tables(0).Rows.Count - 1
						typFormat = _typConnection.prmParameters.PopulateParam(dsFormats, i)
						' A repeated Code overwrites the earlier entry, so the row read last wins.
						_hstFormats(dsFormats.Tables(0).Rows(i).Item("Code")) = typFormat
					Next

					' Sorting a view descending and taking its first row picks the most recent
					' LastUpdated across all rows.
					_dteLastUpdated = CType(New DataView(dsFormats.Tables(0)) With {.Sort = "LastUpdated DESC"}(0).Item("LastUpdated"), Date)
			End Select
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)
		End Try
	End Sub

	''' <summary>
	''' Stores the connection and receipt list, loads the bank account, then refreshes the shared
	''' caches as needed before PrintDocument runs.
	''' </summary>
	Private Sub New(ByVal lCashReceiptHeaders() As Long, ByVal lBankAccountID As Long, ByVal typConnection As clsConnectionVars)
		Try
			'-------------------------------------------------------------------------------
			' Reset the Class Variables
			'-------------------------------------------------------------------------------
			_typConnection = typConnection

			_lCashReceiptHeaders = lCashReceiptHeaders
			_typBankAccount = clsBankAccount.GetFMS_BankAccount(lBankAccountID, typConnection)

			' Formats and company info both reload when nothing is cached or the language differs
			' from _lLastLanguageID; otherwise only the formats reload, and only if the parameter
			' group changed after _dteLastUpdated.
			If (_hstFormats Is Nothing) Or (Not (_lLastLanguageID = Mod_GlobalVariables.sysInfo.CurrentLanguageID)) Then
				LoadFormats()

				_typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
			ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "BANK_DEPOSIT_PRINT_FORMAT", typConnection) Then
				LoadFormats()
			End If


			' The guard tests only the cash ID, so if no PAYMENT_TYPE row maps to Cash the whole
			' lookup runs again for every new instance.
			If _lPaymentMethodID_Cash = 0 Then		'do once for all

				Dim dstPayment_Type As DataSet = typConnection.prmParameters.GetParamDataset("PAYMENT_TYPE", True, False)

				If typConnection.dbcConnector.DatasetIsEmpty(dstPayment_Type) = 0 Then		'check there are values for the key

					Dim int As Integer
					For int = 0 To dstPayment_Type.Tables(0).Rows.Count - 1
						' NumField1 holds the payment type code, while the row's ID is what
						' receipts store as PaymentMethodID; if several rows share a code, the
						' last one read is kept.
						Dim lPaymentTypeNumField1 As Object = dstPayment_Type.Tables(0).Rows(int)("NumField1")
						If lPaymentTypeNumField1 = ePaymentType.Cash Then
							_lPaymentMethodID_Cash = CType(dstPayment_Type.Tables(0).Rows(int).Item("ID"), Long)
						ElseIf lPaymentTypeNumField1 = ePaymentType.CreditCard Then
							_lPaymentMethodID_CreditCard = CType(dstPayment_Type.Tables(0).Rows(int).Item("ID"), Long)
						ElseIf lPaymentTypeNumField1 = ePaymentType.Cheque_Manual Then
							_lPaymentMethodID_Cheque_Manual = CType(dstPayment_Type.Tables(0).Rows(int).Item("ID"), Long)
						ElseIf lPaymentTypeNumField1 = ePaymentType.Cheque_Auto Then
							_lPaymentMethodID_Cheque_Auto = CType(dstPayment_Type.Tables(0).Rows(int).Item("ID"), Long)
						ElseIf lPaymentTypeNumField1 = ePaymentType.EFT_Manual Then
							_lPaymentMethodID_EFT_Manual = CType(dstPayment_Type.Tables(0).Rows(int).Item("ID"), Long)
						ElseIf lPaymentTypeNumField1 = ePaymentType.EFT_Auto Then
							_lPaymentMethodID_EFT_Auto = CType(dstPayment_Type.Tables(0).Rows(int).Item("ID"), Long)
						End If
					Next
				End If

			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)
		End Try
	End Sub

	''' <summary>
	''' Builds all pages, fills in page numbers, collects images and, when bPreview is set, opens
	''' the preview; after a reported exception it returns whatever pages were finished.
	''' </summary>
	Private Function PrintDocument(ByVal bPreview As Boolean) As String()
		Try
			Dim sFooter As String = ""			' Stores the Document Footer
			Dim iSectionSize As Integer			' Stores the size of the document section

			Dim sHeader As String = ""
			Dim iHeaderSize As Integer = 0

			'-------------------------------------------------------------------------------
			' Reset the Local Variables
			'-------------------------------------------------------------------------------
			Dim hstImages As New Hashtable  'Holds XML Images
			' Starting from an empty array makes the first ReDim Preserve place the first page at
			' index 0.
			_sPages = New String() {}

			'-------------------------------------------------------------------------------
			' Get the constant sections of the report now rather than repeating for every page
			'-------------------------------------------------------------------------------
			sHeader = Me.GetHeader(iHeaderSize)
			' Header and footer text are fetched once and reused on every page; GetFooter also
			' sets _iFooterHeight for the space calculations.
			sFooter = Me.GetFooter(_iFooterHeight)

			' Forces at least one pass; each pass clears the flag and builds one page, and
			' GetLines or GetTotals set it again when content is left over.
			_bMoreToCome = True

			While _bMoreToCome
				_bMoreToCome = False

				'-------------------------------------------------------------------------------
				' Use this loop to print each detail line (no maximum number per page)
				'-------------------------------------------------------------------------------
				' Add the next page to the list of pages & start a new page
				'-------------------------------------------------------------------------------
				If _iPageNumber > 0 Then
					' Every page after the first begins by saving the previous one; the first page
					' saves nothing and starts with _iCurrPageHeight at its initial zero.
					ReDim Preserve _sPages(_sPages.Length)
					_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
					_stbCurrentPage = New StringBuilder

					_iCurrPageHeight = 0
				End If

				'-------------------------------------------------------------------------------
				' Add the Page Header
				'-------------------------------------------------------------------------------
				_iPageNumber += 1
				_stbCurrentPage.Append(sHeader)
				_iCurrPageHeight += iHeaderSize

				'-------------------------------------------------------------------------------
				' Add the next section of detail lines
				'-------------------------------------------------------------------------------
				iSectionSize = 0
				' Space for lines is the page height minus what is used and the footer, e.g. 297 -
				' 40 header - 20 footer = 237.
				_stbCurrentPage.Append(Me.GetLines(CInt(dPageHeight - _iCurrPageHeight - _iFooterHeight), iSectionSize))
				_iCurrPageHeight += iSectionSize

				'-------------------------------------------------------------------------------
				'Add the Totals
				'-------------------------------------------------------------------------------
				iSectionSize = 0
				' Totals go only on a page where every receipt was processed; if GetTotals finds
				' too little room it sets the flag again, and the next page carries a header, an
				' empty line section with its closing footer, then the totals.
				If Not _bMoreToCome Then
					_stbCurrentPage.Append(Me.GetTotals(CInt(dPageHeight - _iCurrPageHeight - _iFooterHeight), iSectionSize))
					_iCurrPageHeight += iSectionSize
					iSectionSize = 0
				End If

				'-------------------------------------------------------------------------------
				' Add the Bottom of the Page
				'-------------------------------------------------------------------------------
				_stbCurrentPage.Append(sFooter)
			End While

			'-------------------------------------------------------------------------------
			' Process the last bit of the Report
			'-------------------------------------------------------------------------------
			' Add the Final Page to the Array of Pages
			'-------------------------------------------------------------------------------
			ReDim Preserve _sPages(_sPages.Length)
			' The last page built in the loop is still in the builder and is stored here.
			_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
			'-------------------------------------------------------------------------------
			' Now add the number of pages & the page number.
			'-------------------------------------------------------------------------------
			For i As Integer = 0 To _sPages.Length - 1              'cycle through the # of pages, changing the page number

				_stbCurrentPage = New StringBuilder(_sPages(i))
				' Numbers are filled in only once the page count is known; e.g. with three pages,
				' the second gets 2 for %PageNo% and 3 for %NumPages%.
				_stbCurrentPage.Replace("%PageNo%", (i + 1).ToString)
				_stbCurrentPage.Replace("%NumPages%", (_sPages.Length).ToString)

				_sPages(i) = _stbCurrentPage.ToString
			Next

			' Images are looked up from the first page's markup only, filling _hstImages for the
			' preview.
			clsPrinting.GetPrintingImages(_sPages(0), _hstImages, _typConnection)
			Dim ppPrintPreview As New PrintPreview(False)
			If bPreview Then

				If _typConnection.chlHandler.SecurityObject.IsSuperUser Then ppPrintPreview.EditingMode = True
				ppPrintPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)
		End Try

		Return _sPages
	End Function

	''' <summary>
	''' Returns the DOCUMENT_HEADER template with company, bank account, user and print date and
	''' time filled in, passing its height back through iSectionHeight.
	''' </summary>
	Private Function GetHeader(ByRef iSectionHeight As Integer) As String
		Dim sReturn As String = ""
		Try
			Dim stbLine As New StringBuilder

			'-------------------------------------------------------------------------------
			' Format: Start with the document header
			'-------------------------------------------------------------------------------
			stbLine.Append(Me.GetReportXML("DOCUMENT_HEADER", iSectionHeight))


			' Names are HTML-encoded so characters such as & or < cannot break the markup; date
			' and time come from the formatter and are inserted as they are.
			stbLine.Replace("%CompanyName%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.Name))
			stbLine.Replace("%BSBNo%", System.Web.HttpUtility.HtmlEncode(_typBankAccount.BSBNo))
			stbLine.Replace("%AccountNo%", System.Web.HttpUtility.HtmlEncode(_typBankAccount.AccountNo))
			stbLine.Replace("%AccountName%", System.Web.HttpUtility.HtmlEncode(_typBankAccount.AccountName))
			stbLine.Replace("%PrintedBy%", System.Web.HttpUtility.HtmlEncode(_typConnection.chlHandler.UserName))
			stbLine.Replace("%DatePrinted%", _typConnection.mlpProcessor.FormatDate(Now, "DATE_Short"))
			stbLine.Replace("%TimePrinted%", _typConnection.mlpProcessor.FormatDate(Now, "DATE_Time"))

			sReturn = stbLine.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)
		End Try

		Return sReturn
	End Function

	''' <summary>
	''' Returns the DOCUMENT_FOOTER template as stored, with its height through iSectionHeight; page
	''' number tokens in it are filled later by PrintDocument.
	''' </summary>
	Private Function GetFooter(ByRef iSectionHeight As Integer) As String
		Dim sReturn As String = ""
		Try
			Dim stbLine As New StringBuilder

			'-------------------------------------------------------------------------------
			' Format: Start with the Document Footer
			'-------------------------------------------------------------------------------
			stbLine.Append(Me.GetReportXML("DOCUMENT_FOOTER", iSectionHeight))

			sReturn = stbLine.ToString
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)
		End Try

		Return sReturn
	End Function

	''' <summary>
	''' Walks receipts from _iLineCounter on: each cheque prints one line while iAvailable holds a
	''' full line height, and cash, credit card and EFT receipts only add to their totals. Returns
	''' the lines plus the lines footer, adding their heights to iSectionHeight.
	''' </summary>
	Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
		Dim sReturn As String = ""

		Try
			Dim stbLines As New StringBuilder
			Dim iLineHeight As Integer
			Dim lineFormat As String = ""
			Dim sDebtorName As String = ""
			Dim iCurrentLineHeight As Integer
			Dim iLinesFooterHeight As Integer

			'Get all the line text in the correct way altering the heights
			lineFormat = GetReportXML("LINE_DETAIL", iLineHeight)
			' Line positions are absolute on the page, starting just below the header.
			iCurrentLineHeight = _iCurrPageHeight		'initialise variable to _iCurrPageHeight, then move it down line by line

			'---------------------------------------------------------------------------
			'go through all cashreceiptsHeader records (assumption has been made when building the array that their eg. paymentmeth, are all the same)
			'if cheque, or auto cheque - include info about cheque.
			'---------------------------------------------------------------------------
			For _iLineCounter = _iLineCounter To _lCashReceiptHeaders.Length - 1

				' The loaded receipt is kept between calls, so a cheque retried on the next page
				' is not fetched again.
				If _typCashReceipt.ID <> _lCashReceiptHeaders(_iLineCounter) Then
					_typCashReceipt = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(_lCashReceiptHeaders(_iLineCounter), _typConnection)
				End If

				'Is it a Cheque or Auto Cheque?
				Select Case _typCashReceipt.PaymentMethodID
					' Select Case takes the first matching Case, and there is no Case Else, so a
					' receipt whose method matches none of the six IDs is skipped and left out of
					' every total.
					Case _lPaymentMethodID_Cheque_Auto, _lPaymentMethodID_Cheque_Manual
						'---------------------------------------------------------------------------
						'print info about cheque
						'---------------------------------------------------------------------------
						If iAvailable < iLineHeight Then
							'If there is not enough space for a line, print the totals for this page, 
							_bMoreToCome = True
							' Exit For leaves _iLineCounter on this receipt before its amount is
							' added, so the next page starts with it and counts it once.
							Exit For
						End If

						_decTotalCheque += _typCashReceipt.TotalAmount

						_typDebtor.GetDetails(_typCashReceipt.CustomerID, "", sDebtorName, "", "", AdvancedTextBox.eSearchField.ID, _typConnection.chlHandler)

						stbLines.Append(lineFormat)

						' Replace runs over the whole builder, but earlier lines already had their
						' tokens replaced, so only the line just appended changes; at position 60
						' with line height 8 it spans 60 to 68.
						stbLines.Replace("%LineY1%", iCurrentLineHeight.ToString)
						stbLines.Replace("%LineY2%", (iCurrentLineHeight + iLineHeight).ToString)
						stbLines.Replace("%ChequeNo%", System.Web.HttpUtility.HtmlEncode(_typCashReceipt.DDChequeReferenceNo))
						stbLines.Replace("%Drawer%", System.Web.HttpUtility.HtmlEncode(_typCashReceipt.DDPayeeName))
						stbLines.Replace("%Bank%", System.Web.HttpUtility.HtmlEncode(_typCashReceipt.DDChequeBank))
						stbLines.Replace("%BranchAccount%", System.Web.HttpUtility.HtmlEncode(_typCashReceipt.DDChequeBSB_Branch))
						stbLines.Replace("%Amount%", _typConnection.mlpProcessor.FormatNumber(CType(_typCashReceipt.TotalAmount, Double), "Currency"))

						iSectionHeight += iLineHeight
						iCurrentLineHeight += iLineHeight
						' With 237 available and 8-high lines, 29 lines use 232, leaving 5, too
						' little for a 30th.
						iAvailable -= iLineHeight

					Case _lPaymentMethodID_Cash
						_decTotalCash += _typCashReceipt.TotalAmount

					Case _lPaymentMethodID_CreditCard
						_decTotalCreditCard += _typCashReceipt.TotalAmount

					Case _lPaymentMethodID_EFT_Manual, _lPaymentMethodID_EFT_Auto
						_decTotalDirectDeposit += _typCashReceipt.TotalAmount

				End Select
			Next

			'print footer after all records (either when loop ends, or insufficient space on page)
			stbLines.Append(Me.GetLinesFooter(iCurrentLineHeight, iLinesFooterHeight))
			' The lines footer is drawn from where the last line ended and is added on every page,
			' including one with no cheque lines.
			iSectionHeight += iLinesFooterHeight

			sReturn = stbLines.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)
		End Try

		Return sReturn
	End Function

	'Draw the footer of the page (at the moment a vertical line)
	Private Function GetLinesFooter(ByVal iHeight As Integer, ByRef iSectionHeight As Integer) As String
		Dim sReturn As String = ""
		Try
			'Get all the line text in the correct way altering the heights
			sReturn = GetReportXML("LINES_FOOTER", iSectionHeight)
			' %LineY1% becomes the position just below the last printed line.
			sReturn = sReturn.Replace("%LineY1%", iHeight.ToString)
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)
		End Try

		Return sReturn
	End Function

	''' <summary>
	''' Returns the TOTALS block at the current position, or an empty string with zero height and
	''' _bMoreToCome set when iAvailable is smaller than the block's template height.
	''' </summary>
	Private Function GetTotals(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
		Dim sReturn As String = ""
		Try
			Dim stbLine As New StringBuilder

			'-------------------------------------------------------------------------------
			' Format: Start with the Totals section
			'-------------------------------------------------------------------------------
			stbLine.Append(Me.GetReportXML("TOTALS", iSectionHeight))

			If iAvailable < iSectionHeight Then
				iSectionHeight = 0
				_bMoreToCome = True
				Return ""
			End If

			' Rows sit at fixed offsets from the current height; at 250 the tokens become 250,
			' 255, 260, 265, 270 and 271.
			stbLine.Replace("%LineY1%", _iCurrPageHeight.ToString)
			stbLine.Replace("%LineY2%", (_iCurrPageHeight + 5).ToString)
			stbLine.Replace("%LineY3%", (_iCurrPageHeight + 10).ToString)
			stbLine.Replace("%LineY4%", (_iCurrPageHeight + 15).ToString)
			stbLine.Replace("%LineY5%", (_iCurrPageHeight + 20).ToString)
			stbLine.Replace("%LineY6%", (_iCurrPageHeight + 21).ToString)
			' Decimal totals are converted to Double for the shared number formatter.
			stbLine.Replace("%TotalCheques%", _typConnection.mlpProcessor.FormatNumber(CType(_decTotalCheque, Double), "Currency"))
			stbLine.Replace("%TotalCash%", _typConnection.mlpProcessor.FormatNumber(CType(_decTotalCash, Double), "Currency"))
			stbLine.Replace("%TotalCreditCard%", _typConnection.mlpProcessor.FormatNumber(CType(_decTotalCreditCard, Double), "Currency"))
			stbLine.Replace("%TotalDirectDeposits%", _typConnection.mlpProcessor.FormatNumber(CType(_decTotalDirectDeposit, Double), "Currency"))
			' The grand total is the sum of the four category totals.
			stbLine.Replace("%TotalReceipts%", _typConnection.mlpProcessor.FormatNumber(CType(_decTotalCheque + _decTotalCash + _decTotalCreditCard + _decTotalDirectDeposit, Double), "Currency"))

			sReturn = stbLine.ToString
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)
		End Try

		Return sReturn
	End Function

	'-------------------------------------------------------------------------------
	' End of the Document Construction Routines
	'-------------------------------------------------------------------------------
	Private Function GetReportXML(ByVal sSectionName As String, ByRef iSectionHeight As Integer) As String
		Dim sReturn As String = ""
		Try
			Dim typParam As cls_Param

			' If _hstFormats was never loaded, this access throws and is reported, and an empty
			' string is returned.
			typParam = CType(_hstFormats(sSectionName), cls_Param)

			' When the code is missing, the result is empty and iSectionHeight keeps the caller's
			' value, so a caller that starts from zero treats the section as zero height.
			If Not typParam Is Nothing Then
				sReturn = typParam.TextField4
				iSectionHeight = CType(typParam.NumField1, Integer)
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)
		End Try

		Return sReturn
	End Function

#End Region

End Class
