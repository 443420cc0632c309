' Builds T-SQL text for the PurchaseOrder table: an insert of a new row, an update that rewrites a
' whole row by ID, a select of every column with a caller-supplied tail, and a guarded change of
' the financial status alone. No function runs anything. Each one returns a string that the caller
' executes, for example through typConnection.dbcConnector. The insert and update builders first
' set BuyExchangeRateOrig and OrigCurrencyID on the passed order, then read those fields into the
' statement. If building fails, every function returns an EXEC LogCriticalError statement instead,
' after passing the exception to the connection's chlHandler.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Partial Public Class clsPurchaseOrder
    Implements AdvancedTextBox.iGetDetails

#Region "Required PurchaseOrder Functions"
    ''' --------------------------------------------------
    ''' <summary>
    ''' Creates an SQL statement to insert the selected 'PurchaseOrder' record  
    ''' Note: this procedure will generate a TSQL error if a variable length field  
    ''' is too small to accept the corresponding data field.  It is recommended that  
    ''' the target fields be increased in size, based on the relevant configuration  
    ''' of the source table.
    ''' </summary>
    ''' <example>
    ''' <code>
    ''' Dim mySQL as string = mySQLFunctions.GetSQL_Insert_PurchaseOrder(typPurchaseOrder, typConnection)
    ''' Dim alResults as arraylist = typConnection.dbcConnector.GetDataIntoArrayList(mySQL,  ...
    ''' </code></example>
    ''' <param name="typPurchaseOrder">
    ''' Required.  A long user defined type, containing the values to be inserted the  
    ''' fields of a new 'PurchaseOrder' record. 
    ''' </param>
    ''' <param name="typConnection">
    ''' Required.  A class variable containing the connection settings.  Represented  
    ''' by the 'clsConnectionVars' class.  
    ''' </param>
    ''' <returns>String</returns>
    ''' <datetime>  22-Nov-06 15:53  </datetime>
    ''' --------------------------------------------------
    Public Shared Function GetSQL_Insert_PurchaseOrder(ByVal typPurchaseOrder As cls_PurchaseOrder, _
                                ByVal typConnection As clsConnectionVars, Optional ByVal sOrderNo As String = "") As String
        ' Starts empty and is replaced wholesale in the Catch, so a failure never returns
        ' half-built INSERT text.
        Dim strSQL As String = ""

        Try

            With typPurchaseOrder

                ' The insert always overwrites the originals with the current rate and currency,
                ' even if the caller set them. A new row therefore starts with BuyExchangeRateOrig
                ' = BuyExchangeRate and OrigCurrencyID = CurrencyID. These fields must be set
                ' before the values below are read.
                typPurchaseOrder.BuyExchangeRateOrig = typPurchaseOrder.BuyExchangeRate
                typPurchaseOrder.OrigCurrencyID = typPurchaseOrder.CurrencyID

                strSQL = " INSERT INTO [PurchaseOrder] "
                strSQL &= " ( "
                ' With VB string comparison, any non-empty sOrderNo is greater than "". An empty
                ' or Nothing sOrderNo leaves the OrderNo column out of the statement entirely.
                ' This test must stay paired with the matching test in the VALUES list, or the
                ' column and value counts differ.
                If sOrderNo > "" Then
                    strSQL &= "  [OrderNo], "
                End If
                ' BackOrderNo has no leading comma because it can be the first column. When
                ' OrderNo is present, the comma comes from the OrderNo text just above.
                strSQL &= " [BackOrderNo] "
                strSQL &= ", [PrincipalID] "
                strSQL &= ", [SupplierID] "
                strSQL &= ", [SupplierManFlag] "
                strSQL &= ", [SupplierName] "
                strSQL &= ", [SupplierAddressID] "
                strSQL &= ", [SupplierSenderReceiverID] "
                strSQL &= ", [SupplierContact] "
                strSQL &= ", [SupplierTelephone] "
                strSQL &= ", [SupplierFax] "
                strSQL &= ", [WarehouseID] "
                strSQL &= ", [ReceiverManFlag] "
                strSQL &= ", [ReceiverName] "
                strSQL &= ", [ReceiverAddressID] "
                strSQL &= ", [ReceiverContact] "
                strSQL &= ", [ReceiverTelephone] "
                strSQL &= ", [OrderDate] "
                strSQL &= ", [DateWanted] "
                strSQL &= ", [AllowEarlyFlag] "
                strSQL &= ", [AllowBackorderFlag] "
                strSQL &= ", [ShipVia] "
                strSQL &= ", [CustomerOrderID] "
                strSQL &= ", [Reference] "
                strSQL &= ", [OrderTypeID] "
                strSQL &= ", [EnteredByID] "
                strSQL &= ", [PrintedFlag] "
                strSQL &= ", [CurrencyID] "
                strSQL &= ", [BuyExchangeRate] "
                strSQL &= ", [BuyExchangeRateOrig] "
                ' This column is unbracketed, unlike its neighbours. It still pairs with the
                ' OrigCurrencyID value at the same position below.
                strSQL &= ", OrigCurrencyID "
                strSQL &= ", [StatusID] "
                strSQL &= ", [FinancialStatusID] "
                strSQL &= ", [ETADate] "
                strSQL &= ", [Instructions] "
                strSQL &= ", [OrderNotes] "
                strSQL &= ", [DeliveryDocketNo] "
                strSQL &= ", [ReceiptDate] "
                strSQL &= ", [ReceiptedByID] "
                strSQL &= ", [ReceiptNotes] "
                strSQL &= ", [SubTotal] "
                strSQL &= ", [TotalExtraCharges] "
                strSQL &= ", [Tax] "
                strSQL &= ", [TotalAmount] "
                strSQL &= ", [LocalSubTotal] "
                strSQL &= ", [LocalTotalExtraCharges] "
                strSQL &= ", [LocalTax] "
                strSQL &= ", [LocalTotalAmount] "
                strSQL &= ", [LastUpdatedByID] "
                strSQL &= ", [LastUpdated] "
                strSQL &= ", [ChargeZoneID] "
                strSQL &= ", [OverseasOrder] "
                strSQL &= ", [InvoiceID] "
                strSQL &= ", [MaxNumberUsed] "
                strSQL &= ", [ExtMovementFlag] "
                strSQL &= ", [AuthorisedByID] "
                strSQL &= ", [ExportedDate] "
                strSQL &= ", [CostsNotUpdated] "
                strSQL &= ", [IncotermID] "
                strSQL &= ", [CostPort] "
                strSQL &= ", [PaymentTermsID] "
                strSQL &= ", [SalesOrderID] "
                strSQL &= ", [DateCreated] "
                strSQL &= ", [IsReCalcExchangeRate] "
                strSQL &= ", [ExpectedCartons] "
                strSQL &= ", [AllowReceiptByCarton] "
                strSQL &= ", [TotalCartons] "
                ' ActualReceiptDate is listed only for receipts. Its value is added under the same
                ' _IsReceipt test at the end of VALUES, so both lists grow together.
                If typPurchaseOrder._IsReceipt Then
                    strSQL &= ", [ActualReceiptDate] "
                End If
                strSQL &= " ) "

                ' Values are matched to columns by position only. Any column added, removed or
                ' reordered above needs the same change at the same place in this list.
                strSQL &= " VALUES "
                strSQL &= " ( "
                If sOrderNo > "" Then
                    ' The caller's order number goes through Str2SQL like the other text fields.
                    ' The trailing comma joins it to BackOrderNo, which follows.
                    strSQL &= typConnection.dbcConnector.Str2SQL(sOrderNo) & "  , "
                End If

                ' Text fields go through Str2SQL and dates through Date2SQL. IDs, amounts, rates
                ' and the 1 Char flags are concatenated as the plain CStr text of the field.
                strSQL &= " " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
                strSQL &= ", " & CStr(.PrincipalID)
                strSQL &= ", " & CStr(.SupplierID)
                strSQL &= ", " & CStr(.SupplierManFlag) '1 Char
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SupplierName)
                strSQL &= ", " & CStr(.SupplierAddressID)
                strSQL &= ", " & CStr(.SupplierSenderReceiverID)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SupplierContact)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SupplierTelephone)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SupplierFax)
                strSQL &= ", " & CStr(.WarehouseID)
                strSQL &= ", " & CStr(.ReceiverManFlag) '1 Char
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
                strSQL &= ", " & CStr(.ReceiverAddressID)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiverContact)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephone)
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateWanted)
                strSQL &= ", " & CStr(.AllowEarlyFlag) '1 Char
                strSQL &= ", " & CStr(.AllowBackorderFlag) '1 Char
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ShipVia)
                strSQL &= ", " & CStr(.CustomerOrderID)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                strSQL &= ", " & CStr(.OrderTypeID)
                strSQL &= ", " & CStr(.EnteredByID)
                strSQL &= ", " & CStr(.PrintedFlag) '1 Char
                strSQL &= ", " & CStr(.CurrencyID)
                ' Takes the rate that was copied into BuyExchangeRateOrig at the top, so on insert
                ' these two values are always the same.
                strSQL &= ", " & CStr(.BuyExchangeRate)
                strSQL &= ", " & CStr(.BuyExchangeRateOrig)
                strSQL &= ", " & CStr(.OrigCurrencyID)
                strSQL &= ", " & CStr(.StatusID)
                strSQL &= ", " & CStr(.FinancialStatusID)
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ETADate)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Instructions)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.OrderNotes)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DeliveryDocketNo)
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ReceiptDate)
                strSQL &= ", " & CStr(.ReceiptedByID)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiptNotes)
                strSQL &= ", " & CStr(.SubTotal)
                strSQL &= ", " & CStr(.TotalExtraCharges)
                strSQL &= ", " & CStr(.Tax)
                strSQL &= ", " & CStr(.TotalAmount)
                strSQL &= ", " & CStr(.LocalSubTotal)
                strSQL &= ", " & CStr(.LocalTotalExtraCharges)
                strSQL &= ", " & CStr(.LocalTax)
                strSQL &= ", " & CStr(.LocalTotalAmount)
                strSQL &= ", " & CStr(.LastUpdatedByID)
                ' LastUpdated comes from the server clock at execution, not from the order's
                ' LastUpdated field. The update builder, by contrast, writes the field's value.
                strSQL &= ", Getdate() "
                strSQL &= ", " & CStr(.ChargeZoneID)
                strSQL &= ", " & CStr(.OverseasOrder) '1 Char
                strSQL &= ", " & CStr(.InvoiceID)
                strSQL &= ", " & CStr(.MaxNumberUsed)
                strSQL &= ", " & CStr(.ExtMovementFlag) '1 Char
                strSQL &= ", " & CStr(.AuthorisedByID)
                ' ExportedDate is set only here. The update builder never writes this column, so
                ' later updates leave it as stored.
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ExportedDate)
                strSQL &= ", " & CStr(.CostsNotUpdated)
                strSQL &= ", " & CStr(.IncotermID)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CostPort)
                strSQL &= ", " & CStr(.PaymentTermsID)
                strSQL &= ", " & CStr(.SalesOrderID)
                ' DateCreated is also stamped by the server here. Updates instead write back
                ' whatever DateCreated the order object holds.
                strSQL &= ", GETDATE()"
                strSQL &= ", " & CStr(.IsReCalcExchangeRate)
                strSQL &= ", " & CStr(.ExpectedCartons)
                strSQL &= ", " & CStr(.AllowReceiptByCarton)
                strSQL &= ", " & CStr(.TotalCartons)
                ' Receipt case: a ReceiptDate whose date part equals the client's Today gets the
                ' server's current time. Any other day gets the value DateEndofDay returns for
                ' that ReceiptDate. For example, a receipt dated today at 09:00 stores GetDate(),
                ' and one dated last Monday stores DateEndofDay(last Monday).
                If typPurchaseOrder._IsReceipt Then
                    If .ReceiptDate.Date = Today Then
                        strSQL &= ", GetDate() "
                    Else
                        strSQL &= ", " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(.ReceiptDate, typConnection))
                    End If

                End If

                strSQL &= " ) "
            End With

        Catch ex As Exception
            ' On any exception the partial text is discarded. The returned statement calls
            ' LogCriticalError with this method's name, GetSQL_Insert_PurchaseOrder, so a caller
            ' that executes the result records the failure instead of inserting.
            strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            ' The handler is told after strSQL is replaced, so the fallback statement is set even
            ' if the handler shows a critical message box.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Callers cannot tell success from failure by an empty string. On failure they receive the
        ' LogCriticalError statement.
        Return strSQL

    End Function
    ''' --------------------------------------------------
    ''' <summary>
    ''' Creates an SQL statement to update the selected 'PurchaseOrder' record  
    ''' Note: this procedure will generate a TSQL error if a  
    ''' variable length field is too small to accept the corresponding data  
    ''' field.  It is recommended that the target fields be increased in  
    ''' size, based on the relevant configuration of the source table.
    ''' </summary>
    ''' <example>
    ''' <code>
    ''' Dim mySQL as string = mySQLFunctions.GetSQL_Update_PurchaseOrder(typPurchaseOrder, typConnection)
    ''' Dim alResults as arraylist = typConnection.dbcConnector.GetDataIntoArrayList(mySQL,  ...
    ''' </code></example>
    ''' <param name="typPurchaseOrder">
    ''' Required.  A long user defined type, containing the values to be updated  
    ''' in the selected 'PurchaseOrder' record. 
    ''' </param>
    ''' <param name="typConnection">
    ''' Required.  A class variable containing the connection settings.  Represented  
    ''' by the 'clsConnectionVars' class.   
    ''' </param>
    ''' <returns>String</returns>
    ''' <datetime>  22-Nov-06 15:49  </datetime>
    ''' --------------------------------------------------
    Public Shared Function GetSQL_Update_PurchaseOrder(ByVal typPurchaseOrder As cls_PurchaseOrder, _
                                ByVal typConnection As clsConnectionVars) As String
        ' Same pattern as the insert: empty until built, replaced entirely on failure.
        Dim strSQL As String = ""

        Try

            With typPurchaseOrder

                ' Unlike the insert, the originals are kept once set and are reset only when
                ' either is zero. Both are then reset together, so the pair stays consistent. For
                ' example, with BuyExchangeRateOrig = 0, OrigCurrencyID = 3, CurrencyID = 5 and
                ' BuyExchangeRate = 1.2, both originals become 1.2 and 5.
                If .BuyExchangeRateOrig = 0 Or .OrigCurrencyID = 0 Then
                    .BuyExchangeRateOrig = .BuyExchangeRate
                    .OrigCurrencyID = .CurrencyID
                End If

                ' Every listed column is overwritten from the object, so the order must hold the
                ' row's full current values, such as a row read with GetSQL_PurchaseOrder.
                ' Otherwise fields left at their defaults replace stored data.
                strSQL = " UPDATE [PurchaseOrder] "
                strSQL &= " SET "
                ' OrderNo is always written here, unlike the optional OrderNo of the insert. An
                ' object whose OrderNo was never loaded would overwrite the stored number.
                strSQL &= " [OrderNo] = " & typConnection.dbcConnector.Str2SQL(.OrderNo)
                strSQL &= ", [BackOrderNo] = " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
                strSQL &= ", [PrincipalID] = " & CStr(.PrincipalID)
                strSQL &= ", [SupplierID] = " & CStr(.SupplierID)
                strSQL &= ", [SupplierManFlag] = " & CStr(.SupplierManFlag) '1 Char
                strSQL &= ", [SupplierName] = " & typConnection.dbcConnector.Str2SQL(.SupplierName)
                strSQL &= ", [SupplierAddressID] = " & CStr(.SupplierAddressID)
                strSQL &= ", [SupplierSenderReceiverID] = " & CStr(.SupplierSenderReceiverID)
                strSQL &= ", [SupplierContact] = " & typConnection.dbcConnector.Str2SQL(.SupplierContact)
                strSQL &= ", [SupplierTelephone] = " & typConnection.dbcConnector.Str2SQL(.SupplierTelephone)
                strSQL &= ", [SupplierFax] = " & typConnection.dbcConnector.Str2SQL(.SupplierFax)
                strSQL &= ", [WarehouseID] = " & CStr(.WarehouseID)
                strSQL &= ", [ReceiverManFlag] = " & CStr(.ReceiverManFlag) '1 Char
                strSQL &= ", [ReceiverName] = " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
                strSQL &= ", [ReceiverAddressID] = " & CStr(.ReceiverAddressID)
                strSQL &= ", [ReceiverContact] = " & typConnection.dbcConnector.Str2SQL(.ReceiverContact)
                strSQL &= ", [ReceiverTelephone] = " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephone)
                strSQL &= ", [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                strSQL &= ", [DateWanted] = " & typConnection.dbcConnector.Date2SQL(.DateWanted)
                strSQL &= ", [AllowEarlyFlag] = " & CStr(.AllowEarlyFlag) '1 Char
                strSQL &= ", [AllowBackorderFlag] = " & CStr(.AllowBackorderFlag) '1 Char
                strSQL &= ", [ShipVia] = " & typConnection.dbcConnector.Str2SQL(.ShipVia)
                strSQL &= ", [CustomerOrderID] = " & CStr(.CustomerOrderID)
                strSQL &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                strSQL &= ", [OrderTypeID] = " & CStr(.OrderTypeID)
                strSQL &= ", [EnteredByID] = " & CStr(.EnteredByID)
                strSQL &= ", [PrintedFlag] = " & CStr(.PrintedFlag) '1 Char
                strSQL &= ", [CurrencyID] = " & CStr(.CurrencyID)
                strSQL &= ", [BuyExchangeRate] = " & CStr(.BuyExchangeRate)
                strSQL &= ", [BuyExchangeRateOrig] = " & CStr(.BuyExchangeRateOrig)
                strSQL &= ", OrigCurrencyID = " & CStr(.OrigCurrencyID)
                strSQL &= ", [StatusID] = " & CStr(.StatusID)
                strSQL &= ", [FinancialStatusID] = " & CStr(.FinancialStatusID)
                strSQL &= ", [ETADate] = " & typConnection.dbcConnector.Date2SQL(.ETADate)
                strSQL &= ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(.Instructions)
                strSQL &= ", [OrderNotes] = " & typConnection.dbcConnector.Str2SQL(.OrderNotes)
                strSQL &= ", [DeliveryDocketNo] = " & typConnection.dbcConnector.Str2SQL(.DeliveryDocketNo)
                strSQL &= ", [ReceiptDate] = " & typConnection.dbcConnector.Date2SQL(.ReceiptDate)
                strSQL &= ", [ReceiptedByID] = " & CStr(.ReceiptedByID)
                strSQL &= ", [ReceiptNotes] = " & typConnection.dbcConnector.Str2SQL(.ReceiptNotes)
                strSQL &= ", [SubTotal] = " & CStr(.SubTotal)
                strSQL &= ", [TotalExtraCharges] = " & CStr(.TotalExtraCharges)
                strSQL &= ", [Tax] = " & CStr(.Tax)
                strSQL &= ", [TotalAmount] = " & CStr(.TotalAmount)
                strSQL &= ", [LocalSubTotal] = " & CStr(.LocalSubTotal)
                strSQL &= ", [LocalTotalExtraCharges] = " & CStr(.LocalTotalExtraCharges)
                strSQL &= ", [LocalTax] = " & CStr(.LocalTax)
                strSQL &= ", [LocalTotalAmount] = " & CStr(.LocalTotalAmount)
                strSQL &= ", [LastUpdatedByID] = " & CStr(.LastUpdatedByID)
                ' LastUpdated is taken from the object, not the server clock. The caller must set
                ' it before building the statement if the row should show the time of this change.
                strSQL &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                strSQL &= ", [ChargeZoneID] = " & CStr(.ChargeZoneID)
                strSQL &= ", [OverseasOrder] = " & CStr(.OverseasOrder) '1 Char
                strSQL &= ", [InvoiceID] = " & CStr(.InvoiceID)
                strSQL &= ", [MaxNumberUsed] = " & CStr(.MaxNumberUsed)
                strSQL &= ", [ExtMovementFlag] = " & CStr(.ExtMovementFlag) '1 Char
                strSQL &= ", [AuthorisedByID] = " & CStr(.AuthorisedByID)
                strSQL &= ", [CostsNotUpdated] = " & CStr(.CostsNotUpdated)
                strSQL &= ", [IncotermID] = " & CStr(.IncotermID)
                strSQL &= ", [CostPort] = " & typConnection.dbcConnector.Str2SQL(.CostPort)
                strSQL &= ", [PaymentTermsID] = " & CStr(.PaymentTermsID)
                strSQL &= ", [SalesOrderID] = " & CStr(.SalesOrderID)

                ' DateCreated is rewritten from the object, so it keeps its stored value only if
                ' the object was loaded from the row.
                strSQL &= ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                strSQL &= ", [IsReCalcExchangeRate] = " & CStr(.IsReCalcExchangeRate)
                strSQL &= ", [ExpectedCartons] = " & CStr(.ExpectedCartons)
                strSQL &= ", [AllowReceiptByCarton] = " & CStr(.AllowReceiptByCarton)
                strSQL &= ", [TotalCartons] = " & CStr(.TotalCartons)
                ' ActualReceiptDate is changed only for receipts and is otherwise left as stored.
                ' The date rule matches the insert: today's ReceiptDate gives GetDate(), and any
                ' other date gives DateEndofDay of that date.
                If typPurchaseOrder._IsReceipt Then
                    If .ReceiptDate.Date = Today Then
                        strSQL &= ", [ActualReceiptDate] = GetDate() "
                    Else
                        strSQL &= ", [ActualReceiptDate] = " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(.ReceiptDate, typConnection))
                    End If
                End If

                ' The row is chosen by ID alone. An ID that matches no row yields a statement that
                ' runs and changes nothing.
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                ' ID is appended as its CStr text with no quoting, like the other numeric fields.
                strSQL &= CStr(.ID)
            End With

        Catch ex As Exception
            ' Failure returns the logging statement named after GetSQL_Update_PurchaseOrder, so
            ' executing it logs rather than updates.
            strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function
    ''' --------------------------------------------------
    ''' <summary>
    ''' Creates an SQL statement to return the 'PurchaseOrder' data
    ''' </summary>
    ''' <example>
    ''' <code>
    ''' Dim mySQL as string = mySQLFunctions.GetSQL_PurchaseOrder(typConnection)
    ''' Dim alResults as arraylist = typConnection.dbcConnector.GetDataIntoArrayList(mySQL,  ...
    ''' </code></example>
    ''' <param name="typConnection">
    ''' Required.  A class variable containing the connection settings.  Represented  
    ''' by the 'clsConnectionVars' class
    ''' </param>
    ''' <param name="sCondition">
    ''' Optional.  A string variable containing the condition that specifies the 'PurchaseOrder' 
    ''' record(s).
    ''' </param>
    ''' <returns>String</returns>
    ''' <datetime>  22-Nov-06 15:51  </datetime>
    ''' --------------------------------------------------
    Public Shared Function GetSQL_PurchaseOrder(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        ' Empty until built. Only the Catch can leave it as something other than the full SELECT.
        Dim strSQL As String = ""

        Try

            ' Reads every column that the insert or update builders write, plus ID and
            ' ActualReceiptDate, which are always returned even though only receipts set the
            ' latter.
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [OrderNo] "
            strSQL &= ", [BackOrderNo] "
            strSQL &= ", [PrincipalID] "
            strSQL &= ", [SupplierID] "
            strSQL &= ", [SupplierManFlag] "
            strSQL &= ", [SupplierName] "
            strSQL &= ", [SupplierAddressID] "
            strSQL &= ", [SupplierSenderReceiverID] "
            strSQL &= ", [SupplierContact] "
            strSQL &= ", [SupplierTelephone] "
            strSQL &= ", [SupplierFax] "
            strSQL &= ", [WarehouseID] "
            strSQL &= ", [ReceiverManFlag] "
            strSQL &= ", [ReceiverName] "
            strSQL &= ", [ReceiverAddressID] "
            strSQL &= ", [ReceiverContact] "
            strSQL &= ", [ReceiverTelephone] "
            strSQL &= ", [OrderDate] "
            strSQL &= ", [DateWanted] "
            strSQL &= ", [AllowEarlyFlag] "
            strSQL &= ", [AllowBackorderFlag] "
            strSQL &= ", [ShipVia] "
            strSQL &= ", [CustomerOrderID] "
            strSQL &= ", [Reference] "
            strSQL &= ", [OrderTypeID] "
            strSQL &= ", [EnteredByID] "
            strSQL &= ", [PrintedFlag] "
            strSQL &= ", [CurrencyID] "
            strSQL &= ", [BuyExchangeRate] "
            strSQL &= ", [BuyExchangeRateOrig] "
            strSQL &= ", [OrigCurrencyID] "
            strSQL &= ", [StatusID] "
            strSQL &= ", [FinancialStatusID] "
            strSQL &= ", [ETADate] "
            strSQL &= ", [Instructions] "
            strSQL &= ", [OrderNotes] "
            strSQL &= ", [DeliveryDocketNo] "
            strSQL &= ", [ReceiptDate] "
            strSQL &= ", [ReceiptedByID] "
            strSQL &= ", [ReceiptNotes] "
            strSQL &= ", [SubTotal] "
            strSQL &= ", [TotalExtraCharges] "
            strSQL &= ", [Tax] "
            strSQL &= ", [TotalAmount] "
            strSQL &= ", [LocalSubTotal] "
            strSQL &= ", [LocalTotalExtraCharges] "
            strSQL &= ", [LocalTax] "
            strSQL &= ", [LocalTotalAmount] "
            strSQL &= ", [LastUpdatedByID] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [ChargeZoneID] "
            strSQL &= ", [OverseasOrder] "
            strSQL &= ", [InvoiceID] "
            strSQL &= ", [MaxNumberUsed] "
            strSQL &= ", [ExtMovementFlag] "
            strSQL &= ", [AuthorisedByID] "
            strSQL &= ", [ExportedDate] "
            strSQL &= ", [CostsNotUpdated] "
            strSQL &= ", [IncotermID] "
            strSQL &= ", [CostPort] "
            strSQL &= ", [PaymentTermsID] "
            strSQL &= ", [SalesOrderID] "
            strSQL &= ", [DateCreated] "
            strSQL &= ", [IsRecalcExchangeRate] "
            strSQL &= ", [ExpectedCartons] "
            strSQL &= ", [AllowReceiptByCarton] "
            strSQL &= ", [TotalCartons] "
            strSQL &= ", [ActualReceiptDate] "
            ' The table name ends with a space, so sCondition can begin directly with WHERE or
            ' ORDER BY text.
            strSQL &= " FROM [PurchaseOrder] "
            ' sCondition is appended verbatim. An empty condition returns every PurchaseOrder row.
            ' For example, " WHERE ID = 120" gives "... FROM [PurchaseOrder]  WHERE ID = 120".
            strSQL &= sCondition

        Catch ex As Exception
            ' On failure the caller gets the LogCriticalError statement naming
            ' GetSQL_PurchaseOrder, not a SELECT, so executing it returns no order columns.
            strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function
#End Region

    ''' <summary>
    ''' Changes only FinancialStatusID, and only while the row still holds the expected old status.
    ''' If the status has already moved on, the statement matches zero rows and changes nothing. For
    ''' example, ID 120, new status 4 and existing status 2 give "UPDATE PurchaseOrder SET
    ''' FinancialStatusID = 4 WHERE ID = 120 AND FinancialStatusID = 2".
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseOrderFinStatus(ByVal lPurchaseOrderID As Long, _
                                                                ByVal lStatusID As Long, _
                                                                ByVal lExistStatusID As Long, _
                                                                ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            ' The Long arguments are joined as their plain text form, so the statement holds the
            ' numbers exactly as passed.
            strSQL = "UPDATE PurchaseOrder SET FinancialStatusID = " & lStatusID
            strSQL &= " WHERE ID = " & lPurchaseOrderID
            ' This extra condition is the guard. Dropping it would overwrite the status whatever
            ' its current value.
            strSQL &= " AND FinancialStatusID = " & lExistStatusID

        Catch ex As Exception
            ' Same fallback as the other builders: the caller gets a statement that logs the
            ' failure under this method's name instead of updating.
            strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The result is only text. Whether a row actually changed can be known only when the
        ' caller executes it.
        Return strSQL
    End Function

End Class
