''' <summary>A route's lines read back through clsRouteLine into cls_RouteHeader and cls_RouteLines.</summary>
Public Class ProductTests

    <Fact>
    Public Sub PopulateAllRouteLinesKeysTheRoutesLinesBySequenceWithTheirStopNames()
        Dim typConnection = TestDatabase.Connect()
        With typConnection.dbcConnector
            .ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'Sydney depot')")
            Dim lDepotID As Long = .Identity
            .ExecSQL("INSERT INTO [RouteLines] ([RouteHeaderID], [ReferenceID], [RefType], [Distance], [Sequence], [Description]) VALUES (7, 0, 3, 12.5, 2, 'Gate 4')")
            .ExecSQL("INSERT INTO [RouteLines] ([RouteHeaderID], [ReferenceID], [RefType], [Distance], [Sequence], [Description]) VALUES (7, " & lDepotID & ", 1, 0, 1, NULL)")
            .ExecSQL("INSERT INTO [RouteLines] ([RouteHeaderID], [ReferenceID], [RefType], [Distance], [Sequence], [Description]) VALUES (8, " & lDepotID & ", 1, 0, 1, NULL)")
        End With
        Dim typRoute As New cls_RouteHeader With {.ID = 7}

        clsRouteLine.PopulateAllRouteLines(typRoute, typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal({1, 2}, typRoute.RouteLines.Keys.OrderBy(Function(k) k).ToArray())
        Assert.Equal("Sydney depot", typRoute.RouteLines(1).Description)
        Assert.Equal("Gate 4", typRoute.RouteLines(2).Description)
        Assert.Equal(12.5D, typRoute.RouteLines(2).Distance)
    End Sub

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

    ''' <summary>Adds a CLIENT_PREFERENCES_GROUPNAME row and a preference of that group with the given default.</summary>
    Friend Shared Sub AddPreference(typConnection As clsConnectionVars, sGroup As String, sFieldName As String, lDefaultID As Long)
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", sGroup, 0)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, @FieldName, @DefaultID)",
                                                       New Hashtable From {{"@GroupID", lGroupID}, {"@FieldName", sFieldName}, {"@DefaultID", lDefaultID}}))
    End Sub

    <Fact>
    Public Sub CostUpdatesSetNeverToAutomateAskNothingAndCancelNothing()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        AddPreference(typConnection, "PRODUCT_COST", "NEVER_AUTOMATE", clsYesNoVar.Yes(typConnection))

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
        Assert.True(clsProduct.InsertProduct(typSpare, typConnection))
        Assert.True(clsProduct.InsertProduct(typKit, typConnection))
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
        Dim typRead As cls_FML_Container = clsContainer.GetFML_Container(typContainer.ID, typConnection, True)

        Assert.Equal("200 litre drum", typRead.Description)
        Assert.Equal(200D, typRead.Capacity)
        Assert.Equal("LID", typRead.ContainerLines.Single()._ProductCode)
        Assert.True(clsContainer.IsExist_FML_ContainerCode("DRUM200", 0, typConnection))
        Assert.False(clsContainer.IsExist_FML_ContainerCode("DRUM200", typContainer.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub
End Class
