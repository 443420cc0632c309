''' <summary>
''' Services: what the server does with synced debtor invoices, cash receipts and debtor journals
''' (clsSyncConfig.PostProcess*), and the sync and data-map jobs.
''' </summary>
Public Class ServicesSyncAndDataMapTests

    ''' <summary>
    ''' Reads one row's GUID column by its ID and turns the text into a Guid. Only the ID is a bound
    ''' parameter; the table name is placed straight into the SQL. If no row matches, Rows(0)
    ''' throws, so callers must pass an ID that an insert has just returned.
    ''' </summary>
    Private Shared Function GuidOf(typConnection As clsConnectionVars, sTable As String, lID As Long) As Guid
        Return New Guid(typConnection.dbcConnector.GetDataTable("SELECT [GUID] FROM [" & sTable & "] WHERE [ID] = @ID", New Hashtable From {{"@ID", lID}}).Rows(0)(0).ToString)
    End Function

    ''' <summary>
    ''' Wraps a single GUID in a one-element list of SyncResult, with no other field set. This is
    ''' the shape the PostProcess methods take as their third argument, so each of them here gets
    ''' only the GUID of the synced row.
    ''' </summary>
    Private Shared Function Results(gRow As Guid) As List(Of icsSync.cls_Sync.SyncResult)
        Return New List(Of icsSync.cls_Sync.SyncResult) From {New icsSync.cls_Sync.SyncResult With {.GUID = gRow}}
    End Function

    ''' <summary>
    ''' Simulates an invoice that a site has already updated and synced without its ledger rows.
    ''' Running the post-process twice for the same GUID then checks that the server's debtor ledger
    ''' and balance take the invoice exactly once.
    ''' </summary>
    <Fact>
    Public Sub ASyncedInvoiceUpdatedAtItsSiteEntersTheServersDebtorsLedgerOnce()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The BAS year starts as Nothing. The four Long variables are read after the call, so
        ' InvoiceToUpdate supplies the period, document type, transaction type and debtor that the
        ' asserts below compare against.
        Dim typBASYear As cls_FMS_BAS_Year = Nothing
        Dim lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID As Long
        Dim typInvoice As cls_FMS_InvoiceHeader = ReceivablesTests.InvoiceToUpdate(typConnection, typBASYear, lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID)
        ' The site updated the invoice; its ledger rows are not synced.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_InvoiceHeader] SET [InvoiceUpdated] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", typInvoice.ID}}))
        ' The GUID is read after the UPDATE, so it names the row as the sync would find it.
        Dim gInvoice As Guid = GuidOf(typConnection, "FMS_InvoiceHeader", typInvoice.ID)

        ' The transaction argument is Nothing here and in the other PostProcess calls.
        Assert.True(clsSyncConfig.PostProcessDebtorInvoice(typConnection, Nothing, Results(gInvoice)))
        ' The second call uses the same GUID. The Assert.Single below proves it adds no second
        ' ledger row.
        Assert.True(clsSyncConfig.PostProcessDebtorInvoice(typConnection, Nothing, Results(gInvoice)))

        ' The InvoiceUpdated flag set by the site must survive post-processing as Yes.
        Assert.Equal(DBConnector.YesNoType.Yes, clsInvoiceHeader.GetFMS_InvoiceHeader(typInvoice.ID, typConnection).InvoiceUpdated)
        ' Exactly one ledger row may exist for this debtor. It must carry the invoice's document
        ' and transaction types from InvoiceToUpdate.
        Dim rowLedger As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID], [TransactionTypeID], [ClosingBalanceAmount] FROM [FMS_DebtorTransaction] WHERE [DebtorID] = " & lDebtorID).Rows)
        Assert.Equal({lInvoiceDocTypeID, lInvoiceTxnTypeID}, {CLng(rowLedger(0)), CLng(rowLedger(1))})
        ' Closing balance 110 on the single row matches the debtor's CurrentBalance on the next
        ' line, so the ledger and the debtor record agree.
        Assert.Equal(110D, CDec(rowLedger(2)))
        Assert.Equal(110.0, clsDebtor.GetDebtor(lDebtorID, typConnection, True).CurrentBalance)
        ' An empty message history means no error or warning reached the connection's handler at
        ' any point in the test.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The sync delivers a receipt as a header row and a line row, and each has its own
    ''' post-process. Running both must still yield a single receipt row in the debtor ledger, which
    ''' pays the 110 invoice down to zero.
    ''' </summary>
    <Fact>
    Public Sub ASyncedCashReceiptIsPostedToTheServersLedgerOnceByItsHeaderOrItsLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parameters in the order the receivables tests add them: clsCashReceipt keeps their IDs for the process.
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lReceiptTxnTypeID As Long = clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", eDebtorTransactionRecordType.Receipt, ManageParameters.ReturnTypes.NumField1)
        ' The open period's ID becomes the receipt header's GLPeriodID in the insert below.
        Dim lPeriodID As Long = LedgerTests.AddOpenMarch(typConnection)
        Dim lDebtorID As Long
        ' PostedInvoice fills lDebtorID. The receipt below pays 110 against this invoice through
        ' its line's DocRefTypeID and DocRefID.
        Dim typInvoice As cls_FMS_InvoiceHeader = ReceivablesTests.PostedInvoice(typConnection, lInvoiceDocTypeID, lPeriodID, lDebtorID)
        ' The receipt as the sync writes it: header and line, no ledger rows.
        Dim colParameters As New Hashtable From {{"@DebtorID", lDebtorID}, {"@PeriodID", lPeriodID}, {"@DocType", lInvoiceDocTypeID}, {"@InvoiceID", typInvoice.ID}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CashReceiptsHeader] ([ReceiptNo], [FolioNo], [BatchReferenceNo], [ReceiptDate], [CustomerID], [TotalAmount], [ExchangeRate], [GLPeriodID]) VALUES ('R0001', '', '', '2026-03-20', @DebtorID, 110, 1, @PeriodID)", colParameters))
        ' Identity is read straight after the header insert, before any other insert could change
        ' the last identity value.
        colParameters.Add("@ReceiptID", typConnection.dbcConnector.Identity())
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CashReceiptsLines] ([CashReceiptsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid]) VALUES (@ReceiptID, @DocType, @InvoiceID, 110)", colParameters))
        Dim lLineID As Long = typConnection.dbcConnector.Identity()

        ' On failure, the handler's message history becomes the assert message, so a failed
        ' post-process shows its reason.
        Assert.True(clsSyncConfig.PostProcessCashReceiptHeader(typConnection, Nothing, Results(GuidOf(typConnection, "FMS_CashReceiptsHeader", CLng(colParameters("@ReceiptID"))))), typConnection.chlHandler.GetMessageHistory())
        ' The lines are processed after the header. Between the two calls, exactly one receipt
        ' ledger row must appear.
        Assert.True(clsSyncConfig.PostProcessCashReceiptLines(typConnection, Nothing, Results(GuidOf(typConnection, "FMS_CashReceiptsLines", lLineID))), typConnection.chlHandler.GetMessageHistory())

        ' The rows are filtered by the receipt transaction type, so the invoice's own ledger row
        ' is excluded. The receipt is stored as a negative transaction amount.
        Dim rowReceipt As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [TransactionAmount], [ClosingBalanceAmount] FROM [FMS_DebtorTransaction] WHERE [TransactionTypeID] = " & lReceiptTxnTypeID).Rows)
        Assert.Equal(-110D, CDec(rowReceipt(0)))
        ' The invoice's 110 and the receipt's -110 net to a debtor balance of 0.
        Assert.Equal(0.0, clsDebtor.GetDebtor(lDebtorID, typConnection, True).CurrentBalance)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Simulates a debtor journal that its site has already updated. Posting it twice on the server
    ''' must leave exactly one ledger row in the open period, a debtor balance of 25, and the
    ''' journal's Updated status unchanged.
    ''' </summary>
    <Fact>
    Public Sub ASyncedDebtorJournalPostedAtItsSiteEntersTheServersDebtorsLedgerOnce()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parameters in the order PayablesTests adds them: clsDebtorJournalUpdate keeps their IDs for the process.
        Dim lYearID As Long
        ' OpenMarch2026 returns the open period's ID and fills lYearID through its second
        ' argument.
        Dim lPeriodID As Long = PayablesTests.OpenMarch2026(typConnection, lYearID)
        ' The document type ID looked up here is compared with the DocumentTypeID of the ledger
        ' row the journal produces.
        Dim lJournalDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", 12, ManageParameters.ReturnTypes.NumField1)
        ' The debtor starts at a zero balance, so the 25 asserted later comes from the journal
        ' alone.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [CurrentBalance]) VALUES ('D001', 'Acme Stores', 0)"))
        Dim lDebtorID As Long = typConnection.dbcConnector.Identity()
        ' The site's journal arrives updated, in the site's Updated status.
        Dim colParameters As New Hashtable From {{"@DebtorID", lDebtorID}, {"@StatusID", clsJournalStatus.JournalStatusID(eJournalStatus.Updated, typConnection)}}
        ' The journal row names no period. The ledger row is still expected to carry lPeriodID,
        ' and JournalUpdated = 1 marks it as posted at the site.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_DebtorJournal] ([JournalNo], [DebtorID], [Amount], [JournalDate], [DueDate], [StatusID], [ExchangeRate], [JournalUpdated]) VALUES ('DJ0001', @DebtorID, 25, '2026-03-12', '2026-04-11', @StatusID, 1, 1)", colParameters))
        Dim lJournalID As Long = typConnection.dbcConnector.Identity()
        Dim gJournal As Guid = GuidOf(typConnection, "FMS_DebtorJournal", lJournalID)

        Assert.True(clsSyncConfig.PostProcessDebtorJournal(typConnection, Nothing, Results(gJournal)))
        ' A repeat with the same GUID must not post the journal a second time.
        Assert.True(clsSyncConfig.PostProcessDebtorJournal(typConnection, Nothing, Results(gJournal)))

        ' The ledger row is found through DocumentReferenceID, the journal's ID, and must be the
        ' only such row.
        Dim rowLedger As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID], [ClosingBalanceAmount], [GLPeriodID] FROM [FMS_DebtorTransaction] WHERE [DocumentReferenceID] = " & lJournalID).Rows)
        Assert.Equal({lJournalDocTypeID, lPeriodID}, {CLng(rowLedger(0)), CLng(rowLedger(2))})
        Assert.Equal(25D, CDec(rowLedger(1)))
        Assert.Equal(25.0, clsDebtor.GetDebtor(lDebtorID, typConnection, True).CurrentBalance)
        ' Post-processing must leave the journal's status at the site's Updated status ID.
        Assert.Equal(clsJournalStatus.JournalStatusID(eJournalStatus.Updated, typConnection), clsDebtorJournal.GetFMS_DebtorJournal(lJournalID, typConnection).StatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray values As Object()) As Long
        Dim hshParameters As New Hashtable
        For i As Integer = 0 To values.Length - 1
            hshParameters.Add("@p" & i, values(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, hshParameters), sSQL)
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>Adds a SyncConfig row under the given GUID and reads it as clsSyncConfig's callers do.</summary>
    Private Shared Function LoadSyncConfig(typConnection As clsConnectionVars, sClassName As String, gConfig As Guid) As cls_SyncConfig
        ' Both databases get a row with the same GUID, a non-zero SyncInterval of 5 and a
        ' ChunkSizeGET of 10.
        Add(typConnection, "INSERT INTO [SyncConfig] ([ClassName], [GUID], [SyncInterval], [ChunkSizeGET]) VALUES (@p0, @p1, 5, 10)", sClassName, gConfig.ToString)
        ' The config is read through the same extra SQL that clsSyncConfig builds, keyed by GUID.
        ' Rows(0) therefore relies on the row inserted just above being found.
        Dim dtConfig As DataTable = typConnection.dbcConnector.GetDataTable(clsSyncConfig.GetSQL_SyncConfigExtra(typConnection, gConfig.ToString))
        Return clsSyncConfig.GetSyncConfigSingle(typConnection, dtConfig.Rows(0))
    End Function

    ''' <summary>Adds the Param groups SYNC_TEST_KINDS and SYNC_TEST_MODES, whose NumField1 names a kind, and the kind BULK under gKind.</summary>
    Private Shared Function AddReferencingGroups(typConnection As clsConnectionVars, gKind As Guid) As Long
        ' Two parameter groups are created: the kinds and the modes that refer to them.
        Dim lKindsID As Long = Add(typConnection, "INSERT INTO [ParamDescHeader] ([ParamName], [Description]) VALUES ('SYNC_TEST_KINDS', 'Kinds')")
        Dim lModesID As Long = Add(typConnection, "INSERT INTO [ParamDescHeader] ([ParamName], [Description]) VALUES ('SYNC_TEST_MODES', 'Modes')")
        ' The field row states that NumField 1 of the modes group refers to the kinds header
        ' (RefParamID) and not to a non-param table (RefNonParamID 0). This is the link the sync
        ' follows to translate IDs.
        Add(typConnection, "INSERT INTO [ParamDescField] ([ParamDescHeaderID], [FieldType], [FieldCounter], [Description], [RefParamID], [RefNonParamID]) VALUES (@p0, 'NumField', 1, 'Kind', @p1, 0)", lModesID, lKindsID)
        ' The BULK row's ID depends on the database, but its GUID is the caller's gKind. The GUID
        ' is what ties the server's row to the site's row.
        Return Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [GUID]) VALUES ('SYNC_TEST_KINDS', 'BULK', 'Bulk', @p0)", gKind.ToString)
    End Function

    ''' <summary>
    ''' On the server, the mode's NumField1 holds the server's BULK ID. The site's BULK has a
    ''' different ID, so the sync must carry the reference across by GUID and store the site's own
    ''' ID.
    ''' </summary>
    <Fact>
    Public Sub AParamGroupRowChangedSinceTheLastSyncReachesTheSiteNamingTheSitesRowOfTheGroupItRefersTo()
        Dim gKind As Guid = Guid.NewGuid
        Dim typServer = TestDatabase.Connect()
        Dim lServerKindID As Long = AddReferencingGroups(typServer, gKind)
        Dim gMode As Guid = Guid.NewGuid
        ' Changed since the last sync at 09:00, and a row not changed since.
        Add(typServer, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [GUID], [UpdateDateTimeOffset]) VALUES ('SYNC_TEST_MODES', 'POST', 'After', @p0, @p1, '2026-03-04 10:00:00 +10:00')", lServerKindID, gMode.ToString)
        ' PRE changed at 08:00, before the cutoff, and is expected to be left out of the read.
        Add(typServer, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [UpdateDateTimeOffset]) VALUES ('SYNC_TEST_MODES', 'PRE', 'Before', @p0, '2026-03-04 08:00:00 +10:00')", lServerKindID)
        Dim typSite = TestDatabase.Connect()
        ' The extra row pushes the site's later IDs up. The site's BULK therefore gets a different
        ' ID from the server's, as asserted further down.
        Add(typSite, "INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('SYNC_OTHER', 'X', 'Shifts the IDs')")
        Dim lSiteKindID As Long = AddReferencingGroups(typSite, gKind)
        ' The same config GUID is used on both sides, as a shared sync config would be.
        Dim gConfig As Guid = Guid.NewGuid
        Dim clsParamSync As New cls_ParamSync

        ' Reads in chunks of 10, with an empty GUID argument and no filters, taking only rows
        ' changed after 09:00 +10:00.
        Dim typRead As icsSync.cls_Sync.SyncResult = clsParamSync.GetDataToSync(typServer, LoadSyncConfig(typServer, "Param.SYNC_TEST_MODES", gConfig), 10, Guid.Empty, New List(Of icsSync.cls_Sync.SyncFilter), New DateTimeOffset(2026, 3, 4, 9, 0, 0, TimeSpan.FromHours(10)))
        Assert.True(typRead.IsSuccessful, typRead.Message)
        ' The DataSet read from the server is applied to the site under the site's copy of the
        ' same config. One result per row is expected.
        Dim lstResults = clsParamSync.SyncUpdate(typSite, typRead.Data, LoadSyncConfig(typSite, "Param.SYNC_TEST_MODES", gConfig))

        Assert.True(lstResults.Single.IsSuccessful, lstResults.Single.Message)
        Dim drwSite As DataRow = typSite.dbcConnector.GetDataTable("SELECT [Code], [NumField1] FROM [Param] WHERE [GUID] = @p0", New Hashtable From {{"@p0", gMode.ToString}}).Rows(0)
        Assert.NotEqual(lServerKindID, lSiteKindID)
        ' POST arrives with NumField1 set to the site's BULK ID, not the server's.
        Assert.Equal({"POST", lSiteKindID.ToString}, {drwSite(0).ToString, CLng(drwSite(1)).ToString})
        Assert.Equal("", typServer.chlHandler.GetMessageHistory())
        Assert.Equal("", typSite.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Each config returned by GetSyncConfigs carries its own list of errors. The two rows sharing
    ''' class and warehouse 2 with a zero interval each report both faults, while the warehouse 3
    ''' row reports none.
    ''' </summary>
    <Fact>
    Public Sub SyncConfigsReadForTheSyncScreenEachCarryTheirOwnFaults()
        Dim typConnection = TestDatabase.Connect()
        ' The same Param group twice for warehouse 2, with no interval; and a sound config.
        For Each iInterval In {0, 0}
            Add(typConnection, "INSERT INTO [SyncConfig] ([ClassName], [GUID], [SyncInterval], [SyncDirectionParamID], [WarehouseId], [Active]) VALUES ('Param.SYNC_TEST_MODES', @p0, @p1, 1, 2, 1)", Guid.NewGuid.ToString, iInterval)
        Next
        Add(typConnection, "INSERT INTO [SyncConfig] ([ClassName], [GUID], [SyncInterval], [SyncDirectionParamID], [WarehouseId], [Active]) VALUES ('Param.SYNC_TEST_MODES', @p0, 5, 1, 3, 1)", Guid.NewGuid.ToString)

        Dim lstConfigs As List(Of cls_SyncConfig) = clsSyncConfig.GetSyncConfigs(typConnection)

        ' Each config becomes its warehouse plus its messages joined by " | ". A config without
        ' errors gives just "3: ". The texts are sorted before comparing, so the order
        ' GetSyncConfigs returns does not matter.
        Dim lstFaults = lstConfigs.Select(Function(c) c.WarehouseId & ": " & String.Join(" | ", c.SyncConfigErrors.Select(Function(e) e.Message))).ToArray
        Assert.Equal({"2: SyncConfig : SYNC_TEST_MODES and WarehouseId : 2 is duplicated | Sync Interval cannot be zero",
                      "2: SyncConfig : SYNC_TEST_MODES and WarehouseId : 2 is duplicated | Sync Interval cannot be zero", "3: "}, lstFaults.OrderBy(Function(s) s).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Writes the lines to a new file in a new folder of the temp path and returns the file's path.</summary>
    Private Shared Function SourceFile(sName As String, sText As String) As String
        ' A fresh folder named with a 32-digit GUID keeps parallel tests apart. Callers delete the
        ' whole folder, and also use this helper with empty text to obtain output paths.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "DataMapIn-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        File.WriteAllText(Path.Combine(sFolder, sName), sText)
        Return Path.Combine(sFolder, sName)
    End Function

    <Fact>
    Public Sub AnEdifactMessageBecomesAMessageRowWithItsLines()
        Dim typConnection = TestDatabase.Connect()
        ' Segments end in the separator ' and sit on separate lines. The schema maps UNH to table
        ' Msg and LIN to table Line through [Table.Column] placeholders, and the key fields decide
        ' which segment starts each table's row.
        Dim sFile As String = SourceFile("order.edi", "UNH+M17'" & vbCrLf & "LIN+1+ABC'" & vbCrLf & "LIN+2+DEF'" & vbCrLf & "UNT+3'")
        Dim typDefinition As New clsDataMapDefinition With {.SourceFileType = "EDIFACT", .SourceFileFieldSeparator = "'", .SourceFileSchemaKeyFieldNames = "Msg.Ref,Line.No",
                                                           .SourceFileSchema = "UNH+[Msg.Ref]" & vbCrLf & "LIN+[Line.No]+[Line.Sku]", .DataMapInstructionText = ""}

        ' The folder is deleted before any assert, so a failed assert still leaves nothing behind.
        Dim dsSource As DataSet = New cls_DataMap().EDIFACTtoDataset(sFile, typDefinition, typConnection)

        Directory.Delete(Path.GetDirectoryName(sFile), True)
        Dim drwMessage As DataRow = Assert.Single(dsSource.Tables("Msg").Rows.Cast(Of DataRow))
        Assert.Equal("M17", drwMessage("Ref"))
        ' The first relation links Msg to Line. Both LIN segments become child rows of the one
        ' message, in file order.
        Assert.Equal({"1 ABC", "2 DEF"}, drwMessage.GetChildRows(dsSource.Relations(0)).Select(Function(r) r("No") & " " & r("Sku")).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnHdsFileGivesATableForEachRecordTypeWithItsValuesByPosition()
        Dim typConnection = TestDatabase.Connect()
        ' The first field of each line is its record type. H and D each become a table whose
        ' columns are filled by position.
        Dim sFile As String = SourceFile("orders.hds", String.Join(vbCrLf, {"H;SO1;ACME", "D;ABC;2", "D;DEF;3.5"}))
        Dim typDefinition As New clsDataMapDefinition With {.SourceFileType = "HDS", .SourceFileSchema = "<root />", .SourceFileFieldSeparator = ";"}

        Dim dsSource As DataSet = New cls_DataMap().HDStoDataset(sFile, typDefinition, typConnection, ",")

        Directory.Delete(Path.GetDirectoryName(sFile), True)
        ' ItemArray includes the record-type field, so every row starts with its own H or D.
        Assert.Equal({"H SO1 ACME"}, dsSource.Tables("H").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray)
        Assert.Equal({"D ABC 2", "D DEF 3.5"}, dsSource.Tables("D").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnXmlFileIsReadWithItsElementsRenamedAsThePreProcessingSays()
        Dim typConnection = TestDatabase.Connect()
        Dim sFile As String = SourceFile("orders.xml", "<Orders><Ord><OrderNo>SO1</OrderNo></Ord><Ord><OrderNo>SO2</OrderNo></Ord></Orders>")
        ' The pre-processing entry renames each Ord element to Order before the file is read. With
        ' an empty schema, the tables come from the XML itself.
        Dim typDefinition As New clsDataMapDefinition With {.SourceFileType = "XML", .SourceFilePreProcessing = "//Ord:Order", .SourceFileSchema = ""}

        Dim dsSource As DataSet = New cls_DataMap().XMLtoDataset(sFile, typConnection, typDefinition, "")

        Directory.Delete(Path.GetDirectoryName(sFile), True)
        ' No table keeps the old element name after the rename.
        Assert.False(dsSource.Tables.Contains("Ord"))
        Assert.Equal({"SO1", "SO2"}, dsSource.Tables("Order").Rows.Cast(Of DataRow).Select(Function(r) r("OrderNo").ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AMapsSourceStatementRunsWithItsWhereAndOrderLinesAndWithoutItsUpdate()
        Dim typConnection = TestDatabase.Connect()
        ' The rows are inserted as A, C, B, so getting C, B, A back proves the ORDER BY ran rather
        ' than insert order showing through.
        For Each sCode In {"A", "C", "B"}
            Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [NumField1]) VALUES ('DM_SOURCE', @p0, 0)", sCode)
        Next
        ' The statement spans lines: a SELECT, a -- comment, WHERE, ORDER BY and a trailing
        ' UPDATE. Only the query part may run.
        Dim sSQL As String = String.Join(vbCrLf, {"SELECT [Code] FROM [Param]", "-- the rows not yet sent", "WHERE [Param] = 'DM_SOURCE'", "ORDER BY [Code] DESC", "UPDATE [Param] SET [NumField1] = 1 WHERE [Param] = 'DM_SOURCE'"})

        Dim dsSource As DataSet = New cls_DataMap().SQLToDataset(typConnection, sSQL)

        Assert.Equal({"C", "B", "A"}, dsSource.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
        ' Each of the three rows starts at NumField1 0. Had the UPDATE run, the sum would be 3.
        Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataTable("SELECT SUM([NumField1]) FROM [Param] WHERE [Param] = 'DM_SOURCE'").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnInvoicedDistributionSavedAsDoneClearsTheStocktakeRowsOfItsDocument()
        Dim typConnection = TestDatabase.Connect()
        ' Every row starts with DistributedAmount 10 and NeedsRedistributionFlag 1.
        Const sColumns As String = "INSERT INTO [WMS_StockDistribution] ([ProductID], [DocumentType], [DocumentID], [DocumentDate], [DistributedAmount], [NeedsRedistributionFlag]) VALUES (@p0, @p1, @p2, '2026-03-04', 10, 1)"
        ' Only this purchase-order-invoiced row is saved below. Its document is 42.
        Dim lInvoicedID As Long = Add(typConnection, sColumns, 5, CInt(eStockDistributionType.PurchaseOrderInvoiced), 42)
        ' A stocktake row for the same document 42. It is expected to be cleared.
        Add(typConnection, sColumns, 6, CInt(eStockDistributionType.StockTaking), 42)
        ' A stocktake row for document 43. It must stay untouched.
        Add(typConnection, sColumns, 6, CInt(eStockDistributionType.StockTaking), 43)
        Dim typRow As cls_WMS_StockDistribution = clsStockDistribution.GetWMS_StockDistribution(lInvoicedID, typConnection)
        typRow.DistributedAmount = 12.5
        ' Saving the invoiced row with the flag at NO is what triggers the clearing.
        typRow.NeedsRedistributionFlag = ICS_Enums.cls_ICS_Enums.NO

        Assert.True(clsStockDistribution.SaveWMS_StockDistribution(typRow, typConnection))

        Dim dtRows As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [DocumentID], [DistributedAmount], [NeedsRedistributionFlag] FROM [WMS_StockDistribution] ORDER BY [ID]")
        ' The invoiced row keeps 12.5 with flag 0. Document 42's stocktake row has its flag
        ' cleared but its amount of 10 kept, and document 43 keeps flag 1. The invariant "0.##"
        ' format prints 10 and 12.5 the same way in any culture.
        Assert.Equal({"42 12.5 0", "42 10 0", "43 10 1"}, dtRows.Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0)) & " " & CDec(r(1)).ToString("0.##", Globalization.CultureInfo.InvariantCulture) & " " & CLng(r(2))).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Calls the server's Param select directly. The one row changed after the cutoff must be sent
    ''' with NumField1GUID holding the GUID of the BULK row its NumField1 names, and its own GUID
    ''' must be the only entry in SyncResultGUIDs.
    ''' </summary>
    <Fact>
    Public Sub TheServersParamSelectSendsEachReferenceWithTheGuidOfTheRowItNames()
        Dim gKind As Guid = Guid.NewGuid
        Dim typServer = TestDatabase.Connect()
        Dim lKindID As Long = AddReferencingGroups(typServer, gKind)
        Add(typServer, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [UpdateDateTimeOffset]) VALUES ('SYNC_TEST_MODES', 'POST', 'After', @p0, '2026-03-04 10:00:00 +10:00')", lKindID)
        ' PRE has NumField1 0 and changed before the cutoff, so it is not sent.
        Add(typServer, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [UpdateDateTimeOffset]) VALUES ('SYNC_TEST_MODES', 'PRE', 'Before', 0, '2026-03-04 08:00:00 +10:00')")
        Dim typConfig As cls_SyncConfig = LoadSyncConfig(typServer, "Param.SYNC_TEST_MODES", Guid.NewGuid)

        Dim typRead As icsSync.cls_Sync.SyncResult = New clsSync().GetParamSyncSQL(typServer, typConfig, 10, Guid.Empty, New DateTimeOffset(2026, 3, 4, 9, 0, 0, TimeSpan.FromHours(10)))

        Assert.True(typRead.IsSuccessful, typRead.Message)
        Dim drwSent As DataRow = Assert.Single(typRead.Data.Tables(0).Rows.Cast(Of DataRow))
        ' Parsing through New Guid makes the comparison independent of how the GUID text is
        ' written.
        Assert.Equal({"POST", gKind.ToString}, {drwSent("Code").ToString, New Guid(drwSent("NumField1GUID").ToString).ToString})
        Assert.Equal(New Guid(drwSent("GUID").ToString), Assert.Single(typRead.SyncResultGUIDs))
        Assert.Equal("", typServer.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ATextFileIsReadIntoTheTablesItsRecordTypesName()
        Dim typConnection = TestDatabase.Connect()
        ' Pipe-separated lines. Each D line belongs to the nearest H line above it.
        Dim sFile As String = SourceFile("orders.txt", String.Join(vbCrLf, {"H|PO7", "D|S1|2", "D|S2|4", "H|PO8", "D|S3|1"}))
        ' An XSD with Det nested in Hdr. The fixed H and D values of each Type element let a
        ' line's first field choose its table, and the nesting yields the Hdr-Det relation read
        ' through Relations(0).
        Dim sXsd As String = String.Join(vbCrLf, {"<?xml version=""1.0"" encoding=""utf-8""?>",
            "<xs:schema id=""SourceDataSet"" xmlns="""" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:msdata=""urn:schemas-microsoft-com:xml-msdata"">",
            "<xs:element name=""SourceDataSet"" msdata:IsDataSet=""true""><xs:complexType><xs:choice minOccurs=""0"" maxOccurs=""unbounded"">",
            "<xs:element name=""Hdr"">", "<xs:complexType><xs:sequence>",
            "<xs:element name=""Type"" type=""xs:string"" fixed=""H"" minOccurs=""0"" />",
            "<xs:element name=""Ref"" type=""xs:string"" minOccurs=""0"" />",
            "<xs:element name=""Det"" minOccurs=""0"" maxOccurs=""unbounded"">", "<xs:complexType><xs:sequence>",
            "<xs:element name=""Type"" type=""xs:string"" fixed=""D"" minOccurs=""0"" />",
            "<xs:element name=""Sku"" type=""xs:string"" minOccurs=""0"" />",
            "<xs:element name=""Qty"" type=""xs:string"" minOccurs=""0"" />",
            "</xs:sequence></xs:complexType></xs:element>",
            "</xs:sequence></xs:complexType></xs:element>",
            "</xs:choice></xs:complexType></xs:element></xs:schema>"})
        Dim typDefinition As New clsDataMapDefinition With {.SourceFileType = "TXT", .SourceFileSchema = sXsd, .SourceFileSchemaKeyFieldNames = "Hdr.Type,Det.Type",
                                                           .SourceFileSchemaCode = "", .DataMapCode = "", .DestFileSchemaCode = ""}

        Dim dsSource As DataSet = New cls_DataMap().TXTtoDataset(sFile, typDefinition, typConnection)

        Directory.Delete(Path.GetDirectoryName(sFile), True)
        Dim sOrders = dsSource.Tables("Hdr").Rows.Cast(Of DataRow).Select(Function(h) h("Ref") & ": " & String.Join(" ", h.GetChildRows(dsSource.Relations(0)).Select(Function(d) d("Sku") & "x" & d("Qty")))).ToArray
        ' PO7 collects S1 and S2, while PO8 gets only S3, showing that the D lines are split
        ' between the two headers.
        Assert.Equal({"PO7: S1x2 S2x4", "PO8: S3x1"}, sOrders)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AGridListingIsLaidOutFromItsShownColumnsAndPrintsToPdf()
        Dim typConnection = TestDatabase.Connect()
        Dim grdList As New ICSGrid.XtraDBGrid
        Dim gvwList = CType(grdList.MainView, ICSGrid.XtraDBGridView)
        ' The two visible columns have widths of 120 and 300.
        gvwList.Columns.AddVisible("Code").Width = 120
        gvwList.Columns.AddVisible("Description").Width = 300
        ' Notes is added and then hidden, so the report must leave it out even though the table
        ' has a Notes column.
        gvwList.Columns.AddVisible("Notes").Visible = False
        Dim dtsList As New DataSet
        Dim tblList = dtsList.Tables.Add("List")
        For Each sColumn In {"Code", "Description", "Notes"}
            tblList.Columns.Add(sColumn)
        Next
        tblList.Rows.Add("P7", "Pallet wrap", "hidden")

        ' The report XML is built from the grid's columns in landscape layout, with "Products" and
        ' "Active only" as its two labels. The first two arguments are Nothing.
        Dim sReportXML As String = New clsPrintObject().GetReportXML(Nothing, Nothing, grdList, ICS_Enums.enumPaperLayoutType.PL_Landscape, "Products", "Active only", typConnection)

        ' Collects the word text inside each DATA element, which is expected to hold only the
        ' visible column names, in order.
        Dim lstData = Text.RegularExpressions.Regex.Matches(sReportXML, "<DATA [^>]*>(\w+)</DATA>").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value).ToArray
        Assert.Equal({"Code", "Description"}, lstData)
        Assert.Contains(">Products</LABEL>", sReportXML)
        Assert.Contains(">Active only</LABEL>", sReportXML)
        ' An empty file in a fresh folder gives PrintToPDF a path to write to.
        Dim sFile As String = SourceFile("list.pdf", "")
        Dim prvList As New Print_Preview.PrintPreview(False)
        prvList.PrintToPDF(sReportXML, dtsList, Nothing, Nothing, sFile)
        ' A PDF file begins with the ASCII bytes %PDF, so this checks a real PDF was written.
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(File.ReadAllBytes(sFile), 0, 4))
        Directory.Delete(Path.GetDirectoryName(sFile), True)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub MappedOrdersAreWrittenOutAsNumberedEdifactMessagesAFileEach()
        Dim typConnection = TestDatabase.Connect()
        ' The message-number counter starts at 41. The two messages come out numbered 42 and 43.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [NumField1]) VALUES ('SYSTEM_COUNTERS', 'EDI_MESSAGE_NUMBER', 41)")
        Dim dsOrders As New DataSet("DestinationDataSet")
        Dim tblMsg = dsOrders.Tables.Add("Msg")
        tblMsg.Columns.Add("Msg_Id", GetType(Integer))
        tblMsg.Columns.Add("Ref")
        Dim tblLine = dsOrders.Tables.Add("Line")
        tblLine.Columns.Add("Msg_Id", GetType(Integer))
        tblLine.Columns.Add("No")
        tblLine.Columns.Add("Sku")
        ' The Msg_Id relation is what the schema's Line section follows from each Msg row to its
        ' lines.
        dsOrders.Relations.Add("Msg_Line", tblMsg.Columns("Msg_Id"), tblLine.Columns("Msg_Id"))
        tblMsg.Rows.Add(0, "PO7")
        tblMsg.Rows.Add(1, "PO8")
        tblLine.Rows.Add(0, "1", "ABC")
        tblLine.Rows.Add(0, "2", "DEF")
        tblLine.Rows.Add(1, "1", "XYZ")
        ' Each "-#" line opens a section: one per Msg row, one per child Line row, and Msg.Summary
        ' after a message's lines. [@MessageNumber] takes the next counter value, and
        ' [Table.Column] takes a row's value.
        Dim typDefinition As New clsDataMapDefinition With {.DestFileType = "EDIFACT", .DataMapInstructionText = "",
            .DestFileSchema = String.Join(vbCrLf, {"-#Msg", "UNH+[@MessageNumber]+[Msg.Ref]'", "-#Line", "LIN+[Line.No]+[Line.Sku]'", "-#Msg.Summary", "UNT+[Msg.Ref]'"})}
        Dim clsMap As New cls_DataMap

        Dim dsText As DataSet = clsMap.GetEDIFactDataset(typConnection, typDefinition, dsOrders, Nothing)
        Dim sFile As String = SourceFile("orders.edi", "")
        ' Each message goes to its own file. The first keeps the given name and the second gets a
        ' 1 before the extension, as the expected names show.
        Assert.True(clsMap.WriteDatasetAsEDIFACT(dsText, sFile))

        Dim sFolder As String = Path.GetDirectoryName(sFile)
        ' Sorted by file name, with each file's lines joined by spaces.
        Dim lstFiles = Directory.GetFiles(sFolder).OrderBy(Function(f) f).Select(Function(f) Path.GetFileName(f) & ": " & String.Join(" ", File.ReadAllLines(f))).ToArray
        Directory.Delete(sFolder, True)
        Assert.Equal({"orders.edi: UNH+42+PO7' LIN+1+ABC' LIN+2+DEF' UNT+PO7'", "orders1.edi: UNH+43+PO8' LIN+1+XYZ' UNT+PO8'"}, lstFiles)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheParamReferenceDataNamesEachGroupAndTheGroupsItsFieldsPointAt()
        Dim typServer = TestDatabase.Connect()
        AddReferencingGroups(typServer, Guid.NewGuid)

        ' The reference data holds a ParamDescHeader table of groups and a ParamForeignKeys table
        ' of field references.
        Dim dsReference As DataSet = New clsSync().GetParamReferenceData(typServer)

        ' Only the test's groups are kept, because other groups may exist. They are compared
        ' without sorting, so they must come back in this order.
        Assert.Equal({"SYNC_TEST_KINDS", "SYNC_TEST_MODES"}, dsReference.Tables("ParamDescHeader").Rows.Cast(Of DataRow).Select(Function(r) r("ParamName").ToString).Where(Function(s) s.StartsWith("SYNC_TEST")).ToArray)
        Dim drwKey As DataRow = Assert.Single(dsReference.Tables("ParamForeignKeys").Rows.Cast(Of DataRow).Where(Function(r) r("ParamName").ToString = "SYNC_TEST_MODES"))
        ' The modes group's single reference is field 1, pointing at the kinds group.
        Assert.Equal({"1", "SYNC_TEST_KINDS"}, {drwKey("FieldCounter").ToString, drwKey("TableName").ToString})
        Assert.Equal("", typServer.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnEdifactMessageCountsItsOwnLines()
        Dim typConnection = TestDatabase.Connect()
        ' The counter is set here too, so [@MessageNumber] has a value to draw on.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [NumField1]) VALUES ('SYSTEM_COUNTERS', 'EDI_MESSAGE_NUMBER', 41)")
        Dim dsOrders As New DataSet("DestinationDataSet")
        Dim tblMsg = dsOrders.Tables.Add("Msg")
        tblMsg.Columns.Add("Msg_Id", GetType(Integer))
        tblMsg.Columns.Add("Ref")
        Dim tblLine = dsOrders.Tables.Add("Line")
        tblLine.Columns.Add("Msg_Id", GetType(Integer))
        tblLine.Columns.Add("No")
        dsOrders.Relations.Add("Msg_Line", tblMsg.Columns("Msg_Id"), tblLine.Columns("Msg_Id"))
        tblMsg.Rows.Add(0, "PO7")
        tblLine.Rows.Add(0, "1")
        tblLine.Rows.Add(0, "2")
        Dim typDefinition As New clsDataMapDefinition With {.DestFileType = "EDIFACT", .DataMapInstructionText = "",
            .DestFileSchema = String.Join(vbCrLf, {"-#Msg", "UNH+[@MessageNumber]+[Msg.Ref]'", "-#Line", "LIN+[Line.No]'", "-#Msg.Summary", "CNT+2:[@LINCount]'"})}

        Dim dsText As DataSet = New cls_DataMap().GetEDIFactDataset(typConnection, typDefinition, dsOrders, Nothing)
        ' The first row of the text dataset must end with the summary segment carrying the count.
        Assert.EndsWith("CNT+2:2'", dsText.Tables(0).Rows(0)(0).ToString)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
