''' <summary>
''' A sync post-processing job of clsSyncConfig: what the server does with synced purchase order lines.
''' </summary>
Public Class ServicesSyncedPurchaseOrderLinesTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray values As Object()) As Long
        Dim hshParameters As New Hashtable
        For i As Integer = 0 To values.Length - 1
            hshParameters.Add("@p" & i, values(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, hshParameters), sSQL)
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub SyncedStockTransferLinesTakeTheSalesOrdersCostAndTheWarehouseIsOnOrderAgain()
        Dim typConnection = TestDatabase.Connect()
        ' The schema's own order type and status rows.
        Dim lTransferTypeID As Long = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", CInt(ePurchaseOrderType.StockTransfer), ManageParameters.ReturnTypes.NumField1)
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", CInt(ePurchaseOrderStatus.Entered), ManageParameters.ReturnTypes.NumField1)
        ' The sales order at the sending warehouse that the transfer came from.
        Dim lSalesOrderID As Long = Add(typConnection, "INSERT INTO [SalesOrder] ([OrderNo], [WarehouseID]) VALUES ('SO1', 1)")
        ' A unit cost of 7.5 for product 5 at warehouse 1 is the cost the synced transfer line is
        ' expected to take into its LocalLandedUnitCost.
        Add(typConnection, "INSERT INTO [SalesOrderLine] ([SalesOrderID], [LineNumber], [ProductID], [WarehouseID], [UnitCost]) VALUES (@p0, '1', 5, 1, 7.5)", lSalesOrderID)
        ' The synced transfer into warehouse 3 (already post-processed) and an ordinary order for the same product.
        Dim lTransferID As Long = Add(typConnection, "INSERT INTO [PurchaseOrder] ([OrderTypeID], [StatusID], [SalesOrderID], [WarehouseID], [PrincipalID], [PostProcessed]) VALUES (@p0, @p1, @p2, 3, 1, 1)", lTransferTypeID, lEnteredID, lSalesOrderID)
        Dim gLine As Guid = Guid.NewGuid
        ' Of the 10 ordered, 2 are already received, which leaves the 8 expected in transit below.
        Dim lLineID As Long = Add(typConnection, "INSERT INTO [PurchaseOrderLine] ([PurchaseOrderID], [ProductID], [QtyOrdered], [SOHQtyOrdered], [SOHQtyReceived], [GUID]) VALUES (@p0, 5, 10, 10, 2, @p1)", lTransferID, gLine.ToString)
        ' No order type is given, so this order is not a stock transfer. Its line's 4 ordered are
        ' the 4 expected on order below.
        Dim lOrderID As Long = Add(typConnection, "INSERT INTO [PurchaseOrder] ([StatusID], [WarehouseID], [PrincipalID]) VALUES (@p0, 3, 1)", lEnteredID)
        Add(typConnection, "INSERT INTO [PurchaseOrderLine] ([PurchaseOrderID], [ProductID], [QtyOrdered], [SOHQtyOrdered]) VALUES (@p0, 5, 4, 4)", lOrderID)
        ' The warehouse's on-order quantities drifted.
        Add(typConnection, "INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [OnOrderQty], [InTransitQty]) VALUES (1, 5, 3, 1, 99)")

        ' Only the transfer line's GUID is in the sync results, so only that line is handed over
        ' for post-processing.
        Assert.True(clsSyncConfig.PostProcessPurchaseOrderLines(typConnection, Nothing, New List(Of icsSync.cls_Sync.SyncResult) From {New icsSync.cls_Sync.SyncResult With {.GUID = gLine}}))

        Assert.Equal(7.5D, CDec(typConnection.dbcConnector.GetDataTable("SELECT [LocalLandedUnitCost] FROM [PurchaseOrderLine] WHERE [ID] = @p0", New Hashtable From {{"@p0", lLineID}}).Rows(0)(0)))
        ' WMS_ProdWH holds only the one row added above, so the first row is product 5 at
        ' warehouse 3.
        Dim drwProdWH As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [OnOrderQty], [InTransitQty] FROM [WMS_ProdWH]").Rows(0)
        ' The drifted 1 and 99 are expected to be replaced by 4 on order, from the ordinary order,
        ' and 10 ordered less 2 received, that is 8, in transit.
        Assert.Equal({4D, 8D}, {CDec(drwProdWH(0)), CDec(drwProdWH(1))})
        ' An empty message history means the handler recorded no error during the run.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
