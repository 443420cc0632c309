''' <summary>Finance, debtor and creditor journals: numbered adjustments to a customer's or supplier's account with their GL distribution; on the stand-in database.</summary>
Public Class SubledgerJournalTests

    ''' <summary>
    ''' Covers the whole creditor-journal path. The insert gives the journal a number, the read
    ''' joins in the creditor's name, the distribution is stored, and a move from Entered to
    ''' Cancelled succeeds only while the journal is still Entered.
    ''' </summary>
    <Fact>
    Public Sub CreditorJournalIsNumberedSavedWithItsDistributionAndCancelledFromEnteredOnly()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The Entered status row's ID is used twice: as the new journal's status, and later as the
        ' status that UpdateJournalStatus expects to find before it cancels.
        Dim lEnteredID As Long = clsJournalStatus.JournalStatusID(eJournalStatus.Entered, typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('C001', 'Bolt Supplies')"))
        ' Identity returns the key of the row just inserted, so it has to come straight after the
        ' creditor INSERT and before any other insert.
        Dim lCreditorID As Long = typConnection.dbcConnector.Identity()
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        ' The header amount of -40 matches the single distribution line of -40.
        Dim typJournal As New cls_FMS_CreditorJournal With {.CreditorID = lCreditorID, .Amount = -40, .JournalDate = #3/18/2026#, .DueDate = #4/17/2026#, .StatusID = lEnteredID, .ExchangeRate = 1}
        typJournal.JournalDistributions = {New cls_FMS_CreditorJournalDist With {.GL_AccountID = LedgerTests.AddGLAccount(typConnection, "6100"), .GL_LocationID = lLocationID, .Description = "Short delivery", .Amount = -40}}

        ' The handler's message history is the failure text, so a failed insert shows what was
        ' logged.
        Assert.True(clsCreditorJournal.InsertFMS_CreditorJournal(typJournal, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_FMS_CreditorJournal = clsCreditorJournal.GetFMS_CreditorJournal(typJournal.ID, typConnection)
        ' The first creditor journal in the fresh database is numbered "CJ0001": the prefix
        ' followed by a four-digit counter starting at 1.
        Assert.Equal("CJ0001", typRead.JournalNo)
        Assert.Equal(-40.0, typRead.Amount)
        Assert.Equal("Bolt Supplies", typRead._Creditor.Name)
        Dim dvwDistribution As DataView = clsCreditorJournalDistribution.GetGLDistributions(typJournal.ID, False, typConnection)
        Assert.Equal(-40D, CDec(Assert.Single(dvwDistribution.Cast(Of DataRowView)())("Amount")))
        ' The third argument is the status the journal must currently hold; the stored status is
        ' Entered, so the cancel goes through.
        Assert.True(clsCreditorJournal.UpdateJournalStatus(typJournal.ID, eJournalStatus.Cancelled, lEnteredID, typConnection))
        Dim lCancelledID As Long = clsJournalStatus.JournalStatusID(eJournalStatus.Cancelled, typConnection)
        Assert.Equal(lCancelledID, clsCreditorJournal.GetFMS_CreditorJournal(typJournal.ID, typConnection).StatusID)
        ' The history is still empty here, so the message checked at the end can only come from
        ' the second, refused cancel.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' A journal no longer entered is left as it is.
        Assert.False(clsCreditorJournal.UpdateJournalStatus(typJournal.ID, eJournalStatus.Cancelled, lEnteredID, typConnection))
        ' The refusal is reported through the handler under "clsCreditorJournal_1" and a False
        ' return, not by an exception.
        Assert.Contains("clsCreditorJournal_1", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DebtorJournalIsNumberedAndSavedWithItsDistribution()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D001', 'Acme Stores')"))
        Dim lDebtorID As Long = typConnection.dbcConnector.Identity()
        ' This header is positive (15) while its distribution line below is -15, unlike the
        ' creditor case where both are -40.
        Dim typJournal As New cls_FMS_DebtorJournal With {.DebtorID = lDebtorID, .Amount = 15, .JournalDate = #3/18/2026#, .DueDate = #4/17/2026#,
            .StatusID = clsJournalStatus.JournalStatusID(eJournalStatus.Entered, typConnection), .ExchangeRate = 1}
        typJournal.JournalDistributions = {New cls_FMS_DebtorJournalDist With {.GL_AccountID = LedgerTests.AddGLAccount(typConnection, "4900"), .GL_LocationID = LedgerTests.AddLocation(typConnection, "HO"), .Description = "Late fee", .Amount = -15}}

        Assert.True(clsDebtorJournal.InsertFMS_DebtorJournal(typJournal, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_FMS_DebtorJournal = clsDebtorJournal.GetFMS_DebtorJournal(typJournal.ID, typConnection)
        ' Debtor journals take their own "DJ" prefix and counter, so the first one is "DJ0001" no
        ' matter how many creditor journals exist.
        Assert.Equal("DJ0001", typRead.JournalNo)
        Assert.Equal(15.0, typRead.Amount)
        ' The distribution is read straight from the table by its DebtorJournalID column, apart
        ' from any read method of the journal class.
        Dim dtaDistribution As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GL_AccountID], [Amount], [Description] FROM [FMS_DebtorJournalDist] WHERE [DebtorJournalID] = " & typJournal.ID)
        Assert.Equal("Late fee", Assert.Single(dtaDistribution.Rows)("Description"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DistributionEditedOnACopiedDebtorJournalLeavesTheOriginalsAlone()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Nothing is saved; the clone works on the in-memory object alone, so the GL account ID 11
        ' does not have to exist.
        Dim typJournal As New cls_FMS_DebtorJournal With {.Amount = 15}
        typJournal.JournalDistributions = {New cls_FMS_DebtorJournalDist With {.GL_AccountID = 11, .Description = "Late fee", .Amount = -15}}

        Dim typCopy As cls_FMS_DebtorJournal = typJournal.Clone(typConnection)
        typCopy.JournalDistributions(0).Amount = -20

        ' The original still holds -15 after the copy's line is set to -20, which shows the
        ' distribution lines were copied and not shared with the clone.
        Assert.Equal(-15.0, typJournal.JournalDistributions(0).Amount)
        Assert.Equal(-20.0, typCopy.JournalDistributions(0).Amount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
