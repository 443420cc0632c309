''' <summary>Records storage (RMS) jobs: a record's grid lines, putaway, look-ups, storage units and transfers.</summary>
Public Class RecordsStorageMovementAndEditTests

    ''' <summary>
    ''' Builds a record at warehouse 2, location 5, turns the status enum into its database ID on
    ''' this connection, and asserts the insert. It returns the same object, which now holds the ID
    ''' that callers pass as ParentID. A ParentID of 0 makes a top-level record.
    ''' </summary>
    Private Shared Function AddRecord(typConnection As clsConnectionVars, sTitle As String, lParentID As Long, eStatus As eRMS_RecordCurStatus) As cls_RMS_Records
        ' Later tests depend on warehouse 2 and location 5. The putaway test expects an
        ' already-stored file to stay at location 5, and the transfer tests start their moves from
        ' warehouse 2, location 5.
        Dim typRecord As New cls_RMS_Records With {.Title = sTitle, .ParentID = lParentID, .WarehouseID = 2, .LocationID = 5,
            .CurStatusID = clsRMS_RecordStatusVar.GetCurStatusID(eStatus, typConnection)}
        Assert.True(clsRMS_Records.InsertRMS_Records(typRecord, typConnection))
        Return typRecord
    End Function

    <Fact>
    Public Sub ARecordsGridLinesReplaceItsContentsAndActionsAndALineIsEditedAlone()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typRecord As cls_RMS_Records = AddRecord(typConnection, "Lease 2019", 0, eRMS_RecordCurStatus.Receipted)
        ' The grid lines have no RecordID. The Save*_Lines calls take the record ID from typRecord
        ' when they write them.
        typRecord.Contents = {New cls_RMS_Contents With {.Description = "Lease", .Quantity = 1, .Active = 1},
                              New cls_RMS_Contents With {.Description = "Plan", .Quantity = 2, .Active = 1}}
        typRecord.Actions = {New cls_RMS_Actions With {.ActionID = 7, .ScheduledDate = Today.AddYears(7), .Comments = "Destroy"}}

        Assert.True(clsRMS_Contents.SaveRMS_Contents_Lines(typRecord, typConnection))
        Assert.True(clsRMS_Actions.SaveRMS_Actions_Lines(typRecord, typConnection))

        Dim dvwContents As DataView = clsRMS_Contents.GetRMS_Contents_Lines(typRecord.ID, typConnection)
        ' The lines come back as Lease then Plan, the order in which they were given.
        Assert.Equal({"Lease", "Plan"}, dvwContents.Cast(Of DataRowView).Select(Function(r) CStr(r("Description"))).ToArray())
        Assert.Equal("Destroy", CStr(clsRMS_Actions.GetRMS_Actions_Lines(typRecord.ID, typConnection)(0)("Comments")))
        ' A line inserted on its own needs RecordID set by hand, unlike the grid save above.
        Dim typLine As New cls_RMS_Contents With {.RecordID = typRecord.ID, .Description = "Map", .Quantity = 1, .Active = 1}
        Assert.True(clsRMS_Contents.InsertRMS_Contents(typLine, typConnection))
        ' The line is re-read so it carries its stored ID. The update below and the read by ID at
        ' the end both depend on that ID.
        typLine = clsRMS_Contents.GetRMS_Contents(" WHERE [RMS_Contents].[Description] = 'Map'", typConnection)
        typLine.Quantity = 4
        Assert.True(clsRMS_Contents.UpdateRMS_Contents(typLine, typConnection))
        Dim typAction As New cls_RMS_Actions With {.RecordID = typRecord.ID, .ActionID = 8, .ScheduledDate = Today.AddYears(1), .Comments = "Review"}
        Assert.True(clsRMS_Actions.InsertRMS_Actions(typAction, typConnection))
        typAction = clsRMS_Actions.GetRMS_Actions(" WHERE [RMS_Actions].[Comments] = 'Review'", typConnection)
        typAction.Comments = "Review again"
        Assert.True(clsRMS_Actions.UpdateRMS_Actions(typAction, typConnection))

        ' The count is three: the two grid lines plus Map. The single insert added to the grid
        ' lines and did not replace them.
        Assert.Equal(3, clsRMS_Contents.GetRMS_Contents_Lines(typRecord.ID, typConnection).Count)
        Assert.Equal(4, CInt(clsRMS_Contents.GetRMS_Contents(typLine.ID, typConnection).Quantity))
        Assert.Equal("Review again", clsRMS_Actions.GetRMS_Actions(typAction.ID, typConnection).Comments)
        ' Saving an empty action array removes every action line for the record. That includes
        ' "Review again", which was inserted on its own, so the grid save replaces the full set.
        typRecord.Actions = {}
        Assert.True(clsRMS_Actions.SaveRMS_Actions_Lines(typRecord, typConnection))
        Assert.Equal(0, clsRMS_Actions.GetRMS_Actions_Lines(typRecord.ID, typConnection).Count)
        ' Every test ends by requiring an empty message history, so a call that returns True but
        ' logs a message still fails the test.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PuttingAwayABoxPutsAwayTheReceiptedFilesInItToo()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBox As cls_RMS_Records = AddRecord(typConnection, "Box 1", 0, eRMS_RecordCurStatus.Receipted)
        Dim typFile As cls_RMS_Records = AddRecord(typConnection, "File A", typBox.ID, eRMS_RecordCurStatus.Receipted)
        ' File B is already in storage, so it should not take part in the box's putaway.
        Dim typStored As cls_RMS_Records = AddRecord(typConnection, "File B", typBox.ID, eRMS_RecordCurStatus.InStorage)
        Dim lPutAwayID As Long = clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.PutAway, typConnection)
        ' Only File A counts: it is receipted, while File B is in storage.
        Assert.Equal(1, clsRMS_Records.CountDescendantsForPutAway(typBox.ID, typConnection))

        ' PutawayDescendants = True makes the box's move to location 9 and the PutAway status
        ' apply to its receipted children. PrevRecStatusID is the box's status as AddRecord set
        ' it.
        Assert.True(clsRMS_Process.Insert_PutawayRecords(New cls_RMS_StatusUpdate With {.RecordID = typBox.ID, .WarehouseID = 2, .LocationID = 9, .RecStatusID = lPutAwayID,
            .PrevRecStatusID = typBox.CurStatusID, .TransactionType = eRMS_TransactionType.PutAway, .PutawayDescendants = True, .PickPutawayType = eRMS_PickPutawayType.Putaway}, typConnection))

        Assert.Equal(lPutAwayID, clsRMS_Records.GetRMS_Records(typBox.ID, typConnection).CurStatusID)
        Assert.Equal(9L, clsRMS_Records.GetRMS_Records(typFile.ID, typConnection).LocationID)
        Assert.Equal(lPutAwayID, clsRMS_Records.GetRMS_Records(typFile.ID, typConnection).CurStatusID)
        ' File B keeps location 5, so children already in storage are left where they are.
        Assert.Equal(5L, clsRMS_Records.GetRMS_Records(typStored.ID, typConnection).LocationID)
        ' The carried child also gets its own pick/putaway row of type Putaway.
        Assert.Equal(eRMS_PickPutawayType.Putaway, clsRMS_PickPutaway.GetRMS_PickPutaway(" WHERE [RecordID] = " & typFile.ID, typConnection).PickPutAwayType)
        ' The count drops to 0 because File A is no longer receipted after the putaway.
        Assert.Equal(0, clsRMS_Records.CountDescendantsForPutAway(typBox.ID, typConnection))
        Dim lInStorageID As Long = clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.InStorage, typConnection)
        ' In the second stage, PrevRecStatusID must be the PutAway ID the box now holds. The call
        ' moves the box to location 12 and sets its status to InStorage.
        Assert.True(clsRMS_Process.UpdateRMS_Records_StatusForPutAway(New cls_RMS_StatusUpdate With {.RecordID = typBox.ID, .WarehouseID = 2, .LocationID = 12, .RecStatusID = lInStorageID,
            .PrevRecStatusID = lPutAwayID, .TransactionType = eRMS_TransactionType.PutAwayProcess}, typConnection))
        Assert.Equal(12L, clsRMS_Records.GetRMS_Records(typBox.ID, typConnection).LocationID)
        Assert.Equal(lInStorageID, clsRMS_Records.GetRMS_Records(typBox.ID, typConnection).CurStatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SigningOutAPickedBoxSignsOutTheFilesReservedWithIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBox As cls_RMS_Records = AddRecord(typConnection, "Box 1", 0, eRMS_RecordCurStatus.Picked)
        Dim typFile As cls_RMS_Records = AddRecord(typConnection, "File A", typBox.ID, eRMS_RecordCurStatus.Picked)
        ' The reservation insert uses these criteria: lParentID is the box, the window runs from
        ' today to three days on, and both status IDs are looked up once and reused below.
        Dim typCriteria As New cls_RMS_ReservationSearchCriteria With {.lParentID = typBox.ID, .dteFromDate = Today, .dteToDate = Today.AddDays(3),
            .lResStatusID_Active = clsRMS_ReservationStatusVar.GetStatusID(eRMS_ReservationStatus.Active, typConnection),
            .lResStatusID_SignedOut = clsRMS_ReservationStatusVar.GetStatusID(eRMS_ReservationStatus.SignedOut, typConnection)}
        ' A parent reservation on the box also creates a reservation for the file. The check on
        ' the file's reservation status near the end reads that row.
        Assert.True(clsRMS_Reservations.InsertRMS_Reservations(New cls_RMS_Reservations With {.RecordID = typBox.ID, .FromDate = Today, .ToDate = Today.AddDays(3),
            .ReservedByID = 4, .StatusID = typCriteria.lResStatusID_Active, ._IsParentReservation = True}, typCriteria, typConnection))
        ' Only the box's reservation has the box's RecordID, so its ID is the parent reservation
        ' ID.
        Dim lParentResID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [RMS_Reservations] WHERE [RecordID] = " & typBox.ID).Tables(0).Rows(0)(0))
        Dim lSignedOutID As Long = clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.SignedOut, typConnection)
        ' Pointing the file's ReservationID at the parent reservation is what ties the file to
        ' that reservation for the checks and signout below.
        typFile.ReservationID = lParentResID
        Assert.True(clsRMS_Records.UpdateRMS_Records(typFile, typConnection))
        ' A file picked under the reservation is fit to sign out from its own warehouse, not from another.
        Assert.False(clsRMS_Process.CheckDescendantStatus(New cls_RMS_StatusUpdate With {.WarehouseID = 2, .ParentResID = lParentResID, .RecStatusID = lSignedOutID}, typConnection))
        ' The file sits in warehouse 2 from AddRecord, so a signout from warehouse 3 makes the
        ' check return True.
        Assert.True(clsRMS_Process.CheckDescendantStatus(New cls_RMS_StatusUpdate With {.WarehouseID = 3, .ParentResID = lParentResID, .RecStatusID = lSignedOutID}, typConnection))

        ' With ProcessDescendants = True, one call signs out the box and its file. It copies
        ' SignoutID 4 to the file and moves the file's reservation to the SignedOut status.
        Assert.True(clsRMS_Process.UpdateRMS_Records_Status(New cls_RMS_StatusUpdate With {.RecordID = typBox.ID, .ReservationID = lParentResID, .ParentResID = lParentResID,
            .WarehouseID = 2, .SignoutID = 4, .DueDate = Today.AddDays(3), .RecStatusID = lSignedOutID, .ResStatusID = typCriteria.lResStatusID_SignedOut,
            .TransactionType = eRMS_TransactionType.Signout, .ProcessDescendants = True}, typConnection))

        Dim typReadFile As cls_RMS_Records = clsRMS_Records.GetRMS_Records(typFile.ID, typConnection)
        Assert.Equal(lSignedOutID, clsRMS_Records.GetRMS_Records(typBox.ID, typConnection).CurStatusID)
        Assert.Equal(lSignedOutID, typReadFile.CurStatusID)
        Assert.Equal(4L, typReadFile.SignoutID)
        Assert.Equal(typCriteria.lResStatusID_SignedOut, clsRMS_Reservations.GetRMS_Reservations(" WHERE [RecordID] = " & typFile.ID, typConnection).StatusID)
        ' After the signout, exactly two transaction rows carry either of these two type codes.
        Assert.Equal(2, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [RMS_Transactions] WHERE [TransactionType] IN (10, 110)").Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ARecordIsKnownByItsReferenceItsParentAndALockHeldOnAFileInIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The box is inserted directly rather than through AddRecord, so it has no parent, and
        ' REF-9 is its reference.
        Dim typBox As New cls_RMS_Records With {.Title = "Box 1", .Reference = "REF-9"}
        Assert.True(clsRMS_Records.InsertRMS_Records(typBox, typConnection))
        Dim typFile As cls_RMS_Records = AddRecord(typConnection, "File A", typBox.ID, eRMS_RecordCurStatus.Receipted)
        ' The user row is added by hand so the lock below has a holder; "Anna" is stored as both
        ' Username and Name.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES (@Name, @Name)", New Hashtable From {{"@Name", "Anna"}}))
        Dim lUserID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT MAX([ID]) FROM [User]").Tables(0).Rows(0)(0))
        ' The lock is placed on the file, not the box, with the same RefTypeID 3 that the checks
        ' below pass.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [RecordLock] ([ReferenceID], [RefTypeID], [UserID]) VALUES (@RecordID, 3, @UserID)",
            New Hashtable From {{"@RecordID", typFile.ID}, {"@UserID", lUserID}}))
        Dim sUser As String = ""

        ' With no record excluded, a reference already stored gives True.
        Assert.True(clsRMS_Records.CheckReference("REF-9", typConnection))
        ' Passing the box's own ID excludes it, so a record keeping its own reference during an
        ' edit is not reported.
        Assert.False(clsRMS_Records.CheckReference("REF-9", typConnection, typBox.ID))
        Assert.True(clsRMS_Records.HasParent(typFile.ID, typConnection))
        Assert.False(clsRMS_Records.HasParent(typBox.ID, typConnection))
        ' Checking the box finds the lock on its child File A and returns the holder's name
        ' through sUser.
        Assert.True(clsRMS_Records.CheckDescendantRecordLocks(New cls_RecordLock With {.ReferenceID = typBox.ID, .RefTypeID = 3}, sUser, typConnection))
        Assert.Equal("Anna", sUser)
        ' Checking the file itself gives False even though the file holds the lock. It has no
        ' descendants, and its own lock is not counted.
        Assert.False(clsRMS_Records.CheckDescendantRecordLocks(New cls_RecordLock With {.ReferenceID = typFile.ID, .RefTypeID = 3}, sUser, typConnection))
        ' A record with no stored image gives Nothing.
        Assert.Null(clsRMS_Records.GetImage(typBox.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStorageUnitEditedKeepsItsCarriagesAndUnlockingReopensIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Carriages = 2 matches the two lines added below, numbered 1 and 2, with aisle numbers
        ' equal to the carriage numbers.
        Dim typUnit As New cls_RMS_StorageUnit With {.Code = "MOB1", .Description = "Mobile shelving", .WarehouseID = 2, .Carriages = 2}
        For nCarriage As Integer = 1 To 2
            typUnit.StorageUnitLines.Add(New cls_RMS_StorageUnitLines With {.CarriageNo = nCarriage, .AisleNo = nCarriage})
        Next
        Assert.True(clsRMS_StorageUnit.InsertRMS_StorageUnit(typUnit, typConnection))
        ' A process call with pick ID 0 still locks the unit, which raises LockedCount to 1.
        Assert.True(clsRMS_PickPutaway.PickPutawayProcess(0, typUnit.ID, 1, typConnection))
        Assert.Equal(1, clsRMS_StorageUnit.GetRMS_StorageUnit(typUnit.ID, typConnection).LockedCount)

        ' The edit below changes only the description. Reading carriage 2 back afterwards shows
        ' the unit update left its carriage lines in place.
        typUnit = clsRMS_StorageUnit.GetRMS_StorageUnit(typUnit.ID, typConnection)
        typUnit.Description = "Mobile shelving, east"
        Assert.True(clsRMS_StorageUnit.UpdateRMS_StorageUnit(typUnit, typConnection))
        ' Unlocking resets LockedCount to 0, as the read below confirms.
        Assert.True(clsRMS_StorageUnit.UnlockStorageUnit(typUnit.ID, typConnection))

        Dim typRead As cls_RMS_StorageUnit = clsRMS_StorageUnit.GetRMS_StorageUnit(typUnit.ID, typConnection)
        Assert.Equal("Mobile shelving, east", typRead.Description)
        Assert.Equal(0, typRead.LockedCount)
        ' Carriages can be found by unit code and carriage number, or by unit ID and carriage
        ' number. The next assertion shows that both lookups give the same row.
        Dim typCarriage As cls_RMS_StorageUnitLines = clsRMS_StorageUnitLines.GetRMS_StorageUnitLines("MOB1", 2, eRMS_CarriageType.Undefined, typConnection)
        Assert.Equal(2, typCarriage.AisleNo)
        Assert.Equal(typCarriage.ID, clsRMS_StorageUnitLines.GetRMS_StorageUnitLines(typUnit.ID, 2, eRMS_CarriageType.Undefined, typConnection).ID)
        typCarriage.AisleNo = 3
        Assert.True(clsRMS_StorageUnitLines.UpdateRMS_StorageUnitLines(typCarriage, typConnection))
        Assert.Equal(3, clsRMS_StorageUnitLines.GetRMS_StorageUnitLines(typCarriage.ID, typConnection).AisleNo)
        ' A carriage inserted on its own is stored and found as number 3, even though the unit was
        ' saved with Carriages = 2.
        Assert.True(clsRMS_StorageUnitLines.InsertRMS_StorageUnitLines(New cls_RMS_StorageUnitLines With {.StorageUnitID = typUnit.ID, .CarriageNo = 3, .AisleNo = 4}, typConnection))
        Assert.Equal(4, clsRMS_StorageUnitLines.GetRMS_StorageUnitLines(typUnit.ID, 3, eRMS_CarriageType.Undefined, typConnection).AisleNo)
        ' CarriageAvailable gives the same value as the Available field of the carriage row read
        ' earlier.
        Assert.Equal(typCarriage.Available, clsRMS_StorageUnitLines.CarriageAvailable(typCarriage.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnOpenTransferIsFoundForItsRecordAndCompletingItMovesTheRecord()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBox As cls_RMS_Records = AddRecord(typConnection, "Box 1", 0, eRMS_RecordCurStatus.InStorage)
        ' CurStatusID and PrevStatusID both take the box's InStorage status, so the transfer
        ' itself does not change the record's status.
        Dim typTransfer As New cls_RMS_Transfers With {.RecordID = typBox.ID, .OldWarehouseID = 2, .NewWarehouseID = 3, .OldLocationID = 5, .NewLocationID = 9,
            .TransferDate = Today, .Status = eRMS_TransferStatus.PickTransfer, .CurStatusID = typBox.CurStatusID, .PrevStatusID = typBox.CurStatusID}
        Assert.True(clsRMS_Transfers.InsertRMS_Transfers(typTransfer, typConnection))

        Dim typCurrent As cls_RMS_Transfers = clsRMS_Transfers.GetCurrentTransfer(typBox.ID, typConnection)
        Assert.NotEqual(0L, typCurrent.ID)
        ' Completing needs three fields set together: the Completed status, a CompletionDate and
        ' the TfrComplete transaction type. With those set, the update moves the record to
        ' warehouse 3, location 9.
        typCurrent.Status = eRMS_TransferStatus.Completed
        typCurrent.CompletionDate = Today
        typCurrent._TransactionType = eRMS_TransactionType.TfrComplete
        Assert.True(clsRMS_Transfers.UpdateRMS_Transfers(typCurrent, typConnection))

        ' Once the transfer is completed, GetCurrentTransfer returns an object whose ID is 0
        ' rather than Nothing, which is why .ID can be read directly.
        Assert.Equal(0L, clsRMS_Transfers.GetCurrentTransfer(typBox.ID, typConnection).ID)
        Assert.Equal(eRMS_TransferStatus.Completed, clsRMS_Transfers.GetRMS_Transfers(typCurrent.ID, typConnection).Status)
        Assert.Equal(3L, clsRMS_Records.GetRMS_Records(typBox.ID, typConnection).WarehouseID)
        Assert.Equal(9L, clsRMS_Records.GetRMS_Records(typBox.ID, typConnection).LocationID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CompletingATransferWithItsDescendantsMovesTheFilesInTheBoxToo()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBox As cls_RMS_Records = AddRecord(typConnection, "Box 1", 0, eRMS_RecordCurStatus.InStorage)
        Dim typFile As cls_RMS_Records = AddRecord(typConnection, "File A", typBox.ID, eRMS_RecordCurStatus.InStorage)
        ' Descendants = SameLocAsParent is stored on the transfer, so the children go to the
        ' parent's new warehouse and location.
        Assert.True(clsRMS_Transfers.InsertRMS_Transfers(New cls_RMS_Transfers With {.RecordID = typBox.ID, .OldWarehouseID = 2, .NewWarehouseID = 3, .OldLocationID = 5, .NewLocationID = 9,
            .TransferDate = Today, .Status = eRMS_TransferStatus.PickTransfer, .Descendants = eRMS_TransferComplete.SameLocAsParent, .CurStatusID = typBox.CurStatusID, .PrevStatusID = typBox.CurStatusID}, typConnection))

        Dim typCurrent As cls_RMS_Transfers = clsRMS_Transfers.GetCurrentTransfer(typBox.ID, typConnection)
        typCurrent.Status = eRMS_TransferStatus.Completed
        typCurrent.CompletionDate = Today
        ' CurStatusID is set again from the box before the update, so the completion keeps the
        ' records in their current status.
        typCurrent.CurStatusID = typBox.CurStatusID
        typCurrent._TransactionType = eRMS_TransactionType.TfrComplete
        ' _DescendentCompletion = True, together with the stored Descendants setting, makes the
        ' update move File A to warehouse 3, location 9.
        typCurrent._DescendentCompletion = True
        Assert.True(clsRMS_Transfers.UpdateRMS_Transfers(typCurrent, typConnection))

        Assert.Equal(3L, clsRMS_Records.GetRMS_Records(typFile.ID, typConnection).WarehouseID)
        Assert.Equal(9L, clsRMS_Records.GetRMS_Records(typFile.ID, typConnection).LocationID)
        ' The file's move is logged as the descendant kind of the completion.
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [RMS_Transactions] WHERE [RecordID] = " & typFile.ID & " AND [TransactionType] = " & (eRMS_TransactionType.TfrComplete + 100)).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APickRequestAddedAloneIsEditedInPlace()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The pick row is stored on its own. No record with ID 4 is created here.
        Assert.True(clsRMS_PickPutaway.InsertRMS_PickPutaway(New cls_RMS_PickPutaway With {.RecordID = 4, .PickPutAwayType = eRMS_PickPutawayType.Reservation, .PickTypeID = 6,
            .Status = eRMS_PickPutawayStatus.Open, .RecStatusID = 3}, typConnection))

        Dim typPick As cls_RMS_PickPutaway = clsRMS_PickPutaway.GetRMS_PickPutaway(" WHERE [RecordID] = 4", typConnection)
        typPick.Status = eRMS_PickPutawayStatus.Complete
        ' The update writes the whole object that was re-read above, so fields not changed here
        ' keep their stored values.
        Assert.True(clsRMS_PickPutaway.UpdateRMS_PickPutaway(typPick, typConnection))

        Dim typRead As cls_RMS_PickPutaway = clsRMS_PickPutaway.GetRMS_PickPutaway(typPick.ID, typConnection)
        Assert.Equal(eRMS_PickPutawayStatus.Complete, typRead.Status)
        ' PickTypeID 6 is still there after the status edit.
        Assert.Equal(6L, typRead.PickTypeID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ARecordsStatusIsNamedAndKnownAgainFromItsID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Status IDs come from the database through their enums, so the test holds no fixed IDs.
        Dim lPickedID As Long = clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picked, typConnection)
        Dim lOpenID As Long = clsRMS_RecordStatusVar.GetActStatusID(eRMS_RecordActStatus.Open, typConnection)

        Assert.Equal("Picked", clsRMS_RecordStatusVar.GetValue_Cur(eRMS_RecordCurStatus.Picked, typConnection))
        Assert.Equal("Open", clsRMS_RecordStatusVar.GetValue_Act(eRMS_RecordActStatus.Open, typConnection))
        ' Going from an ID back to an enum returns the value the ID was looked up from.
        Assert.Equal(eRMS_RecordCurStatus.Picked, clsRMS_RecordStatusVar.GetEnumValue_Cur(lPickedID, typConnection))
        Assert.Equal(eRMS_RecordActStatus.Open, clsRMS_RecordStatusVar.GetEnumValue_Act(lOpenID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASubAssetLinkAddedAloneIsEditedInPlace()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The link is identified by its parent and asset pair, 11 and 12; no asset rows are
        ' created.
        Dim typLink As New cls_AMS_SubAsset With {.ParentID = 11, .AssetID = 12, .SubAssetNo = "S7", .AddedDate = Today}
        Assert.True(clsSubAsset.InsertSubAsset(typLink, typConnection))

        ' Reading by the (parent, asset) pair fills in the link's ID, which the read by ID below
        ' uses.
        typLink = clsSubAsset.GetSubAsset(11, 12, typConnection)
        ' A removal is recorded by setting RemovedDate and turning Active to No, without deleting
        ' the row.
        typLink.RemovedDate = Today.AddDays(1)
        typLink.Active = DBConnector.YesNoType.No
        Assert.True(clsSubAsset.UpdateSubAsset(typLink, typConnection))

        Dim typRead As cls_AMS_SubAsset = clsSubAsset.GetSubAsset(typLink.ID, typConnection)
        Assert.Equal("S7", typRead.SubAssetNo)
        Assert.Equal(Today.AddDays(1), typRead.RemovedDate)
        Assert.Equal(DBConnector.YesNoType.No, typRead.Active)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWarehouseTargetAddedAloneIsEditedAndListedForItsWarehouse()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both targets are for month 3, so only the warehouse filter tells them apart. .Single()
        ' below fails if the filter matches more than one row.
        Assert.True(clsWarehouseTargets.InsertWMS_WarehouseTargets(New cls_WMS_WarehouseTargets With {.WarehouseID = 2, .TargetMonth = 3, .StoreTarget = 5000}, typConnection))
        Assert.True(clsWarehouseTargets.InsertWMS_WarehouseTargets(New cls_WMS_WarehouseTargets With {.WarehouseID = 3, .TargetMonth = 3, .StoreTarget = 900}, typConnection))

        Dim typTarget As cls_WMS_WarehouseTargets = clsWarehouseTargets.GetWMS_WarehouseTargetsList(" WHERE [WarehouseID] = 2", typConnection).Single()
        typTarget.StoreTarget = 6000
        ' ItemsPerTxn holds fractions: 2.5 reads back unchanged.
        typTarget.ItemsPerTxn = 2.5
        Assert.True(clsWarehouseTargets.UpdateWMS_WarehouseTargets(typTarget, typConnection))

        Dim typRead As cls_WMS_WarehouseTargets = clsWarehouseTargets.GetWMS_WarehouseTargetsList(" WHERE [WarehouseID] = 2", typConnection).Single()
        Assert.Equal(6000.0, typRead.StoreTarget)
        Assert.Equal(2.5, typRead.ItemsPerTxn)
        ' Warehouse 3 keeps its 900, so the update touched only the edited row.
        Assert.Equal(900.0, clsWarehouseTargets.GetWMS_WarehouseTargetsList(" WHERE [WarehouseID] = 3", typConnection).Single().StoreTarget)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
