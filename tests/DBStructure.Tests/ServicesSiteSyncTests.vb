''' <summary>
''' Services sync jobs: a Param group sent from one database to another through
''' cls_ParamSync, and what the server does with synced sales order lines.
''' </summary>
Public Class ServicesSiteSyncTests

    Private Shared Sub Exec(typConnection As clsConnectionVars, sSQL As String, ParamArray values As Object())
        Dim hshParameters As New Hashtable
        For i As Integer = 0 To values.Length - 1
            hshParameters.Add("@p" & i, values(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, hshParameters), sSQL)
    End Sub

    ''' <summary>Adds a SyncConfig row under the given GUID and reads it as clsSyncConfig's callers do.</summary>
    Private Shared Function LoadSyncConfig(typConnection As clsConnectionVars, sClassName As String, gConfig As Guid) As cls_SyncConfig
        ' Stores the GUID as a string with a sync interval of 5 and a GET chunk size of 10.
        Exec(typConnection, "INSERT INTO [SyncConfig] ([ClassName], [GUID], [SyncInterval], [ChunkSizeGET]) VALUES (@p0, @p1, 5, 10)", sClassName, gConfig.ToString)
        ' Reads the row back through clsSyncConfig's own query and builds the config from its
        ' first row.
        Dim dtConfig As DataTable = typConnection.dbcConnector.GetDataTable(clsSyncConfig.GetSQL_SyncConfigExtra(typConnection, gConfig.ToString))
        Return clsSyncConfig.GetSyncConfigSingle(typConnection, dtConfig.Rows(0))
    End Function

    <Fact>
    Public Sub AParamGroupIsSentToASiteAndItsLaterChangesUpdateTheSitesRows()
        ' Both databases get a config under this one GUID, so the server's config and the site's
        ' config describe the same job.
        Dim gConfig As Guid = Guid.NewGuid
        Dim typServer = TestDatabase.Connect()
        Dim gMode As Guid = Guid.NewGuid
        ' The row's GUID is what lets the second run find and update the same site row.
        Exec(typServer, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField2], [FlagField1], [DateField1], [GUID]) VALUES ('SYNC_TEST_MODES', 'POST', 'After', 2, 'late', 1, '2026-03-04', @p0)", gMode.ToString)
        ' This row is in another group and must not reach the site. The single-row check below
        ' covers it.
        Exec(typServer, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SYNC_OTHER', 'X', 'Not in the group', 1)")
        Dim typServerConfig = LoadSyncConfig(typServer, "Param.SYNC_TEST_MODES", gConfig)
        Dim typSite = TestDatabase.Connect()
        Dim typSiteConfig = LoadSyncConfig(typSite, "Param.SYNC_TEST_MODES", gConfig)
        Dim clsParamSync As New cls_ParamSync

        ' First run: the group's row is new at the site.
        Dim typRead As icsSync.cls_Sync.SyncResult = clsParamSync.GetDataToSync(typServer, typServerConfig, 10, Guid.Empty, New List(Of icsSync.cls_Sync.SyncFilter), Nothing)
        Assert.True(typRead.IsSuccessful, typRead.Message)
        Dim lstResults = clsParamSync.SyncUpdate(typSite, typRead.Data, typSiteConfig)
        ' Single fails unless SyncUpdate returns exactly one result.
        Assert.True(lstResults.Single.IsSuccessful, lstResults.Single.Message)

        ' Second run: the server's changes reach the same row.
        Exec(typServer, "UPDATE [Param] SET [Description] = 'After the sync', [NumField1] = 3.5 WHERE [GUID] = @p0", gMode.ToString)
        typRead = clsParamSync.GetDataToSync(typServer, typServerConfig, 10, Guid.Empty, New List(Of icsSync.cls_Sync.SyncFilter), Nothing)
        lstResults = clsParamSync.SyncUpdate(typSite, typRead.Data, typSiteConfig)
        Assert.True(lstResults.Single.IsSuccessful, lstResults.Single.Message)

        Dim dtSite As DataTable = typSite.dbcConnector.GetDataTable("SELECT [Param], [Code], [Description], [NumField1], [TextField2], [FlagField1], [DateField1], [GUID] FROM [Param] WHERE [Param] LIKE 'SYNC_%'")
        ' One row means the other group was not sent and the second run updated the row instead of
        ' inserting a new one.
        Assert.Equal(1, dtSite.Rows.Count)
        Dim drwSite As DataRow = dtSite.Rows(0)
        ' TextField2, FlagField1 and DateField1 were not changed on the server, so they keep the
        ' values from the first run.
        Assert.Equal({"SYNC_TEST_MODES", "POST", "After the sync", "late"}, {drwSite("Param").ToString, drwSite("Code").ToString, drwSite("Description").ToString, drwSite("TextField2").ToString})
        Assert.Equal(3.5D, CDec(drwSite("NumField1")))
        Assert.Equal(1, CInt(drwSite("FlagField1")))
        Assert.Equal(New Date(2026, 3, 4), CDate(drwSite("DateField1")))
        Assert.Equal(gMode, New Guid(drwSite("GUID").ToString))
        Assert.Equal("", typServer.chlHandler.GetMessageHistory())
        Assert.Equal("", typSite.chlHandler.GetMessageHistory())
    End Sub

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray values As Object()) As Long
        Exec(typConnection, sSQL, values)
        ' Same binding as Exec, then returns the connector's Identity as the new row's ID.
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub SyncedSalesOrderLinesGiveTheirProductToTheInvoiceTakeTheirCostAndRecommitTheWarehouse()
        Dim typConnection = TestDatabase.Connect()
        Dim hshStatus As New Dictionary(Of eSalesOrdPhysicalStatus, Long)
        For Each eStatus In {eSalesOrdPhysicalStatus.Entered, eSalesOrdPhysicalStatus.Forecast, eSalesOrdPhysicalStatus.Invoiced, eSalesOrdPhysicalStatus.Action, eSalesOrdPhysicalStatus.Complete}
            ' Maps each physical status to the ID of its SALES_ORDER_PHYSICAL_STATUS parameter,
            ' found by NumField1.
            hshStatus(eStatus) = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eStatus, ManageParameters.ReturnTypes.NumField1)
        Next
        ' Costs of product 5: the one in force on the despatch date is taken.
        Exec(typConnection, "INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice], [ProvisionalFlag]) VALUES (5, '2026-01-01', 4.5, 0)")
        Exec(typConnection, "INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice], [ProvisionalFlag]) VALUES (5, '2026-02-01', 6.25, 1)")
        Exec(typConnection, "INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice], [ProvisionalFlag]) VALUES (5, '2026-04-01', 9, 0)")
        Dim lInvoiceID As Long = Add(typConnection, "INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo]) VALUES ('INV0001')")
        ' TextField4 '1' matches the order line's LineNumber '1', and the product is written to
        ' this invoice line.
        Dim lInvoiceLineID As Long = Add(typConnection, "INSERT INTO [FMS_InvoiceLines] ([InvoiceHeaderID], [TextField4]) VALUES (@p0, '1')", lInvoiceID)
        ' The synced order, despatched and invoiced, and two orders that still hold stock in warehouse 2.
        Dim lOrderID As Long = Add(typConnection, "INSERT INTO [SalesOrder] ([OrderNo], [InvoiceID], [WarehouseID], [OperationalStatusID], [OrderDate], [DespatchDate]) VALUES ('SO1', @p0, 2, @p1, '2026-02-10', '2026-03-01')", lInvoiceID, hshStatus(eSalesOrdPhysicalStatus.Invoiced))
        Dim gLine As Guid = Guid.NewGuid
        ' The order line's GUID is the only thing passed to the post-processing below.
        Exec(typConnection, "INSERT INTO [SalesOrderLine] ([SalesOrderID], [LineNumber], [ProductID], [WarehouseID], [SOHQuantity], [GUID]) VALUES (@p0, '1', 5, 2, 8, @p1)", lOrderID, gLine.ToString)
        Dim lOpenID As Long = Add(typConnection, "INSERT INTO [SalesOrder] ([OrderNo], [WarehouseID], [OperationalStatusID]) VALUES ('SO2', 2, @p0)", hshStatus(eSalesOrdPhysicalStatus.Entered))
        Exec(typConnection, "INSERT INTO [SalesOrderLine] ([SalesOrderID], [LineNumber], [ProductID], [WarehouseID], [SOHQuantity]) VALUES (@p0, '1', 5, 2, 3)", lOpenID)
        Dim lForecastID As Long = Add(typConnection, "INSERT INTO [SalesOrder] ([OrderNo], [WarehouseID], [OperationalStatusID]) VALUES ('SO3', 2, @p0)", hshStatus(eSalesOrdPhysicalStatus.Forecast))
        Exec(typConnection, "INSERT INTO [SalesOrderLine] ([SalesOrderID], [LineNumber], [ProductID], [WarehouseID], [SOHQuantity]) VALUES (@p0, '1', 5, 2, 4)", lForecastID)
        ' The warehouse's commitment drifted; a customer order's principal row is not the sales orders'.
        Dim lProdWHID As Long = Add(typConnection, "INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [CommittedQty], [FcstCommittedQty]) VALUES (-1, 5, 2, 11, 0)")
        ' This row's principal is 7, not -1, and it must keep its 20.
        Dim lPrincipalRowID As Long = Add(typConnection, "INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [CommittedQty]) VALUES (7, 5, 2, 20)")

        ' The result list holds only the synced line's GUID, and the post-processing works from
        ' that GUID alone.
        Assert.True(clsSyncConfig.PostProcessSalesOrderLines(typConnection, Nothing, New List(Of icsSync.cls_Sync.SyncResult) From {New icsSync.cls_Sync.SyncResult With {.GUID = gLine}}))

        ' NumField9 on the matching invoice line receives product ID 5.
        Assert.Equal(5D, CDec(typConnection.dbcConnector.GetDataTable("SELECT [NumField9] FROM [FMS_InvoiceLines] WHERE [ID] = @p0", New Hashtable From {{"@p0", lInvoiceLineID}}).Rows(0)(0)))
        Dim drwLine As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [UnitCost], [ProductCostProvisionalFlag] FROM [SalesOrderLine] WHERE [SalesOrderID] = @p0", New Hashtable From {{"@p0", lOrderID}}).Rows(0)
        ' The despatch date is 2026-03-01. Of the costs effective on 01-01, 02-01 and 04-01, the
        ' latest on or before it is 02-01, which gives 6.25 with the provisional flag set.
        Assert.Equal({6.25D, 1D}, {CDec(drwLine(0)), CDec(drwLine(1))})
        Dim dtProdWH As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [CommittedQty], [FcstCommittedQty] FROM [WMS_ProdWH] ORDER BY [ID]")
        ' Committed becomes 3 from the Entered order and forecast committed becomes 4 from the
        ' Forecast order. The invoiced order's 8 counts toward neither, and the principal 7 row
        ' stays at 20.
        Assert.Equal({3D, 4D, 20D}, {CDec(dtProdWH.Rows(0)(0)), CDec(dtProdWH.Rows(0)(1)), CDec(dtProdWH.Rows(1)(0))})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AQueuedPrintRequestIsGivenItsPrinterAndCopiesByItsUpdate()
        Dim typConnection = TestDatabase.Connect()
        ' The request is found again below by its document ID.
        Assert.True(clsPrintRequest.InsertPrintRequest(New cls_PrintRequest With {.DocumentID = 42, .DocumentType = EnumPrintRequestDocumentType.SalesOrderDespatch, .RequestDate = #2026-05-01 09:00#, .PrinterAreaID = 1, .Copies = 1}, typConnection))
        Dim typRequest As cls_PrintRequest = clsPrintRequest.GetPrintRequest(" WHERE [DocumentID] = 42", typConnection)
        typRequest.PrinterID = 4
        typRequest.Copies = 3
        typRequest.LastUpdatedBy = 9

        Assert.True(clsPrintRequest.UpdatePrintRequest(typRequest, typConnection))

        Dim typRead As cls_PrintRequest = clsPrintRequest.GetPrintRequest(typRequest.ID, typConnection)
        ' Copies is cast to Long so that all five values compare in one array. The area and
        ' document carry over unchanged.
        Assert.Equal({4L, 3L, 9L, 1L, 42L}, {typRead.PrinterID, CLng(typRead.Copies), typRead.LastUpdatedBy, typRead.PrinterAreaID, typRead.DocumentID})
        ' The request keeps the time it was queued at.
        Assert.Equal(typRequest.RequestDate, typRead.RequestDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockDistributionRowSyncsToASiteUnderTheSitesProductID()
        Dim typServer = TestDatabase.Connect()
        Dim gProduct As Guid = Guid.NewGuid
        Exec(typServer, "INSERT INTO [Product] ([Code], [GUID]) VALUES ('P7', @p0)", gProduct.ToString)
        Dim lServerProductID As Long = typServer.dbcConnector.Identity
        Dim gRow As Guid = Guid.NewGuid
        ' The row refers to the server's product ID, which means nothing at the site without
        ' translation.
        Exec(typServer, "INSERT INTO [WMS_StockDistribution] ([ProductID], [DocumentType], [DocumentID], [DocumentDate], [DistributedAmount], [NeedsRedistributionFlag], [GUID], [UpdateDateTimeOffset]) VALUES (@p0, @p1, 42, '2026-03-04', 30, 1, @p2, '2026-03-04 10:00:00 +10:00')",
             lServerProductID, CInt(eStockDistributionType.PurchaseOrderInvoiced), gRow.ToString)
        Dim gConfig As Guid = Guid.NewGuid
        ' The class name selects the stock distribution sync, run here through clsSync rather than
        ' a class specific to the table.
        Dim typServerConfig = LoadSyncConfig(typServer, "DBStructure.cls_WMS_StockDistribution", gConfig)
        ' The site holds the same product under another ID.
        Dim typSite = TestDatabase.Connect()
        ' An earlier product at the site gives P7 a different ID there than on the server, so a
        ' copied ID would point at the wrong product.
        Exec(typSite, "INSERT INTO [Product] ([Code]) VALUES ('P1')")
        Exec(typSite, "INSERT INTO [Product] ([Code], [GUID]) VALUES ('P7', @p0)", gProduct.ToString)
        Dim lSiteProductID As Long = typSite.dbcConnector.Identity
        Dim typSiteConfig = LoadSyncConfig(typSite, "DBStructure.cls_WMS_StockDistribution", gConfig)

        Dim typRead As icsSync.cls_Sync.SyncResult = New clsSync().GetDataToSync(typServer, typServerConfig, 10, Guid.Empty, New List(Of icsSync.cls_Sync.SyncFilter), Nothing)
        Assert.True(typRead.IsSuccessful, typRead.Message)
        ' The site's config shares the server config's GUID, which pairs the two sides of the job.
        Dim lstResults As List(Of icsSync.cls_Sync.SyncResult) = New clsSync().SyncUpdate(typSite, typRead.Data, typSiteConfig)

        Assert.True(lstResults.Single.IsSuccessful, lstResults.Single.Message)
        Dim typSiteRow As cls_WMS_StockDistribution = clsStockDistribution.GetWMS_StockDistributionList(" WHERE [DocumentID] = 42", typSite).Single
        ' The product ID is the site's own ID for P7, found through the product GUID, while
        ' DocumentID 42 is copied unchanged.
        Assert.Equal({lSiteProductID, 42L}, {typSiteRow.ProductID, typSiteRow.DocumentID})
        Assert.Equal({30.0, 1.0}, {typSiteRow.DistributedAmount, CDbl(typSiteRow.NeedsRedistributionFlag)})
        ' The document date arrives as the same calendar date it has on the server.
        Assert.Equal(New Date(2026, 3, 4), typSiteRow.DocumentDate)
        Assert.Equal("", typServer.chlHandler.GetMessageHistory())
        Assert.Equal("", typSite.chlHandler.GetMessageHistory())
    End Sub

End Class
