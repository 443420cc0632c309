''' <summary>Warehouse jobs on the stand-in database: a product's custom field, a forecast with components, a stocktake's status, the stock warning cache and a storage unit's carriage.</summary>
Public Class WarehouseForecastAndStorageUnitTests

    <Fact>
    Public Sub AProductsCustomFieldEditedAndSavedChangesItsOwnRow()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typProduct As New cls_Product With {.Code = "VASE", .LongDescription = "Glass vase"}
        Assert.True(clsProduct.InsertProduct(typProduct, typConnection))
        ' The custom-field holder needs the product's ID, which exists only after the insert.
        typProduct.CustomFields.ProductID = typProduct.ID
        ' Saving field number 2 with "Blue" creates the product's custom field row.
        typProduct.CustomFields.CustomFieldValues.Add(New cls_ProductCustomField With {.CustomFieldNo = 2, .CustomField = "Blue"})
        Assert.True(clsProduct.UpdateProduct(typProduct, typConnection))
        ' As the product screen loads them: all of the product's fields, with their row's ID.
        clsProduct.PopulateCustomFields(typConnection, typProduct)
        ' The reloaded values carry the row's ID, so changing one and saving should update that
        ' row rather than add another; Single() below checks this.
        typProduct.CustomFields.CustomFieldValues(1).CustomField = "Green"

        Assert.True(clsProduct.UpdateProduct(typProduct, typConnection))

        Dim lstFields As List(Of cls_ProductCustomFields) = clsProductCustomField.GetProductCustomFieldList(" WHERE [ProductID] = " & typProduct.ID, typConnection)
        Assert.Equal("Green", lstFields.Single().CustomFieldValues(1).CustomField)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AForecastWithComponentsListsTheProductAndWhatItsFormulaUses()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT")
        Dim lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        Dim lSolvent As Long = FormulaTests.SeedProduct(typConnection, "SOLVENT")
        FormulaTests.SavePaintFormula(typConnection, lPaint, lResin, lSolvent, 0D)
        ' Stock of 10 in warehouse 3 goes to PAINT and RESIN only, so SOLVENT has no stock row.
        For Each lProductID As Long In {lPaint, lResin}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty]) VALUES (@ProductID, 3, 10)", New Hashtable From {{"@ProductID", lProductID}}))
        Next

        ' The twelfth argument, True here, is the only one besides the product that differs from
        ' the forecast call in the stock warning cache test, where it is False.
        Dim dtvForecast As DataView = New clsStockForecast().GetForecastData(lPaint, 0, 0, 3, 0, Today.AddDays(10), Today, Today.AddDays(10), False, False, False, True,
                                                                              False, False, False, False, True, 0, 0, False, False, Nothing, False, False, "", typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' Distinct and sorting make the check independent of how many rows each product has and of
        ' their order.
        Assert.Equal({"PAINT", "RESIN"}, dtvForecast.Cast(Of DataRowView)().Select(Function(r) r("ProductCode").ToString()).Distinct().OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub AStocktakesStatusIsSetByItsStatusRow()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Resetting the cached stocktake status parameters before and after lets the seeded
        ' statuses be read here without carrying over into other tests.
        clsParamVar.Reset(typConnection, clsParamName.StocktakeStatus)
        Try
            Dim dicStatus = StockCountTests.SeedStatuses(typConnection)
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Stocktake] ([Description], [SnapshotNo], [WarehouseID], [StocktakeStatusID]) VALUES ('Aisle A', 'ST1', 1, @StatusID)", New Hashtable From {{"@StatusID", dicStatus(eStocktakeStatus.Generated)}}))
            Dim lStocktakeID As Long = typConnection.dbcConnector.Identity

            ' The stocktake moves from Generated to CountSheetPrinted.
            Assert.True(clsStocktake.UpdateStocktakeStatus(lStocktakeID, dicStatus(eStocktakeStatus.CountSheetPrinted), typConnection))

            Assert.Equal(dicStatus(eStocktakeStatus.CountSheetPrinted), clsStocktake.GetStocktake(lStocktakeID, False, typConnection).StocktakeStatusID)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            clsParamVar.Reset(typConnection, clsParamName.StocktakeStatus)
        End Try
    End Sub

    <Fact>
    Public Sub AProductTakenOutOfTheStockWarningCacheIsNoLongerCached()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('PLUM', 'Plum')"))
        Dim lProductID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty]) VALUES (@ProductID, 3, 10)", New Hashtable From {{"@ProductID", lProductID}}))
        Dim dtvForecast As DataView = New clsStockForecast().GetForecastData(lProductID, 0, 0, 3, 0, Today.AddDays(10), Today, Today.AddDays(10), False, False, False, False,
                                                                              False, False, False, False, True, 0, 0, False, False, Nothing, False, False, "", typConnection)
        Dim typCache As New clsStockWarningCache
        ' The PLUM forecast is merged into the cache under today's date, after which the indexer
        ' reports the product as cached.
        typCache.MergeDataViewIntoCache(lProductID, Today, dtvForecast, typConnection)
        Assert.True(typCache(lProductID, Today, typConnection))

        Assert.True(typCache.RemoveFromCache(lProductID, typConnection))

        Assert.False(typCache(lProductID, Today, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A storage unit's carriage is moved through its controller (the SpaceTek stand-in): the command goes out with the
    ''' carriage's address as two hex digits, and a carriage past the controller's count is refused with nothing sent.
    ''' </summary>
    <Fact>
    Public Sub AStorageUnitsCarriageCommandIsSentWithItsAddressAndACarriageOutOfRangeIsRefused()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lUnitID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [RMS_StorageUnit] ([Code], [Description], [LocalPort], [RemoteIPAddress], [RemotePort], [ConnectionMessage]) VALUES ('SU1', 'Archive shelving', '', '10.0.0.9', 4001, 0)")
        ' SentCommands is shared, so it is cleared first, leaving only this test's commands to
        ' count.
        clsSpaceTek.SentCommands.Clear()

        clsRMS_StorageUnitLines.ProcessCommand(lUnitID, 10, "O", typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' Carriage 10 is written as two hex digits after the command letter: "O" + "0A" = "O0A".
        Assert.Equal({"O0A"}, clsSpaceTek.SentCommands.ToArray())
        Assert.Equal("", clsSpaceTek.ConnectedTo)

        ' Carriage 11 is one past the controller's count of 10.
        clsRMS_StorageUnitLines.ProcessCommand(lUnitID, 11, "O", typConnection)

        ' The message ends with the carriage asked for and the count, "11, 10".
        Assert.Matches("clsRMS_StorageUnitLines_3: 11, 10\s*$", typConnection.chlHandler.GetMessageHistory())
        ' The count stays at 1, so nothing was sent for the refused carriage.
        Assert.Equal(1, clsSpaceTek.SentCommands.Count)
    End Sub

End Class
