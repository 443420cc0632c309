''' <summary>Warehouse jobs on the stand-in database: the status and unit lists, a product's units by role,
''' texts saved in another language, traceability rules, the cached look-ups and the batch records of a warehouse.</summary>
Public Class WarehouseJobsTests

    ''' <summary>
    ''' The cancelled status ID comes straight from the Param table, so the status look-ups below
    ''' are checked against the stored row. The unit look-ups are then checked by ID, by code and by
    ''' unit type against one new unit.
    ''' </summary>
    <Fact>
    Public Sub TheStockOrderStatusesAndUnitsAreReadByTheirNumberCodeAndType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Rows(0) fails if the seeded schema holds no STOCK_ORDER_STATUS row coded CAN, so this
        ' test depends on the database setup providing that row.
        Dim lCancelledID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [Param] WHERE [Param] = 'STOCK_ORDER_STATUS' AND [Code] = 'CAN'").Tables(0).Rows(0)(0))
        ' A litre unit of the litres type (a unit's NumField1 holds its UOM_TYPE row).
        Dim lLitresTypeID As Long = clsParamVar.GetID(typConnection, "UOM_TYPE", eUOMType.Litres, ManageParameters.ReturnTypes.NumField1)
        ' The type ID passed here lets the cached look-up by eUOMType.Litres below find this unit.
        ' Without it, only the look-ups by ID and by code could reach it.
        Dim lLitreID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "L", lLitresTypeID)

        ' GetValue returns a string, so the ID is compared in its CStr form. GetEnumValue is
        ' checked as the reverse mapping, from that same ID back to StockOrderStatus.Cancelled.
        Assert.Equal(CStr(lCancelledID), clsStockOrderStatusVar.GetValue(StockOrderStatus.Cancelled, typConnection, ManageParameters.ReturnTypes.ID))
        Assert.Equal(StockOrderStatus.Cancelled, clsStockOrderStatusVar.GetEnumValue(lCancelledID, typConnection))
        Assert.Equal("L", clsUnitOfMeasureVar.GetValue(lLitreID, typConnection, ManageParameters.ReturnTypes.Code))
        ' The cached class has to resolve to the same row both by code and by unit type. This
        ' shows the two keys lead to one entry.
        Assert.Equal(lLitreID, clsUnitOfMeasure_Cached.GetClass("L", typConnection).ID)
        Assert.Equal(lLitreID, clsUnitOfMeasure_Cached.GetClass(eUOMType.Litres, typConnection).ID)
        ' Every test here ends by requiring an empty message history. A call that returns success
        ' but logs a message still fails the test.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A product with no principal (-1) held in each (stock unit), cartons of 12 (sales and shipping) and pallets of 480 (purchase and storage).
    ''' Returns {product, each, carton, pallet} and the ProdAltUOM row IDs in lRows.</summary>
    Private Shared Function SeedProductWithUnits(typConnection As clsConnectionVars, ByRef lRows() As Long) As Long()
        ' Slot 0 holds the product and slots 1 to 3 hold the each, carton and pallet units. The
        ' product slot is filled last because the product row needs the unit IDs first.
        Dim lIDs(3) As Long
        ' There is one ProdAltUOM row ID per unit, in the order each, carton, pallet. The caller
        ' receives them through the ByRef array.
        ReDim lRows(2)
        With typConnection.dbcConnector
            For nUnit As Integer = 1 To 3
                ' The inline arrays are indexed from 1, so their first element is never read. This
                ' keeps the codes, conversion quantities and lIDs aligned index for index.
                lIDs(nUnit) = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", {"", "EACH", "CTN", "PLT"}(nUnit), 0)
            Next
            ' The unit rows must already exist, because the product's five role columns store
            ' their IDs. The product takes principal -1, which the later look-ups pass back.
            Assert.True(.ExecSQL("INSERT INTO [Product] ([PrincipalID], [Code], [LongDescription], [SOH_UOMID], [Sales_UOMID], [Shipping_UOMID], [Purchase_UOMID], [Storage_UOMID]) VALUES (-1, 'NUT', 'Hex nut', @Each, @Ctn, @Ctn, @Plt, @Plt)",
                                 New Hashtable From {{"@Each", lIDs(1)}, {"@Ctn", lIDs(2)}, {"@Plt", lIDs(3)}}))
            ' Identity is read straight after the insert it belongs to, as every seeding step in
            ' this file does. Here it gives the product's ID.
            lIDs(0) = .Identity
            For nUnit As Integer = 1 To 3
                ' Each alternate row converts to the each unit: 1, 12 and 480. The GTIN is built
                ' by appending the unit's index, so the carton's is 93000000002. Only the pallet
                ' row, where nUnit is 3, is flagged as the alternate sales unit.
                Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([PrincipalID], [ProductID], [UOMID], [ConversionQty], [GTINBarcode], [IsAltSalesUOM]) VALUES (-1, @ProductID, @UOMID, @Qty, @GTIN, @AltSales)",
                                     New Hashtable From {{"@ProductID", lIDs(0)}, {"@UOMID", lIDs(nUnit)}, {"@Qty", {0, 1, 12, 480}(nUnit)}, {"@GTIN", "9300000000" & nUnit}, {"@AltSales", If(nUnit = 3, 1, 0)}}))
                ' The rows are stored from index 0, so lRows(1) is the carton's ProdAltUOM row and
                ' lRows(2) is the pallet's.
                lRows(nUnit - 1) = .Identity
            Next
        End With
        Return lIDs
    End Function

    ''' <summary>
    ''' This test checks each role look-up against the seeded units. It then converts 5 cartons into
    ''' the stock, purchase and sales quantities.
    ''' </summary>
    <Fact>
    Public Sub AProductsUnitsAreFoundByTheirRoleAndAQuantityConvertsIntoEach()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' lRows starts as Nothing and is filled through SeedProductWithUnits' ByRef parameter.
        Dim lRows() As Long = Nothing
        Dim lIDs() As Long = SeedProductWithUnits(typConnection, lRows)

        ' Largest pack first.
        Assert.Equal({lIDs(3), lIDs(2), lIDs(1)}, clsProdAltUOM.GetProductUnitsOfMeasure(lIDs(0), -1, typConnection).Select(Function(u) u.UOMID).ToArray())
        ' Note the argument order. GetProdAltUOM_SOH and GetProdAltUOM_Shipping take the principal
        ' before the product, while GetProductUnitsOfMeasure takes the product first.
        Assert.Equal(lIDs(1), clsProdAltUOM.GetProdAltUOM_SOH(-1, lIDs(0), typConnection).UOMID)
        Assert.Equal(lIDs(2), clsProdAltUOM.GetProdAltUOM_Shipping(-1, lIDs(0), typConnection).UOMID)
        ' This call returns the ProdAltUOM row ID of the stock unit (lRows(0)), not the unit's
        ' parameter ID that the SOH look-up above exposes as UOMID.
        Assert.Equal(lRows(0), clsProdAltUOM.GetProductSOH_UOMID(typConnection, lIDs(0)))
        ' The row is found by product and unit parameter ID. For the carton it gives the 12 stored
        ' in ConversionQty.
        Assert.Equal(12.0, clsProdAltUOM.GetProdAltUOM_ProdUOMID(lIDs(0), typConnection, lIDs(2)).ConversionQty)
        ' Starting from the carton's row, this returns the pallet's unit ID, because the pallet is
        ' the only row with IsAltSalesUOM set.
        Assert.Equal(lIDs(3), clsProdAltUOM.GetAltSalesParamUOMID(lIDs(0), lRows(1), typConnection))
        ' 5 cartons are 60 each, an eighth of a pallet.
        Dim typConversion As cls_ProdAltUOM_Conversion = clsProdAltUOM_Conversion.GetProdAltUOM_Conversion(5, -1, lIDs(0), lIDs(2), typConnection)
        ' The purchase unit is the pallet, so 60 each divided by 480 gives 0.125. The sales unit
        ' is the carton that was entered, so the sales quantity stays at 5.
        Assert.Equal(60.0, typConversion.SOH_Quantity)
        Assert.Equal(0.125, typConversion.Purchase_Quantity)
        Assert.Equal(5.0, typConversion.Sales_Quantity)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The barcode check is tried from the row that owns the barcode, from another row, and with a
    ''' barcode that no row holds.
    ''' </summary>
    <Fact>
    Public Sub ABarcodeHeldByAnotherUnitIsNotUnique()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lRows() As Long = Nothing
        SeedProductWithUnits(typConnection, lRows)

        ' 93000000002 is the carton's GTIN. Checked from the each row, another row holds it, so
        ' the result is False.
        Assert.False(clsProdAltUOM.IsUniqueBarcode(typConnection, "93000000002", lRows(0), 0))
        ' Checked from the carton's own row, the same barcode counts as unique. The row ID
        ' argument therefore excludes the row being edited.
        Assert.True(clsProdAltUOM.IsUniqueBarcode(typConnection, "93000000002", lRows(1), 0))
        ' A barcode no row holds is unique even when no row ID is given (0).
        Assert.True(clsProdAltUOM.IsUniqueBarcode(typConnection, "93000000009", 0, 0))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheCachedProductIsFoundByCodeWithItsUnitsAndType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lRows() As Long = Nothing
        Dim lIDs() As Long = SeedProductWithUnits(typConnection, lRows)
        Dim lTypeID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_TYPE", "FG", 0)
        ' The product cache is used through an instance here. GetProductType below is called on
        ' the class itself.
        Dim typCache As New clsProduct_Cached

        ' The product seeded under principal -1 is found by its code alone through the
        ' no-principal look-up.
        Assert.Equal(lIDs(0), typCache.GetClass_NoPrincipal("NUT", typConnection).ID)
        ' Given the product and the carton's unit parameter ID, this returns the carton's
        ' ProdAltUOM row ID, not the unit ID.
        Assert.Equal(lRows(1), typCache.GetProdAltUOMID_NoPrincipal(lIDs(0), lIDs(2), typConnection))
        Assert.Equal("FG", clsProduct_Cached.GetProductType(lTypeID, typConnection).Code)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductEditedInAnotherLanguageKeepsItsTextInEach()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both language tests insert this preference row before anything is saved. Their
        ' multilingual writes are only checked with it present.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1]) VALUES ('SYS_PREFERENCES', 'LANGCOMBO', 'Languages', 1)"))
        Dim typProduct As New cls_Product With {.Code = "PEN", .LongDescription = "Blue pen", .ShortDescription = "Pen"}
        ' The product is inserted while the handler's language is unchanged. Its original texts
        ' are read back later with language 1 current.
        Assert.True(clsProduct.InsertProduct(typProduct, typConnection))

        ' From here, updates run with language 2 current. The checks below show they land in a
        ' translation row rather than in the product's own texts.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        typProduct.LongDescription = "Stylo bleu"
        Assert.True(clsProduct.UpdateProduct(typProduct, typConnection, False, True), typConnection.chlHandler.GetMessageHistory())
        typProduct.ShortDescription = "Stylo"
        ' Each field is changed in its own update. The single translation row checked below shows
        ' that the second update rewrote the same language-2 row and kept the long description
        ' from the first.
        Assert.True(clsProduct.UpdateProduct(typProduct, typConnection, False, True), typConnection.chlHandler.GetMessageHistory())

        Assert.True(clsProduct_ML.IsExist_Product_ML(typProduct.ID, 2, typConnection))
        ' Exactly one Product_ML row exists for the product, so the language-1 texts are not
        ' stored in that table.
        Dim rTranslation As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable(clsProduct_ML.GetSQL_Product_ML(typConnection, " WHERE [ProductID] = " & typProduct.ID)).Rows.Cast(Of DataRow)())
        Assert.Equal("Stylo", rTranslation("ShortDescription"))
        ' With language 2 current, GetProduct returns the translated text. After switching back to
        ' 1, it returns the original.
        Assert.Equal("Stylo bleu", clsProduct.GetProduct(typConnection, typProduct.ID).LongDescription)
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        Assert.Equal("Blue pen", clsProduct.GetProduct(typConnection, typProduct.ID).LongDescription)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABinAndAnAssetProductEditedInAnotherLanguageKeepTheirTextInEach()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1]) VALUES ('SYS_PREFERENCES', 'LANGCOMBO', 'Languages', 1)"))
        ' The warehouse is inserted first because the bin takes its WarehouseID from the identity
        ' of this insert.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH1', 'Main')"))
        Dim typBin As New cls_WMS_BinLocation With {.WarehouseID = typConnection.dbcConnector.Identity, .Code = "A-01", .Description = "Aisle A"}
        ' The insert leaves the new bin's ID unset; its screen finds it again by code.
        Assert.True(clsBinLocation.InsertBinLocation(typBin, typConnection))
        typBin = clsBinLocation.GetWMS_BinLocation(" WHERE [Code] = 'A-01'", typConnection)
        Assert.True(clsAMS_Product.InsertAMS_Product(New cls_AMS_Product With {.Code = "DESK", .Description = "Desk"}, typConnection))
        ' The asset is read back by code as well, because the update and the ML checks below need
        ' its ID.
        Dim typAsset As cls_AMS_Product = clsAMS_Product.GetAMS_Product(" WHERE [AMS_Product].[Code] = 'DESK'", typConnection)

        ' The user's language, set by the calling program in both places (the asset texts are written in sysInfo's).
        Dim iLanguageID As Integer = sysInfo.CurrentLanguageID
        ' The handler's language belongs to this test's connection. sysInfo's is restored in the
        ' Finally block, so a failed assertion cannot leave later tests running in language 2.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        sysInfo.CurrentLanguageID = 2
        Try
            typBin.Description = "Allee A"
            Assert.True(clsBinLocation.UpdateBinLocation(typBin, typConnection), typConnection.chlHandler.GetMessageHistory())
            typAsset.Description = "Bureau"
            Assert.True(clsAMS_Product.UpdateAMS_Product(typAsset, typConnection), typConnection.chlHandler.GetMessageHistory())

            ' Both the bin and the asset now hold a language-2 row, and reading each with language
            ' 2 current returns the new text.
            Assert.True(clsBinLocation_ML.IsExist_WMS_BinLocation_ML(typBin.ID, 2, typConnection))
            Assert.Equal("Allee A", clsBinLocation.GetWMS_BinLocation(typBin.ID, typConnection).Description)
            Assert.True(clsAMS_Product_ML.IsExist_AMS_Product_ML(typAsset.ID, 2, typConnection))
            Assert.Equal("Bureau", clsAMS_Product.GetAMS_Product(typAsset.ID, typConnection).Description)
        Finally
            sysInfo.CurrentLanguageID = iLanguageID
        End Try
        ' Back in language 1, each record still returns the text it was inserted with, so the
        ' edits did not overwrite the originals.
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        Assert.Equal("Aisle A", clsBinLocation.GetWMS_BinLocation(typBin.ID, typConnection).Description)
        Assert.Equal("Desk", clsAMS_Product.GetAMS_Product(typAsset.ID, typConnection).Description)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductListIsTraceableWhenOneOfItsProductsTakesABatch()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The rule's NumField1 needs the Yes parameter's ID, so it is looked up rather than
        ' written as a constant.
        Dim colRule As New Hashtable From {{"@Yes", clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)}}
        Dim lIDs(3) As Long
        With typConnection.dbcConnector
            ' A rule with nothing to enter, and one whose batch is entered and required.
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('PROD_TRACEABILITY', 'NONE', 'Not traced')"))
            lIDs(0) = .Identity
            ' The BATCH rule is written with NumField1 set to the Yes ID and FlagField1 set to 1.
            ' The rule object read below must report it as traceable with its batch required, and
            ' its use-by date as not enterable.
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [FlagField1]) VALUES ('PROD_TRACEABILITY', 'BATCH', 'Batch', @Yes, 1)", colRule))
            lIDs(1) = .Identity
            For nProduct As Integer = 0 To 1
                ' The product index picks the rule at the same index, so P0 takes NONE and P1
                ' takes BATCH. Their IDs go to slots 2 and 3.
                Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [TraceabilityID]) VALUES (@Code, @RuleID)", New Hashtable From {{"@Code", "P" & nProduct}, {"@RuleID", lIDs(nProduct)}}))
                lIDs(2 + nProduct) = .Identity
            Next
        End With

        Dim typRule As cls_ProductTraceability = clsProductTraceability.GetProductTraceabilityRule(lIDs(1), typConnection)
        Assert.True(typRule.IsTraceable And typRule.BatchSerialRequired)
        Assert.False(typRule.UseByDateEnterable)
        ' A list holding only the untraced product is not traceable.
        Assert.False(clsProductTraceability.IsProductListTraceable(typConnection, New List(Of Long) From {lIDs(2)}))
        ' Adding one batch-traced product makes the whole list traceable, so a single traced
        ' member is enough.
        Assert.True(clsProductTraceability.IsProductListTraceable(typConnection, New List(Of Long) From {lIDs(2), lIDs(3)}))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWarehouseIsFoundByItsBinAndDepotFromTheCacheUntilItIsReset()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Reset is called on the class before seeding, so entries left by earlier tests cannot
        ' answer these look-ups. It is called again at the end for the tests that follow.
        clsWarehouse_Cached.Reset(typConnection)
        Dim lWarehouseID, lBinID As Long
        With typConnection.dbcConnector
            ' DepotID 7 is what the depot look-up below passes to find this warehouse.
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description], [DepotID]) VALUES ('WHC', 'Cached', 7)"))
            lWarehouseID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (@WarehouseID, 'C-01', 'Aisle C')", New Hashtable From {{"@WarehouseID", lWarehouseID}}))
            lBinID = .Identity
        End With

        Assert.Equal("WHC", clsWarehouse_Cached.GetWarehouse(lWarehouseID, typConnection).Code)
        Assert.Equal(lWarehouseID, clsWarehouse_Cached.GetWarehouse_ByBinLocation(lBinID, typConnection).ID)
        Assert.Equal(lWarehouseID, clsWarehouse_Cached.GetWarehouse_ByDepot(7, typConnection).ID)
        ' The update has no WHERE clause, so it renames every warehouse in the database. The bin
        ' look-up that follows still returns WHC, which shows it is answered from the cache.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_Warehouse] SET [Code] = 'WHD'"))
        Assert.Equal("WHC", clsWarehouse_Cached.GetWarehouse_ByBinLocation(lBinID, typConnection).Code)
        clsWarehouse_Cached.Reset(typConnection)
        ' After the reset, the same bin look-up reads the database again and returns the new code.
        Assert.Equal("WHD", clsWarehouse_Cached.GetWarehouse_ByBinLocation(lBinID, typConnection).Code)
        clsWarehouse_Cached.Reset(typConnection)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABatchIsCreatedInAWarehouseAndItsSerialIsTakenWhileItHoldsStock()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The grade parameter gives the batch a grade whose code, A, is read back through
        ' _GradeCode.
        Dim lGradeID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GRADE", "A", 0)
        Dim lWarehouseID, lProductID, lBatchID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH1', 'Main')"))
            lWarehouseID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('CHEESE', 'Cheese')"))
            lProductID = .Identity
        End With

        ' lBatchID is passed so the call can fill it. Every look-up below uses that value, so they
        ' would not find the batch if it stayed 0.
        Assert.True(clsProductWarehouseBatch.CreateProductWarehouseBatch("B100", 0, lWarehouseID, lProductID, typConnection, False, lBatchID, lGradeID))

        Dim typBatch As cls_WMS_ProdWHBatch = clsProductWarehouseBatch.GetWMS_ProdWHBatch(lBatchID, typConnection)
        Assert.Equal("B100", typBatch.Serial_Batch)
        Assert.Equal("A", typBatch._GradeCode)
        ' The batch is found again by product, warehouse, serial and grade, with both Nothing
        ' arguments left open.
        Assert.Equal(lBatchID, clsProductWarehouseBatch.GetWMS_ProdWHBatchID(0, lProductID, lWarehouseID, "B100", lGradeID, Nothing, Nothing, typConnection))
        ' Filtering the list by product must return exactly this one batch.
        Assert.Equal(lBatchID, Assert.Single(clsProductWarehouseBatch.GetWMS_ProdWHBatchList(" WHERE [ProductID] = " & lProductID, typConnection)).ID)
        ' Free while it holds nothing; taken once it holds stock.
        Assert.True(clsProductWarehouseBatch.IsSerialUnique(typConnection, lWarehouseID, lProductID, "B100"))
        ' The update has no WHERE clause, so every batch gets a stock on hand of 5. Only one batch
        ' exists here.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_ProdWHBatch] SET [SOHQty] = 5"))
        ' B100 counts as taken only after the batch holds stock. A different serial, B101, stays
        ' free.
        Assert.False(clsProductWarehouseBatch.IsSerialUnique(typConnection, lWarehouseID, lProductID, "B100"))
        Assert.True(clsProductWarehouseBatch.IsSerialUnique(typConnection, lWarehouseID, lProductID, "B101"))
        ' Its look-up box shows the batch and the product.
        Dim sCode As String = "", sDescription As String = ""
        ' The batch is looked up by ID, and the code and description are returned through the two
        ' string variables, which start empty.
        Assert.True(New clsProductWarehouseBatch().GetDetails(lBatchID, sCode, sDescription, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler))
        Assert.Equal("B100 Cheese", sCode & " " & sDescription)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStocktakeOfChosenProductsCountsOnlyThemAndKeepsTheChoice()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The Generated status ID is read from the STOCKTAKE_STATUS parameter, so the stocktake
        ' can be saved with that status.
        Dim lGeneratedID As Long = clsParamVar.GetID(typConnection, "STOCKTAKE_STATUS", eStocktakeStatus.Generated, ManageParameters.ReturnTypes.NumField1)
        Dim lIDs(3) As Long
        With typConnection.dbcConnector
            Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GROUP", "HARDWARE", 0)
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH6', 'Counted warehouse')"))
            lIDs(0) = .Identity
            ' The area is inserted active. Its identity is read while the bin's parameter table is
            ' being built, before the bin insert runs, so @AreaID gets the area's ID.
            Assert.True(.ExecSQL("INSERT INTO [WMS_WHArea] ([WarehouseID], [AreaCode], [Description], [Active]) VALUES (@WarehouseID, 'MAIN', 'Main area', 1)", New Hashtable From {{"@WarehouseID", lIDs(0)}}))
            Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [WHAreaID], [Code], [Description]) VALUES (@WarehouseID, @AreaID, 'A-01', 'Aisle A')", New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@AreaID", .Identity}}))
            lIDs(1) = .Identity
            For nProduct As Integer = 2 To 3
                ' HINGE and LATCH share one group, and each holds 10 in the one bin. A count by
                ' group or by warehouse would take both, so only the product choice narrows the
                ' stocktake to one.
                Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [ProductGroupID]) VALUES (@Code, @Code, @GroupID)", New Hashtable From {{"@Code", {"", "", "HINGE", "LATCH"}(nProduct)}, {"@GroupID", lGroupID}}))
                lIDs(nProduct) = .Identity
                Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (@ProductID, @WarehouseID, @BinID, 10)", New Hashtable From {{"@ProductID", lIDs(nProduct)}, {"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}}))
            Next
        End With
        ' IsFullWarehouseStocktake is No, so the count is limited to ProductSelections. Only LATCH
        ' is added there.
        Dim typStocktake As New cls_Stocktake With {.Description = "Latches", .WarehouseID = lIDs(0), .StocktakeStatusID = lGeneratedID, .IsFullWarehouseStocktake = DBConnector.YesNoType.No, .DateCreated = Now}
        typStocktake.ProductSelections.Add(lIDs(3))

        Assert.True(clsStocktake.InsertStocktake(typStocktake, False, False, False, typConnection))

        ' Exactly one stocktake line is expected, and its product must be LATCH.
        Dim tblLines As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [ProductID] FROM [StocktakeLine] WHERE [StocktakeID] = " & typStocktake.ID).Tables(0)
        Assert.Equal(lIDs(3), CLng(Assert.Single(tblLines.Rows.Cast(Of DataRow)())(0)))
        ' The choice is saved with the stocktake: reading it back returns the same single product.
        Assert.Equal({lIDs(3)}, clsStocktake.GetStocktake(typStocktake.ID, False, typConnection).ProductSelections.ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockOrderLinesPrePlannedBinsAreSavedWithItAndListedWithTheirCodes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' From the seeded IDs, this test uses slot 0 for the warehouse, slots 1 and 2 for bins,
        ' slot 3 for the product and slot 4 for its unit. The bin in slot 2 is the one coded B-01.
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim typLine As New cls_StockOrderLine With {.LineNumber = "1", .ProductID = lIDs(3), .ProductUOMID = lIDs(4), .QtyOrdered = 6}
        typLine.PrePlanningLines.Add(New cls_StockOrderPrePlanning With {.BinLocationID = lIDs(2), .Qty = 4})
        ' The second pre-planned bin has a quantity of 0. Only one pre-planning row comes back
        ' below, so it is not kept.
        typLine.PrePlanningLines.Add(New cls_StockOrderPrePlanning With {.BinLocationID = lIDs(1), .Qty = 0})
        Dim typOrder As New cls_StockOrder With {.WarehouseID = lIDs(0), .OrderDate = Today, .StockOrderLines = {typLine}}

        ' The insert returns the new order's number. SO0001 is expected for the first stock order
        ' in this database.
        Assert.Equal("SO0001", clsStockOrder.InsertStockOrder(typOrder, typConnection))

        ' The pre-planning lines are read by the order's ID, which the insert filled in. Each row
        ' comes back with the bin's code beside the booked quantity.
        Dim rowPlanned As DataRowView = Assert.Single(clsStockOrderPrePlanning.GetStockOrderPrePlanningLines(typOrder.ID, typConnection).Cast(Of DataRowView)())
        Assert.Equal("B-01", rowPlanned("BinLocationCode"))
        Assert.Equal(4D, CDec(rowPlanned("QtyPreBooked")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReOrdersLinesAreFoundWithTheProductsAddedByHand()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Products 7 (in two warehouses) and 9 added by hand, product 8 proposed by the run.
        For Each typLine As cls_StockReOrderLine In {New cls_StockReOrderLine With {.StockReOrderID = 4, .ProductID = 7, .WarehouseID = 1, .OrderQty = 12, .ManuallyAddedLine = DBConnector.YesNoType.Yes},
                                                     New cls_StockReOrderLine With {.StockReOrderID = 4, .ProductID = 7, .WarehouseID = 2, .OrderQty = 6, .ManuallyAddedLine = DBConnector.YesNoType.Yes},
                                                     New cls_StockReOrderLine With {.StockReOrderID = 4, .ProductID = 8, .WarehouseID = 1, .OrderQty = 24},
                                                     New cls_StockReOrderLine With {.StockReOrderID = 4, .ProductID = 9, .WarehouseID = 1, .OrderQty = 5, .ManuallyAddedLine = DBConnector.YesNoType.Yes}}
            ' Each line is saved on its own under re-order 4. Product 8's line leaves
            ' ManuallyAddedLine unset.
            Assert.True(clsStockReOrderLine.InsertStockReOrderLine(typLine, typConnection))
        Next

        ' Product 7 has two manual lines but is expected only once, so the product list holds
        ' distinct IDs. It is sorted first because the returned order is not checked.
        Assert.Equal({7L, 9L}, clsStockReOrderLine.GetManuallyAddedProducts(4, typConnection).OrderBy(Function(l) l).ToArray())
        Dim typLine8 As cls_StockReOrderLine = clsStockReOrderLine.GetStockReOrderLine(" WHERE [ProductID] = 8", typConnection)
        Assert.Equal(24D, typLine8.OrderQty)
        ' Product 8's line was saved without a manual flag, so it reads back as No.
        Assert.Equal(DBConnector.YesNoType.No, clsStockReOrderLine.GetStockReOrderLine(typLine8.ID, typConnection).ManuallyAddedLine)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ARegradesLinesAreListedInLineOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        For nLine As Integer = 2 To 1 Step -1
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [StockRegradeLine] ([RegradeID], [LineNumber], [ProductID], [BinLocationID], [NewGradeID], [SOHQty], [SOHRegradeQty], [Notes]) VALUES (3, @Line, 7, 5, 9, 10, @Qty, @Notes)",
                                                           New Hashtable From {{"@Line", nLine}, {"@Qty", nLine * 2}, {"@Notes", "Line " & nLine}}))
        Next

        Dim lstLines As List(Of cls_StockRegradeLine) = clsStockRegradeLine.GetStockRegradeLines(3, typConnection)

        Assert.Equal({"Line 1", "Line 2"}, lstLines.OrderBy(Function(l) l.LineNumber).Select(Function(l) l.Notes).ToArray())
        Assert.Equal(4.0, CDbl(lstLines.Single(Function(l) l.LineNumber = 2).SOHRegradeQty))
        ' Every line returned belongs to regrade 3 and carries the ID the database assigned.
        Assert.True(lstLines.All(Function(l) l.RegradeID = 3 AndAlso l.ID > 0))
        ' A regrade with no lines returns an empty list rather than Nothing.
        Assert.Empty(clsStockRegradeLine.GetStockRegradeLines(4, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStorageChargesSummaryAndAConsolidatedChargesDocumentsAreReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The month's charge is one bin for 31 days at rate 3: 31 × 3 = 93, the same total as its
        ' single summary row.
        Dim typCharge As New cls_WMS_StorageCharge With {.PrincipalID = 3, .WarehouseID = 2, .StartDate = New Date(2024, 3, 1), .EndDate = New Date(2024, 3, 31), .ChargeTotal = 93}
        typCharge.StorageChargeSummary.Add(New cls_WMS_StorageChargeSummary With {.PrincipalID = 3, .ChargeDate = New Date(2024, 3, 1), .NumBins = 1, .ChargeQty = 31, .ChargeRate = 3, .ChargeTotal = 93})
        ' The summary row is added to the charge before the insert, so it is saved along with it.
        Assert.True(clsStorageCharge.InsertWMS_StorageCharge(typCharge, False, typConnection))
        ' A receipt (document type 1) on consolidated charge 5, moved to charge 6.
        Assert.True(clsWMSConsolChargeDoc.InsertWMS_ConsolChargeDoc(New cls_WMS_ConsolChargeDoc With {.ConsolChargeID = 5, .DocumentID = 12, .DocumentType = 1}, typConnection))
        ' The document is read back by its charge filter to obtain the ID that the update needs.
        Dim typDoc As cls_WMS_ConsolChargeDoc = clsWMSConsolChargeDoc.GetWMS_ConsolChargeDoc(" WHERE [ConsolChargeID] = 5", typConnection)
        typDoc.ConsolChargeID = 6
        Assert.True(clsWMSConsolChargeDoc.UpdateWMS_ConsolChargeDoc(typDoc, typConnection))

        ' The summary is read through the charge's ID, which the insert filled in. The one row
        ' must carry the total and quantity it was saved with.
        Dim rowSummary As DataRowView = Assert.Single(clsStorageChargeSummary.GetStorageChargeSummary(typCharge.ID, typConnection).Cast(Of DataRowView)())
        Assert.Equal(93D, CDec(rowSummary("ChargeTotal")))
        Assert.Equal(31D, CDec(rowSummary("ChargeQty")))
        Dim typRead As cls_WMS_ConsolChargeDoc = clsWMSConsolChargeDoc.GetWMS_ConsolChargeDoc(typDoc.ID, typConnection)
        ' The update moved the document to charge 6 and left its document ID at 12.
        Assert.Equal(6L, typRead.ConsolChargeID)
        Assert.Equal(12L, typRead.DocumentID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsUnitIsAddedEditedAndSeenInTheCachedListOnceTheCacheIsCleared()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The unit cache is cleared first, so entries left by other tests cannot answer the cached
        ' reads here.
        Assert.True(clsProdAltUOM.ClearProdAltUOMCache(typConnection))
        Dim lBoxID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "BOX", 0)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([PrincipalID], [Code], [LongDescription]) VALUES (-1, 'BOLT', 'Bolt')"))
        Dim lProductID As Long = typConnection.dbcConnector.Identity
        ' The bolt has no units yet, so the first cached read is empty. That empty result is what
        ' the cache keeps.
        Assert.Empty(clsProdAltUOM.Populate_ProdAltUOM_Cached(-1, lProductID, typConnection))

        Assert.True(clsProdAltUOM.InsertProdAltUOM(New cls_ProdAltUOM With {.PrincipalID = -1, .ProductID = lProductID, .UOMID = lBoxID, .Description = "Box", .ConversionQty = 6}, typConnection))
        ' The new row is found by principal, product and unit. Its ID is what the later read by ID
        ' uses.
        Dim typUnit As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, lProductID, lBoxID)
        typUnit.ConversionQty = 8
        Assert.True(clsProdAltUOM.UpdateProdAltUOM(typUnit, typConnection))

        Assert.Equal(DBConnector.TrueFalseErrorType.True, clsProdAltUOM.IsExistProdAltUOM(lProductID, -1, lBoxID, typConnection))
        ' A direct read by ID shows the update stored the new conversion quantity, 8 instead of 6.
        Assert.Equal(8.0, clsProdAltUOM.GetProdAltUOM(typUnit.ID, typConnection).ConversionQty)
        ' The cached list keeps what it first read until it is cleared.
        Assert.Empty(clsProdAltUOM.Populate_ProdAltUOM_Cached(-1, lProductID, typConnection))
        Assert.True(clsProdAltUOM.ClearProdAltUOMCache(typConnection))
        ' After clearing, the cached list reads the database again and returns the one BOX unit.
        Assert.Equal("BOX", Assert.Single(clsProdAltUOM.Populate_ProdAltUOM_Cached(-1, lProductID, typConnection))._UOM_Code)
        ' The final clear's result is not checked. It leaves no cached list of this product for
        ' later tests.
        clsProdAltUOM.ClearProdAltUOMCache(typConnection)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
