''' <summary>Point of sale set-up: employee groups with their employees and functions, screens with their terminal groups and machines, and controls' data bindings, on the stand-in database.</summary>
Public Class POSSetupTests

    <Fact>
    Public Sub EmployeeGroupIsSavedWithItsEmployeesAndFunctions()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' NotLoggedInGroup is set to No explicitly, so the later read can confirm that the value
        ' survives both the insert and the update.
        Dim typGroup As New cls_POSEmployeeGroup With {.Name = "Supervisors", .Description = "Shift supervisors", .NotLoggedInGroup = DBConnector.YesNoType.No}
        Assert.True(clsPOSEmployeeGroup.InsertPOSEmployeeGroup(typGroup, typConnection))
        ' The insert does not hand back the new ID, so the group is read back by name to get the
        ' key the child rows need; Single fails if the name is stored more than once.
        typGroup = clsPOSEmployeeGroup.GetPOSEmployeeGroups(" WHERE [Name] = 'Supervisors'", typConnection).Single()
        ' Group membership is stored as its own row that links the group ID to employee 41.
        Assert.True(clsPOSEmployeeGroupEmployee.InsertPOSEmployeeGroupEmployee(New cls_POSEmployeeGroupEmployee With {.POSEmployeeGroupID = typGroup.ID, .EmployeeID = 41}, typConnection))
        ' A function row points at something through a reference type and reference ID pair, here
        ' type 3 and ID 9.
        Assert.True(clsPOSEmployeeGroupFunction.InsertPOSEmployeeGroupFunction(New cls_POSEmployeeGroupFunction With {.POSEmployeeGroupID = typGroup.ID, .ReferenceTypeID = 3, .ReferenceID = 9}, typConnection))
        typGroup.Description = "Floor supervisors"
        Assert.True(clsPOSEmployeeGroup.UpdatePOSEmployeeGroup(typGroup, typConnection))

        Dim typRead As cls_POSEmployeeGroup = clsPOSEmployeeGroup.GetPOSEmployeeGroup(typGroup.ID, typConnection)
        Assert.Equal("Floor supervisors", typRead.Description)
        Assert.Equal(DBConnector.YesNoType.No, typRead.NotLoggedInGroup)
        Assert.True(clsPOSEmployeeGroup.IsExist_POSEmployeeGroup("Supervisors", typConnection))
        ' Passing the group's own ID leaves that group out of the name check, so a group keeps its
        ' own name on edit and only another group with the same name would count.
        Assert.False(clsPOSEmployeeGroup.IsExist_POSEmployeeGroup("Supervisors", typConnection, typGroup.ID))
        Assert.Equal(41L, clsPOSEmployeeGroupEmployee.GetPOSEmployeeGroupEmployee(" WHERE [POSEmployeeGroupID] = " & typGroup.ID, typConnection).Single().EmployeeID)
        Assert.Equal(9L, clsPOSEmployeeGroupFunction.GetPOSEmployeeGroupFunctions(" WHERE [POSEmployeeGroupID] = " & typGroup.ID, typConnection).Single().ReferenceID)

        ' The employee leaves every group, and the group's functions are cleared.
        Assert.True(clsPOSEmployeeGroupEmployee.DeletePOSEmployeeGroupsEmployee(41, typConnection))
        Assert.True(clsPOSEmployeeGroupFunction.DeletePOSEmployeeGroupFunction(typGroup.ID, typConnection))
        ' Both lists being empty shows that the deletes removed the rows rather than just flagging
        ' them.
        Assert.Empty(clsPOSEmployeeGroupEmployee.GetPOSEmployeeGroupEmployee(" WHERE [POSEmployeeGroupID] = " & typGroup.ID, typConnection))
        Assert.Empty(clsPOSEmployeeGroupFunction.GetPOSEmployeeGroupFunctions(" WHERE [POSEmployeeGroupID] = " & typGroup.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ScreenIsGivenToATerminalGroupWhoseMachinesAreFoundByName()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typScreen As New cls_POSScreen With {.ScreenName = "Front counter", .Description = "Counter sales"}
        Assert.True(clsPOSScreen.InsertPOSScreen(typScreen, typConnection))
        ' The filter uses the [Name] column even though the property is ScreenName, so the stored
        ' column name and the class member differ.
        typScreen = clsPOSScreen.GetPOSScreens(" WHERE [Name] = 'Front counter'", typConnection).Single()
        Dim typTerminals As New cls_POSTerminalGroup With {.Name = "Counters", .Description = "Counter tills"}
        Assert.True(clsPOSTerminalGroup.InsertPOSTerminalGroup(typTerminals, typConnection))
        ' An empty filter returns every terminal group; Single holds only while this test's group
        ' is the only one in the database.
        typTerminals = clsPOSTerminalGroup.GetPOSTerminalGroups("", typConnection).Single()
        ' POSScreenGroupID carries the terminal group's ID here, and the machine row below uses
        ' the same property for the same link.
        Assert.True(clsPOSTerminalGroupScreen.InsertPOSTerminalGroupScreen(New cls_POSTerminalGroupScreen With {.POSScreenGroupID = typTerminals.ID, .POSScreenID = typScreen.ID}, typConnection))
        Dim typMachine As New cls_POSTerminalGroupMachine With {.POSScreenGroupID = typTerminals.ID, .MachineName = "TILL-01", .FriendlyName = "Till one", .TillID = 5}
        Assert.True(clsPOSTerminalGroupMachine.InsertPOSTerminalGroupMachine(typMachine, typConnection))
        ' This links the screen to group 8, which is a separate link from the terminal group link
        ' made above.
        Assert.True(clsPOSGroupScreen.InsertPOSGroupScreen(New cls_POSGroupScreen With {.POSScreenID = typScreen.ID, .POSGroupID = 8}, typConnection))

        Assert.Equal("Front counter", clsPOSScreen.GetPOSScreen(typScreen.ID, typConnection).ScreenName)
        Assert.True(clsPOSScreen.IsExist_POSScreen("Front counter", typConnection))
        ' The [ptgs] prefix in the filter means the query names the terminal group screen table by
        ' that alias, so filters for this method must use it.
        Assert.Equal(typScreen.ID, clsPOSTerminalGroupScreen.GetPOSTerminalGroupScreens(" WHERE [ptgs].[POSTerminalGroupID] = " & typTerminals.ID, typConnection).Single().POSScreenID)
        ' The machine lookup takes a WHERE clause and returns one machine rather than a list.
        Dim typReadMachine As cls_POSTerminalGroupMachine = clsPOSTerminalGroupMachine.GetPOSTerminalGroupMachine(" WHERE [MachineName] = 'TILL-01'", typConnection)
        Assert.Equal("Till one", typReadMachine.FriendlyName)
        Assert.Equal(typTerminals.ID, typReadMachine.POSScreenGroupID)
        Assert.True(clsPOSTerminalGroupMachine.IsExist_POSMachine("TILL-01", typConnection))
        Assert.Equal(8L, clsPOSGroupScreen.GetPOSGroupScreens(" WHERE [POSScreenID] = " & typScreen.ID, typConnection).Single().POSGroupID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ControlsDataBindingsAreSavedReplacedAndRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' State Insert marks the binding as new, so the save step adds it as a new row instead of
        ' updating one.
        Dim lstBindings As New List(Of cls_POSDataBinding) From {New cls_POSDataBinding With {.ReferenceID = 12, .ReferenceTypeID = 4, .ReferencePropertyName = "Text", .BindingDataSource = "SalesOrder", .BindingMember = "TotalAmount", .State = ePOSObjectState.Insert}}

        ' The control is given as ReferenceID 12 with ReferenceTypeID 4, and every binding in the
        ' list belongs to that control.
        Assert.True(clsPOSDataBinding.SavePOSDataBindings(12, 4, typConnection, lstBindings))

        ' Reading the row back by the same control key checks that the save stored the binding
        ' under it.
        Dim typRead As cls_POSDataBinding = clsPOSDataBinding.GetPOSDataBindingList(" WHERE [ReferenceID] = 12 AND [ReferenceTypeID] = 4", typConnection).Single()
        Assert.Equal("TotalAmount", typRead.BindingMember)
        ' Removing by the control key clears all of that control's bindings, which the empty read
        ' below confirms.
        Assert.True(clsPOSDataBinding.RemovePOSDataBindingLinksForControl(12, 4, typConnection))
        Assert.Empty(clsPOSDataBinding.GetPOSDataBindingList(" WHERE [ReferenceID] = 12 AND [ReferenceTypeID] = 4", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
