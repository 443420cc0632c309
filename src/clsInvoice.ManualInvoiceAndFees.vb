' Builds the SQL and looks up the pricing values behind manual invoices: item lines and extra
' charges, GL distributions, a minimum-charge top-up, and debtor-specific admin fees and minimums.
' Item lines and extra charges both come from FMS_InvoiceLines and differ only by FlagField3 and a
' few columns. The GL query first resolves the trade debtor and rounding accounts through
' gcsiClient.GeneralLedger, then leaves those postings out of the list. The admin fee and minimum
' lookups each read an INVOICE default, load a pricing code, point it at the debtor, search
' pricing at the invoice date, and return the fixed value through ByRef arguments. Every method is
' Shared, and every one sends failures to typConnection.chlHandler.Err_Handler instead of
' throwing.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports AdvancedTextBox
Imports AdvancedSearch
Imports CommonLibrary
Imports System.Math
Imports ICS_Enums
Imports Pricing

Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports System.ComponentModel
Imports System.Windows.Forms
Imports DevExpress.XtraEditors

Partial Public Class clsInvoice
	Implements iGetDetails
	Implements IDisposable


#Region "clsInvoice Private Variables"
#End Region

#Region "clsInvoice GetSQL Functions"
	''' <summary>
	''' Selects the ordinary lines of one invoice, renaming the generic numeric and text columns to
	''' screen names such as Price, TaxRate and LocalTotal. The invoice ID is concatenated into the
	''' text as a number.
	''' </summary>
	Private Shared Function GetSQL_GetManualInvoiceLines( _
	ByVal lInvoiceID As Long, _
	ByVal typConnection As clsConnectionVars) As String

		' The result starts empty, so a caught exception leaves callers with "".
		GetSQL_GetManualInvoiceLines = ""
		Try
			Dim strWhere As String = ""
			strWhere = " WHERE "
			strWhere &= " [InvoiceHeaderID] = " & lInvoiceID
			strWhere &= " AND "
			' FlagField3 = 0 keeps only item lines. Extra charges share the same table with
			' FlagField3 = 1, so both values must stay in step with the extra-charges query.
			strWhere &= " [FlagField3] = " & 0

			GetSQL_GetManualInvoiceLines = _
			" SELECT " & _
			"  [LineID] AS [LineNo]" & _
			", [TextField1] AS [Reference]" & _
			", [TextField2] AS [Description]" & _
			", [Qty]" & _
			", [NumField2] AS [Price]" & _
			", [NumField7] AS [PriceIncGST]" & _
			", [NumField8] AS [LocalPrice] " & _
			", [TextField3] AS [TaxCode]" & _
			", [NumField4] AS [TaxRate]" & _
			", [NumField5] AS [TaxAmount]" & _
			", [Amount] AS [Total]" & _
			", [NumField3] AS [TaxID]" & _
				", [NumField9] AS [LocalTotal] "
			' ID is appended after LocalTotal. Callers that read columns by alias are unaffected
			' by its position.
			GetSQL_GetManualInvoiceLines &= _
			", [ID]"
			GetSQL_GetManualInvoiceLines &= _
			" FROM " & _
			" [FMS_InvoiceLines] " & _
			strWhere

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Mirrors the line query for the extra charges of an invoice (FlagField3 = 1). It exposes
	''' TextField1 as Code instead of Reference and adds NumField6 as CodeID.
	''' </summary>
	Private Shared Function GetSQL_GetManualInvoiceExtraCharges( _
	ByVal lInvoiceID As Long, _
	ByVal typConnection As clsConnectionVars) As String

		GetSQL_GetManualInvoiceExtraCharges = ""
		Try
			Dim strWhere As String = ""
			strWhere = " WHERE "
			strWhere &= " [InvoiceHeaderID] = " & lInvoiceID
			strWhere &= " AND "
			strWhere &= " [FlagField3] = " & 1

			GetSQL_GetManualInvoiceExtraCharges = _
			" SELECT " & _
			"  [LineID] AS [LineNo]" & _
			", [TextField1] AS [Code]" & _
			", [TextField2] AS [Description]" & _
			", [Qty]" & _
			", [NumField2] AS [Price]" & _
			", [NumField7] AS [PriceIncGST]" & _
			", [NumField8] AS [LocalPrice] " & _
			", [TextField3] AS [TaxCode]" & _
			", [NumField4] AS [TaxRate]" & _
			", [NumField5] AS [TaxAmount]" & _
			", [Amount] AS [Total]" & _
			", [NumField3] AS [TaxID]" & _
			", [NumField6] AS [CodeID] " & _
				", [NumField9] AS [LocalTotal] "
			GetSQL_GetManualInvoiceExtraCharges &= _
			", [ID]"
			GetSQL_GetManualInvoiceExtraCharges &= _
			" FROM " & _
			" [FMS_InvoiceLines] " & _
			strWhere

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Returns the distribution rows of an invoice, minus the trade debtor posting, with amounts
	''' negated. The multi-location debtor posting and the foreign rounding posting are also removed
	''' when they were resolved. If any account lookup fails, it returns "" rather than a query that
	''' would show the debtor line.
	''' </summary>
	Private Shared Function GetSQL_GetManualInvoiceGLDistributions( _
	ByVal typInvoice As cls_FMS_InvoiceHeader, _
	ByVal typConnection As clsConnectionVars) As String

		GetSQL_GetManualInvoiceGLDistributions = ""
		Try
			Dim lTDGLAccountID As Long = 0
			Dim lTDGLLocationID As Long = 0
			Dim lTDMLGLAccountID As Long = 0
			Dim lTDMLGLLocationID As Long = 0
			Dim lRoundingGLAccountID As Long = 0
			Dim lRoundingGLLocationID As Long = 0

			' The debtor defaults object is shared and created on first use, so later calls reuse
			' it. Only the domestic branch reads it.
			If _typDebtorDefaults Is Nothing Then _
				_typDebtorDefaults = New clsDefaultValueVar( _
				typConnection, "DEBTOR")
			' JIRA 70 Foreign Trade Debtors GL Account and Location should not override Multi Location settings for Credits
			'Build the Foreign Trade Debtors GL Account if required
			If typInvoice.CurrencyID <> 0 And _
			 typInvoice.CurrencyID <> clsCompanyInfo.GetCompanyInfo( _
			 typConnection).OperCurrencyID Then

				'Get the Foreign Debtor GL account and location
				If Not gcsiClient.GeneralLedger.SetForeignTradeDebtors_GLAccountID_GLLocationID( _
				typInvoice.CurrencyID, _
				lTDGLAccountID, _
				lTDGLLocationID) Then
					' A foreign-currency invoice is one with a currency set that differs from the
					' company's operating currency. If no foreign debtor account is found, the
					' function exits with an empty result.
					Exit Function
				End If
				'Get the Foreign Rounding account and location
				If Not gcsiClient.GeneralLedger.SetForeignCurrencyRounding_GLAccountID_GLLocationID( _
				lRoundingGLAccountID, _
				lRoundingGLLocationID) Then
					' The rounding account is only looked up for foreign-currency invoices. On the
					' domestic path it stays 0, so no rounding exclusion is added later.
					Exit Function
				End If
			Else
				'Get the Debtor GL account and location
				If Not gcsiClient.GeneralLedger.SetTradeDebtors_GLAccountID_GLLocationID( _
				lTDGLAccountID, _
				lTDGLLocationID) Then
					Exit Function
				End If
				' Only the domestic path checks that location and account are both positive and
				' shows a message keyed by which one is missing. The foreign path has no such
				' check.
				If lTDGLLocationID < 1 Then
					typConnection.chlHandler.MLMsg_Handler("TradeDebtorAccount_1", MsgBoxStyle.Exclamation)
					Exit Function
				End If
				If lTDGLAccountID < 1 Then
					typConnection.chlHandler.MLMsg_Handler("TradeDebtorAccount_2", MsgBoxStyle.Exclamation)
					Exit Function
				End If
				' The default is read as text and passed through Val, so a non-numeric value
				' becomes 0. It is then compared with the ID of the Yes option, not with the word
				' Yes.
				If Val(_typDebtorDefaults.GetValue( _
				"TRADEDEBTOR_BY_CUSTGROUP", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = CDbl(clsYesNoVar.GetValue(typConnection, _
				YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then

					Dim lCustomerGrpID As Long = 0
					lCustomerGrpID = GetCustomerGroup( _
					typInvoice.ID, typConnection)

					' The return value is ignored. If the call leaves both IDs at 0, the
					' multi-location exclusion below is simply not added.
					gcsiClient.GeneralLedger.SetTradeDebtors_ByCustGroup( _
					lCustomerGrpID, _
					lTDMLGLAccountID, lTDMLGLLocationID)
				End If

			End If

			' Despite its name, strWhere holds the whole query. The CASE expressions prefer the
			' translated location code and account name for the current language, and fall back to
			' the base table when no _ML row exists.
			Dim strWhere As String = ""
			strWhere = ""
			strWhere &= " SELECT " & vbNewLine
			strWhere &= "  CASE WHEN GLL_ML.[ID] IS NULL THEN " & vbNewLine
			strWhere &= "   GLL.[Code]" & vbNewLine
			strWhere &= "  ELSE " & vbNewLine
			strWhere &= "   GLL_ML.[Code]" & vbNewLine
			strWhere &= "  END AS [GL_Location] " & vbNewLine
			strWhere &= ", GLA.[GL_AccountNo] AS [GL_AcctNo]" & vbNewLine
			strWhere &= ", CASE WHEN ACC_ML.[ID] IS NULL THEN " & vbNewLine
			strWhere &= "   ACC.[AccountName]" & vbNewLine
			strWhere &= "  ELSE " & vbNewLine
			strWhere &= "   ACC_ML.[AccountName]" & vbNewLine
			strWhere &= "  END AS [GL_AcctName]" & vbNewLine
			strWhere &= ", IDT.[Description]" & vbNewLine
			' Signs are flipped for display. For example, a stored Amount of -100.00 is returned
			' as 100.00, and ForeignAmount is flipped the same way.
			strWhere &= ", ([Amount] * -1) AS [Amount] " & vbNewLine
			strWhere &= ", IDT.[GL_LocationID]" & vbNewLine
			strWhere &= ", [GL_AccountID]" & vbNewLine
			strWhere &= ", IDT.[ID]" & vbNewLine
			strWhere &= ", (IDT.ForeignAmount * -1) AS ForeignAmount "
			strWhere &= " FROM " & vbNewLine
			strWhere &= "   [FMS_InvoiceDistribution] AS [IDT] " & vbNewLine
			strWhere &= "   LEFT JOIN [FMS_GL_Account] AS [GLA] ON IDT.GL_AccountID = GLA.ID " & vbNewLine
			strWhere &= "   LEFT JOIN [FMS_Account] AS [ACC] ON GLA.AccountID = ACC.ID " & vbNewLine
			strWhere &= "   LEFT JOIN [FMS_Account_ML] AS [ACC_ML] ON " & _
			"( ACC.ID = ACC_ML.FMS_AccountID AND [ACC_ML].LanguageID = " & _
			 typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbNewLine
			strWhere &= "   LEFT JOIN [FMS_GL_Location] AS [GLL] ON IDT.GL_LocationID = GLL.ID " & vbNewLine
			strWhere &= "   LEFT JOIN [FMS_GL_Location_ML] AS [GLL_ML] ON " & _
			"( GLL.ID = GLL_ML.GL_LocationID AND [GLL_ML].LanguageID = " & _
			typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbNewLine
			' Each NOT(...) removes only rows matching both location and account. With a debtor
			' location of 3 and account 12, a row with 3/12 is dropped, but a row with 3/15 stays.
			strWhere &= " WHERE IDT.[InvoiceHeaderID] = " & typInvoice.ID & vbNewLine
			strWhere &= "   AND NOT ( "
			strWhere &= "       IDT.[GL_LocationID] = " & lTDGLLocationID
			strWhere &= "   AND IDT.[GL_AccountID] = " & lTDGLAccountID
			strWhere &= "   ) " & vbNewLine
			'JIRA 70 If we have multilocation debtors account than do not add the debtor account
			If lTDMLGLLocationID > 0 And lTDMLGLAccountID > 0 Then
				strWhere &= "   AND NOT ( "
				strWhere &= "       IDT.[GL_LocationID] = " & lTDMLGLLocationID
				strWhere &= "   AND IDT.[GL_AccountID] = " & lTDMLGLAccountID
				strWhere &= "   ) " & vbNewLine
			End If
			' The rounding posting is excluded only when a rounding account was resolved, which
			' happens only on the foreign path.
			If lRoundingGLAccountID > 0 Then
				strWhere &= "   AND NOT ( "
				strWhere &= "       IDT.[GL_LocationID] = " & lRoundingGLLocationID
				strWhere &= "   AND IDT.[GL_AccountID] = " & lRoundingGLAccountID
				strWhere &= "   ) " & vbNewLine
			End If

			' Rows come back in distribution ID order.
			strWhere &= " ORDER BY IDT.[ID] " & vbNewLine
			GetSQL_GetManualInvoiceGLDistributions = strWhere & vbNewLine

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Returns the CustomGroupID of the invoice's debtor. It returns 0 when the invoice is missing,
	''' when no debtor matches the LEFT JOIN, when the group is NULL, or when the query errors.
	''' </summary>
	Public Shared Function GetCustomerGroup(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As Long
		GetCustomerGroup = 0

		Dim strSQL As String
		Dim dstSelect As DataSet
		Dim error_Renamed As DBConnector.TrueFalseErrorType
		Dim rowMain As DataRow

		Try

			strSQL = ""
			strSQL &= " SELECT CustomGroupID "
			strSQL &= " FROM FMS_InvoiceHeader "
			strSQL &= " LEFT JOIN Debtor ON Debtor.ID = FMS_InvoiceHeader.CustID "
			strSQL &= " WHERE FMS_InvoiceHeader.ID = " & lInvoiceID
			dstSelect = typConnection.dbcConnector.GetDataSet(strSQL)

			' DatasetIsEmpty has three outcomes. Error is reported, False means a row exists and
			' is read, and True (empty) leaves the result at 0.
			error_Renamed = typConnection.dbcConnector.DatasetIsEmpty(dstSelect)

			Select Case error_Renamed
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
					typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

				Case DBConnector.TrueFalseErrorType.False

					rowMain = dstSelect.Tables(0).Rows(0)
					If Not IsDBNull(rowMain("CustomGroupID")) Then GetCustomerGroup = rowMain("CustomGroupID")

				Case DBConnector.TrueFalseErrorType.True

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function
	''' <summary>
	''' Builds a T-SQL batch that raises an invoice to a minimum amount. It returns "" when the
	''' minimum is at most 0 or either ID is 0; lDebtorID is used only in that guard. For example,
	''' with a minimum of 50, SubTotal 30, TotalExtras 5 and some existing tax, at a GST rate of 10:
	''' InvoiceMinimum becomes 15, TotalTax 5.00, SubTotal 45 and TotalAmount 55.
	''' </summary>
	Public Shared Function GetSQL_UpdateInvoiceMinimum( _
	ByVal lInvoiceID As Long, _
	ByVal lDebtorID As Long, _
	ByVal decInvoiceMinimumAmount As Decimal, _
	ByVal decGSTRate As Decimal, _
	ByVal typConnection As clsConnectionVars) As String
		GetSQL_UpdateInvoiceMinimum = ""
		Try
			If decInvoiceMinimumAmount <= 0 Or lDebtorID = 0 Or lInvoiceID = 0 Then
				Exit Function
			End If

			GetSQL_UpdateInvoiceMinimum &= "DECLARE @InvoiceID AS BIGINT " & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "DECLARE @TaxRate AS DECIMAL(18,6) " & vbNewLine
			' Invariant culture keeps the decimal point regardless of the client locale.
			' @InvoiceID is set only when SubTotal + TotalExtras is below the minimum. Otherwise
			' it stays NULL and the IF skips every update.
			GetSQL_UpdateInvoiceMinimum &= "SELECT @InvoiceID = ID FROM [FMS_InvoiceHeader] WHERE ID = " & lInvoiceID & " AND ([SubTotal] + [TotalExtras]) < " & decInvoiceMinimumAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "IF ISNULL(@InvoiceID,0)>0 " & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "BEGIN " & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "   UPDATE [FMS_InvoiceHeader] " & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "   SET InvoiceMinimum = ROUND(" & decInvoiceMinimumAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & " - ([SubTotal] + [TotalExtras]),2)" & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "   FROM [FMS_InvoiceHeader] WHERE ID = @InvoiceID " & vbNewLine
			' The existing tax ratio only decides whether tax applies, and it is rounded to one
			' decimal first. For example, 0.40 tax on 10.00 gives 0.04, which rounds to 0.0, so
			' the invoice is treated as untaxed.
			GetSQL_UpdateInvoiceMinimum &= "   SELECT @TaxRate = CASE WHEN [SubTotal] + [TotalExtras] = 0 THEN 0 ELSE ROUND((TotalTax / ([SubTotal] + [TotalExtras])),1) END " & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "   FROM [FMS_InvoiceHeader] WHERE ID = @InvoiceID " & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "   IF ISNULL(@TaxRate,0) > 0 " & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "      SET @TaxRate = " & decGSTRate.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "   ELSE " & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "      SET @TaxRate = 0 " & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "   UPDATE [FMS_InvoiceHeader] " & vbNewLine
			' Tax is recomputed on the full minimum amount, replacing the old TotalTax, not added
			' to it.
			GetSQL_UpdateInvoiceMinimum &= "   SET [TotalTax] = ROUND((@TaxRate/100.0) * " & decInvoiceMinimumAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",2)" & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "   FROM [FMS_InvoiceHeader] WHERE ID = @InvoiceID " & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "   UPDATE [FMS_InvoiceHeader] " & vbNewLine
			' Order matters here. InvoiceMinimum was computed from the old SubTotal before this
			' update, and TotalAmount is computed last from the new SubTotal.
			GetSQL_UpdateInvoiceMinimum &= "   SET [SubTotal] = ROUND([InvoiceMinimum]+[SubTotal],2) " & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "   FROM [FMS_InvoiceHeader] WHERE ID = @InvoiceID " & vbNewLine

			GetSQL_UpdateInvoiceMinimum &= "   UPDATE [FMS_InvoiceHeader] " & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "   SET [TotalAmount] = ROUND([SubTotal] + [TotalExtras] + [TotalTax],2) " & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "   FROM [FMS_InvoiceHeader] WHERE ID = @InvoiceID " & vbNewLine
			GetSQL_UpdateInvoiceMinimum &= "END " & vbNewLine


		Catch ex As Exception
			' On an exception the returned text becomes a call to LogCriticalError, so the caller
			' runs a logging statement instead of a partial batch.
			GetSQL_UpdateInvoiceMinimum = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function
	''' <summary>
	''' Finds the WMS admin fee for a debtor. The service code comes from the INVOICE default
	''' WMS_ADMIN_FEE_SERVICE_CODE and is mapped to a pricing code through the SERVICE_CODE
	''' parameter; the debtor's pricing is then searched at the invoice date. lServiceCodeID is set
	''' even when the function returns False.
	''' </summary>
	Public Shared Function GetDebtorWMSInvoiceAdminFee( _
	ByVal lDebtorID As Long, _
	ByVal InvoiceDate As Date, _
	ByRef decInvoiceAdminFee As Decimal, _
	ByRef eHowToApply As enumValueAddCalcType, _
	ByVal typConnection As clsConnectionVars, _
	ByRef lServiceCodeID As Long _
			) As Boolean

		Try
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim error_Renamed As TrueFalseErrorType
			Dim prmParameterObject As New cls_Param


			Dim typParameters As New clsDefaultValueVar(typConnection, "INVOICE")

			lServiceCodeID = Val(typParameters.GetValue( _
			"WMS_ADMIN_FEE_SERVICE_CODE", clsDefaultValueVar.EnumReturnValue.DefaultValue))

			Dim lPricingCodeID As Long = Val(clsParamVar.GetValue(typConnection, _
										  "SERVICE_CODE", ManageParameters.ReturnTypes.ID, lServiceCodeID, _
										  ManageParameters.ReturnTypes.Code, False, False))

			If lPricingCodeID < 1 Then
				' This returns before the fee and apply-method outputs are reset, so they keep
				' whatever values the caller passed in.
				Return False
			End If

			Dim typPricingCode As clsNewPricingCodeVariables
			typPricingCode = clsPricingCode.GetPricingCodeVars(lPricingCodeID, typConnection.chlHandler, typConnection.prmParameters, False)

			decInvoiceAdminFee = 0
			' 2 is only a starting value. It is replaced when pricing-header feedback is found.
			eHowToApply = 2 ' min rate applied by default

			' The debtor is set on the pricing code before AssignToPricingSearch, so the search is
			' built for this debtor's pricing table.
			typPricingCode.SetPricingTableID(enumPricingTableType.DEBTOR, lDebtorID)
			typPricingCode.AssignToPricingSearch(typPricingSearch, InvoiceDate, enumPricingTableType.INVOICE)
			error_Renamed = typPricingCode.SearchPricingValues(typPricingSearch, False, True, False)

			Select Case error_Renamed
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
					typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
					' The connector error is cleared after reporting, so a later check does not
					' report it again.
					typConnection.dbcConnector.ClearErrorException()
					Return False

				Case TrueFalseErrorType.False

					Return False

				Case TrueFalseErrorType.True

					' The fee is the search's FixedValue. The apply method comes from NumField1 of
					' the pricing-header feedback, and the default stays when GetFeedBack returns
					' False.
					decInvoiceAdminFee = typPricingSearch.FixedValue

					' also get how to apply
					'PP-1719 changed 26 to PRICING_HEADER
					If typPricingCode.GetFeedBack(typPricingSearch.PricingHeader, enumPricingTableType.PRICING_HEADER, _
					0, prmParameterObject) Then
						eHowToApply = prmParameterObject.NumField1
					End If

					Return True

			End Select


		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		' Reached after a caught exception or if the search result matches no case.
		Return False

	End Function

	''' <summary>
	''' TMS variant of the admin-fee lookup. The pricing code comes from the extra charge named by
	''' the INVOICE default TMS_ADMIN_FEE_EXTRA_CHARGE. On success it also returns that charge's
	''' description through sAdminFeeDesc, which is left untouched otherwise.
	''' </summary>
	Public Shared Function GetDebtorTMSInvoiceAdminFee( _
	ByVal lDebtorID As Long, _
	ByVal InvoiceDate As Date, _
	ByRef decInvoiceAdminFee As Decimal, _
	ByRef eHowToApply As enumValueAddCalcType, _
	ByRef sAdminFeeDesc As String, _
	ByVal typConnection As clsConnectionVars) As Boolean

		Try
			Dim typPricingSearch As New cls_PricingSearch
			Dim error_Renamed As DBConnector.TrueFalseErrorType
			Dim prmParameterObject As New cls_Param

			'Get the ADMIN_FEE extra charge
			Dim typParameters As New clsDefaultValueVar(typConnection, "INVOICE")

			Dim typExtraCharges As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_ID( _
				Val(typParameters.GetValue( _
				"TMS_ADMIN_FEE_EXTRA_CHARGE", clsDefaultValueVar.EnumReturnValue.DefaultValue)), _
				typConnection)

			If typExtraCharges.ID < 1 Then
				Return False
			End If
			' Both the charge and its pricing code must exist. Either missing returns False with
			' the outputs unchanged.
			If typExtraCharges.PricingCodePID < 1 Then
				Return False
			End If
			Dim typPricingCode As clsNewPricingCodeVariables

			typPricingCode = clsPricingCode.GetPricingCodeVars(typExtraCharges.PricingCodePID, _
			typConnection.chlHandler, typConnection.prmParameters, False)

			decInvoiceAdminFee = 0
			eHowToApply = enumValueAddCalcType.ENTIRE ' min rate applied by default


			typPricingCode.SetPricingTableID(Pricing.enumPricingTableType.DEBTOR, lDebtorID)
			typPricingCode.AssignToPricingSearch(typPricingSearch, InvoiceDate, enumPricingTableType.INVOICE)
			error_Renamed = typPricingCode.SearchPricingValues(typPricingSearch, False, True, False)

			Select Case error_Renamed
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
					typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
					typConnection.dbcConnector.ClearErrorException()
					Return False

				Case DBConnector.TrueFalseErrorType.False

					Return False

				Case DBConnector.TrueFalseErrorType.True

					decInvoiceAdminFee = typPricingSearch.FixedValue

					' also get how to apply
					'PP-1719 changed 26 to PRICING_HEADER
					If typPricingCode.GetFeedBack(typPricingSearch.PricingHeader, enumPricingTableType.PRICING_HEADER, _
					0, prmParameterObject) Then
						eHowToApply = prmParameterObject.NumField1
					End If

					sAdminFeeDesc = typExtraCharges.Description
					Return True

			End Select


		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return False

	End Function

	' GET TMS DEBTOR INVOICE MINIMUM
	Public Shared Function GetDebtorInvoiceMinimum( _
	ByVal lDebtorID As Long, _
	ByVal InvoiceDate As Date, _
	ByRef decInvoiceMinimumAmount As Decimal, _
	ByVal typConnection As clsConnectionVars) As Boolean

		' Reads the debtor's minimum invoice amount through the extra charge named by
		' TMS_MIN_CHARGE_EXTRA_CHARGE. Unlike the TMS fee lookup, it checks only the charge ID,
		' not PricingCodePID.
		GetDebtorInvoiceMinimum = False

		Try
			Dim typPricingSearch As New cls_PricingSearch

			'Get the Minimum Charge extra charge
			Dim typParameters As New clsDefaultValueVar(typConnection, "INVOICE")

			Dim typExtraCharges As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_ID( _
					Val(typParameters.GetValue( _
					"TMS_MIN_CHARGE_EXTRA_CHARGE", clsDefaultValueVar.EnumReturnValue.DefaultValue)), _
					typConnection)

			If typExtraCharges.ID < 1 Then
				Return False
			End If
			Dim typPricingCode As clsNewPricingCodeVariables
			typPricingCode = clsPricingCode.GetPricingCodeVars(typExtraCharges.PricingCodePID, _
				typConnection.chlHandler, typConnection.prmParameters, False)

			decInvoiceMinimumAmount = 0

			typPricingCode.SetPricingTableID(Pricing.enumPricingTableType.DEBTOR, lDebtorID)
			typPricingCode.AssignToPricingSearch(typPricingSearch, InvoiceDate, enumPricingTableType.INVOICE)
			Dim error_Renamed As DBConnector.TrueFalseErrorType = typPricingCode.SearchPricingValues(typPricingSearch, False, True, False)

			Select Case error_Renamed
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
					typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
					typConnection.dbcConnector.ClearErrorException()
					Return False

				Case DBConnector.TrueFalseErrorType.False

					Return False

				Case DBConnector.TrueFalseErrorType.True

					decInvoiceMinimumAmount = typPricingSearch.FixedValue
					' A match whose FixedValue is 0 still sets the amount to 0 and returns False,
					' so callers treat it as no minimum.
					Return (decInvoiceMinimumAmount <> 0)

			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return False

	End Function


#End Region


End Class
