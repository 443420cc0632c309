''' <summary>Finance, aged trial balances: what each debtor or creditor owes at a period's end, by the age of the documents; on the stand-in database.</summary>
Public Class AgedBalanceTests

    ''' <summary>The GL periods November 2025 to April 2026 in one year; returns their IDs by YYYYMM.</summary>
    Private Shared Function AddPeriods(ByVal typConnection As clsConnectionVars) As Dictionary(Of String, Long)
        Dim dicPeriods As New Dictionary(Of String, Long)
        Dim dteStart As Date = #11/1/2025#
        ' Six months from 1 November 2025: iCtr 0 gives 202511 and iCtr 5 gives 202604. That is
        ' one period past the March period the tests report on, so a later posting can be shown to
        ' be left out.
        For iCtr As Integer = 0 To 5
            Dim sPeriod As String = dteStart.ToString("yyyyMM")
            ' Each period ends the day before the next begins. For example, 1 November plus a
            ' month less a day is 30 November. All six periods share YearID 1.
            Assert.True(clsGL_Calendar.InsertFMS_GL_Calendar(New cls_FMS_GL_Calendar With {.YearID = 1, .GLPeriod = sPeriod, .PeriodStartDate = dteStart, .PeriodEndDate = dteStart.AddMonths(1).AddDays(-1), .PeriodName = sPeriod, .PeriodShortName = sPeriod}, typConnection))
            ' Identity is read straight after the insert, before any other statement runs, so it
            ' returns this period's new ID.
            dicPeriods(sPeriod) = typConnection.dbcConnector.Identity()
            dteStart = dteStart.AddMonths(1)
        Next
        Return dicPeriods
    End Function

    ''' <summary>Posts an amount against a document (document type 1) of an account in the given ledger.</summary>
    Private Shared Sub Post(ByVal typConnection As clsConnectionVars, ByVal sLedger As String, ByVal sAccountColumn As String, ByVal lAccountID As Long, ByVal lDocumentID As Long, ByVal lPeriodID As Long, ByVal decAmount As Decimal)
        Dim colParameters As New Hashtable From {{"@AccountID", lAccountID}, {"@DocumentID", lDocumentID}, {"@PeriodID", lPeriodID}, {"@Amount", decAmount}}
        ' The ledger and account column go into the SQL text as names, because parameters carry
        ' only values. The account, document, period and amount go in as parameters.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [" & sLedger & "] ([" & sAccountColumn & "], [DocumentTypeID], [DocumentReferenceID], [GLPeriodID], [TransactionAmount]) VALUES (@AccountID, 1, @DocumentID, @PeriodID, @Amount)", colParameters))
    End Sub

    <Fact>
    Public Sub DebtorsBalanceIsAgedByThePeriodEachDocumentWasFirstPostedIn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicPeriods As Dictionary(Of String, Long) = AddPeriods(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D001', 'Acme Stores')"))
        Dim lDebtorID As Long = typConnection.dbcConnector.Identity()
        ' November's invoice of 100 less 40 paid in March; February's 200; March's 50; April's 70 comes after the period.
        Post(typConnection, "FMS_DebtorTransaction", "DebtorID", lDebtorID, 1, dicPeriods("202511"), 100)
        ' This payment shares document 1 with November's invoice, so it lowers that document's
        ' balance rather than standing as a current amount.
        Post(typConnection, "FMS_DebtorTransaction", "DebtorID", lDebtorID, 1, dicPeriods("202603"), -40)
        Post(typConnection, "FMS_DebtorTransaction", "DebtorID", lDebtorID, 2, dicPeriods("202602"), 200)
        Post(typConnection, "FMS_DebtorTransaction", "DebtorID", lDebtorID, 3, dicPeriods("202603"), 50)
        ' Posted in April, after the 202603 period, so it counts in neither the balance nor any
        ' age bucket.
        Post(typConnection, "FMS_DebtorTransaction", "DebtorID", lDebtorID, 4, dicPeriods("202604"), 70)

        Dim rowAgeing As DataRow = Assert.Single(clsDebtorTransaction.GetAgeings(lDebtorID, "202603", False, typConnection).Tables(0).Rows)

        ' Document 1 nets 100 - 40 = 60 and is aged from November, four periods before March, so
        ' it lands in 120Days. Document 2's 200 is one period old, so 30Days. Document 3's 50 is
        ' Current. The balance is 60 + 200 + 50 = 310.
        Assert.Equal(310D, CDec(rowAgeing("Balance")))
        Assert.Equal(50D, CDec(rowAgeing("Current")))
        Assert.Equal(200D, CDec(rowAgeing("30Days")))
        Assert.Equal(0D, CDec(rowAgeing("60Days")))
        Assert.Equal(0D, CDec(rowAgeing("90Days")))
        Assert.Equal(60D, CDec(rowAgeing("120Days")))
        ' A month earlier the February invoice is current and November's is still 90 days old.
        rowAgeing = clsDebtorTransaction.GetAgeings(lDebtorID, "202602", False, typConnection).Tables(0).Rows(0)
        Assert.Equal(200D, CDec(rowAgeing("Current")))
        ' The March payment falls after February, so all of November's 100 remains. November to
        ' February is three periods.
        Assert.Equal(100D, CDec(rowAgeing("90Days")))
        ' An empty message history shows that no call reported an error through the connection's
        ' handler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CreditorsBalanceIsAgedTheSameWay()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicPeriods As Dictionary(Of String, Long) = AddPeriods(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('C001', 'Bolt Supplies')"))
        Dim lCreditorID As Long = typConnection.dbcConnector.Identity()
        Post(typConnection, "FMS_CreditorTransaction", "CreditorID", lCreditorID, 1, dicPeriods("202601"), 300)
        Post(typConnection, "FMS_CreditorTransaction", "CreditorID", lCreditorID, 2, dicPeriods("202603"), 80)

        Dim rowAgeing As DataRow = Assert.Single(clsCreditorTransaction.GetAgeings(lCreditorID, "202603", typConnection).Tables(0).Rows)

        Assert.Equal(380D, CDec(rowAgeing("Balance")))
        Assert.Equal(80D, CDec(rowAgeing("Current")))
        ' January to March is two periods, so 300 falls in 60Days. March's 80 is Current, and the
        ' balance is 300 + 80 = 380.
        Assert.Equal(300D, CDec(rowAgeing("60Days")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CreditorsMovementsOfAPeriodAreReadByItsName()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicPeriods As Dictionary(Of String, Long) = AddPeriods(typConnection)
        Dim colParameters As New Hashtable From {{"@March", dicPeriods("202603")}, {"@February", dicPeriods("202602")}}
        ' The movement rows are inserted for creditor ID 5 directly, with no Creditor row added
        ' first.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorMonthlyMovement] ([CreditorID], [GLPeriodID], [MTDInvoices], [MTDPayments], [MTDCredits]) VALUES (5, @March, 500, -300, -20)", colParameters))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorMonthlyMovement] ([CreditorID], [GLPeriodID], [MTDInvoices]) VALUES (5, @February, 90)", colParameters))

        ' The period is passed by its name, 202603, and the call finds the March row from it
        ' rather than from the period ID.
        Dim typMovement As cls_CreditorMonthlyMovement = clsCreditorTransaction.GetMTDMovements(5, "202603", typConnection)

        Assert.Equal(500.0, typMovement.MTDInvoices)
        Assert.Equal(-300.0, typMovement.MTDPayments)
        Assert.Equal(-20.0, typMovement.MTDCredits)
        ' The February row sets only MTDInvoices, and 90 is read back through February's name.
        Assert.Equal(90.0, clsCreditorTransaction.GetMTDMovements(5, "202602", typConnection).MTDInvoices)
        ' The first withholding tax of a creditor in a period opens its row with that amount.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsCreditorMonthlyMovement.GetSQL_Save_MonthlyMovement(
            clsCreditorMonthlyMovement.GetUpdateMonthlyMovementAmount(6, dicPeriods("202603"), -15D, eCreditorUpdateMovementTypes.WithholdingTax, typConnection), typConnection)))
        ' Creditor 6 had no movement row before this save. Reading -15 back for 202603 shows the
        ' saved statement created one for March.
        Assert.Equal(-15.0, clsCreditorTransaction.GetMTDMovements(6, "202603", typConnection).MTDWithholdingTax)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
