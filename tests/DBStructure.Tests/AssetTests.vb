''' <summary>Asset (AMS) jobs on the stand-in database: asset products, assets, their transfer and disposal.</summary>
Public Class AssetTests

    ''' <summary>
    ''' Walks one asset through insert, transfer and disposal in that order; each call works on the
    ''' same typAsset object, so the location and disposal values set between calls are what the
    ''' next call saves.
    ''' </summary>
    <Fact>
    Public Sub AnAssetIsNumberedTransferredAndDisposedWithATransactionForEachStep()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsAMS_Product.InsertAMS_Product(New cls_AMS_Product With {.Code = "LAPTOP", .Description = "Laptop", .Brand = "Acme"}, typConnection))
        ' The insert call returns only a Boolean, so the product is read back by its code to get
        ' the ID the asset needs.
        Dim typProduct As cls_AMS_Product = clsAMS_Product.GetAMS_Product(" WHERE [AMS_Product].[Code] = 'LAPTOP'", typConnection)
        Dim typAsset As New cls_AMS_Asset With {.ProductID = typProduct.ID, .LocationID = 3, .PurchaseDate = Today, .PurchaseCost = 1200, .Notes = "Sales team"}

        ' The test relies on this call filling typAsset.ID, which the later read and the
        ' transaction count use.
        Assert.True(clsAsset.InsertAMS_Asset(typAsset, typConnection))
        typAsset.LocationID = 8
        Assert.True(clsAsset.UpdateAMS_AssetTransfer(typAsset, typConnection))
        typAsset.DisposalDate = Today
        typAsset.DisposalValue = 100
        ' An empty list passes no sub-assets, so only this asset is marked disposed.
        Assert.True(clsAsset.UpdateAMS_AssetDisposal(typAsset, New List(Of Long), typConnection))
        Dim typRead As cls_AMS_Asset = clsAsset.GetAMS_Asset(typAsset.ID, typConnection)

        Assert.Equal("Acme", typProduct.Brand)
        ' As the first asset saved on this connection, it is numbered AS0001.
        Assert.Equal("AS0001", typRead.AssetNo)
        Assert.Equal(8L, typRead.LocationID)
        Assert.Equal(100.0, typRead.DisposalValue)
        Assert.True(typRead._Disposed)
        ' Three AMS_Transaction rows are expected: one each for the insert, the transfer and the
        ' disposal.
        Assert.Equal(3, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [AMS_Transaction] WHERE [AssetID] = " & typAsset.ID).Tables(0).Rows.Count)
        ' An empty message history shows that no step above reported a message through chlHandler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A child saved with ParentID set is listed under its parent, gets its own sub-asset number,
    ''' and follows the parent's disposal and its reversal.
    ''' </summary>
    <Fact>
    Public Sub ASubAssetIsNumberedUnderItsParentAndGoesAndComesBackWithTheParentsDisposal()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typParent As New cls_AMS_Asset With {.ProductID = 1, .PurchaseDate = Today, .PurchaseCost = 900}
        Assert.True(clsAsset.InsertAMS_Asset(typParent, typConnection))
        Dim typChild As New cls_AMS_Asset With {.ProductID = 2, .ParentID = typParent.ID, .PurchaseDate = Today, .PurchaseCost = 100}

        Assert.True(clsAsset.InsertAMS_Asset(typChild, typConnection))
        ' GetSubAssets returns the child IDs of the parent; here it holds only the one child.
        Assert.Equal({typChild.ID}, clsSubAsset.GetSubAssets(typParent.ID, typConnection).ToArray())
        Assert.Equal("S0001", clsAsset.GetAMS_Asset(typChild.ID, typConnection)._SubAssetNo)
        typParent.DisposalDate = Today
        ' Passing the parent's sub-asset IDs is what makes the disposal mark the child as disposed
        ' too, as the next assert checks.
        Assert.True(clsAsset.UpdateAMS_AssetDisposal(typParent, clsSubAsset.GetSubAssets(typParent.ID, typConnection), typConnection))
        Assert.True(clsAsset.GetAMS_Asset(typChild.ID, typConnection)._Disposed)
        ' The reversal is given the parent as read back after disposal, not the in-memory object.
        Assert.True(clsAsset.UpdateAMS_AssetDisposalReversal(clsAsset.GetAMS_Asset(typParent.ID, typConnection), typConnection))

        Assert.False(clsAsset.GetAMS_Asset(typParent.ID, typConnection)._Disposed)
        Assert.False(clsAsset.GetAMS_Asset(typChild.ID, typConnection)._Disposed)
        ' The reversal clears both disposed flags but keeps the parent-child link.
        Assert.True(clsSubAsset.HasSubAssets(typParent.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAssetProductIsEditedKeepsItsCodeAndTakesItsAssetNumberPrefixFromItsCategory()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddParam adds an ASSET_CATEGORY parameter with code IT and returns its ID, which the
        ' product takes as CategoryID.
        Dim lCategoryID As Long = TestDatabase.AddParam(typConnection, "ASSET_CATEGORY", "IT", 0)
        ' TextField1 of the category row is what GetAssetNoPrefix returns below, so it is set to
        ' IT- before the product is saved.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [TextField1] = 'IT-' WHERE [ID] = @ID", New Hashtable From {{"@ID", lCategoryID}}))
        Assert.True(clsAMS_Product.InsertAMS_Product(New cls_AMS_Product With {.Code = "LAPTOP", .Description = "Laptop", .CategoryID = lCategoryID}, typConnection))
        Dim typProduct As cls_AMS_Product = clsAMS_Product.GetAMS_Product(" WHERE [AMS_Product].[Code] = 'LAPTOP'", typConnection)
        typProduct.Description = "Laptop computer"
        typProduct.Model = "X1"

        ' The update is given the product as read back, so its ID and unchanged code are kept
        ' while Description and Model change.
        Assert.True(clsAMS_Product.UpdateAMS_Product(typProduct, typConnection))

        Dim typRead As cls_AMS_Product = clsAMS_Product.GetAMS_Product(typProduct.ID, typConnection)
        Assert.Equal("Laptop computer", typRead.Description)
        Assert.Equal("X1", typRead.Model)
        ' Without an ID to leave out, the product's own code counts as taken.
        Assert.True(clsAMS_Product.IsExist_AMS_Product("LAPTOP", typConnection))
        ' Passing the product's own ID leaves it out of the check, so editing a product never
        ' finds its own code as a duplicate.
        Assert.False(clsAMS_Product.IsExist_AMS_Product("LAPTOP", typConnection, typProduct.ID))
        Assert.Equal("IT-", clsAMS_Product.GetAssetNoPrefix(typProduct.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
