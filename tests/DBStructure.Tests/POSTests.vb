''' <summary>Point of sale: the screens' groups and controls with their attributes, products, parked sales and the activity log, on the stand-in database.</summary>
Public Class POSTests

    ''' <summary>A group on screen 3, saved as the screen designer saves it; returns it.</summary>
    Private Shared Function AddGroup(ByVal typConnection As clsConnectionVars, ByVal sName As String) As cls_POSGroup
        ' Every group made here is on screen 3. Its description is its name followed by " keys",
        ' so "Drinks" becomes "Drinks keys". The tests read typGroup.ID after Save, so they rely
        ' on Save filling in the new row's ID.
        Dim typGroup As New cls_POSGroup(typConnection) With {.Name = sName, .Description = sName & " keys", .POSScreenID = 3}
        typGroup.Save()
        Return typGroup
    End Function

    <Fact>
    Public Sub GroupIsSavedOnItsScreenAndFoundByID()
        ' Each test opens its own connection with TestDatabase.Connect. Each test except the one
        ' for the wrong-kind search ends by asserting an empty message history, so any error the
        ' library reports through chlHandler fails the test even when every other check passes.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' This first group is saved only so the screen query below has two rows to sort.
        AddGroup(typConnection, "Drinks")
        Dim typGroup As cls_POSGroup = AddGroup(typConnection, "Snacks")

        ' The group is read back through the static accessor rather than the saved instance, so
        ' the checks test what reached the database.
        Dim typRead As cls_POSGroup = clsPOSGroup.GetPOSGroup(typGroup.ID, typConnection)

        Assert.Equal("Snacks", typRead.Name)
        Assert.Equal(3L, typRead.POSScreenID)
        ' The filter is a raw SQL fragment, given with its leading space and the [PGS] and [PG]
        ' aliases. Sorting by name returns Drinks before Snacks, and both come back because
        ' AddGroup puts every group on screen 3.
        Assert.Equal({"Drinks", "Snacks"}, clsPOSGroup.GetPOSGroups(" WHERE [PGS].[POSScreenID] = 3 ORDER BY [PG].[Name]", typConnection).Select(Function(g) g.Name).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FunctionIsSavedWithItsAttributesChangedAndDeleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typGroup As cls_POSGroup = AddGroup(typConnection, "Tender")
        Dim typFunction As New cls_POSFunction(typConnection) With {.POSGroupID = typGroup.ID, .Name = "Cash", .Description = "Pay in cash"}
        ' The attribute is staged on the function before it is saved, and the Save below writes it
        ' along with the function.
        typFunction.UpdateAttribute("Text", "CASH", 0)
        typFunction.Save()

        Dim typRead As cls_POSFunction = clsPOSFunction.GetPOSFunction(typFunction.ID, typConnection)
        Assert.Equal("Cash", typRead.Name)
        Assert.Equal(typGroup.ID, typRead.POSGroupID)
        ' Attributes are keyed by their owner's ReferenceTypeID and ReferenceID. The filter
        ' therefore needs the type ID from the read-back copy as well as the function's ID.
        Dim lstAttributes As List(Of cls_POSAttribute) = clsPOSAttribute.GetPOSAttributes("WHERE ReferenceTypeID = " & typRead.ReferenceTypeID & " AND ReferenceID = " & typRead.ID, typConnection)
        Assert.Equal("CASH", lstAttributes.Single(Function(a) a.AttributeName = "Text").AttributeValue)
        ' IsExist_POSFunction looks the function up by its name alone.
        Assert.True(clsPOSFunction.IsExist_POSFunction("Cash", typConnection))

        ' The read-back copy is given the test's connection before it is saved, so the rename runs
        ' on the same database.
        typRead.typConnection = typConnection
        typRead.Name = "Cash out"
        typRead.Save()
        ' Single also proves that the rename updated the existing row and did not add a second
        ' one.
        Assert.Equal("Cash out", clsPOSFunction.GetPOSFunctions(" WHERE [POSGroupID] = " & typGroup.ID, typConnection).Single().Name)

        ' Deleting takes the function off its group and removes its attributes.
        typRead.AttributeList = lstAttributes
        ' Before Delete, AttributeList is filled with the attribute rows read earlier. The two
        ' checks that follow look for no function left in the group and no attribute row left for
        ' the same reference.
        typRead.Delete()
        Assert.Empty(clsPOSFunction.GetPOSFunctions(" WHERE [POSGroupID] = " & typGroup.ID, typConnection))
        Assert.Empty(clsPOSAttribute.GetPOSAttributes("WHERE ReferenceID = " & typRead.ID & " AND ReferenceTypeID = " & typRead.ReferenceTypeID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ScreenControlsAreSavedOnTheirGroupWithTheirAttributesAndDeleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = AddGroup(typConnection, "Till").ID
        ' Five kinds of control, each with its own class and static accessor class, are all placed
        ' in the one group.
        Dim typLabel As New cls_POSLabel(typConnection) With {.POSGroupID = lGroupID, .Name = "lblTotal", .Description = "Total"}
        Dim typGrid As New cls_POSGrid(typConnection) With {.POSGroupID = lGroupID, .Name = "grdLines", .Description = "Lines", .SQLStatementName = "grdPOSLines"}
        Dim typImage As New cls_POSImage(typConnection) With {.POSGroupID = lGroupID, .Name = "imgLogo", .Description = "Logo"}
        Dim typTextbox As New cls_POSTextbox(typConnection) With {.POSGroupID = lGroupID, .Name = "txtBarcode", .Description = "Barcode"}
        Dim typTreeList As New cls_POSTreeList(typConnection) With {.POSGroupID = lGroupID, .Name = "tlProducts", .Description = "Products"}
        ' Only the label and the textbox get attributes. The label's "Text" attribute is its only
        ' one, as the Single check further down proves.
        typLabel.UpdateAttribute("Text", "Total", 0)
        typTextbox.UpdateAttribute("Width", "120", 0)
        ' The loop variable is typed Object, so Save and Delete are late-bound calls. They are
        ' resolved at run time on each control's own class, which needs Option Strict Off.
        For Each typControl As Object In {typLabel, typGrid, typImage, typTextbox, typTreeList}
            typControl.Save()
        Next

        Dim typReadLabel As cls_POSLabel = clsPOSLabel.GetPOSLabel(typLabel.ID, typConnection)
        Assert.Equal("lblTotal", typReadLabel.Name)
        Assert.Equal(lGroupID, typReadLabel.POSGroupID)
        ' The grid keeps the name of its SQL statement as SQLStatementName, and the value reads
        ' back unchanged.
        Assert.Equal("grdPOSLines", clsPOSGrid.GetPOSGrid(typGrid.ID, typConnection).SQLStatementName)
        ' The image list filter must use the [PI] alias, unlike the bare [POSGroupID] filters of
        ' the other control kinds.
        Assert.Equal("imgLogo", clsPOSImage.GetPOSImages(" WHERE [PI].[POSGroupID] = " & lGroupID, typConnection).Single().Name)
        Assert.Equal("txtBarcode", clsPOSTextbox.GetPOSTextbox(typTextbox.ID, typConnection).Name)
        Assert.Equal("tlProducts", clsPOSTreeList.GetPOSTreeList(typTreeList.ID, typConnection).Name)
        ' The label's reference type comes from its read-back copy, because attributes are keyed
        ' by it.
        Dim lstAttributes As List(Of cls_POSAttribute) = clsPOSAttribute.GetPOSAttributes("WHERE ReferenceID = " & typLabel.ID & " AND ReferenceTypeID = " & typReadLabel.ReferenceTypeID, typConnection)
        Assert.Equal("Total", lstAttributes.Single().AttributeValue)

        ' Saving the original instance a second time updates its row; the Single check on the
        ' group's labels shows that there is still one label.
        typLabel.Name = "lblGrandTotal"
        typLabel.Save()
        Assert.Equal("lblGrandTotal", clsPOSLabel.GetPOSLabels(" WHERE [POSGroupID] = " & lGroupID, typConnection).Single().Name)
        ' Deleting takes each control off its group and removes its attributes.
        For Each typControl As Object In {typLabel, typGrid, typImage, typTextbox, typTreeList}
            ' Delete is late-bound here in the same way as Save.
            typControl.Delete()
        Next
        Dim sInGroup As String = " WHERE [POSGroupID] = " & lGroupID
        Assert.Empty(clsPOSLabel.GetPOSLabels(sInGroup, typConnection))
        Assert.Empty(clsPOSGrid.GetPOSGrids(sInGroup, typConnection))
        Assert.Empty(clsPOSImage.GetPOSImages(" WHERE [PI].[POSGroupID] = " & lGroupID, typConnection))
        Assert.Empty(clsPOSTextbox.GetPOSTextboxes(sInGroup, typConnection))
        Assert.Empty(clsPOSTreeList.GetPOSTreeLists(sInGroup, typConnection))
        ' After deletion, only the label's attributes are queried again.
        Assert.Empty(clsPOSAttribute.GetPOSAttributes("WHERE ReferenceID = " & typLabel.ID & " AND ReferenceTypeID = " & typReadLabel.ReferenceTypeID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ANewLabelsDataBindingsAreSavedAgainstIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typLabel As New cls_POSLabel(typConnection) With {.POSGroupID = AddGroup(typConnection, "Till").ID, .Name = "lblTotal", .Description = "Total"}
        ' The binding is added to the unsaved label's list. After Save, it is found under the
        ' label's new ID and reference type, so Save writes the list against that new ID.
        typLabel.DataBindingList.Add(New cls_POSDataBinding With {.ReferencePropertyName = "Text", .BindingDataSource = "SalesOrder", .BindingMember = "TotalAmount"})
        typLabel.Save()

        ' The label's reference type is read back from the database, because the binding rows are
        ' keyed by it.
        Dim lReferenceTypeID As Long = clsPOSLabel.GetPOSLabel(typLabel.ID, typConnection).ReferenceTypeID
        ' Single shows that exactly one binding row was written for the label.
        Dim typRead As cls_POSDataBinding = clsPOSDataBinding.GetPOSDataBindingList(" WHERE [ReferenceID] = " & typLabel.ID & " AND [ReferenceTypeID] = " & lReferenceTypeID, typConnection).Single()
        Assert.Equal("TotalAmount", typRead.BindingMember)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProductIsPlacedInAGroupAndFoundThroughIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = AddGroup(typConnection, "Bakery").ID
        ' The POS product points to product 31 and has an empty SQLFilter.
        Dim typProduct As New cls_POSProduct(typConnection) With {.ProductID = 31, .Name = "Bread", .Description = "White loaf", .SQLFilter = ""}
        typProduct.Save()
        ' The link between group and product is saved with SaveObject, not Save, and it needs the
        ' product's ID, so the product must be saved first.
        Dim typLink As New cls_POSProductGroup(typConnection) With {.POSGroupID = lGroupID, .POSProductID = typProduct.ID}
        typLink.SaveObject()

        Assert.Equal("Bread", clsPOSProduct.GetPOSProduct(typProduct.ID, typConnection).Name)
        ' An empty filter lists all POS products, and Single proves this is the only one.
        Assert.Equal(31L, clsPOSProduct.GetPOSProductList("", typConnection).Single().ProductID)
        Dim typReadLink As cls_POSProductGroup = clsPOSProductGroup.GetPOSProductGroups(" WHERE [POSGroupID] = " & lGroupID, typConnection).Single()
        Assert.Equal(typProduct.ID, typReadLink.POSProductID)
        Assert.True(clsPOSProduct.IsExist_POSProduct("Bread", typConnection))
        ' Given the product's own ID as the third argument, the same name is not reported, so a
        ' row with that ID is left out of the name check.
        Assert.False(clsPOSProduct.IsExist_POSProduct("Bread", typConnection, typProduct.ID))

        typProduct.Delete()
        ' The empty list after Delete shows that the product row itself is gone; the link row is
        ' not checked again.
        Assert.Empty(clsPOSProduct.GetPOSProductList("", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ClickFunctionsOfAControlAreSavedInSequenceAndRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The list is built out of order, with Sequence 2 first, and each entry is marked Insert.
        ' The read-back ordered by Sequence returns OpenDrawer before PrintReceipt, so the stored
        ' Sequence sets the order, not the list position.
        Dim lstFunctions As New List(Of cls_POSClickFunction) From {
            New cls_POSClickFunction With {.Sequence = 2, .ClickFunction = "PrintReceipt", .ApplyToObject = "", .State = ePOSObjectState.Insert},
            New cls_POSClickFunction With {.Sequence = 1, .ClickFunction = "OpenDrawer", .ApplyToObject = "", .State = ePOSObjectState.Insert}}

        ' The first argument becomes each row's ReferenceID, as the query on ReferenceID 40 shows.
        ' The call returns True on success.
        Assert.True(clsPOSClickFunction.SavePOSClickFunctions(40, 3, typConnection, lstFunctions))
        Dim lstRead As List(Of cls_POSClickFunction) = clsPOSClickFunction.GetPOSClickFunctionList(" WHERE [ReferenceID] = 40 ORDER BY [Sequence]", typConnection)

        Assert.Equal({"OpenDrawer", "PrintReceipt"}, lstRead.Select(Function(f) f.ClickFunction).ToArray())
        ' Removing the control's links leaves the functions unlinked.
        Assert.True(clsPOSClickFunction.RemovePOSClickFunctionsLinksForControl(40, 3, typConnection))
        ' The query on ReferenceID 40 finds no rows after the links are removed.
        Assert.Empty(clsPOSClickFunction.GetPOSClickFunctionList(" WHERE [ReferenceID] = 40", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TerminalGroupIsSavedAndListedWhileActive()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The terminal group is built without a connection; the static Insert and Update methods
        ' take the connection instead.
        Dim typGroup As New cls_POSTerminalGroup With {.Name = "Front", .Description = "Front counter", .Active = DBConnector.YesNoType.Yes}
        Assert.True(clsPOSTerminalGroup.InsertPOSTerminalGroup(typGroup, typConnection))
        ' An empty filter lists every terminal group, and Single shows that the insert made
        ' exactly one.
        Dim typRead As cls_POSTerminalGroup = clsPOSTerminalGroup.GetPOSTerminalGroups("", typConnection).Single()
        Assert.Equal("Front counter", typRead.Description)

        typRead.Active = DBConnector.YesNoType.No
        ' Only Active is changed, and the read by ID that follows shows the No value was stored.
        Assert.True(clsPOSTerminalGroup.UpdatePOSTerminalGroup(typRead, typConnection))
        Assert.Equal(DBConnector.YesNoType.No, clsPOSTerminalGroup.GetPOSTerminalGroup(typRead.ID, typConnection).Active)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ParkedSaleIsFoundByItsMachineWithTheEmployeeAndOrderNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The employee and the order are inserted with plain SQL. Identity is read straight after
        ' each insert, because the next insert replaces it.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Employee] ([EmployeeNo], [Name]) VALUES ('E1', 'Dana')"))
        Dim lEmployeeID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo], [BackOrderNo]) VALUES ('SO000044', '00')"))
        Dim lOrderID As Long = typConnection.dbcConnector.Identity
        ' The parked sale refers to the employee and the order by their IDs only. The list read
        ' fills EmployeeName and SalesOrderNo from those rows.
        Dim typParked As New cls_POSParkedSalesOrder With {.MachineName = "TILL-1", .EmployeeID = lEmployeeID, .SalesOrderID = lOrderID, .ParkedDateTime = New Date(2026, 8, 3, 10, 15, 0)}

        Assert.True(clsPOSParkedSalesOrder.InsertPOSParkedSalesOrder(typParked, typConnection))
        ' The list filter uses the [ppso] alias on MachineName, and Single shows that one sale is
        ' parked on that machine.
        Dim typRead As cls_POSParkedSalesOrder = clsPOSParkedSalesOrder.GetPOSParkedSalesOrderList(" WHERE [ppso].[MachineName] = 'TILL-1'", typConnection).Single()

        Assert.Equal("Dana", typRead.EmployeeName)
        Assert.Equal("SO000044", typRead.SalesOrderNo)
        ' The parked time reads back to the minute.
        Assert.Equal(New Date(2026, 8, 3, 10, 15, 0), typRead.ParkedDateTime)
        Assert.True(clsPOSParkedSalesOrder.DeletePOSParkedSalesOrder(typRead, typConnection))
        ' An empty filter after the delete returns no parked sales at all.
        Assert.Empty(clsPOSParkedSalesOrder.GetPOSParkedSalesOrderList("", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ActivityIsLoggedAgainstTheRegisterAndListed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The entry is built with SalesOrderID 0 and the OpenTill activity, and it is logged
        ' against register 9.
        Dim typEntry As New cls_POSActivityLog With {.EmployeeID = 4, .TillRegisterID = 9, .POSActivityID = EnumPOSActivityLog.OpenTill, .ActivityTime = New Date(2026, 8, 3, 9, 0, 0), .SalesOrderID = 0, .Notes = "Drawer opened"}

        Assert.True(clsPOSActivityLog.InsertPOSActivityLog(typEntry, typConnection))
        ' The filter on TillRegisterID 9 finds exactly the entry just inserted.
        Dim typRead As cls_POSActivityLog = clsPOSActivityLog.GetPOSActivityLogList(" WHERE [TillRegisterID] = 9", typConnection).Single()

        Assert.Equal("Drawer opened", typRead.Notes)
        Assert.Equal(New Date(2026, 8, 3, 9, 0, 0), typRead.ActivityTime)
        typRead.Notes = "Drawer opened for change"
        ' Only Notes is changed. The read by ID that follows shows the update was stored against
        ' the same entry.
        Assert.True(clsPOSActivityLog.UpdatePOSActivityLog(typRead, typConnection))
        Assert.Equal("Drawer opened for change", clsPOSActivityLog.GetPOSActivityLog(typRead.ID, typConnection).Notes)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
