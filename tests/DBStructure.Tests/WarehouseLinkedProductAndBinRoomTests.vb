''' <summary>Warehouse jobs on the stand-in database: a product saved with its WMS link passes on its alternates and unit, and the lines for one bin are checked against its room together.</summary>
Public Class WarehouseLinkedProductAndBinRoomTests

    <Fact>
    Public Sub AnImsProductSavedWithItsWmsLinkGivesTheWmsCopyItsOwnAlternates()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs(4) As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('C1', 'Client')"))
            Dim colIDs As New Hashtable From {{"@CustomerID", .Identity}}
            Assert.True(.ExecSQL("INSERT INTO [WMS_Principal] ([CustomerID], [Active]) VALUES (@CustomerID, 1)", colIDs))
            colIDs("@PrincipalID") = .Identity
            ' The spare and the bolt, each in stock and copied under the client's principal; the bolt links to its copy.
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('SPARE', 'Spare')"))
            lIDs(0) = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [PrincipalID]) VALUES ('SPARE', 'Spare', @PrincipalID)", colIDs))
            lIDs(1) = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [PrincipalID]) VALUES ('BOLT', 'Bolt', @PrincipalID)", colIDs))
            lIDs(2) = .Identity
            colIDs("@WMSProductID") = lIDs(2)
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [CustomerID], [WMSProductID]) VALUES ('BOLT', 'Bolt', @CustomerID, @WMSProductID)", colIDs))
            lIDs(3) = .Identity
            Assert.True(.ExecSQL("INSERT INTO [ProdAltProd] ([ProductID], [AltProdID], [Rank], [IsAutoSubstitute]) VALUES (@ProductID, @AltProdID, '1', 0)", New Hashtable From {{"@ProductID", lIDs(3)}, {"@AltProdID", lIDs(0)}}))
        End With
        Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, lIDs(3))
        typProduct.AlternateProducts = clsProdAltProd.Populate_ProdAltProd(clsProdAltProd.GetProdAltProd(lIDs(3), typConnection), typConnection, lIDs(3))

        Assert.True(clsProduct.UpdateProduct(typProduct, typConnection, False, False, True))

        ' The stock bolt keeps its stock spare and the client's copy gets the client's spare.
        Dim dtRows As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [ProductID], [AltProdID] FROM [ProdAltProd] ORDER BY [ProductID]").Tables(0)
        Assert.Equal({lIDs(2) & ">" & lIDs(1), lIDs(3) & ">" & lIDs(0)}, dtRows.Rows.Cast(Of DataRow)().Select(Function(r) CLng(r(0)) & ">" & CLng(r(1))).ToArray())
        Assert.Equal(lIDs(0), typProduct.AlternateProducts(0).AltProdID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnImsProductSavedTwiceWithItsWmsLinkStillWritesItsOwnUnit()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEachID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "EA", 0)
        Dim lIDs(3) As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('C1', 'Client')"))
            Dim colIDs As New Hashtable From {{"@CustomerID", .Identity}, {"@UOMID", lEachID}}
            Assert.True(.ExecSQL("INSERT INTO [WMS_Principal] ([CustomerID], [Active]) VALUES (@CustomerID, 1)", colIDs))
            colIDs("@PrincipalID") = .Identity
            ' The client's copy of the bolt and the stock bolt linked to it, each with its own each unit.
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [PrincipalID]) VALUES ('BOLT', 'Bolt', @PrincipalID)", colIDs))
            lIDs(0) = .Identity
            colIDs("@WMSProductID") = lIDs(0)
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [CustomerID], [WMSProductID]) VALUES ('BOLT', 'Bolt', @CustomerID, @WMSProductID)", colIDs))
            lIDs(1) = .Identity
            colIDs("@ProductID") = lIDs(0)
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([PrincipalID], [ProductID], [UOMID], [Description]) VALUES (@PrincipalID, @ProductID, @UOMID, 'Each')", colIDs))
            lIDs(2) = .Identity
            colIDs("@ProductID") = lIDs(1)
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([PrincipalID], [ProductID], [UOMID], [Description]) VALUES (-1, @ProductID, @UOMID, 'Each')", colIDs))
            lIDs(3) = .Identity
        End With
        Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, lIDs(1))
        typProduct.AlternateUnitOfMeasures = clsProdAltUOM.GetProductUnitsOfMeasure(lIDs(1), -1, typConnection).ToArray()
        Assert.True(clsProduct.UpdateProduct(typProduct, typConnection, False, False, True))

        ' The unit renamed on the same object and saved again: both rows take the new name, each for its own product.
        typProduct.AlternateUnitOfMeasures(0).Description = "Single"
        Assert.True(clsProduct.UpdateProduct(typProduct, typConnection, False, False, True))

        Dim dtRows As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [ID], [ProductID], [Description] FROM [ProdAltUOM] ORDER BY [ID]").Tables(0)
        Assert.Equal({lIDs(2) & " " & lIDs(0) & " Single", lIDs(3) & " " & lIDs(1) & " Single"}, dtRows.Rows.Cast(Of DataRow)().Select(Function(r) CLng(r(0)) & " " & CLng(r(1)) & " " & r(2).ToString).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LinesForOneBinAreCheckedTogetherEvenWhenAnotherBinsNumberSortsBetweenThem()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEachID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "EA", 0)
        Dim lstUsage As New List(Of cls_BinUsage)
        With typConnection.dbcConnector
            ' Bin 1 is 2 x 1.5 x 1 with 2 of its 3 used and no bin class; bins 2 to 12 have no size.
            Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Width], [Length], [HeightDim], [VolumeUse]) VALUES (1, 'A-01', 2, 1.5, 1, 2)"))
            For i As Integer = 2 To 12
                Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code]) VALUES (1, 'B')"))
            Next
            ' One product under principal 1 and one under principal 4, each unit taking 0.75.
            For Each lPrincipalID As Long In {1L, 4L}
                Dim colIDs As New Hashtable From {{"@PrincipalID", lPrincipalID}, {"@UOMID", lEachID}}
                Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [PrincipalID], [SOH_UOMID]) VALUES ('HINGE', @PrincipalID, @UOMID)", colIDs))
                colIDs("@ProductID") = .Identity
                Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([PrincipalID], [ProductID], [UOMID], [Volume]) VALUES (@PrincipalID, @ProductID, @UOMID, 0.75)", colIDs))
                lstUsage.Add(New cls_BinUsage With {.BinLocationID = 1, .PrincipalID = lPrincipalID, .ProductID = CLng(colIDs("@ProductID")), .Quantity = 1})
                lstUsage.Add(New cls_BinUsage With {.BinLocationID = 12, .PrincipalID = lPrincipalID, .ProductID = CLng(colIDs("@ProductID")), .Quantity = 1})
            Next
        End With

        ' Both units in bin 1 take 1.5 more, 3.5 in a bin of 3: without a user the question takes Cancel.
        Assert.False(clsBinUsage.Check(lstUsage, typConnection))
        Assert.Matches("^\S+ \S+ clsBinUsage_1: A-01, 3.5, 3, 100$", typConnection.chlHandler.GetMessageHistory().Trim())
    End Sub

End Class
