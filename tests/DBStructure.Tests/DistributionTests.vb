''' <summary>Finance, GL distributions: the documents of a subledger gathered into one journal for the general ledger; on the stand-in database.</summary>
Public Class DistributionTests

    ''' <summary>
    ''' The open GL period of this month (distribution journals are dated now), and the journal types, review status and
    ''' folio number a distribution journal takes.
    ''' </summary>
    Private Shared Function AddDistributionSetUp(ByVal typConnection As clsConnectionVars) As Long
        Dim lOpenID As Long = AddParam(typConnection, "GL_PERIOD_STATUS", "OPEN", eGL_Period_Status.OPEN)
        Dim dteStart As New Date(Today.Year, Today.Month, 1)
        Assert.True(clsGL_Calendar.InsertFMS_GL_Calendar(New cls_FMS_GL_Calendar With {.YearID = 1, .GLPeriod = dteStart.ToString("yyyyMM"), .PeriodStartDate = dteStart,
            .PeriodEndDate = dteStart.AddMonths(1).AddSeconds(-1), .PeriodName = "This month", .PeriodShortName = "Now", .PeriodStatusID = lOpenID,
            .DebtorsInvoicingStatusID = lOpenID, .CreditorsInvoicesStatusID = lOpenID, .CreditorStatusID = lOpenID, .DebtorStatusID = lOpenID}, typConnection))
        Dim lPeriodID As Long = typConnection.dbcConnector.Identity()
        AddParam(typConnection, "JOURNAL_TYPE", "DIST", 8)
        AddParam(typConnection, "JOURNAL_TYPE", "CJNL", 13)
        AddParam(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", "ENTERED", eJournalReviewProcessStatus.Entered)
        AddAutoNumber(typConnection, "PRE_JOURNAL", "FMS_JournalHeader", "FolioNo", "F")
        Return lPeriodID
    End Function

    <Fact>
    Public Sub SupplierInvoicesAreDistributedIntoOneJournalWithALinePerAccount()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID As Long = AddDistributionSetUp(typConnection)
        Dim lDocTypeID As Long = AddParam(typConnection, "DOCUMENT_REF_TYPE", "CINV", eDocumentReferenceType.Creditor_Invoice)
        AddAutoNumber(typConnection, "CREDITOR_INVOICE", "FMS_CreditorInvoice", "InvoiceNo", "CI")
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('C001', 'Bolt Supplies')"))
        Dim lCreditorID As Long = typConnection.dbcConnector.Identity()
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        Dim lFreightID As Long = LedgerTests.AddGLAccount(typConnection, "6200")
        Dim lCreditorsID As Long = LedgerTests.AddGLAccount(typConnection, "2100")
        For Each decAmount As Decimal In {100D, 40D}
            Dim typInvoice As New cls_FMS_CreditorInvoice With {.CreditorID = lCreditorID, .InvoiceRef = "SUP-" & decAmount, .InvoiceDate = Today, .DueDate = Today.AddDays(30),
                .GrossAmount = decAmount, .NettAmount = decAmount, .ExchangeRate = 1, .GLPeriodID = lPeriodID, ._AutoInvoiceNo = True}
            typInvoice.InvoiceDistributions = {New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = lFreightID, .GL_LocationID = lLocationID, .Description = "Freight", .Amount = decAmount},
                                               New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = lCreditorsID, .GL_LocationID = lLocationID, .Description = "Creditors", .Amount = -decAmount}}
            Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection))
        Next
        Dim dtlInvoices As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorInvoice]")
        Dim lstJournalIDs As New List(Of Long)

        Assert.True(New clsDistributions_CreditorInvoice().GenerateDistributions(dtlInvoices, lstJournalIDs, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim lJournalID As Long = Assert.Single(lstJournalIDs)
        Dim typJournal As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(lJournalID, typConnection)
        Assert.Equal("F0001", typJournal.FolioNo)
        Assert.Equal(140.0, typJournal.Amount)
        Assert.Equal(lPeriodID, typJournal.GL_PeriodID)
        Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [JournalLineNo], [GL_AccountID], [Amount] FROM [FMS_JournalDetail] WHERE [JournalHeaderID] = " & lJournalID & " ORDER BY [JournalLineNo]")
        Assert.Equal(2, dtaLines.Rows.Count)
        Assert.Equal({1L, 2L}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("JournalLineNo"))).ToArray())
        Assert.Equal(140D, dtaLines.Rows.Cast(Of DataRow).Where(Function(r) CLng(r("GL_AccountID")) = lFreightID).Sum(Function(r) CDec(r("Amount"))))
        Dim dtaDistribution As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID], [JournalLineID] FROM [FMS_DistributionDetail] WHERE [JournalHeaderID] = " & lJournalID)
        Assert.Equal(4, dtaDistribution.Rows.Count)
        Assert.Equal(lDocTypeID, CLng(dtaDistribution.Rows(0)("DocumentTypeID")))
        Assert.True(dtaDistribution.Rows.Cast(Of DataRow).All(Function(r) CLng(r("JournalLineID")) > 0))
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorInvoice] WHERE [IsDistributed] = 1").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
