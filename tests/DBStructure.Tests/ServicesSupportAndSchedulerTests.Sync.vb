''' <summary>
''' The sync jobs of ServicesSupportAndSchedulerTests: what the server does with the records a sync brought in
''' (clsSyncConfig's post-processing of stock transactions and sales orders), a sync run's stamps, the sync set-up and a site's
''' sync configs.
''' </summary>
Partial Public Class ServicesSupportAndSchedulerTests

    <Fact>
    Public Sub ASyncRunStampsItsTimesAndLastPostOnTheClasssConfigAndStatus()
        ' Stamps are written one at a time to the database and then read back from it, so each
        ' Update call is checked on its own column.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' InsertSyncConfig fills in typConfig.ID, which the status row below needs as its
        ' SyncConfigID.
        Dim typConfig As New cls_SyncConfig With {.FullClassName = "DBStructure.cls_Debtor", .GUID = Guid.NewGuid, .Active = True, .ChunkSizeGET = 10}
        Assert.True(clsSyncConfig.InsertSyncConfig(typConfig, typConnection))
        ' The status row names the class without its namespace ("cls_Debtor"), unlike the config's
        ' FullClassName, and it is found by that short name later.
        Assert.True(clsSyncLogStatus.InsertSyncLogStatus(New cls_SyncLogStatus With {.ClassName = "cls_Debtor", .WarehouseID = 1, .SyncConfigID = typConfig.ID}, typConnection))
        ' The value has a non-zero offset. DateTimeOffset equality compares the UTC instant, so
        ' the read-back checks pass even if the stored offset differs from the one given.
        Dim dtoRequest As New DateTimeOffset(2026, 5, 4, 14, 5, 9, TimeSpan.FromHours(2))
        typConfig.SyncRequestDateTime = dtoRequest
        typConfig.LastGetSyncDateTime = dtoRequest.AddMinutes(1)
        typConfig.LastPostSyncDateTime = dtoRequest.AddMinutes(2)
        typConfig.LastPostSyncGUID = Guid.NewGuid

        ' Each Update call copies one property of typConfig into the database; the in-memory
        ' values set above are what they write.
        Dim clsRun As New clsSync()
        clsRun.UpdateSyncRequestDateTime(typConnection, typConfig)
        clsRun.UpdateLastGetSyncDateTime(typConnection, typConfig)
        clsRun.UpdateLastPostSyncGUID(typConnection, typConfig)
        clsRun.UpdateLastPostSyncDateTime(typConnection, typConfig)

        ' GetSQL_SyncConfig builds the SELECT with the given WHERE text, and Populate_SyncConfig
        ' turns the resulting data set into a config object read fresh from the table.
        Dim typRead As cls_SyncConfig = clsSyncConfig.Populate_SyncConfig(typConnection.dbcConnector.GetDataSet(clsSyncConfig.GetSQL_SyncConfig(typConnection, " WHERE [ID] = " & typConfig.ID)), typConnection)
        Assert.Equal(dtoRequest, typRead.SyncRequestDateTime)
        Assert.Equal(dtoRequest.AddMinutes(1), typRead.LastGetSyncDateTime)
        Assert.Equal(dtoRequest.AddMinutes(2), typRead.LastPostSyncDateTime)
        Assert.Equal(typConfig.LastPostSyncGUID, typRead.LastPostSyncGUID)
        Dim typStatus As cls_SyncLogStatus = clsSyncLogStatus.GetSyncLogStatus(" WHERE [ClassName] = 'cls_Debtor'", typConnection)
        ' The request time also reached the class's status row, although only the config was
        ' passed to UpdateSyncRequestDateTime.
        Assert.Equal(dtoRequest, typStatus.SyncRequestDateTime)
        ' The status moves on through its own update.
        typStatus.SyncStatus = SyncStatus.Completed
        Assert.True(clsSyncLogStatus.UpdateSyncLogStatus(typStatus, typConnection))
        Assert.Equal(SyncStatus.Completed, clsSyncLogStatus.GetSyncLogStatus(typStatus.ID, typConnection).SyncStatus)
        ' A site whose database version differs from the server's is refused.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SYS_PREFERENCES', 'CurrentVersion', 'Version', 7.25)")
        Assert.Equal(7.25D, clsRun.GetDBVersion(typConnection))
        ' IsDBVersionInValid is True when the two versions differ: 7.25 against 7.25 is False, and
        ' 7.25 against 7.2 is True.
        Assert.False(clsRun.IsDBVersionInValid(clsRun.GetDBVersion(typConnection), 7.25D))
        Assert.True(clsRun.IsDBVersionInValid(clsRun.GetDBVersion(typConnection), 7.2D))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASyncSitesDatabaseAndJobAreEditedInPlaceAndARecordsTimeCorrected()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The port is stored as text, "1433", not as a number.
        Assert.True(clsSYN_Database.InsertSYN_Database(New cls_SYN_Database With {.Code = "SITE1", .Name = "Site one", .DBServerAddress = "localhost", .DBServerPortNo = "1433", .DBName = "site1", .DBUserName = "sync"}, typConnection))
        ' Get by WHERE text returns the first matching site, whose ID links the job below to it.
        Dim typDatabase As cls_SYN_Database = clsSYN_Database.GetSYN_Database(" WHERE [Code] = 'SITE1'", typConnection)
        Assert.True(clsSYN_Job.InsertSYN_Job(New cls_SYN_Job With {.Code = "PRODUCTS", .Description = "Send products", .DBReferenceID = typDatabase.ID, .SQLStatement = "SELECT * FROM [Product]"}, typConnection))
        Dim typJob As cls_SYN_Job = clsSYN_Job.GetSYN_Job(" WHERE [Code] = 'PRODUCTS'", typConnection)
        ' JogLogID is kept under that spelling and is used again as the key for finding the
        ' record.
        Assert.True(clsSYN_Records.InsertSYN_Records(New cls_SYN_Records With {.JogLogID = 3, .ReferenceTypeID = 1, .ReferenceID = 77, .SyncDateTime = #2026-05-04 09:01:00#}, typConnection))

        ' Only the server address and database name change; the Update must write them over the
        ' same row.
        typDatabase.DBServerAddress = "site1.local"
        typDatabase.DBName = "site1_live"
        Assert.True(clsSYN_Database.UpdateSYN_Database(typDatabase, typConnection))
        typJob.SQLStatement = "SELECT * FROM [Product] WHERE [Active] = 1"
        Assert.True(clsSYN_Job.UpdateSYN_Job(typJob, typConnection))
        Dim typRecord As cls_SYN_Records = clsSYN_Records.GetSYN_Records(" WHERE [JogLogID] = 3", typConnection)
        typRecord.SyncDateTime = #2026-05-04 09:05:00#
        ' The record's sync time moves on by four minutes, and the read-back below must show the
        ' new time.
        Assert.True(clsSYN_Records.UpdateSYN_Records(typRecord, typConnection))

        Dim typReadDatabase As cls_SYN_Database = clsSYN_Database.GetSYN_Database(typDatabase.ID, typConnection)
        Assert.Equal("site1.local", typReadDatabase.DBServerAddress)
        Assert.Equal("site1_live", typReadDatabase.DBName)
        Assert.Equal("SELECT * FROM [Product] WHERE [Active] = 1", clsSYN_Job.GetSYN_Job(typJob.ID, typConnection).SQLStatement)
        Assert.Equal(#2026-05-04 09:05:00#, clsSYN_Records.GetSYN_Records(typRecord.ID, typConnection).SyncDateTime)
        ' One SYN_Database row after the edit shows UpdateSYN_Database rewrote the row rather than
        ' adding a second one.
        Assert.Equal(1L, CLng(Scalar(typConnection, "SELECT COUNT(*) FROM [SYN_Database]")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASiteTakesTheServersSyncConfigsOfItsWarehouseUnderItsOwnWarehouseID()
        ' Two connections play server and site; warehouses and configs are written to each
        ' separately.
        Dim typServer As clsConnectionVars = TestDatabase.Connect()
        Dim typSite As clsConnectionVars = TestDatabase.Connect()
        Dim gWarehouse As Guid = Guid.NewGuid()
        ' A warehouse inserted on the server only, ahead of SYD, means the server's and the site's
        ' SYD rows need not share an ID, so the test can show the site getting its own ID.
        Add(typServer, "INSERT INTO [WMS_Warehouse] ([Code], [Description], [GUID]) VALUES ('OTHER', 'Other', @p0)", Guid.NewGuid().ToString())
        Dim lServerWarehouseID As Long = Add(typServer, "INSERT INTO [WMS_Warehouse] ([Code], [Description], [GUID]) VALUES ('SYD', 'Sydney', @p0)", gWarehouse.ToString())
        ' Both SYD rows carry the same GUID; the GUID, not the ID, ties the two copies together.
        Dim lSiteWarehouseID As Long = Add(typSite, "INSERT INTO [WMS_Warehouse] ([Code], [Description], [GUID]) VALUES ('SYD', 'Sydney', @p0)", gWarehouse.ToString())
        Dim gConfig As Guid = Guid.NewGuid()
        Assert.True(clsSyncConfig.InsertSyncConfig(New cls_SyncConfig With {.FullClassName = "DBStructure.cls_Debtor", .GUID = gConfig, .Active = True, .ChunkSizeGET = 25, .WarehouseId = lServerWarehouseID}, typServer))
        ' This config belongs to another warehouse ID and must be left out of what the site
        ' receives.
        Assert.True(clsSyncConfig.InsertSyncConfig(New cls_SyncConfig With {.FullClassName = "DBStructure.cls_Product", .GUID = Guid.NewGuid(), .Active = True, .WarehouseId = lServerWarehouseID + 5}, typServer))

        ' Configs are chosen by warehouse GUID, here only SYD's.
        Dim dsConfigs As DataSet = clsSyncConfig.GetSyncConfigForWarehouse(typServer, New List(Of Guid) From {gWarehouse})
        ' The server's ID/GUID pairs let InsertSyncConfigs turn each config's server warehouse ID
        ' into a GUID and then into the site's ID for that GUID.
        Dim dsWarehouses As DataSet = typServer.dbcConnector.GetDataSet("SELECT [ID], [GUID] FROM [WMS_Warehouse] WHERE [Code] = 'SYD'")
        clsSyncConfig.InsertSyncConfigs(typSite, dsConfigs, dsWarehouses)

        Dim lstSite As List(Of cls_SyncConfig) = clsSyncConfig.GetSyncConfigs(typSite)
        ' Only the Debtor config arrives, so the filter by warehouse excluded the Product config.
        Assert.Equal({"DBStructure.cls_Debtor"}, lstSite.Select(Function(x) x.FullClassName).ToArray())
        ' The warehouse ID is translated to the site's; GUID and chunk size come across unchanged.
        Assert.Equal(lSiteWarehouseID, lstSite(0).WarehouseId)
        Assert.Equal(gConfig, lstSite(0).GUID)
        Assert.Equal(25, lstSite(0).ChunkSizeGET)
        Assert.Equal("", typServer.chlHandler.GetMessageHistory())
        Assert.Equal("", typSite.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASyncedStockTransactionIsPostedToItsBinOnce()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The bin belongs to warehouse 2 and holds 170 of RICE for principal 4 before the
        ' transaction is posted.
        Dim lBinID As Long = Add(typConnection, "INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code]) VALUES (2, 'A01')")
        Dim lProductID As Long = Add(typConnection, "INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('RICE', 'Rice')")
        Dim lBatchBinID As Long = Add(typConnection, "INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [WarehouseID], [ProductID], [BinLocationID], [Serial_Batch], [SOHQty]) VALUES (4, 2, @p0, @p1, '', 170)", lProductID, lBinID)
        Dim gTransaction As Guid = Guid.NewGuid()
        ' A receipt of 20 with the same principal, warehouse, product, bin and empty batch as the
        ' stock row, so posting adds to that row.
        Add(typConnection, "INSERT INTO [WMS_StockTransaction] ([PrincipalID], [WarehouseID], [ProductID], [BinLocationID], [Serial_Batch], [Qty], [DocumentDate], [TransactionType], [GUID]) VALUES (4, 2, @p0, @p1, '', 20, @p2, @p3, @p4)",
            lProductID, lBinID, #2026-05-04#, CInt(StockTransType.STOCKRECEIPT), gTransaction.ToString())
        ' The sync result carries only the GUID; the post-processor finds the transaction by that
        ' GUID.
        Dim lstSynced As New List(Of icsSync.cls_Sync.SyncResult) From {New icsSync.cls_Sync.SyncResult With {.GUID = gTransaction}}

        Assert.True(clsSyncConfig.PostProcessStockTransactions(typConnection, Nothing, lstSynced))
        ' A second run finds the transaction processed and leaves the stock as it is.
        Assert.True(clsSyncConfig.PostProcessStockTransactions(typConnection, Nothing, lstSynced))

        ' 170 in stock plus the receipt of 20 gives 190 after both runs, so the second run added
        ' nothing.
        Assert.Equal(190D, CDec(Scalar(typConnection, "SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = @p0", lBatchBinID)))
        ' IsProcessed set to 1 is what the second run sees, which stops the stock from being added
        ' twice.
        Assert.Equal(1L, CLng(Scalar(typConnection, "SELECT [IsProcessed] FROM [WMS_StockTransaction] WHERE [GUID] = @p0", gTransaction.ToString())))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASyncedSalesOrderGivesItsDetailsToItsInvoice()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lInvoiceID As Long = Add(typConnection, "INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo]) VALUES ('INV0001')")
        Dim lOtherInvoiceID As Long = Add(typConnection, "INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo]) VALUES ('INV0002')")
        Dim gOrder As Guid = Guid.NewGuid()
        ' The synced order names the invoice and carries destination 7, salesman 3, warehouse 2,
        ' carrier 9 and the direct-invoice flag 1.
        Dim lOrderID As Long = Add(typConnection, "INSERT INTO [SalesOrder] ([OrderNo], [InvoiceID], [DestinationID], [SalesmanID], [WarehouseID], [CarrierID], [IsDirectInvoice], [GUID]) VALUES ('SO1', @p0, 7, 3, 2, 9, 1, @p1)", lInvoiceID, gOrder.ToString())
        ' A second, unsynced order points to a different invoice with salesman 5, so any
        ' spill-over would show as 5 on that invoice.
        Add(typConnection, "INSERT INTO [SalesOrder] ([OrderNo], [InvoiceID], [SalesmanID], [GUID]) VALUES ('SO2', @p0, 5, @p1)", lOtherInvoiceID, Guid.NewGuid().ToString())

        Assert.True(clsSyncConfig.PostProcessSalesOrders(typConnection, Nothing, New List(Of icsSync.cls_Sync.SyncResult) From {New icsSync.cls_Sync.SyncResult With {.GUID = gOrder}}))

        ' The invoice columns are read in the order the expected values are listed below.
        Dim rowInvoice As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [NumField1], [ReceiverID], [NumField2], [NumField3], [NumField8], [NumField9] FROM [FMS_InvoiceHeader] WHERE [ID] = @p0", New Hashtable From {{"@p0", lInvoiceID}}).Rows(0)
        ' The order's ID goes into NumField1, destination 7 into ReceiverID, salesman 3 into
        ' NumField2, warehouse 2 into NumField3, carrier 9 into NumField8 and the flag 1 into
        ' NumField9.
        Assert.Equal({CDec(lOrderID), 7D, 3D, 2D, 9D, 1D}, rowInvoice.ItemArray.Select(Function(o) CDec(o)).ToArray())
        ' Only the synced order's invoice is touched.
        Assert.Equal(0D, CDec(Scalar(typConnection, "SELECT [NumField2] FROM [FMS_InvoiceHeader] WHERE [ID] = @p0", lOtherInvoiceID)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SyncConfigsEditedAndAddedInTheirGridAreSaved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typDebtors As New cls_SyncConfig With {.FullClassName = "DBStructure.cls_Debtor", .GUID = Guid.NewGuid(), .Active = True, .ChunkSizeGET = 10, .WarehouseId = 2}
        ' The existing Debtor row starts with a chunk size of 10; the grid changes it to 50.
        Assert.True(clsSyncConfig.InsertSyncConfig(typDebtors, typConnection))
        ' GetSQL_SyncConfigExtra builds the grid's query, whose columns include ClassName and
        ' WarehouseId under those names.
        Dim dtGrid As DataTable = typConnection.dbcConnector.GetDataTable(clsSyncConfig.GetSQL_SyncConfigExtra(typConnection))
        ' Accepting the loaded rows leaves only the edit and the new row marked as changed for
        ' UpdateSyncConfigs to save.
        dtGrid.AcceptChanges()
        dtGrid.Rows(0)("ChunkSizeGET") = 50
        Dim drwNew As DataRow = dtGrid.NewRow()
        ' The new row starts with ID 0, and ClassName fills the column that comes back as
        ' FullClassName.
        For Each oPair In {({"ID", 0}), ({"ClassName", "DBStructure.cls_Product"}), ({"WarehouseId", 2}), ({"Active", 1}), ({"ChunkSizeGET", 20}), ({"ChunkSizePOST", 5}), ({"SyncInterval", 60}), ({"GUID", Guid.NewGuid().ToString()})}
            drwNew(CStr(oPair(0))) = oPair(1)
        Next
        dtGrid.Rows.Add(drwNew)

        ' One call saves both the modified row and the added row.
        Assert.True(clsSyncConfig.UpdateSyncConfigs(dtGrid, typConnection))

        ' The new row's ID in the grid is replaced by the inserted row's ID, which is higher than
        ' the Debtor row's ID.
        Assert.True(CLng(drwNew("ID")) > typDebtors.ID)
        Dim lstConfigs As List(Of cls_SyncConfig) = clsSyncConfig.GetSyncConfigs(typConnection)
        ' Debtor now reads 50 from the edit, and Product reads 20 from its new row.
        Assert.Equal({"DBStructure.cls_Debtor 50", "DBStructure.cls_Product 20"}, lstConfigs.Select(Function(x) x.FullClassName & " " & x.ChunkSizeGET).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASyncedDataWizardMenuItemTakesTheCodeOfItsReportWithItsFunction()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sOldName As String = "mnudatawizardreport3"
        ' Encrypt rewrites the string in place, and the encrypted form is what the MenuName column
        ' stores.
        gEncryption.Encrypt(sOldName)
        Dim gMenu As Guid = Guid.NewGuid()
        ' The menu item is a DataWizard type pointing to report 12, while its name still ends in
        ' 3.
        Dim lMenuID As Long = Add(typConnection, "INSERT INTO [MenuStructure] ([MenuName], [Description], [Active], [MenuItemTypeEnum], [CustomDocumentID], [GUID]) VALUES (@p0, 'Stock on hand', 1, @p1, 12, @p2)",
                                  sOldName, CInt(ICS_Enums.enumLANTAVIAMenuItemType.DataWizard), gMenu.ToString())
        ' A Function row whose Code is the old plain name must be renamed along with the menu
        ' item.
        Add(typConnection, "INSERT INTO [Function] ([Code], [Description]) VALUES ('mnudatawizardreport3', 'Stock on hand')")

        ' Only the menu item whose GUID is listed is processed.
        Assert.True(clsSyncConfig.PostProcessMenuStructure(typConnection, Nothing, New List(Of icsSync.cls_Sync.SyncResult) From {New icsSync.cls_Sync.SyncResult With {.GUID = gMenu}}))

        ' The stored name is read back and decrypted in place before comparing.
        Dim sNewName As String = Scalar(typConnection, "SELECT [MenuName] FROM [MenuStructure] WHERE [ID] = @p0", lMenuID).ToString()
        gEncryption.Decrypt(sNewName)
        ' The name's number now follows CustomDocumentID: 3 became 12.
        Assert.Equal("mnudatawizardreport12", sNewName)
        ' The Function code is renamed to match, so the two rows stay paired.
        Assert.Equal("mnudatawizardreport12", Scalar(typConnection, "SELECT [Code] FROM [Function]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AConfigsPostSyncStepRunsAtItsHostOnTheSyncedRecords()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The host and run-mode parameters hold their enum values in NumField1, and the steps
        ' point to these parameter rows by ID.
        Dim lServerID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SYNCCONFIG_PROCESS_HOST', 'SERVER', 'Server', @p0)", CInt(cls_SyncConfigProcess.SyncHost.Server))
        Dim lPreID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SYNCCONFIG_RUN_MODES', 'PRE', 'Before', @p0)", CInt(cls_SyncConfigProcess.SyncRunMode.PreSync))
        Dim lPostID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SYNCCONFIG_RUN_MODES', 'POST', 'After', @p0)", CInt(cls_SyncConfigProcess.SyncRunMode.PostSync))
        Dim typConfig As New cls_SyncConfig With {.FullClassName = "DBStructure.cls_MenuStructure", .GUID = Guid.NewGuid(), .Active = True}
        Assert.True(clsSyncConfig.InsertSyncConfig(typConfig, typConnection))
        ' The step first runs before the sync and names the menu post-processing method by its
        ' full name.
        Assert.True(clsSyncConfigProcess.InsertSyncConfigProcess(New cls_SyncConfigProcess With {.SyncConfigId = typConfig.ID, .HostId = lServerID, .RunModeId = lPreID, .SequenceNo = 1,
                                                                                                 .FullMethodName = "DBStructure.clsSyncConfig.PostProcessMenuStructure"}, typConnection))
        ' The step is moved to after the sync.
        Dim typStep As cls_SyncConfigProcess = clsSyncConfigProcess.GetSyncConfigProcess(" WHERE SyncConfigId = " & typConfig.ID, typConnection)
        ' Moving the step is done by pointing it at the POST parameter row, not by setting RunMode
        ' directly.
        typStep.RunModeId = lPostID
        Assert.True(clsSyncConfigProcess.UpdateSyncConfigProcess(typStep, typConnection))
        ' The config's step list is loaded through the config, and RunMode is then read from the
        ' parameter row the step points to.
        typConfig.SyncConfigProcesses = clsSyncConfigProcess.GetSyncConfigProcess(typConfig, typConnection)
        Assert.Equal(cls_SyncConfigProcess.SyncRunMode.PostSync, typConfig.SyncConfigProcesses.Single().RunMode)

        Dim sName As String = "mnudatawizardreport3"
        gEncryption.Encrypt(sName)
        Dim gMenu As Guid = Guid.NewGuid()
        Dim lMenuID As Long = Add(typConnection, "INSERT INTO [MenuStructure] ([MenuName], [MenuItemTypeEnum], [CustomDocumentID], [GUID]) VALUES (@p0, @p1, 12, @p2)", sName, CInt(ICS_Enums.enumLANTAVIAMenuItemType.DataWizard), gMenu.ToString())
        Dim lstSynced As New List(Of icsSync.cls_Sync.SyncResult) From {New icsSync.cls_Sync.SyncResult With {.GUID = gMenu}}
        ' Before the sync nothing runs; after it, the step renames the synced menu item.
        Assert.True(clsSyncConfig.ExecuteSyncConfigProcess(typConnection, cls_SyncConfigProcess.SyncRunMode.PreSync, cls_SyncConfigProcess.SyncHost.Server, typConfig, Nothing, lstSynced))
        Assert.Equal(sName, Scalar(typConnection, "SELECT [MenuName] FROM [MenuStructure] WHERE [ID] = @p0", lMenuID).ToString())
        ' Running the PostSync steps invokes the named method on the synced GUIDs, renaming the
        ' item from 3 to 12 as in the previous test.
        Assert.True(clsSyncConfig.ExecuteSyncConfigProcess(typConnection, cls_SyncConfigProcess.SyncRunMode.PostSync, cls_SyncConfigProcess.SyncHost.Server, typConfig, Nothing, lstSynced))
        Dim sNewName As String = Scalar(typConnection, "SELECT [MenuName] FROM [MenuStructure] WHERE [ID] = @p0", lMenuID).ToString()
        gEncryption.Decrypt(sNewName)
        Assert.Equal("mnudatawizardreport12", sNewName)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
