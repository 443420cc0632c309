''' <summary>A route's lines read back through clsRouteLine into cls_RouteHeader and cls_RouteLines.</summary>
Public Class ProductTests

    ''' <summary>
    ''' Route 7 gets two lines, inserted out of sequence order, and one of them points at a depot
    ''' and has no description of its own. Route 8 gets a line that would clash on sequence 1 if
    ''' lines were not filtered by route.
    ''' </summary>
    <Fact>
    Public Sub PopulateAllRouteLinesKeysTheRoutesLinesBySequenceWithTheirStopNames()
        Dim typConnection = TestDatabase.Connect()
        With typConnection.dbcConnector
            .ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'Sydney depot')")
            Dim lDepotID As Long = .Identity
            ' Sequence 2 is inserted first, so the keys must come from Sequence and not from row
            ' order. This RefType 3 line keeps its own description.
            .ExecSQL("INSERT INTO [RouteLines] ([RouteHeaderID], [ReferenceID], [RefType], [Distance], [Sequence], [Description]) VALUES (7, 0, 3, 12.5, 2, 'Gate 4')")
            ' This line has RefType 1 and a null description, and the assertion expects the
            ' depot's name, found through ReferenceID.
            .ExecSQL("INSERT INTO [RouteLines] ([RouteHeaderID], [ReferenceID], [RefType], [Distance], [Sequence], [Description]) VALUES (7, " & lDepotID & ", 1, 0, 1, NULL)")
            .ExecSQL("INSERT INTO [RouteLines] ([RouteHeaderID], [ReferenceID], [RefType], [Distance], [Sequence], [Description]) VALUES (8, " & lDepotID & ", 1, 0, 1, NULL)")
        End With
        Dim typRoute As New cls_RouteHeader With {.ID = 7}

        clsRouteLine.PopulateAllRouteLines(typRoute, typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The keys are sorted before comparing because the dictionary's order is not what is being
        ' tested.
        Assert.Equal({1, 2}, typRoute.RouteLines.Keys.OrderBy(Function(k) k).ToArray())
        Assert.Equal("Sydney depot", typRoute.RouteLines(1).Description)
        Assert.Equal("Gate 4", typRoute.RouteLines(2).Description)
        Assert.Equal(12.5D, typRoute.RouteLines(2).Distance)
    End Sub

    ''' <summary>
    ''' Encrypt and Decrypt change the string passed to them in place. The test needs the
    ''' parameterless constructor to decrypt what the one given "CommonLibrary.Encryption"
    ''' encrypted.
    ''' </summary>
    <Fact>
    Public Sub EncryptionRoundTripsAndTheDefaultPhraseReadsWhatTheNamedOneWrote()
        Dim sText As String = "s3cret"
        Dim encNamed As New CommonLibrary.Encryption("CommonLibrary.Encryption")
        encNamed.Encrypt(sText)
        Assert.NotEqual("s3cret", sText)
        Dim encDefault As New CommonLibrary.Encryption
        encDefault.Decrypt(sText)
        Assert.Equal("s3cret", sText)
    End Sub

    ''' <summary>Adds a CLIENT_PREFERENCES_GROUPNAME row, the preference's CLIENT_PREFERENCES_FIELDS row and the preference of that group with the given default, and drops the cached groups.</summary>
    Friend Shared Sub AddPreference(typConnection As clsConnectionVars, sGroup As String, sFieldName As String, lDefaultID As Long)
        ' AddParam returns the new parameter's ID, and the preference row uses it as its group.
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", sGroup, 0)
        ' The field name is registered as a parameter too. Its ID isn't kept because
        ' ClientPreferences stores the name itself.
        TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_FIELDS", sFieldName, 0)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, @FieldName, @DefaultID)",
                                                       New Hashtable From {{"@GroupID", lGroupID}, {"@FieldName", sFieldName}, {"@DefaultID", lDefaultID}}))
        ' Parameters of this type may already be cached from earlier reads, and without the reset
        ' the new group would not be seen.
        clsParamVar.Reset(typConnection, "CLIENT_PREFERENCES_GROUPNAME")
    End Sub

    <Fact>
    Public Sub CostUpdatesSetNeverToAutomateAskNothingAndCancelNothing()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The NEVER_AUTOMATE preference in PRODUCT_COST defaults to Yes.
        AddPreference(typConnection, "PRODUCT_COST", "NEVER_AUTOMATE", clsYesNoVar.Yes(typConnection))

        ' Asks what a cost update for product 1 would involve. With automation off, the result
        ' must not cancel the save, must list no standard products and must raise no message.
        Dim typUpdate As cls_UpdateProductCost = clsUpdateProductCosts.GetProductsToUpdate(New List(Of Long) From {1}, eUpdateDocumentType.Product, True, Today, typConnection)

        Assert.False(typUpdate.CancelSave)
        Assert.Null(typUpdate.StdProducts)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWholeProductSaveKeepsItsAlternativesKitBinClassesDescriptionAndCustomFields()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typSpare As New cls_Product With {.Code = "SPARE", .LongDescription = "Spare part"}
        Dim typKit As New cls_Product With {.Code = "KIT", .LongDescription = "Repair kit"}
        ' Both products are inserted first so their IDs exist for the child rows that follow.
        Assert.True(clsProduct.InsertProduct(typSpare, typConnection))
        Assert.True(clsProduct.InsertProduct(typKit, typConnection))
        ' Every child set is attached to the kit and written by one UpdateProduct call, and each
        ' read after it goes through that child's own class.
        With typKit
            .IsKitProduct = DBConnector.YesNoType.Yes
            .AlternateProducts = {New cls_ProdAltProd With {.ProductID = typKit.ID, .AltProdID = typSpare.ID, .Rank = "1"}}
            .KitProducts = {New cls_ProdKitProd With {.ProductID = typKit.ID, .KitProductID = typSpare.ID, .KitQuantity = 3, .Sequence = "1"}}
            .ProductBinClass.Add(New cls_ProductBinClass With {.ProductID = typKit.ID, .BinClassID = 4, .UOMID = 5, .Qty = 40})
            .ProductDescription = New cls_ProductDescription With {.ProductID = typKit.ID, .FileContents = "Everything for one repair", .SEOTitle = "Kit"}
            .CustomFields.ProductID = typKit.ID
            .CustomFields.CustomFieldValues.Add(New cls_ProductCustomField With {.CustomFieldNo = 2, .CustomField = "Blue"})
        End With

        Assert.True(clsProduct.UpdateProduct(typKit, typConnection))

        Assert.Equal(typSpare.ID, CLng(clsProdAltProd.GetProdAltProd(typKit.ID, typConnection).Tables(0).Rows(0)("AltProdID")))
        Dim typComponent As cls_ProdKitProd = clsProdKitProd.GetProdKitProds(" WHERE [ProductID] = " & typKit.ID, typConnection).Single()
        Assert.Equal(typSpare.ID, typComponent.KitProductID)
        Assert.Equal(3.0, typComponent.KitQuantity)
        ' The total for 2 kits is the 3 spares in each kit times 2, which gives 6.
        Assert.Equal(6D, clsProdKitProd.GetProdKitProd_TotalComponentQty(typKit.ID, 2, typConnection))
        Assert.Equal(40D, clsProductBinClass.GetProductBinClass(" WHERE [ProductID] = " & typKit.ID, typConnection).Qty)
        Assert.Equal("Everything for one repair", clsProductDescription.GetProductDescription(typKit.ID, typConnection).FileContents)
        Assert.Equal("Blue", clsProductCustomField.GetProductCustomFields(" WHERE [ProductID] = " & typKit.ID, typConnection).CustomFieldValues(1).CustomField)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AContainerIsSavedWithItsProductLinesAndItsCodeIsTaken()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typLid As New cls_Product With {.Code = "LID", .LongDescription = "Drum lid"}
        Assert.True(clsProduct.InsertProduct(typLid, typConnection))
        Dim typContainer As New cls_FML_Container With {.Code = "DRUM200", .Description = "200 litre drum", .Capacity = 200, .Type = "Drum", .Active = 1}
        typContainer.ContainerLines = {New cls_FML_ContainerLine With {.ProductID = typLid.ID, .Quantity = 1}}

        Assert.True(clsContainer.InsertFML_Container(typContainer, typConnection))
        ' Read back with True as the third argument, because the assertions need the container's
        ' lines with each product's code.
        Dim typRead As cls_FML_Container = clsContainer.GetFML_Container(typContainer.ID, typConnection, True)

        Assert.Equal("200 litre drum", typRead.Description)
        Assert.Equal(200D, typRead.Capacity)
        Assert.Equal("LID", typRead.ContainerLines.Single()._ProductCode)
        ' The code check takes an ID to leave out. With 0, the saved container counts as a clash;
        ' with its own ID it does not, so a record being edited isn't flagged by its own code.
        Assert.True(clsContainer.IsExist_FML_ContainerCode("DRUM200", 0, typConnection))
        Assert.False(clsContainer.IsExist_FML_ContainerCode("DRUM200", typContainer.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABinClassIsSavedFoundByCodeAndItsCodeIsTaken()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        Assert.True(clsBinClass.InsertWMS_BinClass(New cls_WMS_BinClass With {.Code = "PALLET", .Description = "Pallet racking", .Height = 1.8, .Weight = 1000, .MaximumProducts = 2}, typConnection))
        Dim typRead As cls_WMS_BinClass = clsBinClass.GetWMS_BinClass(" WHERE [Code] = 'PALLET'", typConnection)

        Assert.Equal("Pallet racking", typRead.Description)
        Assert.Equal(1000.0, typRead.Weight)
        ' The optional last argument is the ID to leave out, as in the container check.
        Assert.True(clsBinClass.IsExist_BinClass("PALLET", typConnection))
        Assert.False(clsBinClass.IsExist_BinClass("PALLET", typConnection, typRead.ID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABinClassWithFractionalSizesIsSavedAndUpdatedWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim cltSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE the decimal separator is a comma, so 1.8 formatted with the thread culture
        ' would come out as 1,8.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        ' Both the insert and the update run under the comma culture. Finally puts the old culture
        ' back so later tests on this thread are unaffected.
        Try
            Assert.True(clsBinClass.InsertWMS_BinClass(New cls_WMS_BinClass With {.Code = "PALLET", .Description = "Pallet racking", .Height = 1.8, .Weight = 1000}, typConnection))
            Dim typRead As cls_WMS_BinClass = clsBinClass.GetWMS_BinClass(" WHERE [Code] = 'PALLET'", typConnection)
            typRead.Width = 1.2
            Assert.True(clsBinClass.UpdateWMS_BinClass(typRead, typConnection))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cltSaved
        End Try

        ' Read after the culture is restored, so the expected 1.8 and 1.2 check what was stored,
        ' not how it is parsed here.
        Dim typSaved As cls_WMS_BinClass = clsBinClass.GetWMS_BinClass(" WHERE [Code] = 'PALLET'", typConnection)
        Assert.Equal(1.8, typSaved.Height)
        Assert.Equal(1.2, typSaved.Width)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APrincipalsPickMethodsAreReplacedInRankingOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' One old priority for principal 4, followed by a new list of two for the same principal.
        Dim lstOld As New List(Of cls_PickMethodPriority) From {New cls_PickMethodPriority With {.PickMethodEnum = EnumPickMethod.PickFace, .Ranking = 1, .PrincipalID = 4}}
        Dim lstNew As New List(Of cls_PickMethodPriority) From {
            New cls_PickMethodPriority With {.PickMethodEnum = EnumPickMethod.DateUseBy, .Ranking = 2, .PrincipalID = 4},
            New cls_PickMethodPriority With {.PickMethodEnum = EnumPickMethod.FIFO, .Ranking = 1, .PrincipalID = 4}}

        Assert.True(clsPickMethodPriority.SavePickMethodPriorities(lstOld, 4, typConnection))
        ' The second save must replace the first, so PickFace disappears and only the two new rows
        ' remain.
        Assert.True(clsPickMethodPriority.SavePickMethodPriorities(lstNew, 4, typConnection))
        ' Sorted by Ranking, FIFO (rank 1) comes first even though it was second in the list.
        Dim dtsRead As DataSet = clsPickMethodPriority.GetPickMethodPriorities(" WHERE [PrincipalID] = 4", typConnection, " ORDER BY [Ranking]")

        Assert.Equal(2, dtsRead.Tables(0).Rows.Count)
        Assert.Equal(CInt(EnumPickMethod.FIFO), CInt(dtsRead.Tables(0).Rows(0)("PickMethodEnum")))
        Assert.Equal(EnumPickMethod.DateUseBy, clsPickMethodPriority.GetPickMethodPriority(" WHERE [PrincipalID] = 4 AND [Ranking] = 2 ", typConnection).PickMethodEnum)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsWebsitesAreReplacedByTheSavedList()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lstFirst As New List(Of cls_ProductWebsite) From {New cls_ProductWebsite With {.ProductID = 9, .WebsiteID = 1}, New cls_ProductWebsite With {.ProductID = 9, .WebsiteID = 2}}

        ' Two websites are saved, then a one-item list replaces them with website 3.
        Assert.True(clsProductWebsite.SaveProductWebsitesForProduct(9, lstFirst, typConnection))
        Assert.True(clsProductWebsite.SaveProductWebsitesForProduct(9, New List(Of cls_ProductWebsite) From {New cls_ProductWebsite With {.ProductID = 9, .WebsiteID = 3}}, typConnection))

        Dim lstRead As List(Of cls_ProductWebsite) = clsProductWebsite.GetProductWebsiteList(" WHERE [ProductID] = 9", typConnection)
        Assert.Equal(3, lstRead.Single().WebsiteID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' A list that can't be written leaves the product's websites as they were.
        Assert.False(clsProductWebsite.SaveProductWebsitesForProduct(9, New List(Of cls_ProductWebsite) From {Nothing}, typConnection))
        Assert.Equal(3, clsProductWebsite.GetProductWebsiteList(" WHERE [ProductID] = 9", typConnection).Single().WebsiteID)
    End Sub

    <Fact>
    Public Sub AProductWarehouseKeepsOnePickFaceThatASecondSaveUpdates()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        ' Two saves for ProductWarehouseID 12, each with a different bin and different quantities.
        Assert.True(clsProdWHPickFace.SaveProdWHPickFace(New cls_WMS_ProdWHPickFace With {.ProductWarehouseID = 12, .BinLocationID = 3, .MinQuantity = 5, .MaxQuantity = 50}, typConnection))
        Assert.True(clsProdWHPickFace.SaveProdWHPickFace(New cls_WMS_ProdWHPickFace With {.ProductWarehouseID = 12, .BinLocationID = 4, .MinQuantity = 10, .MaxQuantity = 80}, typConnection))

        ' There is still one row, so the second save updated the first rather than adding another,
        ' and it took bin 4 and a maximum of 80.
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [WMS_ProdWHPickFace] WHERE [ProductWarehouseID] = 12").Tables(0).Rows.Count)
        Dim typRead As cls_WMS_ProdWHPickFace = clsProdWHPickFace.GetWMS_ProdWHPickFace("WHERE ProductWarehouseID = 12", typConnection)
        Assert.Equal(4L, typRead.BinLocationID)
        Assert.Equal(80.0, typRead.MaxQuantity)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductStyleMakesAProductForEachSizeNamedByTheStylesFormats()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lSmallID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_SIZE", "S", 0)
        Dim lLargeID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_SIZE", "L", 0)
        ' The tokens in the formats are filled in for each size: <<STYLE_CODE>>-<<SIZE_CODE>>
        ' gives TEE-S and TEE-L, and <<STYLE_DESCRIPTION>> <<SIZE_CODE>> gives T-shirt S and
        ' T-shirt L.
        Dim typStyle As New cls_Product With {.Code = "TEE", .LongDescription = "T-shirt", ._ProductStyleCodeFormat = "<<STYLE_CODE>>-<<SIZE_CODE>>", ._ProductStyleDescriptionFormat = "<<STYLE_DESCRIPTION>> <<SIZE_CODE>>"}
        typStyle.ProductStyleLines.Add(New cls_ProductStyleLine With {.SizeID = lSmallID})
        typStyle.ProductStyleLines.Add(New cls_ProductStyleLine With {.SizeID = lLargeID})

        ' The insert fills each style line's ProductID with the product it made for that size.
        Assert.True(clsProductStyle.InsertProductStyle(typStyle, typConnection, False))

        Assert.Equal("T-shirt", clsProductStyle.GetProductStyle(typStyle.ID, typConnection).Description)
        ' Index 1 is the second line added, which is the L size.
        Dim typLarge As cls_Product = clsProduct.GetProduct(typConnection, typStyle.ProductStyleLines(1).ProductID)
        Assert.Equal("TEE-L", typLarge.Code)
        Assert.Equal("T-shirt L", typLarge.LongDescription)
        Assert.Equal(typStyle.ID, typLarge.ProductStyleID)
        Assert.True(clsProductStyle.IsExist_ProductStyle("TEE", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductStyleWhoseStyleRowCannotBeWrittenSavesNoneOfItsProductsAndIsReportedAsFailed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lSmallID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_SIZE", "S", 0)
        Dim typStyle As New cls_Product With {.Code = "TEE", .LongDescription = "T-shirt", ._ProductStyleCodeFormat = "<<STYLE_CODE>>-<<SIZE_CODE>>", ._ProductStyleDescriptionFormat = "<<STYLE_DESCRIPTION>> <<SIZE_CODE>>"}
        typStyle.ProductStyleLines.Add(New cls_ProductStyleLine With {.SizeID = lSmallID})
        ' A one-size style is saved first, so a product exists whose description an update would
        ' change.
        Assert.True(clsProductStyle.InsertProductStyle(typStyle, typConnection, False))
        ' The edit copies back the formats and lines, changes the description to Tee shirt and
        ' adds a product description.
        Dim typEdit As cls_Product = clsProductStyle.GetProductStyleProductDetails(typStyle.ID, typConnection)
        typEdit.LongDescription = "Tee shirt"
        typEdit._ProductStyleCodeFormat = typStyle._ProductStyleCodeFormat
        typEdit._ProductStyleDescriptionFormat = typStyle._ProductStyleDescriptionFormat
        typEdit.ProductStyleLines = typStyle.ProductStyleLines
        typEdit.ProductDescription = New cls_ProductDescription With {.FileContents = "Cotton"}
        Dim typCap As New cls_Product With {.Code = "CAP", .LongDescription = "Cap", ._ProductStyleCodeFormat = typStyle._ProductStyleCodeFormat, ._ProductStyleDescriptionFormat = typStyle._ProductStyleDescriptionFormat}
        typCap.ProductStyleLines.Add(New cls_ProductStyleLine With {.SizeID = lSmallID})
        ' The style rows can no longer be written.
        typConnection.dbcConnector.BypassSafetyChecks = True
        Assert.True(typConnection.dbcConnector.ExecSQL("DROP TABLE [ProductStyle]"))

        ' Both calls must report failure.
        Assert.False(clsProductStyle.UpdateProductStyle(typEdit, typConnection, False))
        Assert.False(clsProductStyle.InsertProductStyle(typCap, typConnection, False))

        ' The size product keeps T-shirt S rather than Tee shirt S, and no CAP-S product exists,
        ' so neither call left product rows changed once the style row failed.
        Assert.Equal("T-shirt S", clsProduct.GetProduct(typConnection, typStyle.ProductStyleLines(0).ProductID).LongDescription)
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [Product] WHERE [Code] = 'CAP-S'").Tables(0).Rows.Count)
        ' The failures are recorded in the message history, since both calls returned instead of
        ' throwing.
        Assert.NotEqual("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APrincipalsProductFieldDefaultsAreSavedAndLoadedWithTheirField()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The 5 given to AddParam comes back as the loaded default's _FieldEnum.
        Dim lFieldID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_FIELD", "PRODUCT_GROUP", 5)
        Dim typPrincipal As New cls_WMS_Principal With {.ID = 3}
        typPrincipal.ProductDefaultValues.Add(New cls_WMS_PrincipalProdFieldDefault With {.FieldID = lFieldID, .ValueID = 44})

        Assert.True(clsPrincipalProdFieldDefault.SavePrincipalProductDefaults(typPrincipal, typConnection))
        ' A fresh principal holding only the ID, so everything asserted comes from the database.
        Dim typLoaded As New cls_WMS_Principal With {.ID = 3}
        clsPrincipalProdFieldDefault.LoadProductDefaults(typLoaded, typConnection)

        Assert.Equal(44L, typLoaded.ProductDefaultValues.Single().ValueID)
        Assert.Equal(5, CInt(typLoaded.ProductDefaultValues.Single()._FieldEnum))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub
    <Fact>
    Public Sub ATollBreakupScalesTheFormulaAndChargesOnlyWhatTheCustomerDoesNotSupply()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Index 0 is JAM, the product being made. SUGAR and JAR have customer 0, while JAM and
        ' FRUIT have customer 9. Their costs are 5, 2, 3 and 0.5, effective before the breakup
        ' date.
        Dim lProductIDs(3) As Long
        Dim lFormulaID As Long
        With typConnection.dbcConnector
            For iProduct As Integer = 0 To 3
                Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [CustomerID]) VALUES (@Code, @Code, @CustomerID)",
                                     New Hashtable From {{"@Code", {"JAM", "SUGAR", "FRUIT", "JAR"}(iProduct)}, {"@CustomerID", If(iProduct = 1 Or iProduct = 3, 0, 9)}}))
                lProductIDs(iProduct) = .Identity
                Assert.True(.ExecSQL("INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice]) VALUES (@ProductID, @Date, @Cost)",
                                     New Hashtable From {{"@ProductID", lProductIDs(iProduct)}, {"@Date", New Date(2024, 1, 1)}, {"@Cost", {5D, 2D, 3D, 0.5D}(iProduct)}}))
            Next
            ' The formula for JAM, with a base quantity of 100.
            Assert.True(.ExecSQL("INSERT INTO [FML_Formula] ([Code], [BaseQty], [ProductID]) VALUES ('JAM', 100, @ProductID)", New Hashtable From {{"@ProductID", lProductIDs(0)}}))
            lFormulaID = .Identity
            ' Lines for SUGAR 40, FRUIT 60 and JAR 1, with only JAR marked as packaging. The first
            ' entry of the quantity array is never used because iLine starts at 1.
            For iLine As Integer = 1 To 3
                Assert.True(.ExecSQL("INSERT INTO [FML_FormulaLine] ([FormulaID], [ProductID], [Quantity], [IsPackaging]) VALUES (@FormulaID, @ProductID, @Qty, @Packaging)",
                                     New Hashtable From {{"@FormulaID", lFormulaID}, {"@ProductID", lProductIDs(iLine)}, {"@Qty", {0, 40, 60, 1}(iLine)}, {"@Packaging", If(iLine = 3, 1, 0)}}))
            Next
        End With

        ' A breakup for 50 of JAM, at a date after the cost rows take effect.
        Dim dtvBreakup As DataView = clsProduct.GetProductTollBreakUp(lProductIDs(0), lFormulaID, New Date(2024, 6, 1), 50, typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' Sorting by FormulaLineID puts the rows back in insert order: SUGAR, FRUIT, JAR.
        dtvBreakup.Sort = "FormulaLineID"
        ' Ingredients scale by 50/100, so 40 gives 20 and 60 gives 30. JAR, the packaging line,
        ' gives 50: its 1 times the 50 made, not scaled by the base quantity.
        Assert.Equal({20D, 30D, 50D}, dtvBreakup.Cast(Of DataRowView).Select(Function(r) CDec(r("Quantity"))).ToArray())
        ' FRUIT, whose customer 9 matches JAM's, is the only line marked as customer supplied.
        Assert.Equal({0, 1, 0}, dtvBreakup.Cast(Of DataRowView).Select(Function(r) CInt(r("CustomerSupplied"))).ToArray())
        ' Line cost is quantity times cost, except on the customer-supplied line: SUGAR 20 × 2 =
        ' 40, FRUIT 0, JAR 50 × 0.5 = 25.
        Assert.Equal({40D, 0D, 25D}, dtvBreakup.Cast(Of DataRowView).Select(Function(r) CDec(r("LineCost"))).ToArray())
    End Sub

End Class
