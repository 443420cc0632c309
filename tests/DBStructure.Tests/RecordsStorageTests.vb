''' <summary>Records storage (RMS) jobs on the stand-in database: records with their contents and actions, storage units.</summary>
Public Class RecordsStorageTests

    <Fact>
    Public Sub AnAddedRecordIsNumberedFoundByItsNumberAndEachSaveIsLogged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        TestDatabase.AddAutoNumber(typConnection, "RMS_RECORD", "RMS_Records", "RecordNo", "RR")
        Dim typRecord As New cls_RMS_Records With {.Title = "Lease 2019", .Subject = "Leases", .WarehouseID = 2, .LocationID = 5, .Description = "Signed lease"}
        typRecord.Contents = {New cls_RMS_Contents With {.Description = "Original lease", .Quantity = 1, .Active = 1}}
        typRecord.Actions = {New cls_RMS_Actions With {.ActionID = 7, .ScheduledDate = Today.AddYears(7), .Comments = "Destroy"}}

        Assert.True(clsRMS_Records.InsertRMS_Records(typRecord, typConnection))
        Dim typRead As cls_RMS_Records = clsRMS_Records.GetRecord("RR0001", typConnection)

        Assert.Equal("RR0001", typRecord.RecordNo)
        Assert.Equal("Lease 2019", typRead.Title)
        Assert.Equal(5L, typRead.LocationID)
        Assert.True(clsRMS_Records.IsExist_RecordNo("RR0001", typConnection))
        Assert.Equal("Original lease", clsRMS_Contents.GetRMS_Contents(" WHERE [RecordID] = " & typRecord.ID, typConnection).Description)
        Assert.Equal("Destroy", clsRMS_Actions.GetRMS_Actions(" WHERE [RecordID] = " & typRecord.ID, typConnection).Comments)
        typRecord.Title = "Lease 2019 (signed)"
        Assert.True(clsRMS_Records.UpdateRMS_Records(typRecord, typConnection))
        Assert.Equal("Lease 2019 (signed)", clsRMS_Records.GetRecord("RR0001", typConnection).Title)
        Assert.Equal("Original lease", clsRMS_Contents.GetRMS_Contents(" WHERE [RecordID] = " & typRecord.ID, typConnection).Description)
        Assert.Equal(2, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [RMS_Transactions] WHERE [RecordID] = " & typRecord.ID).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStorageUnitIsSavedWithItsCarriagesAndItsCodeIsTaken()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typUnit As New cls_RMS_StorageUnit With {.Code = "MOB1", .Description = "Mobile shelving", .WarehouseID = 2, .Carriages = 2, .RemotePort = 4001}
        For nCarriage As Integer = 1 To 2
            typUnit.StorageUnitLines.Add(New cls_RMS_StorageUnitLines With {.CarriageNo = nCarriage, .AisleNo = nCarriage})
        Next

        Assert.True(clsRMS_StorageUnit.InsertRMS_StorageUnit(typUnit, typConnection))
        Dim typRead As cls_RMS_StorageUnit = clsRMS_StorageUnit.GetRMS_StorageUnit(typUnit.ID, typConnection)

        Assert.Equal("Mobile shelving", typRead.Description)
        Assert.Equal(4001, typRead.RemotePort)
        Assert.Equal(2, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [RMS_StorageUnitLines] WHERE [StorageUnitID] = " & typUnit.ID).Tables(0).Rows.Count)
        Assert.True(clsRMS_StorageUnit.IsExist_StorageUnit("MOB1", 0, typConnection))
        Assert.False(clsRMS_StorageUnit.IsExist_StorageUnit("MOB1", typUnit.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
