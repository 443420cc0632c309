''' <summary>Package jobs on the stand-in database that move whole packages.</summary>
Public Class PackageTests

    <Fact>
    Public Sub MovingAPackageTakesItsStockAndThePackageToTheNewBin()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The seeded IDs are used by position: 0 is the warehouse, 1 the bin that holds the
        ' package, 2 the destination bin, and 3 the product.
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim typPackage As cls_WMS_Package = WarehouseTests.SavePackageOfTheTenInBinA(typConnection, lIDs)
        Dim typMove As New cls_StockMovementPackage With {.PackageID = typPackage.ID, .FromBinLocationID = lIDs(1), .ToBinLocationID = lIDs(2)}
        ' The package line moves all 10 of the product, and the stock check afterwards finds these
        ' 10 in the destination bin.
        typMove._PackageLines.Add(New cls_WMS_PackageLine With {.ProductID = lIDs(3), .Quantity = 10, ._UOMCode = "EACH"})
        ' The movement stays inside one warehouse and has no ordinary lines; the package movement
        ' added next is its only content.
        Dim typMovement As New cls_StockMovement With {.FromWarehouseID = lIDs(0), .ToWarehouseID = lIDs(0), .StockMovementDate = Today, .StockMovementLines = {}}
        typMovement.StockMovementPackages.Add(typMove)

        Assert.True(clsStockMovement.InsertStockMovement(typMovement, True, True, typConnection))

        ' The package record itself now points at the destination bin.
        Assert.Equal(lIDs(2), clsPackage.GetWMS_Package(typConnection, typPackage.ID, True, True).BinLocationID)
        Assert.Equal(10D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lIDs(2)).Tables(0).Rows(0)(0)))
        ' The movement keeps a row that links it to the package it moved.
        Assert.Equal(typPackage.ID, CLng(typConnection.dbcConnector.GetDataSet("SELECT [PackageID] FROM [StockMovementPackage] WHERE [StockMovementID] = " & typMovement.ID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
