''' <summary>What a sales order looks up for its customer: the customer's own product codes, suburbs and postcodes with their delivery areas, and the warehouse's recently ordered products, on the stand-in database.</summary>
Public Class CustomerLookupTests

    <Fact>
    Public Sub CustomerProductIsFoundForTheCustomerOrItsParent()
        ' Each test opens its own connection, and its exact assertions assume the tables hold none
        ' of the rows it inserts.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('HQ', 'Head office')"))
        ' Identity must be read straight after the head office insert; the next insert replaces it
        ' with the branch's ID.
        Dim lParentID As Long = typConnection.dbcConnector.Identity
        ' The branch names the head office as its parent through ParentID, passed as a Hashtable
        ' parameter rather than joined into the text.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [ParentID]) VALUES ('BR1', 'Branch', @ParentID)", New Hashtable From {{"@ParentID", lParentID}}))
        Dim lBranchID As Long = typConnection.dbcConnector.Identity
        ' The product code is stored against the parent, not the branch, so finding it for the
        ' branch shows the lookup falls back to the parent customer.
        Dim typCustomerProduct As New cls_WMS_CustomerProduct With {.CustomerID = lParentID, .ProductID = 31, .ProductCode = "HQ-WID", .ProductDescription = "Our widget", .Comments = "Pack in tens"}

        Assert.True(clsCustomerProduct.InsertWMS_CustomerProduct(typCustomerProduct, typConnection))

        ' The branch has no row of its own for product 31, so this returns the head office's code
        ' and comments.
        Dim typRead As cls_WMS_CustomerProduct = clsCustomerProduct.GetWMS_CustomerProduct(lBranchID, 31, typConnection)
        Assert.Equal("HQ-WID", typRead.ProductCode)
        Assert.Equal("Pack in tens", typRead.Comments)
        ' With True as the fourth argument the same lookup returns an object whose ID is 0, so
        ' that flag stops the parent fallback.
        Assert.Equal(0L, clsCustomerProduct.GetWMS_CustomerProduct(lBranchID, 31, typConnection, True).ID)
        typRead.Comments = "Pack in twenties"
        ' typRead carries the ID of the head office's row, so this update changes the row stored
        ' against the parent.
        Assert.True(clsCustomerProduct.UpdateWMS_CustomerProduct(typRead, typConnection))
        ' This overload reads the row back by its own ID rather than by customer and product.
        Assert.Equal("Pack in twenties", clsCustomerProduct.GetWMS_CustomerProduct(typRead.ID, typConnection).Comments)
        ' An empty message history shows no call reported an error through the connection's
        ' handler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SuburbFallsInItsDeliveryAreaUnlessTheCustomerHasItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' By default the suburb Harbour, 2000, is delivered in area 5.
        Dim typArea As New cls_PostCodeToDeliveryArea With {.Suburb = "Harbour", .PostCode = "2000", .PickupDeliveryAreaID = 5, .Active = DBConnector.YesNoType.Yes}
        Assert.True(clsPostcodeToDeliveryArea.InsertPostCodeToDeliveryArea(typArea, typConnection))
        ' typArea.ID was filled in by the insert above, so customer 12's own row can link to it
        ' and put the same suburb in area 9.
        Assert.True(clsPostCodeToDeliveryAreaCustomer.InsertPostCodeToDeliveryAreaCustomer(New cls_PostCodeToDeliveryAreaCustomer With {.PostCodeToDeliveryAreaID = typArea.ID, .CustomerID = 12, .PickupDeliveryAreaID = 9}, typConnection))

        ' Customer 13 has no row of its own, so it gets the default area 5.
        Assert.Equal(5L, clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer("Harbour", "2000", 13, typConnection).PickupDeliveryAreaID)
        Dim typOwn As cls_PostCodeToDeliveryArea = clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer("Harbour", "2000", 12, typConnection)
        Assert.Equal(9L, typOwn.PickupDeliveryAreaID)
        ' _IsDebtorOverride marks that the area came from the customer's row, not the default.
        Assert.True(typOwn._IsDebtorOverride)
        Assert.True(clsPostcodeToDeliveryArea.IsExistingPostCodeToDeliveryArea("Harbour", "2000", 0, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RetiredSuburbGivesNoDeliveryAreaEvenToACustomerWithItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typArea As New cls_PostCodeToDeliveryArea With {.Suburb = "Harbour", .PostCode = "2000", .PickupDeliveryAreaID = 5, .Active = DBConnector.YesNoType.Yes}
        Assert.True(clsPostcodeToDeliveryArea.InsertPostCodeToDeliveryArea(typArea, typConnection))
        Assert.True(clsPostCodeToDeliveryAreaCustomer.InsertPostCodeToDeliveryAreaCustomer(New cls_PostCodeToDeliveryAreaCustomer With {.PostCodeToDeliveryAreaID = typArea.ID, .CustomerID = 12, .PickupDeliveryAreaID = 9}, typConnection))
        ' Retiring the default row after the customer row exists checks that the retirement also
        ' governs the customer's row.
        Assert.True(clsPostcodeToDeliveryArea.Make_Inactive(typArea.ID, typConnection))

        Dim typOwn As cls_PostCodeToDeliveryArea = clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer("Harbour", "2000", 12, typConnection)
        ' Customer 12 gets area 0 and no override: once the suburb is inactive, its own area 9 is
        ' ignored too.
        Assert.Equal(0L, typOwn.PickupDeliveryAreaID)
        Assert.False(typOwn._IsDebtorOverride)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PostcodeIsSavedOnceAndFoundBySuburbOrCode()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typPostcode As New cls_Postcode With {.Postcode = "2000", .Suburb = "Harbour", .State = "NSW"}
        ' Both suburbs begin with "Harb", which the partial search below relies on.
        Assert.True(clsPostcode.InsertPostcode(typPostcode, typConnection))
        Assert.True(clsPostcode.InsertPostcode(New cls_Postcode With {.Postcode = "2001", .Suburb = "Harbour Hill", .State = "NSW"}, typConnection))

        ' The same suburb, postcode and state again counts as existing.
        Assert.True(clsPostcode.IsExistingPostCode(New cls_Postcode With {.Postcode = "2000", .Suburb = "Harbour", .State = "NSW"}, typConnection))
        ' GetDetails fills lID and sSuburb, so they must be variables the test can read
        ' afterwards.
        Dim lID As Long
        Dim sSuburb As String = ""
        Dim sPostcode As String = "2001"
        ' Searching on the code field uses the postcode 2001 to find the suburb Harbour Hill.
        Assert.True(New clsSuburbPostcode().GetDetails(lID, sSuburb, sPostcode, "", "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))
        Assert.Equal("Harbour Hill", sSuburb)
        Assert.Equal("2001", clsPostcode.GetPostcode(lID, typConnection).Postcode)
        ' A suburb typed in part matches both; typed in full with its postcode it is one, completed from the table.
        Dim sTest1 As String = "Harb"
        ' "Harb" matches both Harbour and Harbour Hill, so it is not unique and the call returns
        ' False.
        Assert.False(clsPostcode.SuburbPcodeUniqueInTable(sTest1, "", "", 0, False, typConnection))
        ' The lower-case text still matches the single row Harbour 2000, so the match ignores
        ' case.
        sTest1 = "harbour"
        Dim sTest2 As String = "2000"
        Dim sTest3 As String = ""
        Dim lExistID As Long
        ' With True, the call fills sTest3 with the row's state and lExistID with its ID.
        Assert.True(clsPostcode.SuburbPcodeUniqueInTable(sTest1, sTest2, sTest3, 0, True, typConnection, lExistID))
        Assert.Equal("NSW", sTest3)
        ' The stored suburb keeps its own capitalisation; the typed "harbour" is not written back.
        Assert.Equal("Harbour", clsPostcode.GetPostcode(lExistID, typConnection).Suburb)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RecentlyOrderedProductsAreListedForTheirWarehouseUntilRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Products 31 and 32 are listed for warehouse 4; product 33 goes to warehouse 5 below.
        For Each lProductID As Long In {31, 32}
            Assert.True(clsRecentOrderedProd.InsertWMS_RecentOrderedProd(New cls_WMS_RecentOrderedProd With {.ProductID = lProductID, .WarehouseID = 4}, typConnection))
        Next
        Assert.True(clsRecentOrderedProd.InsertWMS_RecentOrderedProd(New cls_WMS_RecentOrderedProd With {.ProductID = 33, .WarehouseID = 5}, typConnection))

        ' The IDs are sorted because the read order is not part of what is checked.
        Assert.Equal({31L, 32L}, clsRecentOrderedProd.GetRecentlyOrderedProducts(4, typConnection).Select(Function(p) p.ProductID).OrderBy(Function(l) l).ToArray())
        ' Only 31 is removed: 33 is listed for warehouse 5, not 4, so the warehouse limits the
        ' delete.
        Assert.True(clsRecentOrderedProd.DeleteProducts(New List(Of Long) From {31, 33}, 4, typConnection))
        Assert.Equal({32L}, clsRecentOrderedProd.GetRecentlyOrderedProducts(4, typConnection).Select(Function(p) p.ProductID).ToArray())
        ' Warehouse 5 still has product 33, so the delete touched no other warehouse.
        Assert.Single(clsRecentOrderedProd.GetRecentlyOrderedProducts(5, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
