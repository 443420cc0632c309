''' <summary>Orders and POS calls: a POS group deleted from its screen, and a purchase order's charges listed in their grid, on the stand-in database.</summary>
Public Class OrderPOSGroupAndChargeTests

    ''' <summary>
    ''' Two groups share screen 3, so after Delete the listing by screen can tell the deleted group
    ''' from the one that must survive under its own name.
    ''' </summary>
    <Fact>
    Public Sub DeletedGroupLeavesItsScreen()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typKeep As New cls_POSGroup(typConnection) With {.Name = "Drinks", .Description = "Drinks keys", .POSScreenID = 3}
        typKeep.Save()
        Dim typGroup As New cls_POSGroup(typConnection) With {.Name = "Snacks", .Description = "Snacks keys", .POSScreenID = 3}
        typGroup.Save()

        typGroup.Delete()

        Assert.Equal({"Drinks"}, clsPOSGroup.GetPOSGroups(" WHERE [PGS].[POSScreenID] = 3", typConnection).Select(Function(g) g.Name).ToArray())
        ' The group's row and its screen link are both gone; the other group keeps its own.
        Dim drLeft As DataRow = typConnection.dbcConnector.GetDataSet("SELECT (SELECT COUNT(*) FROM [POSGroup]) AS [Groups], (SELECT COUNT(*) FROM [POSGroupScreen]) AS [Links]").Tables(0).Rows(0)
        Assert.Equal({1L, 1L}, {CLng(drLeft("Groups")), CLng(drLeft("Links"))})
        ' An empty history means none of the calls left a message in the connection's handler, so
        ' a delete that reported an error would fail here.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseOrdersChargesAreListedInTheirGrid()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typFreight As New cls_ExtraCharge With {.Code = "FREIGHT", .Description = "Freight", .GLAccountID = 41}
        ' InsertExtraCharge must write the new row's ID back into typFreight, because each order's
        ' charge below refers to the charge by that ID.
        Assert.True(clsExtraCharge.InsertExtraCharge(typFreight, typConnection))
        For Each lOrderID As Long In {7, 8}
            Assert.True(clsPurchaseOrderExtraCharges.InsertPurchaseOrderExtraCharges(New cls_PurchaseOrderExtraCharges With {.PurchaseOrderID = lOrderID, .ChargeID = typFreight.ID, .ChargeQuantity = 1, .ChargeTotal = 10 + lOrderID}, typConnection))
        Next

        ' Orders 7 and 8 each carry the freight charge with a total of 10 plus the order ID, 17
        ' and 18. Listing order 7 must return only its 17, with the code and description taken
        ' from the extra charge itself.
        Dim dtvCharges As DataView = clsPurchaseOrderExtraCharges.GetPurchaseOrderExtraCharges(7, "", typConnection)

        Assert.Equal({"FREIGHT|Freight|17"}, dtvCharges.Cast(Of DataRowView).Select(Function(r) r("ChargeCode") & "|" & r("ChargeDesc") & "|" & CDec(r("ChargeTotal"))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
