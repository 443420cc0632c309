' Builds debtor account statements as page strings of XML report sections, fills their placeholder
' tokens from debtor, company, period, ageing and transaction data, and then previews them, writes
' them to PDF or passes them to a batch printer through events. Each statement comes from a
' private instance created for one debtor. Its constructor loads the child debtors and the section
' formats. PrintDocument or PrintDocument_InvoiceOnly then builds one page per pass (header,
' lines, footer) until the lines builder stops setting _bMoreToCome. Instance cursors let the
' lines builders resume across pages. Section formats, the transaction SQL template, page height,
' image table and invoice-only flag are Shared, so each instance sees what the last one loaded,
' and the invoice-only flag must be read only after construction.
Imports System.Drawing.Printing
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports ManageParameters
Imports System.Web

Public Class clsDebtorAccountPrint
#Region "Declarations"

	''' <summary>
	''' Usable page height in report units. It is 210 until a DocumentHeader format supplies a
	''' non-zero NumField2, and because the field is Shared that value then stays for every later
	''' statement.
	''' </summary>
	Private Shared _decPageHeight As Decimal = 210D
	''' <summary>
	''' Transaction query template read from SQL_Statements. GetLines fills its %DEBTOR_ID%,
	''' %PERIOD%, %LangID% and %IncludeChildDebtors% tokens and appends a WHERE and an ORDER BY, so
	''' the stored text must accept a trailing WHERE clause. It is Shared, so later instances reuse
	''' it unless InitialiseFormats reloads it.
	''' </summary>
	Private Shared _sTransSQL As String = ""

	''' <summary>
	''' Text of the page being assembled. PrintDocument moves it into _sPages when the next page
	''' starts and replaces it with a fresh builder.
	''' </summary>
	Private _stbCurrentPage As New Text.StringBuilder
	Private _sPages() As String
	''' <summary>
	''' Count of pages started. A page is stored only when the next one begins or the loop ends, so
	''' a value above zero means a finished page is waiting to be stored.
	''' </summary>
	Private _iPageNumber As Int32
	''' <summary>
	''' Row cursor into _dtsTransactions, used directly as the loop variable of the line loops.
	''' After a page break it stays on the first row that did not fit, so the next page starts
	''' there. It is reset to zero when a new child debtor begins.
	''' </summary>
	Private _iLineCounter As Int32
	''' <summary>
	''' Index into _typDebtorChildren of the child being printed. It is kept between pages so a
	''' child cut off by a page break resumes on the next page.
	''' </summary>
	Private _iDebtorCounter As Int32
	''' <summary>
	''' Set by the line builders when the page is full. It drives the page loop and makes the footer
	''' builders choose PageFooter instead of DocumentFooter.
	''' </summary>
	Private _bMoreToCome As Boolean
	''' <summary>
	''' Height used so far on the current page, header included. GetLines starts placing lines at
	''' this position.
	''' </summary>
	Private _iCurrPageHeight As Int32

	''' <summary>
	''' Its ID drives the transaction and ageing queries and the statemented-flag update.
	''' </summary>
	Private _typDebtorAccount As cls_Debtor '*** Holds the top level debtor. Others are just reports
	''' <summary>
	''' Filled by the constructor only when the account is a parent and children are included.
	''' Otherwise it is an empty array, so the child loops do nothing.
	''' </summary>
	Private _typDebtorChildren() As cls_Debtor		' ** Array of extra account to add to the top level debtor header.
	Private _typCompanyInfo As cls_CompanyInfo
	Private _typPeriod As cls_FMS_GL_Calendar
	''' <summary>
	''' Transactions of the debtor currently being printed. They are replaced for the parent and for
	''' each child, and are read by row index through _iLineCounter.
	''' </summary>
	Private _dtsTransactions As DataSet
	''' <summary>
	''' View over _dtsTransactions. GetLine, PopulateCurrentOutstanding and GetOrigTransType each
	''' reset its RowFilter to the rows of one document before reading it.
	''' </summary>
	Private _dtvTransactions As DataView
	''' <summary>
	''' True when the previous page ended inside a debtor's lines or just before a child's block.
	''' The next GetLines call then skips re-querying and carries on from the saved cursors.
	''' </summary>
	Private _bLinesContinued As Boolean
	''' <summary>
	''' It also becomes True when the parent has no transactions at all, so the parent block is
	''' skipped.
	''' </summary>
	Private _bHasPrintedParent As Boolean	' ** When a large storeman has parent and 100 + children to start and we cant print all. Need to know if we printed the parent yet in next pass.
	Private _bIncludeChildren As Boolean
	Private _sCompanyInfo As String		' ** Used to go into a box on the statement as the payment notification
	''' <summary>
	''' Set by AbortProcess. PrintBatchDebtorAccounts checks it after each debtor.
	''' </summary>
	Private _bAbortProcessing As Boolean
	''' <summary>
	''' When True, the line query adds OS_Balance &lt;&gt; 0. InitialiseFormats sets it for
	''' invoice-only statements.
	''' </summary>
	Private _bHideZeroBalances As Boolean
	Private _typConnection As clsConnectionVars
	''' <summary>
	''' DEBTOR default-value store. InitialiseFormats creates it once per instance, and GetLine
	''' reads it again for every line.
	''' </summary>
	Private _typDefaultValueVar As clsDefaultValueVar
	''' <summary>
	''' Debtor reloaded by GetAlternatePrintFormat so it can read the CustomGroupID.
	''' </summary>
	Private _typDebtor As New cls_Debtor

	Private _hstStandardFormats As Hashtable
	Private _hstAlternativeFormats As Hashtable
	Private _dteAltLastUpdated As DateTime
	Private _lAltCurrentLanguageID As Long
	''' <summary>
	''' Caches for GetAlternatePrintFormat: the print field parameter, the format link for the last
	''' group ID looked up (_lAltFieldID), and the format for the last format ID (_lAltFormatID).
	''' Repeated lookups for the same IDs therefore skip the parameter store.
	''' </summary>
	Private _typPrintField As cls_Param
	Private _typAltFormatLink As cls_Param
	Private _typAltFormat As cls_Param
	Private _lAltFieldID As Long
	Private _lAltFormatID As Long
	''' <summary>
	''' Name of the parameter set that holds the section formats. LoadFormats sets it to either the
	''' alternate format's name or one of the two default sets.
	''' </summary>
	Private _sFormatName As String

	''' <summary>
	''' Raised once per debtor by PrintBatchDebtorAccounts with the number done and the total.
	''' </summary>
	Public Event StatementProcesed(ByVal sender As Object, ByVal e As StatementProcessArg)
	''' <summary>
	''' Raised with an accumulated batch of pages, the printer settings and the image table. It
	''' fires each time the batch reaches the page limit, and once more for any remainder.
	''' </summary>
	Public Event FinishedGenerate(ByVal sender As Object, ByVal e As StatementPrintProcessedArg)

	''' <summary>
	''' Set by InitialiseFormats from STATEMENT_INVOICEONLY, and chooses between the full and
	''' invoice-only builders. Because it is Shared, callers read it only after constructing the
	''' instance that refreshes it.
	''' </summary>
	Private Shared _bInvoiceDetsOnly As Boolean
	''' <summary>
	''' Set from USE_DEBTOR_STATEMENT_TYPE. When on, the debtor's own StatementOutstandingInvOnly
	''' setting picks the SQL, and the template is fetched again for every instance.
	''' </summary>
	Private Shared _bDebtorStatementTypesUsed As Boolean
	''' <summary>
	''' Image table filled from the first page by clsPrinting.GetPrintingImages, then passed to
	''' preview, PDF and batch printing.
	''' </summary>
	Private Shared _hstImages As Hashtable
	''' <summary>
	''' Section formats keyed by section code (DocumentHeader, LineDetail and so on). Each entry is
	''' a cls_Param whose TextField4 holds the XML, NumField1 the section height and NumField2 the
	''' page height.
	''' </summary>
	Private Shared _hstFormats As Hashtable
	''' <summary>
	''' Newest LastUpdated of the loaded formats, and the language they were loaded for.
	''' InitialiseFormats compares against both to decide whether to reload.
	''' </summary>
	Private Shared _dteLastUpdated As Date
	Private Shared _lLastLanguageID As Long

	''' <summary>
	''' Returns the Shared image table, so every instance hands back the same object.
	''' </summary>
	Public ReadOnly Property Images() As Hashtable
		Get
			Return _hstImages
		End Get
	End Property
#End Region

