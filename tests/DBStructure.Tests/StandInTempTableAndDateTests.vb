''' <summary>
''' The T-SQL that src/ sends and SQL Server runs, each construct through the call that sends it, on a fresh
''' stand-in database: temporary tables, DATEPART, FOR XML PATH('') with STUFF, CONVERT's styles.
''' </summary>
Public Class StandInTempTableAndDateTests

    ''' <summary>A product stored in cartons of 40 (0.5 m³ a carton), 170 on hand in a bin of warehouse 2 for principal 4; the product and bin IDs.</summary>
    Private Shared Function SeedStoredProduct(ByVal typConnection As clsConnectionVars) As Hashtable
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code]) VALUES (2, 'A01')"))
            Dim colStock As New Hashtable From {{"@BinID", .Identity}}
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [SOH_UOMID], [Storage_UOMID]) VALUES ('RICE', 'Rice', 5, 6)"))
            colStock("@ProductID") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty], [Volume]) VALUES (@ProductID, 6, 40, 0.5)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [WarehouseID], [ProductID], [BinLocationID], [Serial_Batch], [SOHQty]) VALUES (4, 2, @ProductID, @BinID, '', 170)", colStock))
            colStock("@BatchBinID") = .Identity
            Return colStock
        End With
    End Function

    Private Shared Function AddStockTransaction(ByVal typConnection As clsConnectionVars, ByVal colStock As Hashtable, ByVal dQty As Decimal, ByVal dteAt As Date, ByVal eType As StockTransType) As Long
        Dim colTransaction As New Hashtable(colStock) From {{"@Qty", dQty}, {"@At", dteAt}, {"@Type", CInt(eType)}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_StockTransaction] ([PrincipalID], [WarehouseID], [ProductID], [BinLocationID], [Serial_Batch], [Qty], [DocumentDate], [TransactionType]) VALUES (4, 2, @ProductID, @BinID, '', @Qty, @At, @Type)", colTransaction))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>A snapshot header for principal 4's warehouse 2 on 3 March 2024 and a job building its lines by the given method (cubic unless told).</summary>
    Private Shared Function CreateSnapshot(ByVal typConnection As clsConnectionVars, Optional ByVal eMethod As eStorageCalcType = eStorageCalcType.Cubic, Optional ByVal eChargeReceiver As DBConnector.YesNoType = DBConnector.YesNoType.No) As Long
        Dim typSnapshot As New cls_WMS_StockSnapshot With {.PrincipalID = 4, .WarehouseID = 2, .EffectiveDate = #3/3/2024#}
        Assert.True(clsStockSnapshot.InsertSnapshot(typSnapshot, typConnection), typConnection.chlHandler.GetMessageHistory())
        Dim typPrincipal As New cls_WMS_Principal With {.ID = 4, .StorageCalcMethodID = clsParamVar.GetID(typConnection, "STORAGE_CALC_TYPE", eMethod, ManageParameters.ReturnTypes.NumField1), .ChargeReceiverForStorage = eChargeReceiver}

        Assert.True(New clsStockSnapshot().CreateSnapshotDetailsByReceiptDate(typSnapshot.ID, typPrincipal, 2, #3/3/2024#, False, False, typConnection, False, False, New clsDefaultValueVar(typConnection, "STORAGE")), typConnection.chlHandler.GetMessageHistory() & typConnection.dbcConnector.GetErrorException?.ToString())
        Return typSnapshot.ID
    End Function

    Private Shared Function SnapshotSummary(ByVal typConnection As clsConnectionVars, ByVal lSnapshotID As Long) As String
        Dim dtbSummary As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [SOHQuantity], [TotalCubic], [UOMID] FROM [WMS_StockSnapshotSummary] WHERE [StockSnapshotID] = @ID", New Hashtable From {{"@ID", lSnapshotID}})
        Return String.Join(";", dtbSummary.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", CDec(r(0)), CDec(r(1)), CLng(r(2)))))
    End Function

    <Fact>
    Public Sub StorageSnapshotByCubicRollsStockBackToItsDateAndAddsBackTheWeeksDespatches()
        ' CreateSnapshotDetailsByReceiptDate with transactions not linked to receipts: RollbackStockToStorageDateWithoutReceiptDates
        ' (SELECT ... INTO #ReceiptTransaction, INSERT/UPDATE from it, DROP TABLE, twice), then the cubic summary.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim colStock As Hashtable = SeedStoredProduct(typConnection)
        AddStockTransaction(typConnection, colStock, 20, #3/5/2024#, StockTransType.STOCKRECEIPT)
        AddStockTransaction(typConnection, colStock, -30, #3/2/2024#, StockTransType.STOCKDESPATCH)
        Dim lSnapshotID As Long = CreateSnapshot(typConnection)

        ' 170 - 20 received after the date + 30 despatched in the week = 180, in cartons 4.5 (decimal division), 2.25 m³.
        Assert.Equal("4.5|2.25|6", SnapshotSummary(typConnection, lSnapshotID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReceiversStorageComesOffOnlyThisSnapshotsPrincipalRows()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim colStock As Hashtable = SeedStoredProduct(typConnection)
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Earlier snapshots' charges to principal 4, 3 cartons and 2 pallets, and a carton confirmed on an order for receiver 7.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_StockSnapshotSummary] ([StockSnapshotID], [PrincipalID], [UOMID], [SOHQuantity], [TotalCubic], [ChargePallets]) VALUES (99, 4, 6, 3, 1.5, 0), (98, 4, 0, 0, 0, 2)"))
        Assert.True(dbc.ExecSQL("INSERT INTO [CustomerOrder] ([PrincipalID], [WarehouseID], [DestinationID], [OperationalStatusID]) VALUES (4, 2, 7, @StatusID)", New Hashtable From {{"@StatusID", clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 2, ManageParameters.ReturnTypes.NumField1)}}))
        colStock("@OrderID") = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [CustomerOrderLine] ([CustomerOrderID], [ProductID], [ProductUOMID], [QtyOrdered]) SELECT @OrderID, @ProductID, [ID], 1 FROM [ProdAltUOM]", colStock))
        AddStockTransaction(typConnection, colStock, 20, #3/5/2024#, StockTransType.STOCKRECEIPT)

        Dim lSnapshotID As Long = CreateSnapshot(typConnection, eChargeReceiver:=DBConnector.YesNoType.Yes)

        ' 170 less the 20 received after the date, 3.75 cartons: the receiver's carton moves off the principal's row; the earlier snapshots keep theirs.
        Assert.Equal("2.75|1.375|6;1|0.5|6", SnapshotSummary(typConnection, lSnapshotID))
        Assert.Equal("3|1.5|6", SnapshotSummary(typConnection, 99))
        Assert.Equal("0|0|0", SnapshotSummary(typConnection, 98))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StorageSnapshotByReceiptDateChargesOnlyStockPastItsFreeDays()
        ' Every transaction of the period linked to a receipt: RollbackStockToStorageDateWithReceiptDates (SELECT ... INTO
        ' #ReceiptTransaction joined to the receipts, INSERT/UPDATE from it, DROP TABLE, twice); a line per receipt date.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim colStock As Hashtable = SeedStoredProduct(typConnection)
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("UPDATE [Product] SET [FreeStorageDays] = 10 WHERE [ID] = @ProductID", colStock))
        ' The bin's receipts: 80 left of 1 February's (20 of it despatched on 5 March) and 70 received on 1 March.
        Dim sReceipt As String = "INSERT INTO [WMS_ProdWHBatchBinReceipt] ([ProdWHBatchBinID], [ReceiptDate], [SOHQty]) VALUES (@BatchBinID, @At, @Qty)"
        Dim sLink As String = "INSERT INTO [WMS_ProdWHBatchBinReceiptTransaction] ([ProdWHBatchBinReceiptID], [StockTransactionID], [SOHQty]) VALUES (@ReceiptID, @TransactionID, @Qty)"
        Assert.True(dbc.ExecSQL(sReceipt, New Hashtable(colStock) From {{"@At", #2/1/2024#}, {"@Qty", 80}}))
        Dim lFebruaryID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL(sReceipt, New Hashtable(colStock) From {{"@At", #3/1/2024#}, {"@Qty", 70}}))
        Dim lMarchID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL(sLink, New Hashtable From {{"@ReceiptID", lMarchID}, {"@TransactionID", AddStockTransaction(typConnection, colStock, 70, #3/1/2024#, StockTransType.STOCKRECEIPT)}, {"@Qty", 70}}))
        Assert.True(dbc.ExecSQL(sLink, New Hashtable From {{"@ReceiptID", lFebruaryID}, {"@TransactionID", AddStockTransaction(typConnection, colStock, -20, #3/5/2024#, StockTransType.STOCKDESPATCH)}, {"@Qty", -20}}))

        Dim lSnapshotID As Long = CreateSnapshot(typConnection)

        ' 1 February's 100 on the 3rd (80 + the 20 despatched after it), 2.5 cartons; 1 March's 70 are within their free days.
        Assert.Equal("2.5|1.25|6", SnapshotSummary(typConnection, lSnapshotID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StorageSnapshotByActualPalletsCountsThePackagesHeldOnItsDate()
        ' RollbackStockPalletsToStorageDate: SELECT ... INTO #TransactionPackages, INSERT/UPDATE/DELETE from it, DROP TABLE.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim colStock As Hashtable = SeedStoredProduct(typConnection)
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Three packages: one held throughout, one despatched on 5 March, one received on 4 March.
        For Each aoPackage In {New Object() {0, 10, Nothing}, New Object() {1, 8, #3/5/2024#}, New Object() {0, 5, #3/4/2024#}}
            Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Package] ([PrincipalID], [WarehouseID], [BinLocationID], [IsDespatched]) VALUES (4, 2, @BinID, @Despatched)", New Hashtable(colStock) From {{"@Despatched", aoPackage(0)}}))
            Dim colPackage As New Hashtable(colStock) From {{"@PackageID", dbc.Identity}, {"@Qty", aoPackage(1)}}
            Assert.True(dbc.ExecSQL("INSERT INTO [WMS_PackageLine] ([PackageID], [ProductID], [Quantity]) VALUES (@PackageID, @ProductID, @Qty)", colPackage))
            If aoPackage(2) IsNot Nothing Then
                Dim lTransactionID As Long = AddStockTransaction(typConnection, colStock, If(CInt(aoPackage(0)) = 1, -8, 5), CDate(aoPackage(2)), If(CInt(aoPackage(0)) = 1, StockTransType.STOCKDESPATCH, StockTransType.STOCKRECEIPT))
                Assert.True(dbc.ExecSQL("UPDATE [WMS_StockTransaction] SET [PackageID] = @PackageID WHERE [ID] = @ID", New Hashtable(colPackage) From {{"@ID", lTransactionID}}))
            End If
        Next

        Dim lSnapshotID As Long = CreateSnapshot(typConnection, eStorageCalcType.ActualPallets)

        ' Held on the 3rd: the first two.
        Assert.Equal(2D, CDec(dbc.GetDataTable("SELECT [ChargePallets] FROM [WMS_StockSnapshotSummary] WHERE [StockSnapshotID] = @ID", New Hashtable From {{"@ID", lSnapshotID}}).Rows.Cast(Of DataRow).Single()(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StocktakeCountedBelowItsWorkInProgressPostsBothAdjustmentsOnTheDayItWasTaken()
        ' UpdateStocktakeVariance with DO_NOT_COUNT_WIP: each adjustment's DocumentDate is CAST(DATEPART(YEAR, ...) + '-' +
        ' DATEPART(Month, ...) + '-' + DATEPART(Day, ...) AS DateTime), of the stocktake's column and of a variable set from it.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ProductTests.AddPreference(typConnection, "STOCKTAKE", clsDefaultValueVar.DefaultVar.DO_NOT_COUNT_WIP, clsYesNoVar.Yes(typConnection))
        Dim colStock As New Hashtable From {{"@StatusID", clsParamVar.GetID(typConnection, "STOCKTAKE_STATUS", eStocktakeStatus.EntryCompleted, ManageParameters.ReturnTypes.NumField1)}, {"@Taken", #3/5/2024 2:30:00 PM#}}
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description], [WIPBinLocationID]) VALUES ('WH1', 'Counted warehouse', 9)"))
            colStock("@WarehouseID") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [SOH_UOMID]) VALUES ('PEAR', 'Pear', 4)"))
            colStock("@ProductID") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, 4, 1)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([WarehouseID], [ProductID], [BinLocationID], [SOHQty]) VALUES (@WarehouseID, @ProductID, 3, 10)", colStock))
            colStock("@BinID") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Stocktake] ([Description], [SnapshotNo], [WarehouseID], [StocktakeStatusID], [DateCreated]) VALUES ('Bin 3', 'ST1', @WarehouseID, @StatusID, @Taken)", colStock))
            colStock("@StocktakeID") = .Identity
            ' 10 on hand, 6 of them in work in progress, 4 counted.
            Assert.True(.ExecSQL("INSERT INTO [StocktakeLine] ([StocktakeID], [WHBatchBinID], [WarehouseID], [BinLocationID], [ProductID], [SOHQty], [WIPQty], [CountQty]) VALUES (@StocktakeID, @BinID, @WarehouseID, 3, @ProductID, 10, 6, 4)", colStock))
        End With

        Assert.True(clsStocktake.UpdateStocktakeVariance(CLng(colStock("@StocktakeID")), typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The 4 not in work in progress come off bin 3, the 2 of it not counted off the WIP bin, both dated 5 March.
        Dim dtbAdjustments As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [BinLocationID], [Qty], [DocumentDate] FROM [WMS_StockTransaction] WHERE [ReferenceID] = @StocktakeID ORDER BY [BinLocationID]", colStock)
        Assert.Equal("3|-4|2024-03-05 00:00;9|-2|2024-03-05 00:00", String.Join(";", dtbAdjustments.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r(0), CDec(r(1)), CDate(r(2)).ToString("yyyy-MM-dd HH:mm")))))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentLinesShowTheDangerousGoodsWeightWithItsDeclaredPlaces()
        ' GetSQL_TMS_ConsignmentLine: CONVERT(VARCHAR(100), [DGWeightValue]) + [DGWeightType]; the column is DECIMAL(18,4),
        ' which SQL Server writes with its four places.
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = #3/2/2026#, .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders"}
        typConsignment.SenderAddress = New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}
        typConsignment.ReceiverAddress = New cls_Address With {.Address = "9 High Street", .Suburb = "Shelbyville", .Postcode = "3000"}
        typConsignment.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Solvent", .Items = 2, .Weight = 30, .DGWeightValue = 12.5D, .DGWeightType = "KG"},
                                           New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 4, .Weight = 80}}
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim dtsLines As DataSet = clsConsignmentLine.GetConsignmentLines(typConsignment, typConnection)

        Assert.Equal("Solvent 12.5000KG;Cartons ", String.Join(";", dtsLines.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("Description") & " " & r("DGWeight"))))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OrderFitsTheProposedManifestOfItsDeliveryRunStartingThatDay()
        ' CheckFleetCapacity: CAST(EstStartDateTime AS DATE) = '2026-03-02T00:00:00.000'; SQL Server reads the text as a
        ' date, so the manifest starting at 06:30 that day is found.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim colManifest As New Hashtable From {{"@StatusID", clsParamVar.GetID(typConnection, "MANIFEST_STATUS", e_ManifestStatus.Proposed, ManageParameters.ReturnTypes.NumField1)}, {"@Start", #3/2/2026 6:30:00 AM#}}
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [TMS_Manifest] ([DeliveryRunID], [EstStartDateTime], [StatusID]) VALUES (7, @Start, @StatusID)", colManifest))
            colManifest("@ManifestID") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Fleet] ([FleetNo], [WeightCapacity], [CubicCapacity]) VALUES ('TRK1', 1000, 10)"))
            colManifest("@FleetID") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [TMS_ManifestFleet] ([ManifestID], [FleetID]) VALUES (@ManifestID, @FleetID)", colManifest))
        End With
        Dim typOrder As New cls_SalesOrder With {.DeliveryRunID = 7}
        typOrder.SalesOrderLines = {New cls_SalesOrderLine With {.QtyOrdered = 5, ._ProductWeight = 10, ._ProductVolume = 0.1D}}
        Dim lPreferManifestID As Long = 0

        Assert.True(clsDeliveryRun.CheckFleetCapacity(typOrder, #3/2/2026#, typConnection, lPreferManifestID))

        Assert.Equal(CLng(colManifest("@ManifestID")), lPreferManifestID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AutoCompleteRequestsCompletionOfOverdueJobsOnly()
        ' MFGJobAutoCompleteJobs: ScheduledFinishDate <= '2026/03/02 10:00:00' (Format(Now, "yyyy/MM/dd HH:mm:ss")), which
        ' SQL Server reads as a date: the job due an hour ago is asked to complete, the one due in an hour is not.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim colJobs As New Hashtable From {{"@Overdue", Date.Now.AddHours(-1)}, {"@Due", Date.Now.AddHours(1)}}
        With typConnection.dbcConnector
            ' The job statuses are found by their Value: 5 is completed.
            colJobs("@ReleasedID") = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled)
            Assert.True(.ExecSQL("INSERT INTO [MFG_WorkCentre] ([Code], [IsAutoComplete]) VALUES ('PACK', 1)"))
            colJobs("@WorkCentreID") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [MFG_Job] ([JobNumber], [WorkCentreID], [StatusID], [ScheduledFinishDate]) VALUES ('J1', @WorkCentreID, @ReleasedID, @Overdue)", colJobs))
            Assert.True(.ExecSQL("INSERT INTO [MFG_Job] ([JobNumber], [WorkCentreID], [StatusID], [ScheduledFinishDate]) VALUES ('J2', @WorkCentreID, @ReleasedID, @Due)", colJobs))
        End With

        Call New clsMFGJob(typConnection).MFGJobAutoCompleteJobs(typConnection)

        Dim dtbJobs As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [JobNumber], [RequestCompletion] FROM [MFG_Job] ORDER BY [JobNumber]")
        Assert.Equal("J1 1;J2 0", String.Join(";", dtbJobs.Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & r(1))))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABatchsUndatedStockRecordIsFoundAgainByItsDefaultDate()
        ' ISNULL(MfgDate, '1900-01-01') = '1900-01-01T00:00:00.000': SQL Server gives ISNULL the DATETIME column's type and
        ' compares dates, so the second call finds the undated record and adds none; so does a dated one.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim colStock As Hashtable = SeedStoredProduct(typConnection)
        For Each dteMfg As Date In {Date.MinValue, #3/2/2026#}
            Dim typBatch As New cls_WMS_ProdWHBatchBin With {.ProductID = CLng(colStock("@ProductID")), .WarehouseID = 2, .BinLocationID = CLng(colStock("@BinID")), .Serial_Batch = "B7", .MfgDate = dteMfg}
            Assert.True(clsProductWarehouseBatchBin.CreateDefaultEntryIfMissing(typBatch, typConnection) > 0)
            Assert.Equal(0L, clsProductWarehouseBatchBin.CreateDefaultEntryIfMissing(typBatch, typConnection))
        Next
        Assert.Equal(2L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [WMS_ProdWHBatchBin] WHERE [Serial_Batch] = 'B7'").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>An ON clause's unqualified [LanguageID] is the one table's joined so far (SQL Server), though Param_ML, joined later, has it too.</summary>
    <Fact>
    Public Sub JournalLineGridReadsTheLinesOfItsJournal()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lExpenseID As Long = LedgerTests.AddGLAccount(typConnection, "6100")
        Dim lAccruedID As Long = LedgerTests.AddGLAccount(typConnection, "2200")
        Assert.True(clsJournalDetail.InsertFMS_JournalDetail(New cls_FMS_JournalDetail With {.JournalHeaderID = 5, .JournalLineNo = 1, .GL_AccountID = lExpenseID, .Amount = 200, .Description = "Expense"}, typConnection))
        Assert.True(clsJournalDetail.InsertFMS_JournalDetail(New cls_FMS_JournalDetail With {.JournalHeaderID = 5, .JournalLineNo = 2, .GL_AccountID = lAccruedID, .Amount = -200, .Description = "Accrued"}, typConnection))
        Dim dtvLines As DataView = clsJournalDetail.GetJournalDetail_Dataview(5, typConnection)
        Assert.NotNull(dtvLines)
        Assert.Equal(2, dtvLines.Count)
        Assert.Equal("Expense", CStr(dtvLines(0)("Description")))
        Assert.Equal(200D, CDec(dtvLines(0)("Debit")))
        Assert.Equal(200D, CDec(dtvLines(1)("Credit")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
