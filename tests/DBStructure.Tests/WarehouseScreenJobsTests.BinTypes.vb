' These tests cover two bin-location look-ups: whether a warehouse has a work-in-progress bin
' other than the one being edited, and reading a bin type's parameter fields by its ID.
' clsBinLocationTypeVar keeps its bin-type view in a shared private field. Each test therefore
' clears that field by reflection after connecting and again in a Finally, so no view loaded from
' one test's database is read by another. The bin-type IDs are found through clsParamVar.GetID by
' their NumField1 value.
Partial Public Class WarehouseScreenJobsTests

    ''' <summary>clsBinLocationTypeVar keeps the WMS_BIN_LOCATION_TYPE view for the process; each test has a database of its own.</summary>
    Private Shared Sub ForgetBinLocationTypes()
        ' GetField finds the private shared field dtvData, and SetValue with a Nothing target sets
        ' the static value to Nothing. If the field were renamed, GetField would return Nothing
        ' and this line would throw.
        GetType(clsBinLocationTypeVar).GetField("dtvData", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub AWarehouseHasAWorkInProgressBinOnlyWhenABinOtherThanTheOneEditedIsOfThatType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The view is cleared after connecting, so the first look-up reloads the bin types from
        ' this test's database.
        ForgetBinLocationTypes()
        Try
            Dim lStorageTypeID As Long = clsParamVar.GetID(typConnection, "WMS_BIN_LOCATION_TYPE", BinLocationType.Storage, ManageParameters.ReturnTypes.NumField1)
            Dim lWIPTypeID As Long = clsParamVar.GetID(typConnection, "WMS_BIN_LOCATION_TYPE", BinLocationType.WorkInProgress, ManageParameters.ReturnTypes.NumField1)
            ' Warehouse 1 holds a storage bin and one work-in-progress bin.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [BinTypeID]) VALUES (1, 'A01', @TypeID)", New Hashtable From {{"@TypeID", lStorageTypeID}}))
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [BinTypeID]) VALUES (1, 'WIP', @TypeID)", New Hashtable From {{"@TypeID", lWIPTypeID}}))
            ' The WIP bin's ID is read straight after its insert, before any other insert can
            ' change Identity.
            Dim lWIPBinID As Long = typConnection.dbcConnector.Identity()

            ' With 0 as the bin being edited, the WIP bin counts, so warehouse 1 has one.
            Assert.True(clsBinLocation.IsExistWIPLocation(1, 0, typConnection))
            ' Editing the work-in-progress bin itself: the storage bin is no second one.
            Assert.False(clsBinLocation.IsExistWIPLocation(1, lWIPBinID, typConnection))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Finally clears the view even when an assert fails, so later tests never see this
            ' database's bin types.
            ForgetBinLocationTypes()
        End Try
    End Sub

    <Fact>
    Public Sub ABinTypesFieldsAreReadByItsID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ForgetBinLocationTypes()
        Try
            ' The WIP type row gets FlagField1 = 1, which gives the FlagField1 read below a known
            ' value.
            Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [FlagField1] = 1 WHERE [Param] = 'WMS_BIN_LOCATION_TYPE' AND [NumField1] = @Type", New Hashtable From {{"@Type", CInt(BinLocationType.WorkInProgress)}}))
            Dim lWIPTypeID As Long = clsParamVar.GetID(typConnection, "WMS_BIN_LOCATION_TYPE", BinLocationType.WorkInProgress, ManageParameters.ReturnTypes.NumField1)

            ' Field values come back as strings; the WIP type's NumField1 reads as "5".
            Assert.Equal("5", clsBinLocationTypeVar.GetFieldValue(lWIPTypeID, ManageParameters.ReturnTypes.NumField1, typConnection))
            Assert.Equal("1", clsBinLocationTypeVar.GetFieldValue(lWIPTypeID, ManageParameters.ReturnTypes.FlagField1, typConnection))
            ' An ID with no bin type gives an empty string, and the empty history below shows no
            ' error is raised.
            Assert.Equal("", clsBinLocationTypeVar.GetFieldValue(0, ManageParameters.ReturnTypes.NumField1, typConnection))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ForgetBinLocationTypes()
        End Try
    End Sub

End Class
