''' <summary>Yes/No client preferences (DefaultID = the chosen YESNO row's ID) set to Yes, as the jobs that read them run.</summary>
Public Class YesNoSettingReceiptAndProductTests

    <Fact>
    Public Sub ReducedReceiptMayTakeABinBelowZeroWhenNegativeStockIsAllowed()
        ' Each test opens its own connection, and its final assertion reads that connection's
        ' message history.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ProductTests.AddPreference(typConnection, "WMS_GEN_DEFAULTS", "ALLOW_NEGATIVE", clsYesNoVar.Yes(typConnection))
        Dim lProductID As Long
        ' 12 is the stock quantity per unit, so a received quantity of 1 maps to an SOHQtyReceived
        ' of 12 in the batch lines below.
        Dim lUOMID As Long = PurchasingTests.SeedProductUOM(typConnection, lProductID, 12)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (1, 'A-01', 'Aisle A')"))
        ' Identity returns the ID of the bin just inserted; both batch lines point at that bin.
        Dim lBinID As Long = typConnection.dbcConnector.Identity
        ' A receipt of 3 cartons (36) edited down to 1 (12) after the bin was emptied: -24 is posted.
        Dim typOrig As New cls_PurchaseOrderBatchDetail With {.SerialBatch = "B1", .BinLocationID = lBinID, .QtyReceived = 3, .SOHQtyReceived = 36}
        Dim typLine As New cls_PurchaseOrderLine With {.ProductID = lProductID, .ProductUOMID = lUOMID}
        ' The edited line carries the original line as _OrigBatchLine. The posted amount is the
        ' new stock quantity minus the old one: 12 − 36 = −24.
        typLine.BatchDetailLines.Add(New cls_PurchaseOrderBatchDetail With {.SerialBatch = "B1", .BinLocationID = lBinID, .QtyReceived = 1, .SOHQtyReceived = 12, ._OrigQtyReceived = 3, ._OrigBatchLine = typOrig})
        Dim typOrder As New cls_PurchaseOrder With {.WarehouseID = 1, .ReceiptDate = Today}

        Assert.True(clsPurchaseOrderBatchDetail.CreateTransactions(typOrder, typLine, True, typConnection))

        ' Rows(0) expects a batch-bin row for this bin to exist after posting, holding the signed
        ' total.
        Assert.Equal(-24D, CDec(typConnection.dbcConnector.GetDataTable("SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lBinID).Rows(0)(0)))
        ' An empty history shows the handler recorded no messages while the bin went below zero.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub NewProductIsGivenTheNextFileMakerIDWhenTheSettingIsYes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ProductTests.AddPreference(typConnection, "PRODUCT", "SHOW_FILEMAKERID", clsYesNoVar.Yes(typConnection))
        ' An existing product holds 41 in FileMakerExternalID, so the new product's expected ID is
        ' one more than that.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [FileMakerExternalID]) VALUES ('OLD', 41)"))
        Dim typProduct As New cls_Product With {.Code = "NEW", .LongDescription = "New product"}

        Assert.True(clsProduct.InsertProduct(typProduct, typConnection))

        ' 41 + 1 = 42.
        Assert.Equal(42L, CLng(typConnection.dbcConnector.GetDataTable("SELECT [FileMakerExternalID] FROM [Product] WHERE [ID] = " & typProduct.ID).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProductsAreReadWithTheirCustomFieldsWhenTheSettingIsYes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ProductTests.AddPreference(typConnection, "PRODUCT", "USE_PRODUCT_CUSTOM_FIELDS", clsYesNoVar.Yes(typConnection))
        Dim typProduct As New cls_Product With {.Code = "VASE", .LongDescription = "Glass vase"}
        Assert.True(clsProduct.InsertProduct(typProduct, typConnection))
        ' The custom fields are attached after the insert, once typProduct.ID has been assigned.
        typProduct.CustomFields.ProductID = typProduct.ID
        typProduct.CustomFields.CustomFieldValues.Add(New cls_ProductCustomField With {.CustomFieldNo = 2, .CustomField = "Blue"})
        Assert.True(clsProduct.UpdateProduct(typProduct, typConnection))

        Dim typRead As cls_Product = clsProduct.GetProduct(typConnection, " WHERE [Product].[ID] = " & typProduct.ID)
        Dim typListed As cls_Product = clsProduct.GetProductList(typConnection, " WHERE [Product].[ID] = " & typProduct.ID).Single()

        ' Custom field number 2 is read back at list index 1.
        Assert.Equal("Blue", typRead.CustomFields.CustomFieldValues(1).CustomField)
        ' Both the single-product read and the list read must return the custom field value.
        Assert.Equal("Blue", typListed.CustomFields.CustomFieldValues(1).CustomField)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
