''' <summary>Records storage (RMS) jobs on the stand-in database: records with their contents and actions, storage units.</summary>
Public Class RecordsStorageTests

    <Fact>
    Public Sub AnAddedRecordIsNumberedFoundByItsNumberAndEachSaveIsLogged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typRecord As New cls_RMS_Records With {.Title = "Lease 2019", .Subject = "Leases", .WarehouseID = 2, .LocationID = 5, .Description = "Signed lease"}
        typRecord.Contents = {New cls_RMS_Contents With {.Description = "Original lease", .Quantity = 1, .Active = 1}}
        typRecord.Actions = {New cls_RMS_Actions With {.ActionID = 7, .ScheduledDate = Today.AddYears(7), .Comments = "Destroy"}}

        ' The insert also saves the Contents and Actions arrays under the new record's ID, as the
        ' two reads by RecordID below confirm. It also fills in RecordNo on typRecord.
        Assert.True(clsRMS_Records.InsertRMS_Records(typRecord, typConnection))
        Dim typRead As cls_RMS_Records = clsRMS_Records.GetRecord("RR0001", typConnection)

        Assert.Equal("RR0001", typRecord.RecordNo)
        Assert.Equal("Lease 2019", typRead.Title)
        Assert.Equal(5L, typRead.LocationID)
        Assert.True(clsRMS_Records.IsExist_RecordNo("RR0001", typConnection))
        Assert.Equal("Original lease", clsRMS_Contents.GetRMS_Contents(" WHERE [RecordID] = " & typRecord.ID, typConnection).Description)
        Assert.Equal("Destroy", clsRMS_Actions.GetRMS_Actions(" WHERE [RecordID] = " & typRecord.ID, typConnection).Comments)
        typRecord.Title = "Lease 2019 (signed)"
        ' The update changes the title and keeps the stored contents line, as the read that
        ' follows confirms.
        Assert.True(clsRMS_Records.UpdateRMS_Records(typRecord, typConnection))
        Assert.Equal("Lease 2019 (signed)", clsRMS_Records.GetRecord("RR0001", typConnection).Title)
        Assert.Equal("Original lease", clsRMS_Contents.GetRMS_Contents(" WHERE [RecordID] = " & typRecord.ID, typConnection).Description)
        ' The insert and the update each log one transaction row for the record, giving two.
        Assert.Equal(2, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [RMS_Transactions] WHERE [RecordID] = " & typRecord.ID).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStorageUnitIsSavedWithItsCarriagesAndItsCodeIsTaken()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' RemotePort is saved and read back as 4001. The two carriage lines get their
        ' StorageUnitID from the unit insert.
        Dim typUnit As New cls_RMS_StorageUnit With {.Code = "MOB1", .Description = "Mobile shelving", .WarehouseID = 2, .Carriages = 2, .RemotePort = 4001}
        For nCarriage As Integer = 1 To 2
            typUnit.StorageUnitLines.Add(New cls_RMS_StorageUnitLines With {.CarriageNo = nCarriage, .AisleNo = nCarriage})
        Next

        Assert.True(clsRMS_StorageUnit.InsertRMS_StorageUnit(typUnit, typConnection))
        Dim typRead As cls_RMS_StorageUnit = clsRMS_StorageUnit.GetRMS_StorageUnit(typUnit.ID, typConnection)

        Assert.Equal("Mobile shelving", typRead.Description)
        Assert.Equal(4001, typRead.RemotePort)
        Assert.Equal(2, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [RMS_StorageUnitLines] WHERE [StorageUnitID] = " & typUnit.ID).Tables(0).Rows.Count)
        ' IsExist_StorageUnit takes an ID to leave out of the check. With 0 nothing is left out,
        ' so MOB1 is reported as taken.
        Assert.True(clsRMS_StorageUnit.IsExist_StorageUnit("MOB1", 0, typConnection))
        ' Leaving out the unit's own ID means saving the unit under its own code is not a clash.
        Assert.False(clsRMS_StorageUnit.IsExist_StorageUnit("MOB1", typUnit.ID, typConnection))
        ' The first carriage's bins are handed to the second.
        Dim lCarriageIDs() As Long = typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [RMS_StorageUnitLines] ORDER BY [CarriageNo]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray()
        ' The bin row is tied to carriage 1 by direct SQL, so there is something for
        ' MoveBinLocations to move.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [RMS_CarriageID]) VALUES (2, 'M-01', @CarriageID)", New Hashtable From {{"@CarriageID", lCarriageIDs(0)}}))
        Assert.True(clsRMS_StorageUnitLines.MoveBinLocations(lCarriageIDs(0), lCarriageIDs(1), typConnection))
        ' This bin is the only row in the table, so row 0 is the one that was moved.
        Assert.Equal(lCarriageIDs(1), CLng(typConnection.dbcConnector.GetDataSet("SELECT [RMS_CarriageID] FROM [WMS_BinLocation]").Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RecordsNestedInEachOtherKnowTheirLevelsAndDescendants()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBox As New cls_RMS_Records With {.Title = "Box 1"}
        Assert.True(clsRMS_Records.InsertRMS_Records(typBox, typConnection))
        Dim typFile As New cls_RMS_Records With {.Title = "File A", .ParentID = typBox.ID}
        Assert.True(clsRMS_Records.InsertRMS_Records(typFile, typConnection))
        Dim typLetter As New cls_RMS_Records With {.Title = "Letter", .ParentID = typFile.ID}
        Assert.True(clsRMS_Records.InsertRMS_Records(typLetter, typConnection))
        Dim typLoose As New cls_RMS_Records With {.Title = "Loose file"}
        Assert.True(clsRMS_Records.InsertRMS_Records(typLoose, typConnection))

        Assert.True(clsRMS_Records.GetRMS_Records(typBox.ID, typConnection)._IsParent)
        Assert.False(clsRMS_Records.GetRMS_Records(typLetter.ID, typConnection)._IsParent)
        ' CountDescendants counts every level below the box: File A and Letter make 2.
        Assert.Equal(2, clsRMS_Records.CountDescendants(typBox.ID, typConnection))
        Assert.Equal(3, clsRMS_Records.GetLevel(typLetter.ID, typConnection))
        ' Counted below the box, File A is 1 level down and Letter is 2, so the deepest descendant
        ' is 2.
        Assert.Equal(2, clsRMS_Records.GetMaxDescLevel(typBox.ID, typConnection))
        ' The deepest level reached under File A is Letter's level 3, counted from the top of the
        ' tree.
        Assert.Equal(3, clsRMS_Records.GetMaxLevel(typFile.ID, typConnection))
        ' The result 4 is Letter's level 3 plus one level for Loose file, which has no
        ' descendants.
        Assert.Equal(4, clsRMS_Records.CheckNewLevel(typLetter.ID, typLoose.ID, typConnection))
        ' Letter lies under the box, so the check gives True. Swapped, the box is not under
        ' Letter, so it gives False.
        Assert.True(clsRMS_Records.ParentIsChild(typBox.ID, typLetter.ID, typConnection))
        Assert.False(clsRMS_Records.ParentIsChild(typLetter.ID, typBox.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACompletedMoveOfABoxMovesTheFilesStoredWithItToo()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lInStorageID As Long = clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.InStorage, typConnection)
        Dim typBox As New cls_RMS_Records With {.Title = "Box 1", .WarehouseID = 2, .LocationID = 5, .CurStatusID = lInStorageID}
        Assert.True(clsRMS_Records.InsertRMS_Records(typBox, typConnection))
        Dim typFile As New cls_RMS_Records With {.Title = "File A", .ParentID = typBox.ID, .WarehouseID = 2, .LocationID = 5, .CurStatusID = lInStorageID}
        Assert.True(clsRMS_Records.InsertRMS_Records(typFile, typConnection))
        ' Old and new warehouse are both 2, so only the location changes, from 5 to 9. Descendants
        ' is set to 1 here, and the file is moved along with the box.
        Dim typTransfer As New cls_RMS_Transfers With {.RecordID = typBox.ID, .OldWarehouseID = 2, .NewWarehouseID = 2, .OldLocationID = 5, .NewLocationID = 9,
            .TransferDate = Today, .CompletionDate = Today, .Status = eRMS_TransferStatus.Completed, .CurStatusID = lInStorageID, .Descendants = 1}

        Assert.True(clsRMS_Transfers.InsertRMS_Transfers(typTransfer, typConnection))

        Assert.Equal(9L, clsRMS_Records.GetRMS_Records(typBox.ID, typConnection).LocationID)
        Assert.Equal(9L, clsRMS_Records.GetRMS_Records(typFile.ID, typConnection).LocationID)
        ' Two transfer rows follow: the box's own and a second for the file that moved with it.
        Assert.Equal(2, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [RMS_Transfers]").Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReservingABoxReservesTheFilesInItAndAnOverlappingRequestClashesWithThem()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBox As New cls_RMS_Records With {.Title = "Box 1"}
        Assert.True(clsRMS_Records.InsertRMS_Records(typBox, typConnection))
        Dim typFile As New cls_RMS_Records With {.Title = "File A", .ParentID = typBox.ID}
        Assert.True(clsRMS_Records.InsertRMS_Records(typFile, typConnection))
        ' The first reservation runs from day 1 to day 3 after today.
        Dim typCriteria As New cls_RMS_ReservationSearchCriteria With {.lRecordID = typBox.ID, .lParentID = typBox.ID, .dteFromDate = Today.AddDays(1), .dteToDate = Today.AddDays(3),
            .lResStatusID_Active = clsRMS_ReservationStatusVar.GetStatusID(eRMS_ReservationStatus.Active, typConnection),
            .lResStatusID_SignedOut = clsRMS_ReservationStatusVar.GetStatusID(eRMS_ReservationStatus.SignedOut, typConnection)}
        Dim typReservation As New cls_RMS_Reservations With {.RecordID = typBox.ID, .FromDate = typCriteria.dteFromDate, .ToDate = typCriteria.dteToDate,
            .ReservedByID = 4, .StatusID = typCriteria.lResStatusID_Active, .ReceiverName = "Legal", ._IsParentReservation = True}

        Assert.True(clsRMS_Reservations.InsertRMS_Reservations(typReservation, typCriteria, typConnection))

        Dim lParentID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [RMS_Reservations] WHERE [RecordID] = " & typBox.ID).Tables(0).Rows(0)(0))
        Dim typChild As cls_RMS_Reservations = clsRMS_Reservations.GetRMS_Reservations(" WHERE [RecordID] = " & typFile.ID, typConnection)
        ' The child reservation points back to the parent through ParentResID and copies the
        ' parent's ReceiverName.
        Assert.Equal(lParentID, typChild.ParentResID)
        Assert.Equal("Legal", typChild.ReceiverName)
        Assert.True(clsRMS_Reservations.GetRMS_Reservations(lParentID, typConnection)._IsParentReservation)
        ' The parent and child reservations each log one transaction, giving two.
        Assert.Equal(2, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [RMS_Transactions] WHERE [ReferenceID] IN (SELECT [ID] FROM [RMS_Reservations])").Tables(0).Rows.Count)
        Dim typLater As New cls_RMS_ReservationSearchCriteria With {.lParentID = typBox.ID, .dteFromDate = Today.AddDays(2), .dteToDate = Today.AddDays(5),
            .lResStatusID_Active = typCriteria.lResStatusID_Active, .lResStatusID_SignedOut = typCriteria.lResStatusID_SignedOut}
        ' A request for days 2 to 5 overlaps the child's days 1 to 3, so the check reports a
        ' clash.
        Assert.True(clsRMS_Reservations.CheckDescendantReservations(typLater, typConnection))
        ' Starting on day 3, the request shares only the child's last day, and the check below
        ' gives False. Ranges that meet at a boundary day do not clash.
        typLater.dteFromDate = Today.AddDays(3)
        Assert.False(clsRMS_Reservations.CheckDescendantReservations(typLater, typConnection))
        ' Exactly one descendant, File A, holds a reservation under this parent.
        Assert.Equal(1, clsRMS_Reservations.CountDescendantsReservations(New cls_RMS_StatusUpdate With {.RecordID = typBox.ID, .ParentResID = lParentID}, typConnection))
        ' File A's parent, the box, holds a reservation, so the file gives True.
        Assert.True(clsRMS_Reservations.CheckParentReservations(typFile.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PickingAReservedBoxQueuesItAndItsFilesAndCompletingOrCancellingSetsTheirStatus()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lInStorageID As Long = clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.InStorage, typConnection)
        Dim typBox As New cls_RMS_Records With {.Title = "Box 1", .WarehouseID = 2, .LocationID = 5, .CurStatusID = lInStorageID}
        Assert.True(clsRMS_Records.InsertRMS_Records(typBox, typConnection))
        Dim typFile As New cls_RMS_Records With {.Title = "File A", .ParentID = typBox.ID, .WarehouseID = 2, .LocationID = 5, .CurStatusID = lInStorageID}
        Assert.True(clsRMS_Records.InsertRMS_Records(typFile, typConnection))
        Dim typCriteria As New cls_RMS_ReservationSearchCriteria With {.lParentID = typBox.ID, .dteFromDate = Today, .dteToDate = Today.AddDays(3),
            .lResStatusID_Active = clsRMS_ReservationStatusVar.GetStatusID(eRMS_ReservationStatus.Active, typConnection),
            .lResStatusID_SignedOut = clsRMS_ReservationStatusVar.GetStatusID(eRMS_ReservationStatus.SignedOut, typConnection)}
        Assert.True(clsRMS_Reservations.InsertRMS_Reservations(New cls_RMS_Reservations With {.RecordID = typBox.ID, .FromDate = Today, .ToDate = Today.AddDays(3),
            .StatusID = typCriteria.lResStatusID_Active, ._IsParentReservation = True}, typCriteria, typConnection))
        Dim lParentResID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [RMS_Reservations] WHERE [RecordID] = " & typBox.ID).Tables(0).Rows(0)(0))
        ' A unit with no carriage lines is enough for the lock and unlock checks below.
        Dim typUnit As New cls_RMS_StorageUnit With {.Code = "MOB1", .WarehouseID = 2, .Carriages = 2}
        Assert.True(clsRMS_StorageUnit.InsertRMS_StorageUnit(typUnit, typConnection))
        Dim lPickingID As Long = clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picking, typConnection)

        ' With ProcessDescendants = True, the file also moves to Picking, receives the parent
        ' reservation ID, and gets its own pick row.
        Assert.True(clsRMS_Process.Insert_PickRecords(New cls_RMS_StatusUpdate With {.RecordID = typBox.ID, .ParentResID = lParentResID, .WarehouseID = 2, .RecStatusID = lPickingID,
            .PrevRecStatusID = lInStorageID, .TransactionType = eRMS_TransactionType.Pick, .ProcessDescendants = True, .PickPutawayType = eRMS_PickPutawayType.Reservation}, typConnection))

        Assert.Equal(lPickingID, clsRMS_Records.GetRMS_Records(typFile.ID, typConnection).CurStatusID)
        Assert.Equal(lParentResID, clsRMS_Records.GetRMS_Records(typFile.ID, typConnection).ReservationID)
        Dim typBoxPick As cls_RMS_PickPutaway = clsRMS_PickPutaway.GetRMS_PickPutaway(" WHERE [RecordID] = " & typBox.ID, typConnection)
        Dim typFilePick As cls_RMS_PickPutaway = clsRMS_PickPutaway.GetRMS_PickPutaway(" WHERE [RecordID] = " & typFile.ID, typConnection)
        ' The file's pick row keeps InStorage, the status it had before picking. When the pick is
        ' cancelled, the file returns to that status.
        Assert.Equal(lInStorageID, typFilePick.RecStatusID)
        ' Processing the box's pick locks the unit, so LockedCount is 1, and moves the pick to
        ' Processing.
        Assert.True(clsRMS_PickPutaway.PickPutawayProcess(typBoxPick.ID, typUnit.ID, 1, typConnection))
        Assert.Equal(1, clsRMS_StorageUnit.GetRMS_StorageUnit(typUnit.ID, typConnection).LockedCount)
        Assert.Equal(eRMS_PickPutawayStatus.Processing, clsRMS_PickPutaway.GetRMS_PickPutaway(typBoxPick.ID, typConnection).Status)
        ' Completing the box's pick sets the box to Picked and the pick to Complete, and leaves
        ' the unit with LockedCount 0.
        Assert.True(clsRMS_PickPutaway.PickPutawayComplete(typBoxPick.ID, eRMS_PickPutawayType.Reservation, typUnit.ID, True, typConnection))
        ' Cancelling the file's pick returns the file to InStorage and clears its ReservationID to
        ' 0.
        Assert.True(clsRMS_PickPutaway.PickPutawayCancel(typFilePick.ID, eRMS_PickPutawayType.Reservation, typFilePick.Status, typUnit.ID, False, typConnection))

        Assert.Equal(clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picked, typConnection), clsRMS_Records.GetRMS_Records(typBox.ID, typConnection).CurStatusID)
        Assert.Equal(lInStorageID, clsRMS_Records.GetRMS_Records(typFile.ID, typConnection).CurStatusID)
        Assert.Equal(0L, clsRMS_Records.GetRMS_Records(typFile.ID, typConnection).ReservationID)
        Assert.Equal(eRMS_PickPutawayStatus.Complete, clsRMS_PickPutaway.GetRMS_PickPutaway(typBoxPick.ID, typConnection).Status)
        Assert.Equal(0, clsRMS_StorageUnit.GetRMS_StorageUnit(typUnit.ID, typConnection).LockedCount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
