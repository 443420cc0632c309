' Builds T-SQL for the FMS_CashReceiptsHeader table and maps its rows onto
' cls_FMS_CashReceiptsHeader objects. Most Shared functions only return SQL text for a caller to
' run. The GetFMS_CashReceiptsHeader overloads run a query themselves: the ID overload builds a
' WHERE clause, and the string overload gets the SELECT from GetSQL_FMS_CashReceiptsHeader,
' fetches a DataSet and passes it to Populate_FMS_CashReceiptsHeader. Every data function catches
' its own exceptions and reports them through the connection's chlHandler instead of throwing.
' When one of the SQL builders fails, it returns an EXEC LogCriticalError statement in place of
' the SQL.
Option Strict Off
Option Explicit On

Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports System.Reflection

''' <summary>
''' Holds no table data of its own; all table work is done by Shared members, so callers use them
''' without creating an instance, and the only instance state is the dispose flag.
''' </summary>
Public Class clsCashReceiptsHeader
	Implements IDisposable

	#Region " Declarations "
	#End Region

	#Region " Functions/Subs for table [FMS_CashReceiptsHeader] "

	''' <summary>
	''' Returns a new object filled from row lRow (default 0) of the first table, and lRow must be
	''' inside that table's row range. When the dataset is empty, the object comes back with its
	''' default values. When DatasetIsEmpty reports an error, that error goes to the handler and the
	''' default object is still returned.
	''' </summary>
	Public Shared Function Populate_FMS_CashReceiptsHeader(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CashReceiptsHeader
		Dim typFMS_CashReceiptsHeader As New cls_FMS_CashReceiptsHeader

		Try
			' DatasetIsEmpty gives a three-state result, so a failed dataset is told apart from
			' one that simply has no rows.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.True
					'No records
				Case TrueFalseErrorType.False
					' Only ReceiptDate, CreatedDate and CreditCardExpiryDate are checked for
					' DBNull. A null in any column read with CLng, CDec, CDbl or CType makes that
					' conversion throw, and the Catch below reports it. Fields assigned before
					' that column keep their values, while later ones stay at their defaults.
					With dtsDataset.Tables(0).Rows(lRow)
						typFMS_CashReceiptsHeader.ID = CLng(.Item("ID"))
						typFMS_CashReceiptsHeader.ReceiptNo = .Item("ReceiptNo").ToString
						typFMS_CashReceiptsHeader.FolioNo = .Item("FolioNo").ToString
						If Not IsDBNull(.Item("ReceiptDate")) Then
							typFMS_CashReceiptsHeader.ReceiptDate = CDate(.Item("ReceiptDate"))
						End If
						typFMS_CashReceiptsHeader.CustomerID = CLng(.Item("CustomerID"))
						typFMS_CashReceiptsHeader.ParentFlag = CType(.Item("ParentFlag"), YesNoType)
						typFMS_CashReceiptsHeader.PaymentReference = .Item("PaymentReference").ToString
						typFMS_CashReceiptsHeader.PaymentMethodID = CLng(.Item("PaymentMethodID"))
						typFMS_CashReceiptsHeader.BankAccountID = CLng(.Item("BankAccountID"))
						typFMS_CashReceiptsHeader.TotalAmount = CDec(.Item("TotalAmount"))
						typFMS_CashReceiptsHeader.SettlementDiscount = CDbl(.Item("SettlementDiscount"))
						typFMS_CashReceiptsHeader.IsPercentageDiscount = CType(.Item("IsPercentageDiscount"), YesNoType)
						If Not IsDBNull(.Item("CreatedDate")) Then
							typFMS_CashReceiptsHeader.CreatedDate = CDate(.Item("CreatedDate"))
						End If
						typFMS_CashReceiptsHeader.DDChequeReferenceNo = .Item("DDChequeReferenceNo").ToString
						typFMS_CashReceiptsHeader.DDChequeBank = .Item("DDChequeBank").ToString
						typFMS_CashReceiptsHeader.DDChequeBSB_Branch = .Item("DDChequeBSB_Branch").ToString
						typFMS_CashReceiptsHeader.DDPayeeName = .Item("DDPayeeName").ToString
						typFMS_CashReceiptsHeader.CreditCardTypeID = CLng(.Item("CreditCardTypeID"))
						typFMS_CashReceiptsHeader.CreditCardNo = .Item("CreditCardNo").ToString
						typFMS_CashReceiptsHeader.CreditCardNameOnCard = .Item("CreditCardNameOnCard").ToString
						If Not IsDBNull(.Item("CreditCardExpiryDate")) Then
							typFMS_CashReceiptsHeader.CreditCardExpiryDate = CDate(.Item("CreditCardExpiryDate"))
						End If
						typFMS_CashReceiptsHeader.IsDistributed = CType(.Item("IsDistributed"), YesNoType)
						typFMS_CashReceiptsHeader.UnAllocatedCash = CDec(.Item("UnAllocatedCash"))
						typFMS_CashReceiptsHeader.UnAllocatedDiscount = CDec(.Item("UnAllocatedDiscount"))
						typFMS_CashReceiptsHeader.UnAllocatedAdjustment = CDec(.Item("UnAllocatedAdjustment"))
						' ToString is used here, so a null BatchReferenceNo is read as an empty
						' string and the fields after this one are still filled.
						typFMS_CashReceiptsHeader.BatchReferenceNo = .Item("BatchReferenceNo").ToString
						typFMS_CashReceiptsHeader.GLPeriodID = CLng(.Item("GLPeriodID"))
						' ReconciliatedFlag alone goes through Val first, which turns the stored
						' value into a Double before the cast to YesNoType.
						typFMS_CashReceiptsHeader.ReconciliatedFlag = CType(Val(.Item("ReconciliatedFlag")), YesNoType)
						typFMS_CashReceiptsHeader.StatusID = CLng(.Item("StatusID"))
						typFMS_CashReceiptsHeader.AutoCalculateFlag = CType(.Item("AutoCalculateFlag"), YesNoType)
						typFMS_CashReceiptsHeader.VoucherID = CLng(.Item("VoucherID"))
						typFMS_CashReceiptsHeader.ProFormaInvoiceID = CLng(.Item("ProFormaInvoiceID"))
						typFMS_CashReceiptsHeader.CurrencyID = CLng(.Item("CurrencyID"))
						typFMS_CashReceiptsHeader.ExchangeRate = CDec(.Item("ExchangeRate"))
						typFMS_CashReceiptsHeader.ChangeGiven = CDec(.Item("ChangeGiven"))
						typFMS_CashReceiptsHeader.AfterpayOrderNo = .Item("AfterpayOrderNo").ToString
						typFMS_CashReceiptsHeader.WarehouseID = CLng(.Item("WarehouseID"))
					End With
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End Select
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		' Reached on every path, including after a caught exception, so the caller always gets an
		' object back.
		Populate_FMS_CashReceiptsHeader = typFMS_CashReceiptsHeader
	End Function

	''' <summary>
	''' Returns one batch that declares two number variables, fills them, then inserts the header
	''' row using them. bDoNotGenerateNumber wins over bIsPreCashReceipt: when it is set, the
	''' object's own ReceiptNo and FolioNo are stored as given. Otherwise a pre-receipt gets an
	''' empty ReceiptNo and a folio number from GetPreCashReceiptNo, and a normal receipt gets a
	''' ReceiptNo from GetCashReceiptNo and an empty FolioNo.
	''' </summary>
	Public Shared Function GetSQL_Insert_FMS_CashReceiptsHeader(ByVal typFMS_CashReceiptsHeader As cls_FMS_CashReceiptsHeader, ByVal bIsPreCashReceipt As Boolean, ByVal typConnection As clsConnectionVars, Optional bDoNotGenerateNumber As Boolean = False) As String
		Dim sSQL As String

		sSQL = ""
		Try
			'----------User code inserted on field ReceiptNo Book
			sSQL = sSQL & " DECLARE  @CashReceiptNo  AS NVARCHAR(50) "
			sSQL = sSQL & " DECLARE  @FolioNo  AS NVARCHAR(50) "

			If bDoNotGenerateNumber Then
				' When generation is skipped, the caller supplies both numbers, and Str2SQL writes
				' them as SQL string values.
				sSQL = sSQL & " SET  @CashReceiptNo  = " & typConnection.dbcConnector.Str2SQL(typFMS_CashReceiptsHeader.ReceiptNo) & vbCrLf
				sSQL = sSQL & " SET  @FolioNo  = " & typConnection.dbcConnector.Str2SQL(typFMS_CashReceiptsHeader.FolioNo) & vbCrLf
			Else
				If bIsPreCashReceipt Then
					sSQL = sSQL & " SET  @CashReceiptNo  = '' " & vbCrLf
					' The returned text is wrapped in parentheses as a scalar subquery, so the
					' number is worked out on the server when the batch runs, not when this string
					' is built.
					sSQL = sSQL & " SET  @FolioNo  = (" & clsCashReceipt.GetPreCashReceiptNo(typConnection) & ") " & vbCrLf
				Else
					sSQL = sSQL & " SET  @CashReceiptNo  = (" & clsCashReceipt.GetCashReceiptNo(typConnection) & ") " & vbCrLf
					sSQL = sSQL & " SET  @FolioNo  = '' " & vbCrLf
				End If
			End If

			' The column list and the VALUES list match by position. A column added, removed or
			' moved in one must be matched at the same place in the other. ID is not listed and is
			' not set by this statement.
			With typFMS_CashReceiptsHeader

				sSQL &= " INSERT INTO [FMS_CashReceiptsHeader] "
				sSQL &= " ( "
				sSQL &= "  [ReceiptNo] "
				sSQL &= ", [FolioNo] "
				sSQL &= ", [ReceiptDate] "
				sSQL &= ", [CustomerID] "
				sSQL &= ", [ParentFlag] "
				sSQL &= ", [PaymentReference] "
				sSQL &= ", [PaymentMethodID] "
				sSQL &= ", [BankAccountID] "
				sSQL &= ", [TotalAmount] "
				sSQL &= ", [SettlementDiscount] "
				sSQL &= ", [IsPercentageDiscount] "
				sSQL &= ", [CreatedDate] "
				sSQL &= ", [DDChequeReferenceNo] "
				sSQL &= ", [DDChequeBank] "
				sSQL &= ", [DDChequeBSB_Branch] "
				sSQL &= ", [DDPayeeName] "
				sSQL &= ", [CreditCardTypeID] "
				sSQL &= ", [CreditCardNo] "
				sSQL &= ", [CreditCardNameOnCard] "
				sSQL &= ", [CreditCardExpiryDate] "
				sSQL &= ", [IsDistributed] "
				sSQL &= ", [UnallocatedCash] "
				sSQL &= ", [UnallocatedDiscount] "
				sSQL &= ", [UnallocatedAdjustment] "
				sSQL &= ", [BatchReferenceNo] "
				sSQL &= ", [GLPeriodID] "
				sSQL &= ", [ReconciliatedFlag] "
				sSQL &= ", [StatusID] "
				sSQL &= ", [AutoCalculateFlag] "
				sSQL &= ", [VoucherID] "
				sSQL &= ", [ProFormaInvoiceID] "
				sSQL &= ", [CurrencyID] "
				sSQL &= ", [ExchangeRate] "
				sSQL &= ", [ChangeGiven] "
				sSQL &= ", [AfterpayOrderNo] "
				sSQL &= ", [WarehouseID] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				sSQL &= "   @CashReceiptNo "
				sSQL &= ",  @FolioNo "
				' Strings and dates go through Str2SQL and Date2SQL, while numbers and flag enums
				' are joined in as plain text, which Option Strict Off allows.
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ReceiptDate)
				sSQL &= ", " & .CustomerID
				sSQL &= ", " & CStr(.ParentFlag)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.PaymentReference)
				sSQL &= ", " & .PaymentMethodID
				sSQL &= ", " & .BankAccountID
				sSQL &= ", " & .TotalAmount
				sSQL &= ", " & .SettlementDiscount
				sSQL &= ", " & CStr(.IsPercentageDiscount)
				' CreatedDate is taken from the server clock at insert time, so the object's
				' CreatedDate value is ignored here.
				sSQL &= ", getdate() " & vbCrLf
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DDChequeReferenceNo)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DDChequeBank)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DDChequeBSB_Branch)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DDPayeeName)
				sSQL &= ", " & .CreditCardTypeID
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CreditCardNo)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CreditCardNameOnCard)
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CreditCardExpiryDate)
				sSQL &= ", " & CStr(.IsDistributed)
				sSQL &= ", " & .UnAllocatedCash
				sSQL &= ", " & .UnAllocatedDiscount
				sSQL &= ", " & .UnAllocatedAdjustment
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BatchReferenceNo)
				sSQL &= ", " & .GLPeriodID
				sSQL &= ", " & CStr(.ReconciliatedFlag)
				sSQL &= ", " & .StatusID
				sSQL &= ", " & CStr(.AutoCalculateFlag)
				sSQL &= ", " & .VoucherID
				sSQL &= ", " & .ProFormaInvoiceID
				sSQL &= ", " & .CurrencyID
				sSQL &= ", " & .ExchangeRate
				sSQL &= ", " & .ChangeGiven
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.AfterpayOrderNo)
				sSQL &= ", " & .WarehouseID
				sSQL &= " ) "

			End With
		Catch excError As Exception
			' On failure the partial SQL is dropped and a single EXEC LogCriticalError call naming
			' this method is returned, so a caller that runs the result still runs one complete
			' statement.
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	Public Shared Function GetSQL_Update_FMS_CashReceiptsHeader(ByVal typFMS_CashReceiptsHeader As cls_FMS_CashReceiptsHeader, ByVal bIsPreCashReceipt As Boolean, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String

		sSQL = ""

		Try
			'----------User code inserted on field ReceiptNo Book
			sSQL = sSQL & " DECLARE  @CashReceiptNo " & vbCrLf
			sSQL = sSQL & " AS NVARCHAR(50) " & vbCrLf
			' The number is computed on both paths, even on the pre-receipt path where
			' @CashReceiptNo is then not used.
			sSQL = sSQL & " SET  @CashReceiptNo " & vbCrLf
			sSQL = sSQL & " = (" & clsCashReceipt.GetCashReceiptNo(typConnection) & ") " & vbCrLf

			With typFMS_CashReceiptsHeader

				sSQL &= " UPDATE [FMS_CashReceiptsHeader] "
				sSQL &= " SET "
				If bIsPreCashReceipt Then
					sSQL &= " [ReceiptNo] = " & typConnection.dbcConnector.Str2SQL(.ReceiptNo)
					sSQL &= ", [FolioNo] = " & typConnection.dbcConnector.Str2SQL(.FolioNo)
				Else
					sSQL &= " [ReceiptNo] = " & " @CashReceiptNo " & vbCrLf
					sSQL &= ", [FolioNo] = '' "
				End If
				sSQL &= ", [ReceiptDate] = " & typConnection.dbcConnector.Date2SQL(.ReceiptDate)
				sSQL &= ", [CustomerID] = " & .CustomerID
				sSQL &= ", [ParentFlag] = " & CStr(.ParentFlag)
				sSQL &= ", [PaymentReference] = " & typConnection.dbcConnector.Str2SQL(.PaymentReference)
				sSQL &= ", [PaymentMethodID] = " & .PaymentMethodID
				sSQL &= ", [BankAccountID] = " & .BankAccountID
				sSQL &= ", [TotalAmount] = " & .TotalAmount
				sSQL &= ", [SettlementDiscount] = " & .SettlementDiscount
				sSQL &= ", [IsPercentageDiscount] = " & CStr(.IsPercentageDiscount)
				' Unlike the insert, CreatedDate here is written from the object, so an object
				' must keep the value Populate read or the stored date changes.
				sSQL &= ", [CreatedDate] = " & typConnection.dbcConnector.Date2SQL(.CreatedDate)
				sSQL &= ", [DDChequeReferenceNo] = " & typConnection.dbcConnector.Str2SQL(.DDChequeReferenceNo)
				sSQL &= ", [DDChequeBank] = " & typConnection.dbcConnector.Str2SQL(.DDChequeBank)
				sSQL &= ", [DDChequeBSB_Branch] = " & typConnection.dbcConnector.Str2SQL(.DDChequeBSB_Branch)
				sSQL &= ", [DDPayeeName] = " & typConnection.dbcConnector.Str2SQL(.DDPayeeName)
				sSQL &= ", [CreditCardTypeID] = " & .CreditCardTypeID
				sSQL &= ", [CreditCardNo] = " & typConnection.dbcConnector.Str2SQL(.CreditCardNo)
				sSQL &= ", [CreditCardNameOnCard] = " & typConnection.dbcConnector.Str2SQL(.CreditCardNameOnCard)
				sSQL &= ", [CreditCardExpiryDate] = " & typConnection.dbcConnector.Date2SQL(.CreditCardExpiryDate)
				sSQL &= ", [IsDistributed] = " & CStr(.IsDistributed)
				sSQL &= ", [UnAllocatedCash] = " & .UnAllocatedCash
				sSQL &= ", [UnAllocatedDiscount] = " & .UnAllocatedDiscount
				sSQL &= ", [UnAllocatedAdjustment] = " & .UnAllocatedAdjustment
				sSQL &= ", [BatchReferenceNo] = " & typConnection.dbcConnector.Str2SQL(.BatchReferenceNo)
				sSQL &= ", [GLPeriodID] = " & .GLPeriodID
				sSQL &= ", [StatusID] = " & .StatusID
				sSQL &= ", [AutoCalculateFlag] = " & CStr(.AutoCalculateFlag)
				sSQL &= ", [VoucherID] = " & .VoucherID
				sSQL &= ", [ProFormaInvoiceID] = " & .ProFormaInvoiceID
				sSQL &= ", [CurrencyID] = " & .CurrencyID
				sSQL &= ", [ExchangeRate] = " & .ExchangeRate
				sSQL &= ", [ChangeGiven] = " & .ChangeGiven
				sSQL &= ", [AfterpayOrderNo] = " & typConnection.dbcConnector.Str2SQL(.AfterpayOrderNo)
				sSQL &= ", [WarehouseID] = " & .WarehouseID
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				' The row is chosen by the object's ID alone; if no row has that ID, the statement
				' updates nothing.
				sSQL &= .ID

			End With
		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Returns a DELETE for the single header row matched by ID; nothing else is touched by this
	''' statement.
	''' </summary>
	Public Shared Function GetSQL_Delete_FMS_CashReceiptsHeader(ByVal lCashReceiptHeaderID As Long, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String

		sSQL = ""

		Try
			sSQL = " DELETE [FMS_CashReceiptsHeader] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & lCashReceiptHeaderID
		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' sCondition is appended straight after the FROM clause, so it must start with a space and its
	''' own keyword, as in " WHERE [ID] = 42" built by GetFMS_CashReceiptsHeader. An empty condition
	''' selects every row. These column names must match the ones Populate_FMS_CashReceiptsHeader
	''' reads by name.
	''' </summary>
	Public Shared Function GetSQL_FMS_CashReceiptsHeader(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String

		sSQL = ""

		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [ReceiptNo] "
			sSQL &= ", [FolioNo] "
			sSQL &= ", [ReceiptDate] "
			sSQL &= ", [CustomerID] "
			sSQL &= ", [ParentFlag] "
			sSQL &= ", [PaymentReference] "
			sSQL &= ", [PaymentMethodID] "
			sSQL &= ", [BankAccountID] "
			sSQL &= ", [TotalAmount] "
			sSQL &= ", [SettlementDiscount] "
			sSQL &= ", [IsPercentageDiscount] "
			sSQL &= ", [CreatedDate] "
			sSQL &= ", [DDChequeReferenceNo] "
			sSQL &= ", [DDChequeBank] "
			sSQL &= ", [DDChequeBSB_Branch] "
			sSQL &= ", [DDPayeeName] "
			sSQL &= ", [CreditCardTypeID] "
			sSQL &= ", [CreditCardNo] "
			sSQL &= ", [CreditCardNameOnCard] "
			sSQL &= ", [CreditCardExpiryDate] "
			sSQL &= ", [IsDistributed] "
			sSQL &= ", [UnallocatedCash] "
			sSQL &= ", [UnallocatedDiscount] "
			sSQL &= ", [UnallocatedAdjustment] "
			sSQL &= ", [BatchReferenceNo] "
			sSQL &= ", [GLPeriodID] "
			sSQL &= ", [ReconciliatedFlag] "
			sSQL &= ", [StatusID] "
			sSQL &= ", [AutoCalculateFlag] "
			sSQL &= ", [VoucherID] "
			sSQL &= ", [ProFormaInvoiceID] "
			sSQL &= ", [CurrencyID] "
			sSQL &= ", [ExchangeRate] "
			sSQL &= ", [ChangeGiven] "
			sSQL &= ", [AfterpayOrderNo] "
			sSQL &= ", [WarehouseID] "
			sSQL &= " FROM [FMS_CashReceiptsHeader] "
			sSQL &= sCondition

		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	Public Shared Function GetSQL_FMS_CashReceiptsHeader_FolioNo(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
		Dim sSQL As String

		sSQL = ""

		Try
			sSQL = " DECLARE  @CashReceiptFolioNo  AS NVARCHAR(50) "
			sSQL &= " SET  @CashReceiptFolioNo  = ("
			sSQL &= " SELECT "
			sSQL &= " [FolioNo] "
			sSQL &= " FROM [FMS_CashReceiptsHeader] "
			sSQL &= sCondition & " )" & vbCrLf
		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	Public Shared Function GetSQL_FMS_CashReceiptsHeader_ReceiptNo(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
		Dim sSQL As String

		sSQL = ""

		Try
			sSQL = " DECLARE  @CashReceiptNumber  AS NVARCHAR(50) "
			sSQL &= " SET  @CashReceiptNumber  = ("
			sSQL &= " SELECT "
			sSQL &= " [ReceiptNo] "
			sSQL &= " FROM [FMS_CashReceiptsHeader] "
			sSQL &= sCondition & " )" & vbCrLf
		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function


	''' <summary>
	''' When a Cash Receipt has been deposited at the bank this updates the Cash Receipt with the BankDeposit ID
	''' </summary>
	''' <param name="lBankDepositID">ID of the Bank Deposit</param>
	''' <param name="lCashReceiptID">ID of the cash receipt to be updated</param>
	''' <param name="typConnection">Connection Variables</param>
	''' <returns>SQL Statement to update the cash reciept</returns>
	Public Shared Function GetSQL_UpdateBankDepositID(ByVal lBankDepositID As Long, ByVal lCashReceiptID As Long, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String

		sSQL = ""
		Try
			sSQL = "  UPDATE FMS_CashReceiptsHeader "
			' BankDepositID is not in the SELECT, INSERT or UPDATE built in this class, so this
			' statement is the only place here that writes it, and Populate never reads it.
			sSQL &= " SET BankDepositID = " & lBankDepositID
			sSQL &= " WHERE ID = " & lCashReceiptID

		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
		GetSQL_UpdateBankDepositID = sSQL
	End Function

	''' <summary>
	''' Wraps the ID in a WHERE clause and hands it to the string overload. Which overload is called
	''' depends on the first argument being a Long rather than a String.
	''' </summary>
	Public Shared Function GetFMS_CashReceiptsHeader(ByVal lFMS_CashReceiptsHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_CashReceiptsHeader
		Dim typFMS_CashReceiptsHeader As New cls_FMS_CashReceiptsHeader

		Try
			'Get the CashReceiptsHeader record identified with the passed ID
			typFMS_CashReceiptsHeader = GetFMS_CashReceiptsHeader(" WHERE [ID] = " & lFMS_CashReceiptsHeaderID, typConnection)

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
		GetFMS_CashReceiptsHeader = typFMS_CashReceiptsHeader
	End Function

	''' <summary>
	''' Runs the query and fills the object from row 0 only, so a clause that matches several rows
	''' returns the first row the database gives back. When the Australia bookkeeper module is
	''' installed, it also loads any withholding tax form linked to this receipt's ID.
	''' </summary>
	Public Shared Function GetFMS_CashReceiptsHeader(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_CashReceiptsHeader
		Dim typFMS_CashReceiptsHeader As New cls_FMS_CashReceiptsHeader
		Dim sSQL As String

		Try
			sSQL = ""

			'Get the sql to retrieve the CashReceiptsHeader record with the paased search criterua
			sSQL = GetSQL_FMS_CashReceiptsHeader(typConnection, sSearchClause)

			'Populate the box
			typFMS_CashReceiptsHeader = Populate_FMS_CashReceiptsHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

			'check if Australia module is installed before get withholding tax firm details
			If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.BOOKKEEPER_AU, typConnection, False) Then
				With typFMS_CashReceiptsHeader
					'Get the WHT Form if there is any
					.WithholdingTaxForm = clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(eWTReferenceType.Debtor_CashReceipt, .ID, typConnection)

					' An ID above zero means a form was found, and both flags are then set to Yes;
					' otherwise they keep the object's defaults.
					If .WithholdingTaxForm.ID > 0 Then
						' Set flag
						._IsWithholdingTax = YesNoType.Yes
						._WasWithholdingTax = YesNoType.Yes
					End If

				End With
			End If

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
		GetFMS_CashReceiptsHeader = typFMS_CashReceiptsHeader
	End Function

	''' <summary>
	''' Returns an UPDATE that changes only IsDistributed on one row. ynValue is joined in as text,
	''' which relies on Option Strict Off.
	''' </summary>
	Public Shared Function GetSQL_UpdateCashReceiptDistributedFlag(ByVal lCashReceiptID As Long, ByVal ynValue As YesNoType, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String

		sSQL = ""
		Try
			sSQL = " UPDATE [FMS_CashReceiptsHeader] "
			sSQL &= " SET "
			sSQL &= " [IsDistributed] = " & ynValue & " "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & lCashReceiptID & " " & vbCrLf
		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try
		GetSQL_UpdateCashReceiptDistributedFlag = sSQL
	End Function

#End Region

#Region " IDisposable Support "
	''' <summary>
	''' Guards Dispose so later calls do nothing more. The class holds no resources, so the
	''' disposing branch is empty.
	''' </summary>
	Private disposedValue As Boolean = False
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then

			End If
		End If
		Me.disposedValue = True
	End Sub
	''' <summary>
	''' Calls the overload with True and then suppresses finalization, following the usual
	''' IDisposable pattern.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region
End Class
