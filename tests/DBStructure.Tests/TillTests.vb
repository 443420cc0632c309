''' <summary>Tills and their registers, floats and transactions; vouchers; loyalty customers and cards, on the stand-in database.</summary>
Public Class TillTests

    ''' <summary>An active till of warehouse 4; returns its ID.</summary>
    Friend Shared Function AddTill(ByVal typConnection As clsConnectionVars, ByVal sCode As String) As Long
        ' Each test gets its own database copy from TestDatabase.Connect, so only the code varies
        ' between tills. Warehouse 4 and Active are fixed here so the tests that read the till
        ' back can check those fields.
        Dim typTill As New cls_Till With {.Code = sCode, .Description = "Front counter", .WarehouseID = 4, .Active = DBConnector.YesNoType.Yes, .Created = New Date(2026, 8, 1)}
        Assert.True(clsTill.InsertTill(typTill, typConnection))
        ' Identity is read straight after InsertTill and before any other insert on the connector,
        ' so it stands for the till just added.
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub TillIsSavedAndItsCashBalanceMovesWithCashTaken()
        ' Connect with no arguments copies the template database, so the Till table starts empty
        ' and the cash balance checked below starts from zero.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTillID As Long = AddTill(typConnection, "T1")

        ' Two movements are applied: +25.5, then -5. The read-back expects 25.5 - 5 = 20.5, which
        ' shows that each call adds its amount to the stored balance rather than replacing it.
        Assert.True(clsTill.UpdateTillBalance(lTillID, 25.5D, False, typConnection))
        Assert.True(clsTill.UpdateTillBalance(lTillID, -5D, False, typConnection))
        Dim typRead As cls_Till = clsTill.GetTill(lTillID, typConnection)

        Assert.Equal("T1", typRead.Code)
        Assert.Equal(4L, typRead.WarehouseID)
        ' The balance is compared as a floating value, rounded to two decimal places, so 20.5
        ' matches even if the stored value carries a tiny binary error.
        Assert.Equal(20.5, typRead.CashBalance, 2)
        ' The code alone is found. Passing the till's own ID as the third argument excludes that
        ' row, so a record is never counted as a duplicate of itself.
        Assert.True(clsTill.IsExist_Till("T1", typConnection))
        Assert.False(clsTill.IsExist_Till("T1", typConnection, lTillID))
        ' An empty history means the handler recorded no error during any call above. Every test
        ' in the class ends with this check.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RegisterOpenedOnAMachineIsActiveAndSumsItsTakingsByTender()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTillID As Long = AddTill(typConnection, "T2")
        ' The register is active and on machine TILL-2. GetActiveTillRegister below looks it up by
        ' the till ID together with that machine name.
        Dim typRegister As New cls_TillRegister With {.TillID = lTillID, .MachineName = "TILL-2", .RegisterDateTime = New Date(2026, 8, 3, 8, 0, 0), .UserID = 1, .Active = DBConnector.YesNoType.Yes}

        ' InsertTillRegister fills typRegister.ID, which the transactions, the active lookup and
        ' the WHERE clause below all use.
        Assert.True(clsTillRegister.InsertTillRegister(typRegister, typConnection))
        ' This writes the register's own transaction. The lookup near the end finds it as the
        ' register's only row of TransactionType 1.
        Assert.True(clsTillTransaction.InsertRegisterTransaction(typRegister, typConnection))
        ' There are two takings of tender type 1 (12.5 and 7.25), and the next line adds one of
        ' tender type 2 (40). All three have TransactionType 2.
        For Each dAmount In {12.5, 7.25}
            Assert.True(clsTillTransaction.InsertTillTransaction(New cls_TillTransaction With {.TillID = lTillID, .TillRegisterID = typRegister.ID, .TransactionType = 2, .TenderType = 1, .Amount = dAmount, .TxnDateTime = New Date(2026, 8, 3, 9, 0, 0)}, False, typConnection))
        Next
        Assert.True(clsTillTransaction.InsertTillTransaction(New cls_TillTransaction With {.TillID = lTillID, .TillRegisterID = typRegister.ID, .TransactionType = 2, .TenderType = 2, .Amount = 40, .TxnDateTime = New Date(2026, 8, 3, 9, 5, 0)}, False, typConnection))

        Assert.Equal(typRegister.ID, clsTillRegister.GetActiveTillRegister(lTillID, "TILL-2", typConnection).ID)
        ' Summing tender type 1 gives 12.5 + 7.25 = 19.75. The 40 taken in tender type 2 is left
        ' out of this total.
        Assert.Equal(19.75D, clsTillTransaction.GetTillBalance_Register_TenderType(typRegister.ID, CType(1, EnumPOSPaymentType), typConnection))
        ' Only cash moves the till's drawer balance.
        Assert.Equal(19.75, clsTill.GetTill(lTillID, typConnection).CashBalance, 2)
        ' The takings are all TransactionType 2, so this WHERE clause can match only the register
        ' transaction written above.
        Assert.Equal(1, clsTillTransaction.GetTillTransaction(" WHERE [TillRegisterID] = " & typRegister.ID & " AND [TransactionType] = 1", typConnection).TransactionType)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RegisteringATillAgainClosesItsEarlierRegister()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTillID As Long = AddTill(typConnection, "T5")
        ' The two registers share the same till and machine; the second one opens a day later.
        Dim typFirst As New cls_TillRegister With {.TillID = lTillID, .MachineName = "TILL-5", .RegisterDateTime = New Date(2026, 8, 3, 8, 0, 0), .UserID = 1, .Active = DBConnector.YesNoType.Yes}
        Dim typSecond As New cls_TillRegister With {.TillID = lTillID, .MachineName = "TILL-5", .RegisterDateTime = New Date(2026, 8, 4, 8, 0, 0), .UserID = 1, .Active = DBConnector.YesNoType.Yes}

        Assert.True(clsTillRegister.InsertTillRegister(typFirst, typConnection))
        ' After this insert, the first register reads back with Active set to No, and the active
        ' lookup returns only the second register.
        Assert.True(clsTillRegister.InsertTillRegister(typSecond, typConnection))

        Assert.Equal(DBConnector.YesNoType.No, clsTillRegister.GetTillRegister(typFirst.ID, typConnection).Active)
        Assert.Equal(typSecond.ID, clsTillRegister.GetActiveTillRegister(lTillID, "TILL-5", typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TillSettingsWithLineFeedEndingsFindTheTill()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTillID As Long = AddTill(typConnection, "T6")
        Dim lFoundTillID As Long

        ' The settings text uses bare line feeds instead of CR+LF. The till found from its
        ' [TillID] entry comes back through the ByRef argument lFoundTillID.
        clsTillRegister.GetSettings("[TillID]=" & lTillID & vbLf & "[MachineName]=" & Environment.MachineName & vbLf, lFoundTillID, typConnection)

        Assert.Equal(lTillID, lFoundTillID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CashTakenWhereTheDecimalSeparatorIsACommaIsSavedAndMovesTheTillBalance()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTillID As Long = AddTill(typConnection, "T7")
        ' The caller's culture is saved first, so that it can be restored in Finally even if the
        ' insert throws.
        Dim cltSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The de-DE culture writes decimals with a comma, so 12.5 would format as 12,5 under it.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' No register is inserted in this test; the ID 8 only tags the row so the WHERE clause
            ' below can find it.
            Assert.True(clsTillTransaction.InsertTillTransaction(New cls_TillTransaction With {.TillID = lTillID, .TillRegisterID = 8, .TransactionType = 2, .TenderType = 1, .Amount = 12.5, .TxnDateTime = New Date(2026, 8, 3, 9, 0, 0)}, False, typConnection))
        Finally
            ' The culture is restored before the assertions run, so they and any later code run
            ' under the original culture.
            Threading.Thread.CurrentThread.CurrentCulture = cltSaved
        End Try

        ' Both the stored amount and the till balance read back as 12.5, which shows the comma
        ' culture did not change the value that was written.
        Assert.Equal(12.5, clsTillTransaction.GetTillTransaction(" WHERE [TillRegisterID] = 8", typConnection).Amount, 2)
        Assert.Equal(12.5, clsTill.GetTill(lTillID, typConnection).CashBalance, 2)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FloatCountedIntoARegisterIsListedByRegister()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' There are two rows for register 6 (3 × 20 = 60 and 4 × 5 = 20) and one for register 7 (1
        ' × 5 = 5). The WHERE filter below must leave out register 7's row.
        For Each typFloat In {New cls_TillRegisterFloat With {.TillRegisterID = 6, .PaymentMethodID = 1, .DenominationID = 20, .Quantity = 3, .Amount = 60, .Reference = "Open"},
                              New cls_TillRegisterFloat With {.TillRegisterID = 6, .PaymentMethodID = 1, .DenominationID = 5, .Quantity = 4, .Amount = 20, .Reference = "Open"},
                              New cls_TillRegisterFloat With {.TillRegisterID = 7, .PaymentMethodID = 1, .DenominationID = 5, .Quantity = 1, .Amount = 5, .Reference = "Open"}}
            Assert.True(clsTillRegisterFloat.InsertTillRegisterFloat(typFloat, typConnection))
        Next

        Dim lstFloat As List(Of cls_TillRegisterFloat) = clsTillRegisterFloat.GetTillRegisterFloatList(" WHERE [TillRegisterID] = 6", typConnection)

        ' Register 6 sums to 60 + 20 = 80. If register 7's row had been included, the sum would be
        ' 85.
        Assert.Equal(80D, lstFloat.Sum(Function(f) f.Amount))
        ' Whichever row is listed first, it becomes 2 of quantity and 40 in amount. Reading it
        ' back by its ID shows the update was stored.
        lstFloat(0).Quantity = 2
        lstFloat(0).Amount = 40
        Assert.True(clsTillRegisterFloat.UpdateTillRegisterFloat(lstFloat(0), typConnection))
        Assert.Equal(40D, clsTillRegisterFloat.GetTillRegisterFloat(lstFloat(0).ID, typConnection).Amount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub VoucherSoldIsActivatedAtItsValueAndCancelledWithItsBalanceWrittenOff()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The voucher is stored inactive with a value of 50, so the activation below is what sets
        ' its remaining value.
        Dim typVoucher As New cls_Vouchers With {.VoucherNo = "V100", .VoucherValue = 50, .IssueDate = New Date(2026, 8, 1), .ExpiryDate = New Date(2027, 8, 1), .Active = DBConnector.YesNoType.No}
        Assert.True(clsVouchers.InsertVouchers(typVoucher, typConnection))

        ' Activation against sales order 77 sets RemainingValue to the voucher's value of 50. It
        ' also logs an Activated transaction whose TxnTypeID is the order ID, 77.
        Assert.True(clsVouchers.ActivateVoucher(typVoucher.ID, New cls_SalesOrder With {.ID = 77}, False, typConnection))
        Dim typActive As cls_Vouchers = clsVouchers.GetVouchers(typVoucher.ID, typConnection)
        Assert.Equal(50, typActive.RemainingValue, 2)
        Assert.True(clsVouchers.IsExist_Vouchers("V100", typConnection))
        Assert.Equal(77L, clsVoucherTxn.GetVoucherTxn(" WHERE [VoucherID] = " & typVoucher.ID & " AND [TxnType] = " & CInt(eVoucherTxnType.Activated), typConnection).TxnTypeID)

        Assert.True(clsVouchers.CancelVoucher(typVoucher.ID, typConnection))
        Dim typCancelled As cls_Vouchers = clsVouchers.GetVouchers(typVoucher.ID, typConnection)
        ' Cancelling prefixes the number with X and sets RemainingValue to 0. It logs a Cancelled
        ' transaction of -50, which writes off the whole remaining balance.
        Assert.Equal("XV100", typCancelled.VoucherNo)
        Assert.Equal(0, typCancelled.RemainingValue, 2)
        Assert.Equal(-50, clsVoucherTxn.GetVoucherTxn(" WHERE [VoucherID] = " & typVoucher.ID & " AND [TxnType] = " & CInt(eVoucherTxnType.Cancelled), typConnection).TxnValue, 2)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LoyaltyCustomerIsSavedWithACardAndDeactivated()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typCustomer As New cls_LoyaltyCustomer With {.Code = "L001", .FirstName = "Ada", .Surname = "Byron", .Points = 120, .Active = DBConnector.YesNoType.Yes}
        Assert.True(clsLoyaltyCustomer.InsertLoyaltyCustomer(typCustomer, typConnection))
        ' Single fails the test unless the Code filter matches exactly one row. The ID of that row
        ' is then used for the card and the lookups below.
        Dim typRead As cls_LoyaltyCustomer = clsLoyaltyCustomer.GetLoyaltyCustomerList(" WHERE [Code] = 'L001'", typConnection).Single()
        ' The card is tied to the customer through LoyaltyCustomerID. It is found again below by
        ' its barcode.
        Assert.True(clsLoyaltyCustomerCard.InsertLoyaltyCustomerCard(New cls_LoyaltyCustomerCard With {.LoyaltyCustomerID = typRead.ID, .Barcode = "9300000000017", .StatusID = 1}, typConnection))

        Assert.Equal("Byron", clsLoyaltyCustomer.GetLoyaltyCustomer(typRead.ID, typConnection).Surname)
        Assert.Equal(120L, typRead.Points)
        Assert.Equal(typRead.ID, clsLoyaltyCustomerCard.GetLoyaltyCustomerCard(" WHERE [Barcode] = '9300000000017'", typConnection).LoyaltyCustomerID)
        Assert.True(clsLoyaltyCustomerCard.IsExist_LoyaltyCustomerCard("9300000000017", typConnection))
        Assert.True(clsLoyaltyCustomer.IsExist_LoyaltyCustomer("L001", typConnection))

        ' SetActive(False) leaves the row in place: the read-back still finds the customer, now
        ' with Active set to No.
        Assert.True(clsLoyaltyCustomer.SetActive(typRead.ID, False, typConnection))
        Assert.Equal(DBConnector.YesNoType.No, clsLoyaltyCustomer.GetLoyaltyCustomer(typRead.ID, typConnection).Active)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
