''' <summary>More warehouse jobs of round 5: a bin's room for a product, a stock order made from a customer order, a reservation edited and a receipt reverted to part received, on the stand-in database.</summary>
Partial Public Class WarehouseLaterJobsTests

    <Fact>
    Public Sub ABinsRoomForAProductIsWhatItsVolumeLeavesAfterTheStockInIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        With typConnection.dbcConnector
            Dim colProduct As New Hashtable From {{"@ProductID", lIDs(3)}, {"@RowID", lIDs(4)}, {"@BinID", lIDs(1)}}
            Assert.True(.ExecSQL("UPDATE [Product] SET [SOH_UOMID] = (SELECT [UOMID] FROM [ProdAltUOM] WHERE [ID] = @RowID) WHERE [ID] = @ProductID", colProduct))
            Assert.True(.ExecSQL("UPDATE [ProdAltUOM] SET [Volume] = 0.2 WHERE [ID] = @RowID", colProduct))
            Assert.True(.ExecSQL("UPDATE [WMS_BinLocation] SET [HeightDim] = 1, [Width] = 2, [Length] = 1.5 WHERE [ID] = @BinID", colProduct))
        End With

        Assert.Equal(5D, clsBinUsage.BinCapacityAvailableAsQty(lIDs(1), lIDs(3), typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = 15 WHERE [BinLocationID] = @BinID", New Hashtable From {{"@BinID", lIDs(1)}}))
        Assert.Equal(-1D, clsBinUsage.BinCapacityAvailableAsQty(lIDs(1), lIDs(3), typConnection))
        Assert.Equal(0D, clsBinUsage.BinCapacityAvailableAsQty(lIDs(2), lIDs(3), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockOrderMadeFromACustomerOrderTakesItsLinesAndIsReceivedByTheWarehouse()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim typCustomerOrder As New cls_CustomerOrder With {.WarehouseID = lIDs(0), .DestinationName = "Corner store", .Notes = "Returned unopened"}
        typCustomerOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "1", .ProductID = lIDs(3), .ProductUOMID = lIDs(4), .QtyOrdered = 3})

        Dim typStockOrder As cls_StockOrder = clsStockOrder.CreateFromCustomerOrder(typCustomerOrder, typConnection)

        Assert.Equal("Corner store", typStockOrder.PrincipalName)
        Assert.Equal("Fourth warehouse", typStockOrder.ReceiverName)
        Assert.Equal("Returned unopened", typStockOrder.ReceiptNotes)
        Assert.Equal(StockOrderStatus.Entered, clsStockOrderStatusVar.GetEnumValue(typStockOrder.StatusID, typConnection))
        With typStockOrder.StockOrderLines.Single()
            Assert.Equal("NUT", ._ProductCode)
            Assert.Equal(3.0, .QtyOrdered)
        End With
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReservationEditedPassesItsNewReceiverAndDatesToTheFilesInTheBox()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        TestDatabase.AddAutoNumber(typConnection, "RMS_RECORD", "RMS_Records", "RecordNo", "RR")
        Dim typBox As New cls_RMS_Records With {.Title = "Box 1"}
        Assert.True(clsRMS_Records.InsertRMS_Records(typBox, typConnection))
        Dim typFile As New cls_RMS_Records With {.Title = "File A", .ParentID = typBox.ID}
        Assert.True(clsRMS_Records.InsertRMS_Records(typFile, typConnection))
        Dim typCriteria As New cls_RMS_ReservationSearchCriteria With {.lRecordID = typBox.ID, .lParentID = typBox.ID, .dteFromDate = Today.AddDays(1), .dteToDate = Today.AddDays(3),
            .lResStatusID_Active = clsRMS_ReservationStatusVar.GetStatusID(eRMS_ReservationStatus.Active, typConnection),
            .lResStatusID_SignedOut = clsRMS_ReservationStatusVar.GetStatusID(eRMS_ReservationStatus.SignedOut, typConnection)}
        Assert.True(clsRMS_Reservations.InsertRMS_Reservations(New cls_RMS_Reservations With {.RecordID = typBox.ID, .FromDate = typCriteria.dteFromDate, .ToDate = typCriteria.dteToDate,
            .StatusID = typCriteria.lResStatusID_Active, .ReceiverName = "Legal", ._IsParentReservation = True}, typCriteria, typConnection))
        Dim typReservation As cls_RMS_Reservations = clsRMS_Reservations.GetRMS_Reservations(" WHERE [RecordID] = " & typBox.ID, typConnection)
        typReservation.ReceiverName = "Audit"

        Assert.True(clsRMS_Reservations.UpdateRMS_Reservations(typReservation, typCriteria, eRMS_TransactionType.ResEntry, typConnection))
        Assert.Equal("Audit", clsRMS_Reservations.GetRMS_Reservations(" WHERE [RecordID] = " & typFile.ID, typConnection).ReceiverName)

        typReservation.ToDate = Today.AddDays(6)
        typReservation._DatesChanged = True
        typCriteria.dteToDate = typReservation.ToDate
        Assert.True(clsRMS_Reservations.UpdateRMS_Reservations(typReservation, typCriteria, eRMS_TransactionType.ResEntry, typConnection))

        Dim typChild As cls_RMS_Reservations = clsRMS_Reservations.GetRMS_Reservations(" WHERE [RecordID] = " & typFile.ID, typConnection)
        Assert.Equal(Today.AddDays(6), typChild.ToDate.Date)
        Assert.Equal(typReservation.ID, typChild.ParentResID)
        Assert.True(clsRMS_Reservations.IsParentReservation(typReservation.ID, typConnection))
        Assert.False(clsRMS_Reservations.IsParentReservation(typChild.ID, typConnection))
        Assert.Equal(1, clsRMS_Reservations.CountRMS_Reservations(New cls_RMS_ReservationSearchCriteria With {.lRecordID = typBox.ID, .dteFromDate = Today.AddDays(5), .dteToDate = Today.AddDays(8),
            .lResStatusID_Active = typCriteria.lResStatusID_Active, .lResStatusID_SignedOut = typCriteria.lResStatusID_SignedOut}, typConnection))
        Assert.False(clsRMS_Reservations.CheckProcessedReservations(typReservation.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReceiptRevertedToPartReceivedTakesItsStockBackButKeepsWhatWasReceived()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim lOrderID As Long = WarehouseMoreJobsTests.OrderSix(typConnection, lIDs)
        Dim typReceipt As cls_StockOrder = clsStockOrder.GetStockOrder(lOrderID, typConnection)
        typReceipt._IsReceipt = True
        typReceipt.ReceiptDate = Today
        typReceipt.StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Receipted, ManageParameters.ReturnTypes.NumField1, False)
        With typReceipt.StockOrderLines(0)
            .QtyReceived = 6
            .BatchDetailLines.Add(New cls_StockOrderBatchDetail With {.QtyOrdered = 6, .QtyReceived = 6, .BinLocationID = lIDs(2)})
        End With
        Assert.True(clsStockOrder.UpdateStockOrder(typReceipt, False, typConnection))
        Assert.Equal(16D, clsStockAdjustment.GetProductSOHQty(0, lIDs(3), lIDs(0), typConnection))

        Assert.True(clsStockOrder.RevertToPartReceived(lOrderID, typConnection))

        Dim typRead As cls_StockOrder = clsStockOrder.GetStockOrder(lOrderID, typConnection)
        Assert.Equal(StockOrderStatus.PartReceived, clsStockOrderStatusVar.GetEnumValue(typRead.StatusID, typConnection))
        Assert.Equal(6.0, typRead.StockOrderLines(0).QtyReceived)
        Assert.Equal(10D, clsStockAdjustment.GetProductSOHQty(0, lIDs(3), lIDs(0), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
