''' <summary>What a sales order looks up for its customer: the customer's own product codes and the delivery area of a suburb, on the stand-in database.</summary>
Public Class CustomerLookupTests

    <Fact>
    Public Sub CustomerProductIsFoundForTheCustomerOrItsParent()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('HQ', 'Head office')"))
        Dim lParentID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [ParentID]) VALUES ('BR1', 'Branch', @ParentID)", New Hashtable From {{"@ParentID", lParentID}}))
        Dim lBranchID As Long = typConnection.dbcConnector.Identity
        Dim typCustomerProduct As New cls_WMS_CustomerProduct With {.CustomerID = lParentID, .ProductID = 31, .ProductCode = "HQ-WID", .ProductDescription = "Our widget", .Comments = "Pack in tens"}

        Assert.True(clsCustomerProduct.InsertWMS_CustomerProduct(typCustomerProduct, typConnection))

        Dim typRead As cls_WMS_CustomerProduct = clsCustomerProduct.GetWMS_CustomerProduct(lBranchID, 31, typConnection)
        Assert.Equal("HQ-WID", typRead.ProductCode)
        Assert.Equal("Pack in tens", typRead.Comments)
        Assert.Equal(0L, clsCustomerProduct.GetWMS_CustomerProduct(lBranchID, 31, typConnection, True).ID)
        typRead.Comments = "Pack in twenties"
        Assert.True(clsCustomerProduct.UpdateWMS_CustomerProduct(typRead, typConnection))
        Assert.Equal("Pack in twenties", clsCustomerProduct.GetWMS_CustomerProduct(typRead.ID, typConnection).Comments)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SuburbFallsInItsDeliveryAreaUnlessTheCustomerHasItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typArea As New cls_PostCodeToDeliveryArea With {.Suburb = "Harbour", .PostCode = "2000", .PickupDeliveryAreaID = 5, .Active = DBConnector.YesNoType.Yes}
        Assert.True(clsPostcodeToDeliveryArea.InsertPostCodeToDeliveryArea(typArea, typConnection))
        Assert.True(clsPostCodeToDeliveryAreaCustomer.InsertPostCodeToDeliveryAreaCustomer(New cls_PostCodeToDeliveryAreaCustomer With {.PostCodeToDeliveryAreaID = typArea.ID, .CustomerID = 12, .PickupDeliveryAreaID = 9}, typConnection))

        Assert.Equal(5L, clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer("Harbour", "2000", 13, typConnection).PickupDeliveryAreaID)
        Dim typOwn As cls_PostCodeToDeliveryArea = clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer("Harbour", "2000", 12, typConnection)
        Assert.Equal(9L, typOwn.PickupDeliveryAreaID)
        Assert.True(typOwn._IsDebtorOverride)
        Assert.True(clsPostcodeToDeliveryArea.IsExistingPostCodeToDeliveryArea("Harbour", "2000", 0, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
