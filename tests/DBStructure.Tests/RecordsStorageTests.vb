''' <summary>Records storage (RMS) jobs on the stand-in database: records with their contents and actions, storage units.</summary>
Public Class RecordsStorageTests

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