#Region "Shared Functions"
	''' <summary>
	''' Previews one debtor's statement for a period. The period, company and debtor are loaded
	''' first, and then the private constructor builds the print instance. _bInvoiceDetsOnly is
	''' tested only afterwards because that constructor refreshes it. Errors go to the connection's
	''' handler and the method returns normally.
	''' </summary>
	Public Shared Sub PrintDebtorAccount(ByVal lDebtorID As Long, ByVal lPeriodID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bIncludeChildren As Boolean = True)
		Try
			Dim typPeriod As cls_FMS_GL_Calendar
			Dim typCompanyInfo As cls_CompanyInfo
			Dim typDebtor As cls_Debtor
			Dim typPrint As clsDebtorAccountPrint

			typPeriod = clsGL_Calendar.GetFMS_GL_Calendar(lPeriodID, typConnection)
			typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
			typDebtor = clsDebtor.GetDebtor(lDebtorID, typConnection, False, False)
			typPrint = New clsDebtorAccountPrint(typDebtor, typCompanyInfo, bIncludeChildren, typConnection)

			If _bInvoiceDetsOnly Then
				typPrint.PrintDocument_InvoiceOnly(True, typPeriod)
			Else
				typPrint.PrintDocument(True, typPeriod)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
	End Sub

	''' <summary>
	''' Writes one debtor's statement straight to PDF. The folder and file name are joined with no
	''' separator added, so sPdfOutputFolder must already end with one. The result is True when page
	''' generation returned at least one page, and False when an error reaches the handler.
	''' </summary>
	Public Shared Function PrintDebtorAccountToPDF(ByVal lDebtorID As Long, ByVal lPeriodID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String, ByVal typConnection As clsConnectionVars, Optional ByVal bIncludeChildren As Boolean = True) As Boolean
		Dim bPdfCreated As Boolean = False
		Try
			Dim typPeriod As cls_FMS_GL_Calendar
			Dim typCompanyInfo As cls_CompanyInfo
			Dim typDebtor As cls_Debtor
			Dim typPrint As clsDebtorAccountPrint

			typPeriod = clsGL_Calendar.GetFMS_GL_Calendar(lPeriodID, typConnection)
			typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
			typDebtor = clsDebtor.GetDebtor(lDebtorID, typConnection, False, False)
			typPrint = New clsDebtorAccountPrint(typDebtor, typCompanyInfo, bIncludeChildren, typConnection)

			If _bInvoiceDetsOnly Then
				If typPrint.PrintDocument_InvoiceOnly(False, typPeriod, sPdfOutputFolder & sFilename).Length > 0 Then
					bPdfCreated = True
				End If
			Else
				If typPrint.PrintDocument(False, typPeriod, sPdfOutputFolder & sFilename).Length > 0 Then
					bPdfCreated = True
				End If
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try

		Return bPdfCreated
	End Function
#End Region

#Region ""

	''' <summary>
	''' Generates statements for many debtors and delivers their pages in batches through
	''' FinishedGenerate rather than printing them here. Pages from successive debtors are appended
	''' to one array; once it holds at least MaxPagePerPrintJob pages it is raised and cleared. For
	''' example, with a limit of 10 and four-page statements, the third debtor brings the total to
	''' 12 and all 12 go out in one batch.
	''' </summary>
	Public Sub PrintBatchDebtorAccounts(ByVal lDebtorAccountIDs() As Long, ByVal lPeriodID As Long, ByVal bIncludeChildren As Boolean, ByVal pstPrinter As PrinterSettings, ByVal typConnection As clsConnectionVars)
		Try

			Dim htsImages As New Hashtable
			Dim sTempPages() As String
			Dim sDebtPages() As String
			Dim iTempCount As Int32
			Dim iDebtCount As Int32
			Dim typDebtor As cls_Debtor
			Dim typPrint As clsDebtorAccountPrint
			Dim typDefault As New clsDefaultValueVar(typConnection, "PRINTING")
			ReDim sTempPages(-1)
			Dim iStatementsPerJob As Int32
			' Val turns a missing or non-numeric setting into 0, which falls back to 10 pages per
			' job.
			iStatementsPerJob = CInt(Val(typDefault.GetValue("MaxPagePerPrintJob", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
			If iStatementsPerJob = 0 Then
				iStatementsPerJob = 10
			End If
			' Cleared at the start so an abort from an earlier run does not stop this one.
			_bAbortProcessing = False

			Dim typPeriod As cls_FMS_GL_Calendar
			Dim typCompanyInfo As cls_CompanyInfo
			typPeriod = clsGL_Calendar.GetFMS_GL_Calendar(lPeriodID, typConnection)
			typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

			' Each debtor gets its own print instance, so page cursors and counters start fresh.
			' The Shared formats and SQL are reused between them.
			For iDebtCount = 0 To lDebtorAccountIDs.Length - 1

				typDebtor = clsDebtor.GetDebtor(lDebtorAccountIDs(iDebtCount), typConnection, False, False)
				typPrint = New clsDebtorAccountPrint(typDebtor, typCompanyInfo, bIncludeChildren, typConnection)


				If _bInvoiceDetsOnly Then
					sDebtPages = typPrint.PrintDocument_InvoiceOnly(False, typPeriod)
				Else
					sDebtPages = typPrint.PrintDocument(False, typPeriod)
				End If

				' Images is the Shared table, so this is the same object on every pass.
				htsImages = typPrint.Images
				iTempCount = sTempPages.Length
				' Grows the array by the new statement's page count, then copies the new pages in
				' starting at iTempCount. For example, an empty array with three new pages becomes
				' indices 0 to 2.
				ReDim Preserve sTempPages(sTempPages.Length + sDebtPages.Length - 1)
				For count As Int32 = 0 To sDebtPages.Length - 1
					sTempPages(iTempCount + count) = sDebtPages(count)
				Next

				' The test counts pages, not statements, so a batch can exceed the limit by up to
				' one statement's pages.
				If sTempPages.Length >= iStatementsPerJob Then
					RaiseEvent FinishedGenerate(Me, New StatementPrintProcessedArg(sTempPages, pstPrinter, htsImages))
					ReDim sTempPages(-1)
				End If

				'*** Raise event to say we have finished processing this one, so we can remove it off the queue even though not printing them all yet.
				RaiseEvent StatementProcesed(Me, New StatementProcessArg(iDebtCount + 1, lDebtorAccountIDs.Length))

				' An abort is only seen between debtors. Leaving here skips the final flush, so
				' pages gathered since the last batch are not raised.
				If _bAbortProcessing Then
					Exit Sub
				End If
			Next
			' Sends the remainder that never reached the limit.
			If sTempPages.Length > 0 Then
				RaiseEvent FinishedGenerate(Me, New StatementPrintProcessedArg(sTempPages, pstPrinter, htsImages))
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try


	End Sub

	''' <summary>
	''' Asks a running PrintBatchDebtorAccounts on this instance to stop after the debtor it is
	''' working on.
	''' </summary>
	Public Sub AbortProcess()
		Try
			_bAbortProcessing = True
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
	End Sub

	''' <summary>
	''' Event data for StatementProcesed: how many debtors are done out of the total.
	''' </summary>
	Public Class StatementProcessArg
		Inherits System.EventArgs
		Private _iNumProcessed As Int32
		Private _iTotalRecords As Int32
		Public ReadOnly Property NumProcessed() As Int32
			Get
				Return _iNumProcessed
			End Get
		End Property
		Public ReadOnly Property TotalRecords() As Int32
			Get
				Return _iTotalRecords
			End Get
		End Property
		Public Sub New(ByVal iNumProcessed As Int32, ByVal iTotalRecords As Int32)

			_iNumProcessed = iNumProcessed
			_iTotalRecords = iTotalRecords

		End Sub
	End Class

	''' <summary>
	''' Event data for FinishedGenerate: the batch of page strings, plus the printer settings and
	''' image table to print them with. PrinterSettings is exposed as Object, so handlers cast it
	''' back.
	''' </summary>
	Public Class StatementPrintProcessedArg
		Inherits System.EventArgs
		Private _sPages() As String
		Private _pstPrinter As PrinterSettings
		Private _hstImages As Hashtable
		Public ReadOnly Property Pages() As String()
			Get
				Return _sPages
			End Get
		End Property
		Public ReadOnly Property PrinterSettings() As Object
			Get
				Return _pstPrinter
			End Get
		End Property
		Public ReadOnly Property Images() As Hashtable
			Get
				Return _hstImages
			End Get
		End Property

		Public Sub New(ByVal sPages() As String, ByVal pstPrinter As PrinterSettings, ByVal hstImages As Hashtable)

			_sPages = sPages
			_pstPrinter = pstPrinter
			_hstImages = hstImages

		End Sub
	End Class

#End Region

#Region "Public Functions"
	''' <summary>
	''' Constructor for batch runs. It only stores the connection; PrintBatchDebtorAccounts builds
	''' its own per-debtor instances.
	''' </summary>
	Public Sub New(ByVal typConnection As clsConnectionVars)
		_typConnection = typConnection
	End Sub

	''' <summary>
	''' Builds a per-debtor print instance. It stores the inputs, loads the child debtors when the
	''' account is a parent and children are wanted, and then calls InitialiseFormats. A data error
	''' while loading children is reported and returns before InitialiseFormats runs.
	''' </summary>
	Private Sub New(ByVal typDebtorAccount As cls_Debtor, ByVal typCompanyInfo As cls_CompanyInfo, ByVal bIncludeChildren As Boolean, ByVal typConnection As clsConnectionVars)
		Try
			_typDebtorAccount = typDebtorAccount
			_typCompanyInfo = typCompanyInfo
			_bIncludeChildren = bIncludeChildren
			_typConnection = typConnection

			' Starts with no children so the child loops have an empty array to walk when none are
			' loaded.
			ReDim _typDebtorChildren(-1)

			'**** Load up the Children that we need to print as well.
			If _typDebtorAccount.IsParent And bIncludeChildren Then
				'*** Get Debtor Children
				Dim dtsDebtorChildren As DataSet
				Dim iCounter As Int32
				Dim sSQL As String = ""

				' Selects the ID, number and name of each direct child. The multi-language number
				' and name come from Debtor_ML for the current language through GetSQL_MLField,
				' and the outer query sorts by name so children print alphabetically.
				sSQL = "SELECT * FROM ( "
				sSQL &= " SELECT "
				sSQL &= " Debtor.ID "
				sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo")
				sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorName", "Debtor", "Debtor_ML", "DebtorName")
				sSQL &= " FROM Debtor "
				sSQL &= " LEFT JOIN Debtor_ML ON (Debtor_ML.DebtorID = Debtor.ID AND Debtor_ML.LanguageID = "
				sSQL &= _typConnection.chlHandler.Language.CurrentLanguageID & " ) "
				sSQL &= " WHERE Debtor.ParentID = " & _typDebtorAccount.ID
				sSQL &= " ) AS Debtors "
				sSQL &= " ORDER BY DebtorName "

				dtsDebtorChildren = _typConnection.dbcConnector.GetDataSet(sSQL)

				' Only a data error stops here. An empty result simply leaves no children.
				If _typConnection.dbcConnector.DatasetIsEmpty(dtsDebtorChildren) = TrueFalseErrorType.Error Then
					_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException())
					Exit Sub
				End If

				' Sized to the row count, so zero rows give an empty array again.
				ReDim _typDebtorChildren(dtsDebtorChildren.Tables(0).Rows.Count - 1)

				For iCounter = 0 To dtsDebtorChildren.Tables(0).Rows.Count - 1
					_typDebtorChildren(iCounter) = New cls_Debtor
					With _typDebtorChildren(iCounter)
						.ID = dtsDebtorChildren.Tables(0).Rows(iCounter).Item("ID")
						.DebtorNo = dtsDebtorChildren.Tables(0).Rows(iCounter).Item("DebtorNo").ToString
						.DebtorName = dtsDebtorChildren.Tables(0).Rows(iCounter).Item("DebtorName").ToString
					End With
				Next
			End If

			InitialiseFormats()

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
	End Sub

	''' <summary>
	''' Reads the DEBTOR defaults that choose the statement style, refreshes the Shared format cache
	''' when needed, and loads the transaction SQL template. It sets the Shared _bInvoiceDetsOnly,
	''' which the print entry points test after construction.
	''' </summary>
	Private Sub InitialiseFormats()
		Try
			Dim sSQL As String = ""
			Dim dtsTemp As DataSet
			Dim lAltPrintFieldID As Long
			Dim bUseAlternateSQL As Boolean
			Dim sDebtSQLName As String = ""
			If _typDefaultValueVar Is Nothing Then
				_typDefaultValueVar = New clsDefaultValueVar(_typConnection, "DEBTOR")

			End If

			' True only when the stored value equals the Yes value.
			_bInvoiceDetsOnly = (_typDefaultValueVar.GetValue_DefaultValue("STATEMENT_INVOICEONLY") = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes))

			bUseAlternateSQL = (_typDefaultValueVar.GetValue_DefaultValue("USE_ALTERNATE_SQL") = clsYesNoVar.Yes(_typConnection))

			lAltPrintFieldID = _typDefaultValueVar.GetValue_DefaultValue("ALT_STATEMENT_PRINT_FIELD")

			_bDebtorStatementTypesUsed = _typDefaultValueVar.GetValue_DefaultValue("USE_DEBTOR_STATEMENT_TYPE") = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes)
			' With statement types in use, the per-debtor setting replaces USE_ALTERNATE_SQL. The
			' alternate statement SQL is then used only for debtors flagged to show outstanding
			' invoices only.
			If _bDebtorStatementTypesUsed Then
				bUseAlternateSQL = False
				If _typDebtorAccount.StatementOutstandingInvOnly = YesNoType.Yes Then
					bUseAlternateSQL = True
				End If
			End If

			' When an alternate print field is configured, formats are reloaded for every
			' instance, since the format set can differ per debtor. Otherwise they are reloaded
			' only when nothing is cached, the language has changed, or the cached set was updated
			' since _dteLastUpdated.
			If lAltPrintFieldID > 0 Then
				LoadFormats(lAltPrintFieldID)
			ElseIf _hstFormats Is Nothing Or _lLastLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID Then
				LoadFormats(lAltPrintFieldID)
			Else
				If _bInvoiceDetsOnly Then
					If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "DEBTOR_ACCOUNT_PRINTINGFORMAT_INVOICEONLY", _typConnection) Then
						LoadFormats(lAltPrintFieldID)
					End If
				Else
					If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "DEBTOR_ACCOUNT_PRINTINGFORMAT", _typConnection) Then
						LoadFormats(lAltPrintFieldID)
					End If
				End If
			End If

			' The template is fetched when none is cached, or when statement types are in use
			' because the choice may then differ per debtor. Otherwise the Shared template from an
			' earlier instance is reused. The choice order is invoice-only first, then alternate,
			' then the standard SQL.
			If _sTransSQL = "" Or _bDebtorStatementTypesUsed Then
				If _bInvoiceDetsOnly Then
					sDebtSQLName = "grdDebtorAcctTxn_InvOnly"
					' Invoice-only statements hide zero balances. No other branch sets this flag.
					_bHideZeroBalances = True
				ElseIf bUseAlternateSQL Then
					sDebtSQLName = "grdDebtorAcctTxn_Statement"
				Else
					sDebtSQLName = "grdDebtorAcctTxn"
				End If

				sSQL = "SELECT SQL_Statement FROM SQL_Statements where [Name] = " & _typConnection.dbcConnector.Str2SQL(sDebtSQLName)
				With _typConnection.dbcConnector
					dtsTemp = .GetDataSet(sSQL)

					' An error is reported, and an empty result keeps the previous template. A
					' null SQL_Statement value is also ignored.
					Select Case .DatasetIsEmpty(dtsTemp)
						Case TrueFalseErrorType.Error
							_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException())
						Case TrueFalseErrorType.False
							If Not IsDBNull(dtsTemp.Tables(0).Rows(0).Item("SQL_Statement")) Then
								_sTransSQL = dtsTemp.Tables(0).Rows(0).Item("SQL_Statement")
							End If
						Case TrueFalseErrorType.True
							'Nothing to do
					End Select
				End With
			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
	End Sub

	''' <summary>
	''' Resolves the format set name. When the parameter store returns rows, it rebuilds the Shared
	''' _hstFormats keyed by Code and records the newest LastUpdated and the current language for
	''' InitialiseFormats' cache checks. An empty or failed read leaves the previous cache in place.
	''' </summary>
	Private Sub LoadFormats(ByVal lAltPrintFieldID As Long)

		Try
			Dim dtsFormats As DataSet
			Dim iRowCount As Int32
			Dim typParam As cls_Param
			Dim dtvFormats As DataView
			If lAltPrintFieldID > 0 Then
				_sFormatName = GetAlternatePrintFormat(lAltPrintFieldID)
			End If
			' An unset name compares equal to "" in Visual Basic, so a fresh instance with no
			' alternate format falls back to one of the two default sets.
			If _sFormatName = "" Then
				If _bInvoiceDetsOnly Then
					_sFormatName = "DEBTOR_ACCOUNT_PRINTINGFORMAT_INVOICEONLY"
				Else
					_sFormatName = "DEBTOR_ACCOUNT_PRINTINGFORMAT"
				End If
			End If

			dtsFormats = _typConnection.prmParameters.GetParamDataset(_sFormatName)

			Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsFormats)
				Case TrueFalseErrorType.Error
					_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException())
				Case TrueFalseErrorType.True
					'Nothing to do
				Case TrueFalseErrorType.False

					'Standard formats
					_hstFormats = New Hashtable
					' A duplicate Code overwrites the earlier entry, so the last row with that
					' code wins.
					For iRowCount = 0 To dtsFormats.Tables(0).Rows.Count - 1
						typParam = _typConnection.prmParameters.PopulateParam(dtsFormats, iRowCount)
						_hstFormats.Item(dtsFormats.Tables(0).Rows(iRowCount).Item("Code")) = typParam
					Next
					' Sorting descending puts the latest LastUpdated first. With rows updated at
					' times T1 and T2, T2 is stored.
					dtvFormats = New DataView(dtsFormats.Tables(0))
					dtvFormats.Sort = "LastUpdated DESC"
					_dteLastUpdated = dtvFormats.Item(0).Item("LastUpdated")
					_lLastLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID


			End Select

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
	End Sub

	''' <summary>
	''' Finds an alternate format set name for this debtor from its group. The chain runs: print
	''' field parameter, then the debtor's group ID, then the ALT_STATEMENT_FORMAT_LINK entry, then
	''' its NumField2 as the ALT_STATEMENT_FORMATS ID, then that format's TextField1 as the set
	''' name. If any step is missing, the current _sFormatName comes back unchanged. Each lookup is
	''' cached per instance by ID.
	''' </summary>
	Private Function GetAlternatePrintFormat(ByVal lAltPrintFieldID As Long) As String
		Try

			'***** This function is used to check if there is an alternate format for this specific debtor and this specific alternate field.
			'*** Which in essence is a group formats link to a debtor.
			If lAltPrintFieldID = 0 Then
				Return _sFormatName
			End If

			' Reloaded with load flags different from the constructor's debtor so CustomGroupID
			' can be read.
			_typDebtor = clsDebtor.GetDebtor(_typDebtorAccount.ID, _typConnection, True, False)

			If _typPrintField Is Nothing Then
				'*** Next we need to get the Field for the ID
				_typPrintField = _typConnection.prmParameters.GetParamClass("FIELD_NAMES", lAltPrintFieldID)
			End If

			Dim lParamID As Long

			'*** Next we need to get the link based on the field we have e.g. Default GroupID, CustomGroupID,MfcGroupID, FinanceGroupID
			Select Case _typPrintField.Code
				Case "CUSTGROUP"
					lParamID = _typDebtor.CustomGroupID
				Case Else
					Return _sFormatName
			End Select

			If lParamID = 0 Then
				Return _sFormatName
			End If

			' The link is looked up again only when the group ID differs from the cached one.
			If lParamID <> _lAltFieldID Then
				_lAltFieldID = lParamID
				_typAltFormatLink = _typConnection.prmParameters.GetParamClass("ALT_STATEMENT_FORMAT_LINK", SearchParam_SortByTypes.ID, lParamID)
			End If

			If _typAltFormatLink.ID = 0 Then
				Return _sFormatName
			End If

			' NumField2 of the link holds the format ID. The format is fetched again only when
			' that ID changes.
			If _typAltFormatLink.NumField2 <> _lAltFormatID Then
				_lAltFormatID = _typAltFormatLink.NumField2
				_typAltFormat = _typConnection.prmParameters.GetParamClass("ALT_STATEMENT_FORMATS", _lAltFormatID)

			End If

			If _typAltFormat.ID = 0 Or _typAltFormat.TextField1 = "" Then
				Return _sFormatName
			End If

			If _sFormatName <> _typAltFormat.TextField1 Then
				_sFormatName = _typAltFormat.TextField1
			End If


		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try

		Return _sFormatName
	End Function

	''' <summary>
	''' Builds every page for this debtor, then previews them (bPreview) or writes them to sPDFPath.
	''' It returns the page strings, which is what batch printing uses when neither output applies.
	''' The header is built once and repeated on each page. The footer is built once up front only
	''' to learn its height, then again per page to render it. Afterwards page numbers are filled in
	''' and the statemented flag is updated.
	''' </summary>
	Private Function PrintDocument(ByVal bPreview As Boolean, ByVal typPeriod As cls_FMS_GL_Calendar, Optional ByVal sPDFPath As String = "") As String()
		Try

			Dim sHeader As String = ""
			Dim sLines As String = ""
			Dim sFooter As String = ""
			Dim iTempSectionHeight As Int32
			Dim iFooterHeight As Int32
			Dim iHeaderHeight As Int32


			_typPeriod = typPeriod
			ReDim _sPages(-1)
			' Called before the loop so its DocumentHeader can set _decPageHeight before any space
			' is calculated.
			sHeader = GetHeader(iHeaderHeight)
			' _bMoreToCome is still False on a new instance, so this measures the DocumentFooter
			' height. Ageings are skipped because only the height is wanted.
			sFooter = GetFooter(iFooterHeight, True)
			_bMoreToCome = True

			' GetLines sets _bMoreToCome back to True when the page fills, which starts another
			' pass.
			While _bMoreToCome
				_bMoreToCome = False
				' From the second pass on, the previous page is stored and the builder and page
				' height are reset.
				If _iPageNumber > 0 Then
					ReDim Preserve _sPages(_sPages.Length)
					_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString()
					_stbCurrentPage = New Text.StringBuilder
					_iCurrPageHeight = 0
				End If
				_iPageNumber += 1

				_stbCurrentPage.Append(sHeader)
				_iCurrPageHeight += iHeaderHeight
				iTempSectionHeight = 0
				' Space left for lines is page height minus header minus footer; with 210, a 60
				' header and a 40 footer, 110 units remain. iFooterHeight is ByRef, so each footer
				' call below updates it for the next page's calculation.
				_stbCurrentPage.Append(GetLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iTempSectionHeight))
				_iCurrPageHeight += iTempSectionHeight
				iTempSectionHeight = 0
				' Rendered after the lines so that _bMoreToCome tells it whether this is the last
				' page. The last page gets DocumentFooter and the ageing totals.
				_stbCurrentPage.Append(GetFooter(iFooterHeight, False))

			End While
			' The loop never stores its last page, so it is added here.
			ReDim Preserve _sPages(_sPages.Length)
			_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString()

			' Page numbers are filled only now that the total is known; of three pages, the second
			' reads 2 and 3.
			For count As Int32 = 0 To _sPages.Length - 1
				_stbCurrentPage = New Text.StringBuilder(_sPages(count))
				_stbCurrentPage.Replace("%PageNo%", count + 1)
				_stbCurrentPage.Replace("%NumPages%", _sPages.Length)
				_sPages(count) = _stbCurrentPage.ToString()
			Next

			' Images are gathered from the first page only.
			clsPrinting.GetPrintingImages(_sPages(0), _hstImages, _typConnection)

			Dim ppvPreview As New Print_Preview.PrintPreview(False)
			If _typConnection.chlHandler.SuppressMessages = True Then
				Print_Preview.PrintPreview.SuppressErrors = True
			End If

			If bPreview Then
				If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
					ppvPreview.EditingMode = True
				End If
				Dim typDocPrintOpt As Print_Preview.PrintingOptions

				With _typDebtorAccount
					typDocPrintOpt = clsPrintingOption.GetDebtorStatementPrintingOption(.ID, .DebtorNo, .DebtorName, _typPeriod, _typConnection)
				End With
				ppvPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, typDocPrintOpt)

			ElseIf sPDFPath <> "" Then
				'*** Then we want to go straight to PDF
				'*** Save as PDF
				ppvPreview.PrintToPDF(sPDFPath, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
			End If

			' PrintPreview reports errors through a Shared property. The error is passed to the
			' handler and cleared so it is not reported again for a later statement.
			If Not Print_Preview.PrintPreview.ErrorException Is Nothing Then
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException)
				Print_Preview.PrintPreview.ErrorException = Nothing
			End If

			'*** set print date and stuff!
			clsDebtorTransaction.UpdateStatementedFlag(_typDebtorAccount.ID, _typPeriod.ID, _bIncludeChildren, _typConnection)

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
			' An exception returns an empty page array, which the PDF entry point reads as
			' failure.
			ReDim _sPages(-1)
		End Try

		Return _sPages

	End Function

#End Region

#Region "Private Functions"

	''' <summary>
	''' Renders the DocumentHeader section with debtor, company, period and bank details. Address
	''' blocks are built two ways. With the FMS module installed they use state descriptions
	''' separated by commas. Otherwise they use upper-cased state codes separated by spaces, and the
	''' company block gains an ABN line. When the header's NumField2 is non-zero it becomes the page
	''' height.
	''' </summary>
	Private Function GetHeader(ByRef iSectionHeight As Int32) As String
		Dim sReturn As String = ""
		Try
			Dim stbReturn As New Text.StringBuilder()
			Dim typPostalAddress As cls_Address
			Dim typCompAddress As cls_Address
			Dim asTelephones() As cls_Telephone
			Dim sCompanyDets As String = ""
			Dim sCompDets_Remitt As String = ""
			Dim sDebtorDetsBasic As String = ""
			Dim sDebtorDets As String = ""
			Dim sDebtorDetsNoCode As String = ""
			Dim sDebtorDetsWithCode As String = ""
			Dim sCompanyABN As String = ""
			Dim sCompanyAddressOnly As String = ""
			Dim iPageHeight As Int32 = 0

			stbReturn.Append(GetReportXML("DocumentHeader", iSectionHeight, iPageHeight))
			If iPageHeight > 0 Then _decPageHeight = iPageHeight

			typPostalAddress = _typDebtorAccount.PostalAddress

			asTelephones = clsTelephone.Populate_Telephone(_typConnection, ReferenceType.DEBTOR, _typDebtorAccount.ID)

			typCompAddress = _typCompanyInfo.PostalAddress

			If clsModulesInstalled.IsModuleInst(enumICSModules.FMS, _typConnection) Then
				sCompanyDets = _typCompanyInfo.Name & vbCrLf
				sCompanyDets &= typCompAddress.Address & vbCrLf
				sCompanyDets &= typCompAddress.Suburb & ", " & typCompAddress._StateDescription & ", " & typCompAddress.Postcode
				sCompanyDets &= vbCrLf & typCompAddress._CountryDescription

				sCompanyABN = _typCompanyInfo.ABN

				'*** Now for the iCompanyINfo
				_sCompanyInfo = _typCompanyInfo.Name & vbCrLf
				_sCompanyInfo &= typCompAddress.Address & vbCrLf
				_sCompanyInfo &= typCompAddress.Suburb & ", " & typCompAddress._StateDescription & ", " & typCompAddress.Postcode

				sCompanyAddressOnly = typCompAddress.Address & vbCrLf
				sCompanyAddressOnly &= typCompAddress.Suburb & ", "
				sCompanyAddressOnly &= typCompAddress._StateDescription & ", " & typCompAddress.Postcode

				sCompDets_Remitt = _typCompanyInfo.Name & vbCrLf
				sCompDets_Remitt &= typCompAddress.Address & vbCrLf
				sCompDets_Remitt &= typCompAddress.Suburb & ", " & typCompAddress._StateDescription & ", " & typCompAddress.Postcode


				sDebtorDetsBasic = _typDebtorAccount.DebtorName & vbCrLf
				sDebtorDetsBasic &= typPostalAddress.Address & vbCrLf
				sDebtorDetsBasic &= typPostalAddress.Suburb & ", " & typPostalAddress._StateDescription & ", " & typPostalAddress.Postcode

				' The debtor detail variants differ only in extra lines: Basic is name and
				' address, NoCode adds the country below, DetailsCode adds the debtor number on
				' top, and WithCode adds both.
				sDebtorDets = _typDebtorAccount.DebtorNo & vbCrLf & sDebtorDetsBasic

				sDebtorDetsNoCode = sDebtorDetsBasic & vbCrLf & typPostalAddress._CountryDescription

				sDebtorDetsWithCode = _typDebtorAccount.DebtorNo & vbCrLf & sDebtorDetsNoCode
			Else
				sCompanyDets = _typCompanyInfo.Name & vbCrLf
				sCompanyDets &= "ABN " & _typCompanyInfo.ABN & vbCrLf
				sCompanyDets &= typCompAddress.Address & vbCrLf
				sCompanyDets &= typCompAddress.Suburb & " " & UCase(typCompAddress._StateCode) & " " & typCompAddress.Postcode
				sCompanyDets &= vbCrLf & typCompAddress._CountryDescription

				sCompanyABN = _typCompanyInfo.Name & "   ABN:- " & _typCompanyInfo.ABN

				'*** Now for the iCompanyINfo
				_sCompanyInfo = _typCompanyInfo.Name & vbCrLf
				_sCompanyInfo &= typCompAddress.Address & vbCrLf
				_sCompanyInfo &= typCompAddress.Suburb & " " & UCase(typCompAddress._StateCode) & " " & typCompAddress.Postcode

				sCompanyAddressOnly = typCompAddress.Address & vbCrLf
				sCompanyAddressOnly &= typCompAddress.Suburb & ", "
				sCompanyAddressOnly &= UCase(typCompAddress._StateCode) & " " & typCompAddress.Postcode

				sCompDets_Remitt = _typCompanyInfo.Name & vbCrLf
				sCompDets_Remitt &= typCompAddress.Address & vbCrLf
				sCompDets_Remitt &= typCompAddress.Suburb & " " & UCase(typCompAddress._StateCode) & " " & typCompAddress.Postcode


				sDebtorDetsBasic = _typDebtorAccount.DebtorName & vbCrLf
				sDebtorDetsBasic &= typPostalAddress.Address & vbCrLf
				sDebtorDetsBasic &= typPostalAddress.Suburb & " " & UCase(typPostalAddress._StateCode) & " " & typPostalAddress.Postcode

				sDebtorDets = _typDebtorAccount.DebtorNo & vbCrLf & sDebtorDetsBasic

				sDebtorDetsNoCode = sDebtorDetsBasic & vbCrLf & typPostalAddress._CountryDescription

				sDebtorDetsWithCode = _typDebtorAccount.DebtorNo & vbCrLf & sDebtorDetsNoCode
			End If

			' StringBuilder.Replace changes every occurrence. Tokens are matched including both
			' percent signs, so %DebtorDetails% does not touch %DebtorDetailsNoCode%. Text values
			' are HTML-encoded before insertion into the XML.
			stbReturn.Replace("%DebtorNo%", HttpUtility.HtmlEncode(_typDebtorAccount.DebtorNo))
			stbReturn.Replace("%DebtorName%", HttpUtility.HtmlEncode(_typDebtorAccount.DebtorName))
			stbReturn.Replace("%DebtorDetailsBasic%", HttpUtility.HtmlEncode(sDebtorDetsBasic))
			stbReturn.Replace("%DebtorDetails%", HttpUtility.HtmlEncode(sDebtorDetsWithCode))
			stbReturn.Replace("%DebtorDetailsNoCode%", HttpUtility.HtmlEncode(sDebtorDetsNoCode))
			stbReturn.Replace("%DebtorDetailsCode%", HttpUtility.HtmlEncode(sDebtorDets))
			stbReturn.Replace("%EmailAddress%", HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))
			stbReturn.Replace("%WebAddress%", HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))
			stbReturn.Replace("%CompanyPhone%", HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
			stbReturn.Replace("%CompanyFax%", HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
			stbReturn.Replace("%DebtorPhone%", clsTelephone.GetDefaultPhoneFax(asTelephones, TelephoneType.Telephone, _typConnection))
			stbReturn.Replace("%DebtorFax%", clsTelephone.GetDefaultPhoneFax(asTelephones, TelephoneType.Fax, _typConnection))
			stbReturn.Replace("%DebtorABN%", HttpUtility.HtmlEncode(_typDebtorAccount.ABN))
			stbReturn.Replace("%DebtorBranch%", HttpUtility.HtmlEncode(_typDebtorAccount.CompBranch))
			stbReturn.Replace("%DebtorPostContact%", HttpUtility.HtmlEncode(_typDebtorAccount.PostalContactPerson))
			stbReturn.Replace("%DebtorOperContact%", HttpUtility.HtmlEncode(_typDebtorAccount.OperationalContactPerson))
			stbReturn.Replace("%StatementPeriod%", HttpUtility.HtmlEncode(_typPeriod.PeriodName))
			stbReturn.Replace("%StatementEndDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typPeriod.PeriodEndDate, "DATE_Short")))
			stbReturn.Replace("%CompanyABN%", HttpUtility.HtmlEncode(sCompanyABN))
			stbReturn.Replace("%CompanyABNOnly%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
			stbReturn.Replace("%CompanyBranch%", HttpUtility.HtmlEncode(_typCompanyInfo.CompBranch))
			stbReturn.Replace("%CompanyInfo%", HttpUtility.HtmlEncode(_sCompanyInfo))
			stbReturn.Replace("%CompanyDets%", HttpUtility.HtmlEncode(sCompanyDets))
			stbReturn.Replace("%CompanyDets_Remitt%", HttpUtility.HtmlEncode(sCompDets_Remitt))
			stbReturn.Replace("%CompanyAddressOnly%", HttpUtility.HtmlEncode(sCompanyAddressOnly))

			' When there are no trading terms, or no bank with an FMS_BANK record, the tokens are
			' blanked rather than left in the output.
			If _typDebtorAccount._TradingTerms IsNot Nothing Then
				stbReturn.Replace("%DebtorTerms%", _typDebtorAccount._TradingTerms.Code)
			Else
				stbReturn.Replace("%DebtorTerms%", "")
			End If

			If _typCompanyInfo._BankAccount IsNot Nothing AndAlso _typCompanyInfo._BankAccount._FMS_BANK IsNot Nothing Then
				stbReturn.Replace("%AccountName%", _typCompanyInfo._BankAccount.AccountName)
				stbReturn.Replace("%AccountNo%", _typCompanyInfo._BankAccount.AccountNo)
				stbReturn.Replace("%BankName%", _typCompanyInfo._BankAccount._FMS_BANK.Description)
				stbReturn.Replace("%BSBNo%", _typCompanyInfo._BankAccount.BSBNo)
			Else
				stbReturn.Replace("%AccountName%", "")
				stbReturn.Replace("%AccountNo%", "")
				stbReturn.Replace("%BankName%", "")
				stbReturn.Replace("%BSBNo%", "")
			End If

			' The print-date format comes from the DEBTORSTATEMENT_PRINTDATE setting.
			stbReturn.Replace("%PrintDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(Now, clsFormat.FormatNumericValue("DEBTORSTATEMENT_PRINTDATE", _typConnection))))

			sReturn = stbReturn.ToString()

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try


		Return sReturn

	End Function

	''' <summary>
	''' Renders PageFooter when more pages follow and DocumentFooter on the last page. Only the
	''' DocumentFooter, and only when bDoNoGetAgeings is False, gets the ageing buckets for the
	''' account (children included when requested) and the company bank details. The print date is
	''' filled in every case.
	''' </summary>
	Private Function GetFooter(ByRef iSectionHeight As Int32, ByVal bDoNoGetAgeings As Boolean) As String

		Dim sReturn As String = ""
		Try

			Dim stbReturn As New Text.StringBuilder()
			Dim dtsAgeing As DataSet
			Dim typCompBank As cls_FMS_BankAccount
			Dim decTotalOverdue120 As Decimal
			Dim decTotalOverdue90 As Decimal
			Dim decTotalOverdue60 As Decimal
			Dim decTotalOverdue30 As Decimal
			Dim decTotalCurrent As Decimal
			Dim decTotalOutstanding As Decimal

			typCompBank = clsBankAccount.GetFMS_BankAccount(_typCompanyInfo.BankAccountID, _typConnection)

			If _bMoreToCome Then
				stbReturn.Append(GetReportXML("PageFooter", iSectionHeight))
			Else
				stbReturn.Append(GetReportXML("DocumentFooter", iSectionHeight))
			End If

			If Not _bMoreToCome And bDoNoGetAgeings = False Then
				dtsAgeing = clsDebtorTransaction.GetAgeings(_typDebtorAccount.ID, _typPeriod.GLPeriod, _bIncludeChildren, _typConnection)
				' An empty ageing result leaves every total at zero, so the footer shows zero
				' amounts rather than blanks.
				If _typConnection.dbcConnector.DatasetIsEmpty(dtsAgeing) = TrueFalseErrorType.False Then
					With dtsAgeing.Tables(0).Rows(0)
						decTotalOutstanding = .Item("Balance")
						decTotalCurrent = .Item("Current")
						decTotalOverdue30 = .Item("30Days")
						decTotalOverdue60 = .Item("60Days")
						decTotalOverdue90 = .Item("90Days")
						decTotalOverdue120 = .Item("120Days")

					End With
				End If

				stbReturn.Replace("%OVERDUE120%", _typConnection.mlpProcessor.FormatNumber(decTotalOverdue120, "Currency"))
				stbReturn.Replace("%OVERDUE90%", _typConnection.mlpProcessor.FormatNumber(decTotalOverdue90, "Currency"))
				stbReturn.Replace("%OVERDUE60%", _typConnection.mlpProcessor.FormatNumber(decTotalOverdue60, "Currency"))
				stbReturn.Replace("%OVERDUE30%", _typConnection.mlpProcessor.FormatNumber(decTotalOverdue30, "Currency"))
				' Overdue is the sum of the 30 to 120 day buckets, so 10, 20, 0 and 5 give 35.
				' Current is not included.
				stbReturn.Replace("%Overdue%", _typConnection.mlpProcessor.FormatNumber(decTotalOverdue30 + decTotalOverdue60 + decTotalOverdue90 + decTotalOverdue120, "Currency"))
				stbReturn.Replace("%CURRENT%", _typConnection.mlpProcessor.FormatNumber(decTotalCurrent, "Currency"))
				stbReturn.Replace("%TOTALDUE%", _typConnection.mlpProcessor.FormatNumber(decTotalOutstanding, "Currency"))
				stbReturn.Replace("%CompanyInfo%", HttpUtility.HtmlEncode(_sCompanyInfo))
				' The bank name is looked up by BankID among the FMS_BANK parameters and returned
				' as its description.
				stbReturn.Replace("%CompBankName%", HttpUtility.HtmlEncode(_typConnection.prmParameters.GetParamID("FMS_BANK", SearchParam_Types.ID, typCompBank.BankID, SearchParam_SortByTypes.Description)))
				stbReturn.Replace("%AccountName%", HttpUtility.HtmlEncode(typCompBank.AccountName))
				stbReturn.Replace("%CompBSB%", HttpUtility.HtmlEncode(typCompBank.BSBNo))
				stbReturn.Replace("%CompBankAccount%", HttpUtility.HtmlEncode(typCompBank.AccountNo))

			End If

			stbReturn.Replace("%PrintDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(Now, clsFormat.FormatNumericValue("DEBTORSTATEMENT_PRINTDATE", _typConnection))))
			sReturn = stbReturn.ToString
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try

		Return sReturn
	End Function

	''' <summary>
	''' Renders the transaction lines that fit in iAvailable on the current page and adds the height
	''' used to iSectionHeight. The parent's own lines come first, under a debtor-name heading when
	''' children are included. Once the parent is finished, each child with transactions gets a
	''' heading and its lines. A break can fall inside any debtor's lines or before a child heading;
	''' _bLinesContinued, _iLineCounter and _iDebtorCounter let the next call resume at the same
	''' place.
	''' </summary>
	Private Function GetLines(ByVal iAvailable As Int32, ByRef iSectionHeight As Int32) As String
		Dim sReturn As String = ""
		Try
			Dim stbReturn As New Text.StringBuilder()
			Dim sTransSQL As String = ""
			Dim sDebHeadXML As String = ""
			Dim iHeight As Int32
			Dim iDebHeadHeight As Int32
			Dim iCurrentTopPosition As Int32
			Dim lDebtorID As Long

			iCurrentTopPosition = _iCurrPageHeight
			' The DebtorName section serves as the heading above each debtor's lines when children
			' are printed.
			sDebHeadXML = GetReportXML("DebtorName", iDebHeadHeight)
			lDebtorID = _typDebtorAccount.ID


			' The parent's transactions are queried only on the first call; continuation pages
			' reuse _dtsTransactions.
			If Not _bLinesContinued And (_bHasPrintedParent = False) Then

				sTransSQL = _sTransSQL.Replace("%DEBTOR_ID%", _typDebtorAccount.ID)
				sTransSQL = sTransSQL.Replace("%PERIOD%", _typConnection.dbcConnector.Str2SQL(_typPeriod.GLPeriod))
				sTransSQL = sTransSQL.Replace("%LangID%", _typConnection.chlHandler.Language.CurrentLanguageID)
				' Children are handled one by one below, so this query never includes child
				' debtors itself.
				sTransSQL = sTransSQL.Replace("%IncludeChildDebtors%", 0)
				sTransSQL &= " WHERE HideOnStatement = 0 "
				If _bHideZeroBalances Then
					sTransSQL &= " AND OS_Balance <> 0"
				End If
				' Ordering by Reference and DocType keeps the rows of one document together, which
				' IsLastLineofDocument relies on.
				sTransSQL &= " ORDER BY Reference,DocType,RecDate "

				_dtsTransactions = _typConnection.dbcConnector.GetDataSet(sTransSQL)

				Select Case _typConnection.dbcConnector.DatasetIsEmpty(_dtsTransactions)
					Case TrueFalseErrorType.Error
						_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException())
						Return ""
					Case TrueFalseErrorType.True
						' With no parent transactions, the parent is marked as printed so its
						' block is skipped.
						_bHasPrintedParent = True
				End Select
				_dtvTransactions = New DataView(_dtsTransactions.Tables(0))
			End If

			If _bHasPrintedParent = False Then
				' The parent heading is printed only on the page where its lines begin, not on
				' continuation pages.
				If _typDebtorAccount.IsParent = TrueFalseErrorType.True And Not _bLinesContinued And _bIncludeChildren Then
					stbReturn.Append(sDebHeadXML)
					stbReturn.Replace("%DebtorName%", HttpUtility.HtmlEncode(_typDebtorAccount.DebtorName))
					stbReturn.Replace("%DebtorNo%", HttpUtility.HtmlEncode(_typDebtorAccount.DebtorNo))
					stbReturn.Replace("%LineY1%", iCurrentTopPosition)
					iCurrentTopPosition += iDebHeadHeight
					iSectionHeight += iDebHeadHeight
					iAvailable -= iDebHeadHeight
				End If
				' Cleared before printing so GetTransactionLines can set it again if this page
				' fills.
				_bLinesContinued = False

				stbReturn.Append(GetTransactionLines(iCurrentTopPosition, iAvailable, iHeight))

				iCurrentTopPosition += iHeight
				iSectionHeight += iHeight
				iAvailable -= iHeight
				iHeight = 0

				' The parent counts as done only if every row fitted; otherwise the next page
				' resumes its lines.
				If Not _bMoreToCome Then
					_bHasPrintedParent = True
				End If

			End If
			''*********
			If Not _bMoreToCome AndAlso (_typDebtorAccount.IsParent And _bIncludeChildren) Then

				' Children are reached only after the parent has finished on this page. The loop
				' starts from the saved _iDebtorCounter, so a child interrupted on an earlier page
				' continues.
				For _iDebtorCounter = _iDebtorCounter To _typDebtorChildren.Length - 1

					' A new child: the row cursor is reset and its transactions are loaded. This
					' query uses TxnDate as its third sort key, where the parent's uses RecDate.
					If _bLinesContinued = False Then
						_iLineCounter = 0
						sTransSQL = _sTransSQL.Replace("%DEBTOR_ID%", _typDebtorChildren(_iDebtorCounter).ID)
						sTransSQL = sTransSQL.Replace("%PERIOD%", _typConnection.dbcConnector.Str2SQL(_typPeriod.GLPeriod))
						sTransSQL = sTransSQL.Replace("%LangID%", _typConnection.chlHandler.Language.CurrentLanguageID)
						sTransSQL = sTransSQL.Replace("%IncludeChildDebtors%", 0)
						sTransSQL &= " WHERE HideOnStatement = 0 "
						If _bHideZeroBalances Then
							sTransSQL &= " AND OS_Balance <> 0"
						End If
						sTransSQL &= " ORDER BY Reference,DocType,TxnDate "

						_dtsTransactions = _typConnection.dbcConnector.GetDataSet(sTransSQL)

						Select Case _typConnection.dbcConnector.DatasetIsEmpty(_dtsTransactions)
							Case TrueFalseErrorType.Error
								_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException())
								Return ""
							Case TrueFalseErrorType.False
								_dtvTransactions = New DataView(_dtsTransactions.Tables(0))

								' If less than a heading plus 5 units remain, the whole child
								' moves to the next page; its rows are already loaded and
								' _bLinesContinued skips reloading them. For example, with an
								' 8-unit heading, 12 units left defers the child (12 < 13), while
								' 13 lets it print.
								If iAvailable < iDebHeadHeight + 5 Then
									_bMoreToCome = True
									_bLinesContinued = True
									Exit For
								End If
						End Select
					End If

					' Children with no rows are skipped. A continued child is printed again with
					' its heading at the top of the new page.
					If _bLinesContinued Or _dtsTransactions.Tables(0).Rows.Count > 0 Then
						stbReturn.Append(sDebHeadXML)
						stbReturn.Replace("%DebtorName%", HttpUtility.HtmlEncode(_typDebtorChildren(_iDebtorCounter).DebtorName))
						stbReturn.Replace("%DebtorNo%", HttpUtility.HtmlEncode(_typDebtorChildren(_iDebtorCounter).DebtorNo))
						stbReturn.Replace("%LineY1%", iCurrentTopPosition)
						iCurrentTopPosition += iDebHeadHeight
						iSectionHeight += iDebHeadHeight
						iAvailable -= iDebHeadHeight

						stbReturn.Append(GetTransactionLines(iCurrentTopPosition, iAvailable, iHeight))

						iCurrentTopPosition += iHeight
						iSectionHeight += iHeight
						iAvailable -= iHeight
						iHeight = 0

						' The page filled inside this child, so the loop stops with
						' _iDebtorCounter left on it for the next page.
						If _bMoreToCome Then
							Exit For
						End If
					End If

					' The child is finished, so the next child starts with a fresh query.
					If Not _bMoreToCome Then
						_bLinesContinued = False
					End If
				Next
			End If
			sReturn = stbReturn.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try

		Return sReturn


	End Function

	''' <summary>
	''' Renders rows of _dtsTransactions from _iLineCounter onward. Each row is placed at iHeight,
	''' the running top position, and its height is added to iSectionHeight. Before each row, space
	''' is tested against the LineDetail height; the position then advances by whatever height
	''' GetLine reports, which can be larger for payment lines. When a row does not fit,
	''' _bMoreToCome and _bLinesContinued are set and _iLineCounter stays on that row.
	''' </summary>
	Private Function GetTransactionLines(ByVal iHeight As Int32, ByVal iAvailable As Int32, ByRef iSectionHeight As Int32) As String
		Dim stbReturn As New Text.StringBuilder()

		Dim sLineXML As String
		Dim iLineHeight As Int32

		Try
			Dim iThisLineHeight As Int32

			sLineXML = ""

			sLineXML = GetReportXML("LineDetail", iLineHeight)

			For _iLineCounter = _iLineCounter To _dtsTransactions.Tables(0).Rows.Count - 1

				' With a line height of 5, four units left stops here, while five still prints.
				If iLineHeight > iAvailable Then
					_bMoreToCome = True
					_bLinesContinued = True
					Exit For
				End If

				iThisLineHeight = iLineHeight
				stbReturn.Append(GetLine(iHeight, sLineXML, iThisLineHeight))

				iHeight += iThisLineHeight
				iSectionHeight += iThisLineHeight
				iAvailable -= iThisLineHeight

			Next

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try

		Return stbReturn.ToString
	End Function

	''' <summary>
	''' Fills one line's XML for the row at _iLineCounter. When USE_STATEMENT_ALT_LINE_FOR_PAYMENT
	''' is Yes, the section can be swapped: invoice rows whose document has more than one row use
	''' LineDetail_InvWithPayment, and payment rows use LineDetail_Payment. A payment that is the
	''' last row of its document is followed by a LineDetail_Balance block. iThisLineHeight returns
	''' the height of what was rendered.
	''' </summary>
	Private Function GetLine(ByVal iHeight As Int32, ByVal sLineXML As String, ByRef iThisLineHeight As Int32) As String
		Dim sReturn As String = ""
		Try

			Dim stbReturn As New Text.StringBuilder()
			Dim dtrTrans As DataRow
			Dim decPaymentAmount As Decimal
			Dim bPaymentOS As Boolean
			Dim iHeightToUse As Integer

			dtrTrans = _dtsTransactions.Tables(0).Rows(_iLineCounter)

			If _typDefaultValueVar.GetValue_DefaultValue("USE_STATEMENT_ALT_LINE_FOR_PAYMENT") = clsYesNoVar.Yes(_typConnection) Then
				' A row counts as an invoice when it has no payment reference or the payment
				' reference is the document itself. Anything else is treated as a payment against
				' the document.
				If dtrTrans.Item("PaymentReferenceID") = 0 Or dtrTrans.Item("PaymentReferenceID") = dtrTrans.Item("DocumentReferenceID") Then
					'*** This is a normal invoice - no payment on this line

					'*** then we have got a normal line - no change
					'*** So we should only check the table now for some other lines if there are any
					_dtvTransactions.RowFilter = "DocumentReferenceID = " & dtrTrans.Item("DocumentReferenceID") & " AND DocumentTypeID = " & dtrTrans.Item("DocumentTypeID")

					' More than one row for the same document and type means payments are listed
					' under it.
					If _dtvTransactions.Count > 1 Then
						'*** then we have recs in this view so it is probably cos the report is showing lines differently
						'*** We need to add the new line type - So lets look!!
						sLineXML = GetReportXML("LineDetail_InvWithPayment", iThisLineHeight)
					End If
				Else
					'*** Then the PaymentReferenceID has a value but <> 0 - what's that?
					'*** THIS IS A TRUE PAYMENT LINE!!!!!!!!!!!!!!!!!!!!!
					sLineXML = GetReportXML("LineDetail_Payment", iThisLineHeight)
					' Only the last payment row of a document shows the balance.
					' PopulateCurrentOutstanding first copies the document's outstanding balance
					' into this row.
					If IsLastLineofDocument() Then
						bPaymentOS = True
						PopulateCurrentOutstanding()
					End If

				End If
			End If

			stbReturn.Append(sLineXML)
			' The line is placed at the top position passed in.
			stbReturn.Replace("%LineY1%", iHeight)

			' The balance block is appended after the line. Its %LineY1% is the line top plus the
			' balance block's own height, so a top of 100 and a height of 4 give 104, and
			' iThisLineHeight grows by 4.
			If bPaymentOS Then
				stbReturn.Append(GetReportXML("LineDetail_Balance", iHeightToUse))
				iThisLineHeight += iHeightToUse
				iHeight += iHeightToUse
				stbReturn.Replace("%LineY1%", iHeight)
			End If

			clsCommonFunctions.SetXMLPosition(stbReturn, "LineYPlus", iHeight, _typConnection)
			stbReturn.Replace("%RecDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(CDate(dtrTrans.Item("RecDate")), "DATE_Short")))
			stbReturn.Replace("%RecDate_DDMMYY%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(CDate(dtrTrans.Item("RecDate")), "DATE_DDMMYY")))
			stbReturn.Replace("%TransType%", HttpUtility.HtmlEncode(dtrTrans.Item("TransType").ToString()))

			' Positive amounts go to Debit. Zero and negative amounts go to Credit as a positive
			' value, so -25 shows as a credit of 25.
			If dtrTrans.Item("TxnAmount") > 0 Then
				decPaymentAmount = dtrTrans.Item("TxnAmount")
				stbReturn.Replace("%Debit%", _typConnection.mlpProcessor.FormatNumber(decPaymentAmount, "Currency"))
				stbReturn.Replace("%Credit%", " ")
			Else
				stbReturn.Replace("%Debit%", " ")
				decPaymentAmount = dtrTrans.Item("TxnAmount") * -1
				stbReturn.Replace("%Credit%", _typConnection.mlpProcessor.FormatNumber(decPaymentAmount, "Currency"))
			End If


			' TxnAmount keeps its sign, unlike the Debit and Credit values above.
			decPaymentAmount = dtrTrans.Item("TxnAmount")
			stbReturn.Replace("%TxnAmount%", _typConnection.mlpProcessor.FormatNumber(decPaymentAmount, "Currency"))

			' When there is an OtherReference, the reverse-detail tokens are filled from this row
			' if its payment reference is empty or matches that reference. When there is none, the
			' payment reference is shown indented by three spaces.
			If Not IsDBNull(dtrTrans.Item("OtherReference")) Then
				stbReturn.Replace("%Reference%", HttpUtility.HtmlEncode(dtrTrans.Item("OtherReference").ToString()))

				If Not IsDBNull(dtrTrans.Item("OS_BALANCE")) Then
					Dim blnPasses As Boolean = IsDBNull(dtrTrans.Item("PymtReference"))
					If Not blnPasses Then
						blnPasses = (dtrTrans.Item("PymtReference") = dtrTrans.Item("OtherReference"))
					End If
					If blnPasses Then
						stbReturn.Replace("%ReRecDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(CDate(dtrTrans.Item("RecDate")), "DATE_Short")))
						stbReturn.Replace("%ReRecDate_DDMMYY%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(CDate(dtrTrans.Item("RecDate")), "DATE_DDMMYY")))
						stbReturn.Replace("%ReReference%", HttpUtility.HtmlEncode(dtrTrans.Item("Reference").ToString()))
						stbReturn.Replace("%ReTransType%", HttpUtility.HtmlEncode(dtrTrans.Item("TransType").ToString()))
						decPaymentAmount = dtrTrans.Item("OS_BALANCE")
						stbReturn.Replace("%Re_Balance%", _typConnection.mlpProcessor.FormatNumber(decPaymentAmount, "Currency"))
					End If
				End If
			Else
				stbReturn.Replace("%Reference%", HttpUtility.HtmlEncode("   " & dtrTrans.Item("PymtReference").ToString()))
			End If

			' Replace changes every occurrence, so whichever step fills a token first wins. These
			' replacements only take effect where the tokens are still present, and the blanking
			' below clears whatever is left.
			If _typDefaultValueVar.GetValue_DefaultValue("USE_STATEMENT_ALT_LINE_FOR_PAYMENT") = clsYesNoVar.Yes(_typConnection) Then
				stbReturn.Replace("%ReReference%", HttpUtility.HtmlEncode(dtrTrans.Item("Reference").ToString()))
				stbReturn.Replace("%ReTransType%", HttpUtility.HtmlEncode(GetOrigTransType()))
			End If

			' ChassisNo and OtherDocumentReference are optional columns of the stored SQL. When a
			' column is absent, its token is blanked.
			If _dtsTransactions.Tables(0).Columns("ChassisNo") IsNot Nothing Then
				If Not IsDBNull(dtrTrans.Item("ChassisNo")) Then
					stbReturn.Replace("%ChassisNo%", HttpUtility.HtmlEncode(dtrTrans.Item("ChassisNo").ToString()))
				Else
					stbReturn.Replace("%ChassisNo%", " ")
				End If
			Else
				stbReturn.Replace("%ChassisNo%", " ")
			End If

			'****** This was done to replace ChassisNo with OtherDocumentReference on a customer's header
			If _dtsTransactions.Tables(0).Columns.Contains("OtherDocumentReference") = True Then
				stbReturn.Replace("%DocReference%", HttpUtility.HtmlEncode(dtrTrans.Item("OtherDocumentReference").ToString()))
			Else
				stbReturn.Replace("%DocReference%", "")
			End If

			' Any reverse-detail token not filled above is blanked here.
			stbReturn.Replace("%ReRecDate%", " ")
			stbReturn.Replace("%ReRecDate_DDMMYY%", " ")
			stbReturn.Replace("%ReReference%", " ")
			stbReturn.Replace("%ReTransType%", "")
			stbReturn.Replace("%Re_Balance%", " ")

			If IsDBNull(dtrTrans.Item("OS_BALANCE")) Then
				stbReturn.Replace("%OS_BALANCE%", " ")
			Else
				decPaymentAmount = dtrTrans.Item("OS_BALANCE")
				stbReturn.Replace("%OS_BALANCE%", _typConnection.mlpProcessor.FormatNumber(decPaymentAmount, "Currency"))
			End If


			dtrTrans = Nothing

			sReturn = stbReturn.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try

		Return sReturn

	End Function

	''' <summary>
	''' True when the row at _iLineCounter is the last row of its document: the next row has a
	''' different DocumentReferenceID or DocumentTypeID, or there is no next row. It depends on the
	''' query keeping a document's rows adjacent. It returns False if the comparison throws.
	''' </summary>
	Private Function IsLastLineofDocument() As Boolean

		Try

			Dim dtrTrans As DataRow
			dtrTrans = _dtsTransactions.Tables(0).Rows(_iLineCounter)
			If _iLineCounter < _dtsTransactions.Tables(0).Rows.Count - 1 Then
				Dim dtrNextTrans As DataRow
				dtrNextTrans = _dtsTransactions.Tables(0).Rows(_iLineCounter + 1)
				If dtrNextTrans.Item("DocumentReferenceID") = dtrTrans.Item("DocumentReferenceID") AndAlso _
					dtrNextTrans.Item("DocumentTypeID") = dtrTrans.Item("DocumentTypeID") Then
					Return False
				End If
				dtrNextTrans = Nothing
			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
			Return False
		End Try

		Return True

	End Function

	''' <summary>
	''' Copies OS_BALANCE from the first row of the current row's document into the current row of
	''' _dtsTransactions. The balance printed beside the last payment is therefore the document's
	''' outstanding amount. Only the loaded DataTable is changed.
	''' </summary>
	Private Sub PopulateCurrentOutstanding()
		Try


			Dim dtrTrans As DataRow
			dtrTrans = _dtsTransactions.Tables(0).Rows(_iLineCounter)
			_dtvTransactions.RowFilter = "DocumentReferenceID = " & dtrTrans.Item("DocumentReferenceID") & " AND DocumentTypeID = " & dtrTrans.Item("DocumentTypeID")

			If _dtvTransactions.Count > 0 Then
				dtrTrans.Item("OS_BALANCE") = _dtvTransactions(0).Item("OS_BALANCE")

			End If
			dtrTrans = Nothing

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try

	End Sub

	''' <summary>
	''' Returns the TransType of the first row for the current row's document, which is used as the
	''' original document type on payment lines. It returns Nothing when no row matches or on error.
	''' </summary>
	Private Function GetOrigTransType() As String
		Try

			Dim dtrTrans As DataRow

			dtrTrans = _dtsTransactions.Tables(0).Rows(_iLineCounter)
			_dtvTransactions.RowFilter = "DocumentReferenceID = " & dtrTrans.Item("DocumentReferenceID") & " AND DocumentTypeID = " & dtrTrans.Item("DocumentTypeID")

			If _dtvTransactions.Count > 0 Then
				Return _dtvTransactions(0).Item("TransType").ToString
			End If
			dtrTrans = Nothing

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
	End Function

#Region "InvoiceDetails Only"
	''' <summary>
	''' Invoice-only counterpart of PrintDocument. It runs the same page loop, numbering, preview,
	''' PDF and statemented-flag steps, but uses the _InvOnly header, lines and footer builders.
	''' </summary>
	Private Function PrintDocument_InvoiceOnly(ByVal bPreview As Boolean, ByVal typPeriod As cls_FMS_GL_Calendar, Optional ByVal sPDFPath As String = "") As String()
		Try

			Dim sHeader As String = ""
			Dim sLines As String = ""
			Dim sFooter As String = ""
			Dim iTempSectionHeight As Int32
			Dim iFooterHeight As Int32
			Dim iHeaderHeight As Int32


			_typPeriod = typPeriod
			ReDim _sPages(-1)
			sHeader = GetHeader_InvOnly(iHeaderHeight)
			' Measures the DocumentFooter height before the loop, as PrintDocument does.
			sFooter = GetFooter_InvOnly(iFooterHeight, True)
			_bMoreToCome = True

			While _bMoreToCome
				_bMoreToCome = False
				If _iPageNumber > 0 Then
					ReDim Preserve _sPages(_sPages.Length)
					_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString()
					_stbCurrentPage = New Text.StringBuilder
					_iCurrPageHeight = 0
				End If
				_iPageNumber += 1

				_stbCurrentPage.Append(sHeader)
				_iCurrPageHeight += iHeaderHeight
				iTempSectionHeight = 0
				' Same space calculation as PrintDocument, with iFooterHeight updated by each
				' footer call.
				_stbCurrentPage.Append(GetLines_InvOnly(_decPageHeight - _iCurrPageHeight - iFooterHeight, iTempSectionHeight))
				_iCurrPageHeight += iTempSectionHeight
				iTempSectionHeight = 0
				_stbCurrentPage.Append(GetFooter_InvOnly(iFooterHeight, False))

			End While
			ReDim Preserve _sPages(_sPages.Length)
			_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString()

			For count As Int32 = 0 To _sPages.Length - 1
				_stbCurrentPage = New Text.StringBuilder(_sPages(count))
				_stbCurrentPage.Replace("%PageNo%", count + 1)
				_stbCurrentPage.Replace("%NumPages%", _sPages.Length)
				_sPages(count) = _stbCurrentPage.ToString()
			Next

			clsPrinting.GetPrintingImages(_sPages(0), _hstImages, _typConnection)

			Dim ppvPreview As New Print_Preview.PrintPreview(False)
			If _typConnection.chlHandler.SuppressMessages = True Then
				Print_Preview.PrintPreview.SuppressErrors = True
			End If

			If bPreview Then
				If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
					ppvPreview.EditingMode = True
				End If
				Dim typDocPrintOpt As Print_Preview.PrintingOptions

				With _typDebtorAccount
					typDocPrintOpt = clsPrintingOption.GetDebtorStatementPrintingOption(.ID, .DebtorNo, .DebtorName, _typPeriod, _typConnection)
				End With
				ppvPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, typDocPrintOpt)

			ElseIf sPDFPath <> "" Then
				'*** Then we want to go straight to PDF
				'*** Save as PDF
				ppvPreview.PrintToPDF(sPDFPath, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
			End If

			If Not Print_Preview.PrintPreview.ErrorException Is Nothing Then
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException)
				Print_Preview.PrintPreview.ErrorException = Nothing
			End If

			'*** set print date and stuff!
			clsDebtorTransaction.UpdateStatementedFlag(_typDebtorAccount.ID, _typPeriod.ID, _bIncludeChildren, _typConnection)

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
			ReDim _sPages(-1)
		End Try

		Return _sPages

	End Function

	''' <summary>
	''' Header for invoice-only statements. It picks the state text and separator once: state
	''' descriptions with ", " when the FMS module is installed, upper-cased state codes with a
	''' space otherwise. It adds tokens for the company operational address, single-line address
	''' forms and the company name. Unlike GetHeader, it fills no print date, terms, bank or
	''' statement end date tokens.
	''' </summary>
	Private Function GetHeader_InvOnly(ByRef iSectionHeight As Int32) As String
		Dim sReturn As String = ""
		Try
			Dim stbReturn As New Text.StringBuilder()
			Dim typPostalAddress As cls_Address
			Dim typCompAddress As cls_Address
			Dim typCompanyOperationalAddress As cls_Address
			Dim asTelephones() As cls_Telephone
			Dim sCompanyDets As String = ""
			Dim sCompDets_Remitt As String = ""
			Dim sCompanyAddressOnly As String = ""
			Dim sCompanyDetailsVertical_WithoutCode As String = ""
			Dim sCompanyStateCode As String = ""
			Dim sOperationalAddressOnly As String = ""
			Dim sOperationalAddressOnly_OneLine As String = ""
			Dim sOperationalStateCode As String = ""
			Dim sDebtorDetsBasic As String = ""
			Dim sDebtorDets As String = ""
			Dim sDebtorDetsNoCode As String = ""
			Dim sDebtorDetsWithCode As String = ""
			Dim sDebtorOperationalStateCode As String = ""
			Dim sCommaOrSpace As String = ""			'Either a comma for WA or Australia or Space for Everyone else
			Dim iPageHeight As Int32 = 0

			stbReturn.Append(GetReportXML("DocumentHeader", iSectionHeight, iPageHeight))
			If iPageHeight > 0 Then _decPageHeight = iPageHeight

			typPostalAddress = _typDebtorAccount.PostalAddress

			asTelephones = clsTelephone.Populate_Telephone(_typConnection, ReferenceType.DEBTOR, _typDebtorAccount.ID)

			typCompAddress = _typCompanyInfo.PostalAddress
			typCompanyOperationalAddress = _typCompanyInfo.OperationAddress
			If clsModulesInstalled.IsModuleInst(enumICSModules.FMS, _typConnection) Then
				sCompanyStateCode = typCompAddress._StateDescription
				sOperationalStateCode = typCompanyOperationalAddress._StateDescription
				sDebtorOperationalStateCode = typPostalAddress._StateDescription
				sCommaOrSpace = ", "
			Else
				sCompanyStateCode = UCase(typCompAddress._StateCode)
				sOperationalStateCode = UCase(typCompanyOperationalAddress._StateCode)
				sDebtorOperationalStateCode = UCase(typPostalAddress._StateCode)
				sCommaOrSpace = " "
			End If

			With typCompAddress
				sCompanyDets = _typCompanyInfo.Name & vbCrLf
				sCompanyDets &= .Address & vbCrLf
				sCompanyDets &= .Suburb & sCommaOrSpace & sCompanyStateCode & sCommaOrSpace & .Postcode
				sCompanyDets &= vbCrLf & ._CountryDescription

				'*** Now for the iCompanyINfo
				_sCompanyInfo = _typCompanyInfo.Name & vbCrLf
				_sCompanyInfo &= .Address & vbCrLf
				_sCompanyInfo &= .Suburb & sCommaOrSpace & sCompanyStateCode & sCommaOrSpace & .Postcode

				sCompanyAddressOnly = .Address & vbCrLf
				' The separator after the suburb is always a comma here; only the one before the
				' postcode follows sCommaOrSpace.
				sCompanyAddressOnly &= .Suburb & ", "
				sCompanyAddressOnly &= sCompanyStateCode & sCommaOrSpace & .Postcode

				' One-line form: line breaks in the address become ", " and the suburb is
				' upper-cased. For example, address "A" plus a newline plus "B", suburb "c", state
				' S and postcode P give "A, B C S P".
				sCompanyDetailsVertical_WithoutCode &= .Address.Replace(vbCrLf, ", ") & " " & .Suburb.ToUpper & " " & sCompanyStateCode & " " & .Postcode

				sCompDets_Remitt = _typCompanyInfo.Name & vbCrLf
				sCompDets_Remitt &= .Address & vbCrLf
				sCompDets_Remitt &= .Suburb & sCommaOrSpace & sCompanyStateCode & sCommaOrSpace & .Postcode
			End With

			With typCompanyOperationalAddress
				sOperationalAddressOnly = .Address & vbCrLf
				sOperationalAddressOnly &= .Suburb & ", "
				sOperationalAddressOnly &= sOperationalStateCode & sCommaOrSpace & .Postcode

				sOperationalAddressOnly_OneLine &= .Address.Replace(vbCrLf, ", ") & " " & .Suburb.ToUpper & " " & sOperationalStateCode & " " & .Postcode

			End With

			sDebtorDetsBasic = _typDebtorAccount.DebtorName & vbCrLf
			sDebtorDetsBasic &= typPostalAddress.Address & vbCrLf
			sDebtorDetsBasic &= typPostalAddress.Suburb & sCommaOrSpace & sDebtorOperationalStateCode & sCommaOrSpace & typPostalAddress.Postcode

			sDebtorDetsNoCode = sDebtorDetsBasic & vbCrLf & typPostalAddress._CountryDescription

			sDebtorDets = _typDebtorAccount.DebtorNo & vbCrLf & sDebtorDetsBasic

			sDebtorDetsWithCode = _typDebtorAccount.DebtorNo & vbCrLf & sDebtorDetsNoCode

			stbReturn.Replace("%DebtorNo%", HttpUtility.HtmlEncode(_typDebtorAccount.DebtorNo))
			stbReturn.Replace("%DebtorName%", HttpUtility.HtmlEncode(_typDebtorAccount.DebtorName))
			stbReturn.Replace("%DebtorDetailsBasic%", HttpUtility.HtmlEncode(sDebtorDetsBasic))
			stbReturn.Replace("%DebtorDetails%", HttpUtility.HtmlEncode(sDebtorDetsWithCode))
			stbReturn.Replace("%DebtorDetailsNoCode%", HttpUtility.HtmlEncode(sDebtorDetsNoCode))
			stbReturn.Replace("%DebtorDetailsCode%", HttpUtility.HtmlEncode(sDebtorDets))
			stbReturn.Replace("%DebtorPhone%", clsTelephone.GetDefaultPhoneFax(asTelephones, TelephoneType.Telephone, _typConnection))
			stbReturn.Replace("%DebtorFax%", clsTelephone.GetDefaultPhoneFax(asTelephones, TelephoneType.Fax, _typConnection))
			stbReturn.Replace("%DebtorABN%", HttpUtility.HtmlEncode(_typDebtorAccount.ABN))
			stbReturn.Replace("%DebtorBranch%", HttpUtility.HtmlEncode(_typDebtorAccount.CompBranch))
			stbReturn.Replace("%DebtorPostContact%", HttpUtility.HtmlEncode(_typDebtorAccount.PostalContactPerson))
			stbReturn.Replace("%DebtorOperContact%", HttpUtility.HtmlEncode(_typDebtorAccount.OperationalContactPerson))
			stbReturn.Replace("%StatementPeriod%", HttpUtility.HtmlEncode(_typPeriod.PeriodName))
			stbReturn.Replace("%CompanyABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
			stbReturn.Replace("%CompanyBranch%", HttpUtility.HtmlEncode(_typCompanyInfo.CompBranch))
			stbReturn.Replace("%CompanyName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))
			stbReturn.Replace("%CompanyInfo%", HttpUtility.HtmlEncode(_sCompanyInfo))
			stbReturn.Replace("%CompanyDets%", HttpUtility.HtmlEncode(sCompanyDets))
			stbReturn.Replace("%CompanyDets_Remitt%", HttpUtility.HtmlEncode(sCompDets_Remitt))
			stbReturn.Replace("%CompanyAddressOnly%", HttpUtility.HtmlEncode(sCompanyAddressOnly))
			stbReturn.Replace("%CompanyAddressOneLine%", HttpUtility.HtmlEncode(sCompanyDetailsVertical_WithoutCode))
			stbReturn.Replace("%OperationalAddressOnly%", HttpUtility.HtmlEncode(sOperationalAddressOnly))
			stbReturn.Replace("%OperationalAddressOneLine%", HttpUtility.HtmlEncode(sOperationalAddressOnly_OneLine))

			stbReturn.Replace("%EmailAddress%", HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))
			stbReturn.Replace("%WebAddress%", HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))
			stbReturn.Replace("%CompanyPhone%", HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
			stbReturn.Replace("%CompanyFax%", HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))

			sReturn = stbReturn.ToString()

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try


		Return sReturn

	End Function

	''' <summary>
	''' Footer for invoice-only statements. It works like GetFooter but adds cumulative overdue
	''' totals and does not fill the print date.
	''' </summary>
	Private Function GetFooter_InvOnly(ByRef iSectionHeight As Int32, ByVal bDoNoGetAgeings As Boolean) As String
		Dim sReturn As String = ""
		Try
			Dim stbReturn As New Text.StringBuilder()
			Dim dtsAgeing As DataSet
			Dim typCompBank As cls_FMS_BankAccount
			Dim decTotalOverdue120 As Decimal
			Dim decTotalOverdue90 As Decimal
			Dim decTotalOverdue60 As Decimal
			Dim decTotalOverdue30 As Decimal
			Dim decTotalCurrent As Decimal
			Dim decTotalOverdue90Plus As Decimal
			Dim decTotalOverdue60Plus As Decimal
			Dim decTotalOverdue30Plus As Decimal
			Dim decTotalOutstanding As Decimal

			typCompBank = clsBankAccount.GetFMS_BankAccount(_typCompanyInfo.BankAccountID, _typConnection)

			If _bMoreToCome Then
				stbReturn.Append(GetReportXML("PageFooter", iSectionHeight))
			Else
				stbReturn.Append(GetReportXML("DocumentFooter", iSectionHeight))
			End If

			If Not _bMoreToCome And bDoNoGetAgeings = False Then
				dtsAgeing = clsDebtorTransaction.GetAgeings(_typDebtorAccount.ID, _typPeriod.GLPeriod, _bIncludeChildren, _typConnection)
				If _typConnection.dbcConnector.DatasetIsEmpty(dtsAgeing) = TrueFalseErrorType.False Then
					With dtsAgeing.Tables(0).Rows(0)
						decTotalOutstanding = .Item("Balance")
						decTotalCurrent = .Item("Current")
						decTotalOverdue30 = .Item("30Days")
						decTotalOverdue60 = .Item("60Days")
						decTotalOverdue90 = .Item("90Days")
						decTotalOverdue120 = .Item("120Days")

						' Cumulative buckets: with 30, 60, 90 and 120 day values of 10, 20, 0 and
						' 5, 90-plus is 5, 60-plus is 25 and 30-plus is 35.
						decTotalOverdue90Plus = decTotalOverdue90 + decTotalOverdue120
						decTotalOverdue60Plus = decTotalOverdue60 + decTotalOverdue90Plus
						decTotalOverdue30Plus = decTotalOverdue30 + decTotalOverdue60Plus
					End With
				End If

				stbReturn.Replace("%OVERDUE120%", _typConnection.mlpProcessor.FormatNumber(decTotalOverdue120, "Currency"))
				stbReturn.Replace("%OVERDUE90%", _typConnection.mlpProcessor.FormatNumber(decTotalOverdue90, "Currency"))
				stbReturn.Replace("%OVERDUE60%", _typConnection.mlpProcessor.FormatNumber(decTotalOverdue60, "Currency"))
				stbReturn.Replace("%OVERDUE30%", _typConnection.mlpProcessor.FormatNumber(decTotalOverdue30, "Currency"))
				stbReturn.Replace("%OVERDUE90PLUS%", _typConnection.mlpProcessor.FormatNumber(decTotalOverdue90Plus, "Currency"))
				stbReturn.Replace("%OVERDUE60PLUS%", _typConnection.mlpProcessor.FormatNumber(decTotalOverdue60Plus, "Currency"))
				stbReturn.Replace("%OVERDUE30PLUS%", _typConnection.mlpProcessor.FormatNumber(decTotalOverdue30Plus, "Currency"))

				stbReturn.Replace("%CURRENT%", _typConnection.mlpProcessor.FormatNumber(decTotalCurrent, "Currency"))
				stbReturn.Replace("%TOTALDUE%", _typConnection.mlpProcessor.FormatNumber(decTotalOutstanding, "Currency"))
				stbReturn.Replace("%CompanyInfo%", HttpUtility.HtmlEncode(_sCompanyInfo))
				stbReturn.Replace("%CompBankName%", HttpUtility.HtmlEncode(_typConnection.prmParameters.GetParamID("FMS_BANK", SearchParam_Types.ID, typCompBank.BankID, SearchParam_SortByTypes.Description)))
				stbReturn.Replace("%AccountName%", HttpUtility.HtmlEncode(typCompBank.AccountName))
				stbReturn.Replace("%CompBSB%", HttpUtility.HtmlEncode(typCompBank.BSBNo))
				stbReturn.Replace("%CompBankAccount%", HttpUtility.HtmlEncode(typCompBank.AccountNo))

			End If

			sReturn = stbReturn.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try

		Return sReturn
	End Function

	''' <summary>
	''' Invoice-only counterpart of GetLines. Every line uses the fixed LineDetail height, and only
	''' rows with a non-zero outstanding balance are queried. The parent's and each child's rows are
	''' laid out inline rather than through GetTransactionLines, and no DataView is built. A child
	''' moves to the next page when less than a heading plus one line remains.
	''' </summary>
	Private Function GetLines_InvOnly(ByVal iAvailable As Int32, ByRef iSectionHeight As Int32) As String
		Dim sReturn As String = ""
		Try
			Dim stbReturn As New Text.StringBuilder()
			Dim sTransSQL As String = ""
			Dim sLineXML As String = ""
			Dim sDebHeadXML As String = ""
			Dim iLineHeight As Int32
			Dim iDebHeadHeight As Int32
			Dim iCurrentTopPosition As Int32
			Dim lDebtorID As Long

			iCurrentTopPosition = _iCurrPageHeight
			sLineXML = GetReportXML("LineDetail", iLineHeight)
			sDebHeadXML = GetReportXML("DebtorName", iDebHeadHeight)
			lDebtorID = _typDebtorAccount.ID

			If Not _bLinesContinued And (_bHasPrintedParent = False) Then

				sTransSQL = _sTransSQL.Replace("%DEBTOR_ID%", _typDebtorAccount.ID)
				sTransSQL = sTransSQL.Replace("%PERIOD%", _typConnection.dbcConnector.Str2SQL(_typPeriod.GLPeriod))
				sTransSQL = sTransSQL.Replace("%LangID%", _typConnection.chlHandler.Language.CurrentLanguageID)
				sTransSQL = sTransSQL.Replace("%IncludeChildDebtors%", 0)
				sTransSQL &= " WHERE HideOnStatement = 0 "
				' Zero balances are always excluded here, whatever _bHideZeroBalances holds.
				sTransSQL &= " AND OS_Balance <> 0 "
				sTransSQL &= " ORDER BY Reference,DocType,RecDate "


				_dtsTransactions = _typConnection.dbcConnector.GetDataSet(sTransSQL)

				Select Case _typConnection.dbcConnector.DatasetIsEmpty(_dtsTransactions)
					Case TrueFalseErrorType.Error
						_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException())
						Return ""
					Case TrueFalseErrorType.True
						_bHasPrintedParent = True
				End Select

			End If

			If _bHasPrintedParent = False Then
				If _typDebtorAccount.IsParent = TrueFalseErrorType.True And Not _bLinesContinued And _bIncludeChildren Then
					stbReturn.Append(sDebHeadXML)
					stbReturn.Replace("%DebtorName%", HttpUtility.HtmlEncode(_typDebtorAccount.DebtorName))
					stbReturn.Replace("%DebtorNo%", HttpUtility.HtmlEncode(_typDebtorAccount.DebtorNo))
					stbReturn.Replace("%LineY1%", iCurrentTopPosition)
					iCurrentTopPosition += iDebHeadHeight
					iSectionHeight += iDebHeadHeight
					iAvailable -= iDebHeadHeight
				End If
				_bLinesContinued = False

				' Resumes from _iLineCounter; on Exit For the cursor stays on the row that did not
				' fit.
				For _iLineCounter = _iLineCounter To _dtsTransactions.Tables(0).Rows.Count - 1

					If iLineHeight > iAvailable Then
						_bMoreToCome = True
						_bLinesContinued = True
						Exit For
					End If

					stbReturn.Append(GetLine_InvOnly(iCurrentTopPosition, sLineXML))
					iCurrentTopPosition += iLineHeight
					iSectionHeight += iLineHeight
					iAvailable -= iLineHeight

				Next
				' Parent rows count as finished only if the page did not fill.
				If Not _bMoreToCome Then
					_bHasPrintedParent = True
				End If

			End If
			''*********
			If Not _bMoreToCome AndAlso (_typDebtorAccount.IsParent And _bIncludeChildren) Then

				For _iDebtorCounter = _iDebtorCounter To _typDebtorChildren.Length - 1

					If _bLinesContinued = False Then
						_iLineCounter = 0
						sTransSQL = _sTransSQL.Replace("%DEBTOR_ID%", _typDebtorChildren(_iDebtorCounter).ID)
						sTransSQL = sTransSQL.Replace("%PERIOD%", _typConnection.dbcConnector.Str2SQL(_typPeriod.GLPeriod))
						sTransSQL = sTransSQL.Replace("%LangID%", _typConnection.chlHandler.Language.CurrentLanguageID)
						sTransSQL = sTransSQL.Replace("%IncludeChildDebtors%", 0)

						sTransSQL &= " WHERE HideOnStatement = 0 "
						sTransSQL &= " AND OS_Balance <> 0 "

						sTransSQL &= " ORDER BY Reference,DocType,TxnDate "

						_dtsTransactions = _typConnection.dbcConnector.GetDataSet(sTransSQL)

						Select Case _typConnection.dbcConnector.DatasetIsEmpty(_dtsTransactions)
							Case TrueFalseErrorType.Error
								_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException())
								Return ""
							Case TrueFalseErrorType.False
								' For example, an 8-unit heading and a 5-unit line need 13 units;
								' with 12 left, the child moves to the next page with its rows
								' already loaded.
								If iAvailable < iDebHeadHeight + iLineHeight Then
									_bMoreToCome = True
									_bLinesContinued = True
									Exit For
								End If
						End Select
					End If

					If _bLinesContinued Or _dtsTransactions.Tables(0).Rows.Count > 0 Then
						stbReturn.Append(sDebHeadXML)
						stbReturn.Replace("%DebtorName%", HttpUtility.HtmlEncode(_typDebtorChildren(_iDebtorCounter).DebtorName))
						stbReturn.Replace("%DebtorNo%", HttpUtility.HtmlEncode(_typDebtorChildren(_iDebtorCounter).DebtorNo))
						stbReturn.Replace("%LineY1%", iCurrentTopPosition)
						iCurrentTopPosition += iDebHeadHeight
						iSectionHeight += iDebHeadHeight
						iAvailable -= iDebHeadHeight


						' Child rows, resuming from _iLineCounter on continuation pages.
						For _iLineCounter = _iLineCounter To _dtsTransactions.Tables(0).Rows.Count - 1
							If iLineHeight > iAvailable Then
								_bMoreToCome = True
								_bLinesContinued = True
								Exit For
							End If
							stbReturn.Append(GetLine_InvOnly(iCurrentTopPosition, sLineXML))
							iCurrentTopPosition += iLineHeight
							iSectionHeight += iLineHeight
							iAvailable -= iLineHeight
						Next

						If _bMoreToCome Then
							Exit For
						End If
					End If

					If Not _bMoreToCome Then
						_bLinesContinued = False
					End If
				Next
			End If
			sReturn = stbReturn.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try

		Return sReturn


	End Function

	''' <summary>
	''' Fills one invoice-only line. TxnAmount is shown only on rows with no payment reference.
	''' PaymentAmount is shown negated, so a stored -40 prints as 40. Null payment amounts and
	''' balances print blank.
	''' </summary>
	Private Function GetLine_InvOnly(ByVal iHeight As Int32, ByVal sLineXML As String) As String
		Dim sReturn As String = ""
		Try

			Dim stbReturn As New Text.StringBuilder()
			Dim dtrTrans As DataRow

			dtrTrans = _dtsTransactions.Tables(0).Rows(_iLineCounter)
			stbReturn.Append(sLineXML)
			stbReturn.Replace("%RecDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(CDate(dtrTrans.Item("RecDate")), "DATE_Short")))
			stbReturn.Replace("%RecDate_DDMMYY%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(CDate(dtrTrans.Item("RecDate")), "DATE_DDMMYY")))
			stbReturn.Replace("%TransType%", HttpUtility.HtmlEncode(dtrTrans.Item("TransType").ToString()))
			stbReturn.Replace("%Reference%", HttpUtility.HtmlEncode(dtrTrans.Item("Reference").ToString()))
			If dtrTrans.Item("PaymentReferenceID") = 0 Then
				stbReturn.Replace("%TxnAmount%", _typConnection.mlpProcessor.FormatNumber(CDbl(dtrTrans.Item("TxnAmount")), "Currency"))
			Else
				stbReturn.Replace("%TxnAmount%", "")
			End If

			If Not IsDBNull(dtrTrans.Item("PaymentAmount")) Then
				stbReturn.Replace("%PaymentAmount%", _typConnection.mlpProcessor.FormatNumber(CDbl(-dtrTrans.Item("PaymentAmount")), "Currency"))
			Else
				stbReturn.Replace("%PaymentAmount%", "")
			End If

			If IsDBNull(dtrTrans.Item("OS_BALANCE")) Then
				stbReturn.Replace("%OS_BALANCE%", " ")
			Else
				stbReturn.Replace("%OS_BALANCE%", _typConnection.mlpProcessor.FormatNumber(CDbl(dtrTrans.Item("OS_BALANCE")), "Currency"))
			End If


			stbReturn.Replace("%LineY1%", iHeight)
			dtrTrans = Nothing

			sReturn = stbReturn.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try

		Return sReturn

	End Function
#End Region

	''' <summary>
	''' Looks up a section by code in the Shared _hstFormats and returns its XML, with NumField1 as
	''' the section height and NumField2 as the page height. An unknown section returns an empty
	''' string and leaves both ByRef heights as the caller set them. The optional page height
	''' defaults to 0, which GetHeader treats as no change.
	''' </summary>
	Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Int32, Optional ByRef iPageHeight As Int32 = 0) As String
		Dim sReturn As String = ""
		Try
			Dim typParam As cls_Param

			If _hstFormats.Item(sReportName) IsNot Nothing Then
				typParam = _hstFormats.Item(sReportName)
				sReturn = typParam.TextField4
				iSectionHeight = typParam.NumField1
				iPageHeight = typParam.NumField2
			End If


		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try

		Return sReturn

	End Function

#End Region


End Class
