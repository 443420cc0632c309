''' <summary>Warehouse jobs on the stand-in database: barcode images, and the records of kits, alternatives, adjustments, stocktakes, packages and stock orders.</summary>
Public Class WarehouseBarcodeImageAndRecordTests

    ''' <summary>The text a barcode image carries, read back by ZXing.Net (the library the DevExpress stand-in draws with).</summary>
    Friend Shared Function ReadBarcode(imgBarcode As Drawing.Image) As String
        ' The image is copied into a Bitmap for the reader to decode. Decode gives Nothing when it
        ' finds no barcode, and that Nothing is passed on so callers can assert on it.
        Dim typResult = New ZXing.BarcodeReader().Decode(New Drawing.Bitmap(imgBarcode))
        Return If(typResult Is Nothing, Nothing, typResult.Text)
    End Function

    <Fact>
    Public Sub ABarcodeImageIsDrawnFromItsStoredDefinitionAndReadsAsItsText()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typInfo As New cls_BarCodeInfo With {.Code = clsBarCodeInfoName.PurchaseOrderReceipt, .Name = "Receipt", .Symbology = 2, .CharSet = 2,
                                                 .ModuleWidth = 0.3D, .Width = 60, .Height = 20, .ShowText = DBConnector.YesNoType.No, .Font = "Arial", .FontSize = 8}
        ' The definition row is stored under the PurchaseOrderReceipt code, and GetBarCodeImage
        ' later finds it by that code.
        Assert.True(clsBarCodeInfo.InsertBarCodeInfo(typInfo, typConnection))

        ' Decoding the drawn image back to WIDG-42 shows that the bars encode the text passed in,
        ' not the definition's name.
        Assert.Equal("WIDG-42", ReadBarcode(clsBarCodeInfo.GetBarCodeImage(clsBarCodeInfoName.PurchaseOrderReceipt, "WIDG-42", typConnection)))
        ' No definition was inserted for Manifest, so no image comes back.
        Assert.Null(clsBarCodeInfo.GetBarCodeImage(clsBarCodeInfoName.Manifest, "WIDG-42", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABarcodeImageIsDrawnFromTheSettingsGiven()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        ' The same text must round-trip under both symbologies. The two calls also differ in the
        ' first Boolean flag, so each combination is shown to still give a readable code.
        Assert.Equal("PAL-0007", ReadBarcode(clsBarCode.GetBarCodeImage("PAL-0007", 60, 300, eBarcodeType.Code_39, False, False, typConnection)))
        Assert.Equal("PAL-0007", ReadBarcode(clsBarCode.GetBarCodeImage("PAL-0007", 60, 300, eBarcodeType.Code_128, True, False, typConnection)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Inserts a product whose code also serves as its description. It returns the ID that
    ''' InsertProduct writes back into the object.
    ''' </summary>
    Private Shared Function AddProduct(typConnection As clsConnectionVars, sCode As String) As Long
        Dim typProduct As New cls_Product With {.Code = sCode, .LongDescription = sCode}
        Assert.True(clsProduct.InsertProduct(typProduct, typConnection))
        Return typProduct.ID
    End Function

    <Fact>
    Public Sub AKitsComponentIsAddedChangedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lKitID As Long = AddProduct(typConnection, "HAMPER"), lPartID As Long = AddProduct(typConnection, "JAM")
        Assert.True(clsProdKitProd.InsertProdKitProd(New cls_ProdKitProd With {.ProductID = lKitID, .KitProductID = lPartID, .KitQuantity = 2, .Sequence = "1"}, typConnection))
        ' InsertProdKitProd returns only success, so the new row is found as the highest ID in
        ' ProdKitProd. That is the row just added as long as nothing else was inserted in between.
        Dim typLine As cls_ProdKitProd = clsProdKitProd.GetProdKitProd(CLng(typConnection.dbcConnector.GetDataSet("SELECT MAX([ID]) AS [ID] FROM [ProdKitProd]").Tables(0).Rows(0)("ID")), typConnection)
        Assert.Equal(lPartID, typLine.KitProductID)

        ' A numeric field and a yes/no field are both changed, so the update is shown to write
        ' each kind.
        typLine.KitQuantity = 3
        typLine.Mandatory = DBConnector.YesNoType.Yes
        Assert.True(clsProdKitProd.UpdateProdKitProd(typLine, typConnection))

        Dim typRead As cls_ProdKitProd = clsProdKitProd.GetProdKitProd(typLine.ID, typConnection)
        Assert.Equal(3.0, typRead.KitQuantity)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.Mandatory)
        ' ProductID was not touched after the read, so its value shows the read filled it and the
        ' update kept it.
        Assert.Equal(lKitID, typRead.ProductID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAlternativeProductIsAddedAndListedWithItsProduct()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long = AddProduct(typConnection, "COLA"), lAltID As Long = AddProduct(typConnection, "SODA")
        Assert.True(clsProdAltProd.InsertProdAltProd(New cls_ProdAltProd With {.ProductID = lProductID, .AltProdID = lAltID, .Rank = "1", .IsAutoSubstitute = DBConnector.YesNoType.Yes}, typConnection))

        ' GetProdAltProd fetches the product's rows and Populate_ProdAltProd turns them into
        ' objects. Single() fails the test if anything other than the one alternative is listed.
        Dim typAlts() As cls_ProdAltProd = clsProdAltProd.Populate_ProdAltProd(clsProdAltProd.GetProdAltProd(lProductID, typConnection), typConnection, lProductID)
        Assert.Equal(lAltID, typAlts.Single().AltProdID)
        Assert.Equal(DBConnector.YesNoType.Yes, typAlts.Single().IsAutoSubstitute)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsBinClassesAreListedWithTheirCodes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long = AddProduct(typConnection, "FLOUR"), lOtherID As Long = AddProduct(typConnection, "SUGAR")
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinClass] ([Code], [Description]) VALUES ('SHELF', 'Shelf')"))
        ' Identity holds the key of the last row inserted through this connector, here the new bin
        ' class.
        Dim lClassID As Long = typConnection.dbcConnector.Identity
        Assert.True(clsProductBinClass.InsertProductBinClass(New cls_ProductBinClass With {.ProductID = lProductID, .BinClassID = lClassID, .Qty = 40}, typConnection))
        ' A second product sharing the bin class shows that the view is filtered by product: only
        ' FLOUR's row, with 40, may come back.
        Assert.True(clsProductBinClass.InsertProductBinClass(New cls_ProductBinClass With {.ProductID = lOtherID, .BinClassID = lClassID, .Qty = 10}, typConnection))

        Dim dtvClasses As DataView = clsProductBinClass.GetProductBinClass_Dataview(lProductID, typConnection)
        Assert.Equal(1, dtvClasses.Count)
        ' The ProductBinClass row stored only the class ID, so the code SHELF must come from
        ' WMS_BinClass through the view.
        Assert.Equal("SHELF", CStr(dtvClasses(0)("BinClassCode")))
        Assert.Equal(40D, CDec(dtvClasses(0)("Qty")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockAdjustmentsLineIsRecordedCorrectedAndListed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Adjustments 7 and 8 are not inserted anywhere; their IDs only serve as filter keys.
        Assert.True(clsStockAdjustmentLine.InsertWMS_StockAdjustmentLine(New cls_WMS_StockAdjustmentLine With {.StockAdjustmentID = 7, .ProductCost = 1.5, .StockTransactionID = 21}, typConnection))
        Assert.True(clsStockAdjustmentLine.InsertWMS_StockAdjustmentLine(New cls_WMS_StockAdjustmentLine With {.StockAdjustmentID = 8, .ProductCost = 9, .StockTransactionID = 22}, typConnection))
        ' The filter is given as SQL text, and Single() shows that adjustment 7 has exactly one
        ' line, with adjustment 8's line left out.
        Dim typLine As cls_WMS_StockAdjustmentLine = clsStockAdjustmentLine.GetWMS_StockAdjustmentLineList(" WHERE [StockAdjustmentID] = 7", typConnection).Single()
        typLine.ProductCost = 2.25
        Assert.True(clsStockAdjustmentLine.UpdateWMS_StockAdjustmentLine(typLine, typConnection))

        ' Reading the list again, rather than reusing typLine, shows that the cost 2.25 reached
        ' the database and that the untouched transaction ID 21 survived the update.
        Dim lstLines As List(Of cls_WMS_StockAdjustmentLine) = clsStockAdjustmentLine.GetWMS_StockAdjustmentLineList(" WHERE [StockAdjustmentID] = 7", typConnection)
        Assert.Equal(2.25, lstLines.Single().ProductCost)
        Assert.Equal(21L, lstLines.Single().StockTransactionID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APendingMovementsBatchesShowWhatTheirBinHoldsForThatMovement()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Going by how the array is used here, index 0 is the warehouse, 1 and 2 are the from and
        ' to bins, 3 is the product and 4 is its unit.
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        ' The pending status is looked up by its numeric field value 1 rather than by its code.
        Dim lPendingID As Long = clsParamVar.GetID(typConnection, "STOCK_MOVEMENT_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)
        Dim typMovement As New cls_StockMovement
        With typConnection.dbcConnector
            ' The same warehouse is both source and destination, so the movement runs between two
            ' bins of one warehouse.
            Assert.True(.ExecSQL("INSERT INTO [StockMovement] ([StockMovementNo], [StockMovementDate], [FromWarehouseID], [ToWarehouseID], [StatusID]) VALUES ('SM0001', @Today, @WarehouseID, @WarehouseID, @StatusID)",
                                 New Hashtable From {{"@Today", Today}, {"@WarehouseID", lIDs(0)}, {"@StatusID", lPendingID}}))
            typMovement.ID = .Identity
        End With
        ' 6 of the 10 in bin A reserved by this movement: the movement may still use all 10.
        Dim typDetail As New cls_StockMovementBatchDetail With {.StockMovementID = typMovement.ID, .ProductID = lIDs(3), ._UOMID = lIDs(4), ._FromBinLocationID = lIDs(1), .ToBinLocationID = lIDs(2), .SOHQuantity = 6, .TransferQty = 6,
            .FromProdWHBatchBinID = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lIDs(1)).Tables(0).Rows(0)(0))}
        ' The detail is saved with the pending status ID, so it counts as held by a movement that
        ' is still pending.
        Assert.True(clsStockMovementBatchDetail.UpdateAddStockMovementBatchDetail(typDetail, typConnection, False, lPendingID))

        Dim drwBatch As DataRow = clsStockMovementBatchDetail.GetStockMovementBatches(typMovement, typConnection).Tables(0).Rows.Cast(Of DataRow).Single()
        ' Worked numbers: the bin holds 10 and 6 are held by this movement, leaving 4 for others.
        ' This movement's own 6 are added back for it, so it sees 10.
        Assert.Equal(10D, CDec(drwBatch("FromAvailQty")))
        Assert.Equal("A-01", CStr(drwBatch("FromBinLocationCode")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStocktakesChosenProductIsRecordedAndChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lBoltID As Long = AddProduct(typConnection, "BOLT"), lScrewID As Long = AddProduct(typConnection, "SCREW")
        ' Stocktake 5 is not inserted; the ID only links the product rows.
        Assert.True(clsStocktakeProduct.InsertStocktakeProduct(New cls_StocktakeProduct With {.StocktakeID = 5, .ProductID = lBoltID}, typConnection))
        ' InsertStocktakeProduct returns only success, so the new row's ID is taken as the highest
        ' in the table.
        Dim lRowID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT MAX([ID]) FROM [StocktakeProduct]").Tables(0).Rows(0)(0))
        ' A new object carrying only the row ID, the stocktake and the new product replaces BOLT
        ' with SCREW on that same row.
        Assert.True(clsStocktakeProduct.UpdateStocktakeProduct(New cls_StocktakeProduct With {.ID = lRowID, .StocktakeID = 5, .ProductID = lScrewID}, typConnection))

        Dim typStocktake As New cls_Stocktake With {.ID = 5}
        ' GetStocktakeProducts fills ProductSelections on the object passed in instead of
        ' returning a list.
        clsStocktakeProduct.GetStocktakeProducts(typStocktake, typConnection)
        ' Only SCREW may be listed, which shows the update changed the row rather than adding a
        ' second one.
        Assert.Equal(New Long() {lScrewID}, typStocktake.ProductSelections.ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AUsersOrderNumbersTakeTheirDefaultWarehousesPrefixWhenTheWarehouseDefaultsSaySo()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The warehouse defaults are cached in a private shared field. Reflection clears it so the
        ' preference added here is read afresh, and clears it again afterwards so later tests do
        ' not see this setting.
        Dim fldDefaults As Reflection.FieldInfo = GetType(clsWarehouse).GetField("_typWarehouseDefaults", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ProductTests.AddPreference(typConnection, "WAREHOUSE", "USE_WAREHOUSE_ORDER_NUMBER_PREFIX", clsYesNoVar.Yes(typConnection))
        Dim lUserID As Long
        With typConnection.dbcConnector
            ' The stored prefix 'N ' has a trailing space, but the expected result is "N", so the
            ' returned prefix comes back without it.
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description], [OrderNumberPrefix]) VALUES ('NTH', 'North', 'N ')"))
            Assert.True(.ExecSQL("INSERT INTO [User] ([Username], [DefaultWarehouseID]) VALUES ('ann', @WarehouseID)", New Hashtable From {{"@WarehouseID", .Identity}}))
            lUserID = .Identity
            ' bob's default warehouse ID is 0, which matches no warehouse. His row is read below
            ' as lUserID + 1, which assumes IDs rise by one per insert.
            Assert.True(.ExecSQL("INSERT INTO [User] ([Username], [DefaultWarehouseID]) VALUES ('bob', 0)"))
        End With
        fldDefaults.SetValue(Nothing, Nothing)
        Try
            Assert.Equal("N", clsWarehouse.GetOrderNumberPrefixForUser_IfUsed(lUserID, typConnection))
            ' A user whose default warehouse does not exist gets an empty prefix rather than an
            ' error.
            Assert.Equal("", clsWarehouse.GetOrderNumberPrefixForUser_IfUsed(lUserID + 1, typConnection))
        Finally
            fldDefaults.SetValue(Nothing, Nothing)
        End Try
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APackageNumbersStatusAndPackageAreChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The package type 3 and statuses 1 and 2 are plain numbers here; the test only checks
        ' that they are written and read back.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_PackageNumber] ([PackageNumber], [BarCode], [PackageTypeID], [StatusID]) VALUES ('P0001', 'P0001', 3, 1)"))
        Dim typNumber As cls_WMS_PackageNumber = clsPackageNumber.GetWMS_PackageNumber(typConnection.dbcConnector.Identity, typConnection)
        typNumber.StatusID = 2
        typNumber.PackageID = 44
        Assert.True(clsPackageNumber.UpdateWMS_PackageNumber(typNumber, typConnection))

        Dim typRead As cls_WMS_PackageNumber = clsPackageNumber.GetWMS_PackageNumber(typNumber.ID, typConnection)
        ' PackageNumber was not changed, so its value shows the update kept the fields it was not
        ' asked to change.
        Assert.Equal("P0001", typRead.PackageNumber)
        Assert.Equal(2L, typRead.StatusID)
        Assert.Equal(44L, typRead.PackageID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ALineTakenOffACustomersPalletLeavesItsStockLooseInTheBin()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Going by how the array is used here, index 0 is the warehouse, 1 is the bin and 2 is the
        ' product.
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        Dim typPallet As New cls_WMS_Package With {.PalletNo = "PAL-9", .PrincipalID = 2, .WarehouseID = lIDs(0), .BinLocationID = lIDs(1)}
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo], [PrincipalID], [WarehouseID], [BinLocationID]) VALUES ('PAL-9', 2, @WarehouseID, @BinID)", New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}}))
            ' The pallet object mirrors the row just inserted and takes its ID from Identity, so
            ' the update below targets that row.
            typPallet.ID = .Identity
            ' Six of the ten hinges of principal 2 in the bin are on the pallet.
            Assert.True(.ExecSQL("UPDATE [WMS_ProdWHBatchBin] SET [PrincipalID] = 2"))
        End With
        Dim lstRemoved As New List(Of cls_WMS_PackageLine) From {New cls_WMS_PackageLine With {.PackageID = typPallet.ID, .ProductID = lIDs(2), .Quantity = 6, ._BinLocationID = lIDs(1)}}

        ' The pallet is passed both as the package being updated and as the last argument. The
        ' removed list carries 6 of the product from the pallet's bin, and the message history is
        ' the failure text, so a False result shows why.
        Assert.True(clsPackage.UpdateWMS_Package(typPallet, False, typConnection, Today, lstRemoved, typPallet), typConnection.chlHandler.GetMessageHistory())

        With typConnection.dbcConnector
            ' Off the pallet (-6 with its package) and back loose in the same bin (+6 without one): the bin keeps its ten.
            Assert.Equal(typPallet.ID & " -6|0 6", String.Join("|", .GetDataSet("SELECT [PackageID], [Qty] FROM [WMS_StockTransaction] ORDER BY [ID]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & " " & CDec(r(1)).ToString("0")).ToArray()))
            ' The bin's stock on hand is unchanged: 10 − 6 + 6 = 10.
            Assert.Equal(10D, CDec(.GetDataSet("SELECT [SOHQty] FROM [WMS_ProdWHBatchBin]").Tables(0).Rows(0)(0)))
        End With
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsTypeIsFoundFromTheProduct()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The product-type cache is a private shared Hashtable. It is cleared before the call so
        ' the type must be read from the database, and cleared afterwards so other tests start
        ' with it empty.
        Dim hstTypes As Hashtable = CType(GetType(clsProduct_Cached).GetField("_hstProductType_byProduct", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Hashtable)
        Dim typProduct As New cls_Product With {.Code = "CHAIR", .LongDescription = "Chair", .ProductTypeID = TestDatabase.AddParam(typConnection, "PRODUCT_TYPE", "FG", 0)}
        Assert.True(clsProduct.InsertProduct(typProduct, typConnection))
        hstTypes.Clear()
        Try
            ' The lookup goes from the product's ID to its type parameter, whose Code is the FG
            ' given to AddParam.
            Assert.Equal("FG", clsProduct_Cached.GetProductType_FromProduct(typProduct.ID, typConnection).Code)
        Finally
            hstTypes.Clear()
        End Try
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockReceiptIsShownInThePreview()
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        typConnection.chlHandler.MultiLingualObject = typConnection.mlpProcessor
        Dim typOrder As New cls_StockOrder With {.WarehouseID = 2, .OrderDate = Today, .StockOrderLines = {}}
        ' InsertStockOrder returns the order number it generated and sets typOrder.ID, which the
        ' print call below uses.
        Assert.Equal("SO0001", clsStockOrder.InsertStockOrder(typOrder, typConnection))

        Dim sMarkup As String = Nothing
        ' PreviewPages runs the print and returns the rendered pages, while handing back the
        ' layout markup through sMarkup.
        Dim lstPages As List(Of Drawing.Bitmap) = PrintLayoutsWarehouseManufacturingTests.PreviewPages(typConnection, Sub() clsStockOrderPrint.PrintStockReceipt(typConnection, typOrder.ID), sMarkup)

        ' The order number must appear as the whole text of an element, between '>' and '<'.
        Assert.Contains(">SO0001<", sMarkup)
        Assert.DoesNotContain("%", sMarkup)
        ' Single() also requires the receipt to fit on exactly one page.
        Assert.True(PrintedPage.HasInk(lstPages.Single(), 150, 9, 50, 5))
        ' The preview keeps a shared ErrorException, and Nothing there means rendering raised no
        ' error.
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockOrdersExtraChargeIsAddedAndCorrected()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Quantity 2 at rate 5 gives the total of 10 passed in. The total is supplied rather than
        ' computed, so the correction below sets both the quantity 3 and the total 15.
        Assert.True(clsStockOrderExtraCharges.InsertStockOrderExtraCharges(New cls_StockOrderExtraCharges With {.StockOrderID = 4, .ChargeID = 9, .ChargeQuantity = 2, .ChargeRate = 5, .ChargeTotal = 10, .Comment = "Unload"}, typConnection))
        ' The charges of stock order 4 are read as a data set and wrapped in a DataView, which
        ' Populate_StockOrderExtraCharges turns into one charge object.
        Dim typCharge As cls_StockOrderExtraCharges = clsStockOrderExtraCharges.Populate_StockOrderExtraCharges(New DataView(clsStockOrderExtraCharges.GetStockOrderExtraCharges(4, typConnection).Tables(0)), typConnection)
        typCharge.ChargeQuantity = 3
        typCharge.ChargeTotal = 15
        Assert.True(clsStockOrderExtraCharges.UpdateStockOrderExtraCharges(typCharge, typConnection))

        Dim typRead As cls_StockOrderExtraCharges = clsStockOrderExtraCharges.Populate_StockOrderExtraCharges(New DataView(clsStockOrderExtraCharges.GetStockOrderExtraCharges(4, typConnection).Tables(0)), typConnection)
        Assert.Equal(3D, typRead.ChargeQuantity)
        Assert.Equal(15.0, typRead.ChargeTotal)
        Assert.Equal("Unload", typRead.Comment)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockOrdersImportExceptionIsLoggedAndCleared()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsStockOrderImportException.InsertStockOrderImportException(New cls_StockOrderImportException With {.StockOrderID = 4, .RawDataLine = "X,1", .ErrorMessage = "Unknown product X", .FileName = "in.csv", .LogWhen = Now}, typConnection))
        ' The first read looks the exception up by a WHERE filter and the final read by the ID it
        ' returned, so both overloads of GetStockOrderImportException are exercised.
        Dim typException As cls_StockOrderImportException = clsStockOrderImportException.GetStockOrderImportException(" WHERE [StockOrderID] = 4", typConnection)
        typException.IsExceptionCleared = 1
        Assert.True(clsStockOrderImportException.UpdateStockOrderImportException(typException, typConnection))

        Dim typRead As cls_StockOrderImportException = clsStockOrderImportException.GetStockOrderImportException(typException.ID, typConnection)
        Assert.Equal("Unknown product X", typRead.ErrorMessage)
        ' CInt turns the stored flag into a number, so it compares with the 1 set above.
        Assert.Equal(1, CInt(typRead.IsExceptionCleared))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockOrderLinesPlannedBinIsAddedAndItsQuantityChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long
        With typConnection.dbcConnector
            ' A bare line with product 0 is enough, since the planning row needs only the line's
            ' ID.
            Assert.True(.ExecSQL("INSERT INTO [StockOrderLine] ([StockOrderID], [ProductID]) VALUES (4, 0)"))
            lLineID = .Identity
        End With
        Assert.True(clsStockOrderPrePlanning.InsertStockOrderPrePlanning(New cls_StockOrderPrePlanning With {.StockOrderLineID = lLineID, .BinLocationID = 6, .Qty = 20}, typConnection))
        ' The lines are fetched by stock order 4, not by line ID, so the plan is reached through
        ' its order line.
        Dim typPlan As cls_StockOrderPrePlanning = clsStockOrderPrePlanning.Populate_StockOrderPrePlanning(clsStockOrderPrePlanning.GetStockOrderPrePlanningLines(4, typConnection), typConnection)
        typPlan.Qty = 12
        Assert.True(clsStockOrderPrePlanning.UpdateStockOrderPrePlanning(typPlan, typConnection))

        Dim typRead As cls_StockOrderPrePlanning = clsStockOrderPrePlanning.Populate_StockOrderPrePlanning(clsStockOrderPrePlanning.GetStockOrderPrePlanningLines(4, typConnection), typConnection)
        ' The quantity went from 20 to 12, while bin 6 stays as inserted.
        Assert.Equal(12.0, typRead.Qty)
        Assert.Equal(6L, typRead.BinLocationID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockOrderLineIsAddedAndItsOrderedQuantityCorrected()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long = AddProduct(typConnection, "RICE")
        ' QtyOrdered and SOHQtyOrdered are set and later changed together, 20 and then 25.
        Assert.True(clsStockOrderLine.InsertStockOrderLine(New cls_StockOrderLine With {.LineNumber = 1, .StockOrderID = 4, .ProductID = lProductID, .QtyOrdered = 20, .SOHQtyOrdered = 20, .Notes = "Pallet rack"}, typConnection))
        Dim typLine As cls_StockOrderLine = clsStockOrderLine.Populate_StockOrderLine(clsStockOrderLine.GetStockOrderLines(4, typConnection), typConnection)
        typLine.QtyOrdered = 25
        typLine.SOHQtyOrdered = 25
        Assert.True(clsStockOrderLine.UpdateStockOrderLine(typLine, typConnection))

        Dim typRead As cls_StockOrderLine = clsStockOrderLine.Populate_StockOrderLine(clsStockOrderLine.GetStockOrderLines(4, typConnection), typConnection)
        ' CDbl makes the comparison with 25.0 independent of the property's numeric type.
        Assert.Equal(25.0, CDbl(typRead.QtyOrdered))
        Assert.Equal(lProductID, typRead.ProductID)
        Assert.Equal("Pallet rack", typRead.Notes)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AConsignmentsInstructionsChargeTypeAndPickupDateAreCopiedToItsStockOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lOrderID As Long
        With typConnection.dbcConnector
            ' The instructions start as 'Old', so the copy must overwrite them.
            Assert.True(.ExecSQL("INSERT INTO [StockOrder] ([OrderNo], [Instructions]) VALUES ('SO0001', 'Old')"))
            lOrderID = .Identity
            ' Within the consignment update's transaction, as clsConsignment.UpdateConsignment runs it.
            Assert.True(.BeginTransaction())
            ' The new instructions, charge type 7 and the pickup date are written while the
            ' transaction is open. It is committed before the read below.
            Assert.True(clsStockOrder.UpdateSharedConsignmentFields(lOrderID, "Rear dock", 7, typConnection, #3/4/2026#))
            Assert.True(.CommitTransaction())

            Dim drwOrder As DataRow = .GetDataSet("SELECT [Instructions], [ChargeTypeID], [PickupDate] FROM [StockOrder] WHERE [ID] = " & lOrderID).Tables(0).Rows(0)
            ' The three values are joined into one string, and the date is formatted as yyyy-MM-dd
            ' so the check does not depend on the culture's date format.
            Assert.Equal("Rear dock 7 2026-03-04", drwOrder("Instructions") & " " & drwOrder("ChargeTypeID") & " " & CDate(drwOrder("PickupDate")).ToString("yyyy-MM-dd"))
        End With
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
