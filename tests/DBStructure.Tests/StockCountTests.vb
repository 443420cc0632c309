''' <summary>Warehouse counting on the stand-in database: stocktake status changes, cancelling and counting lines.</summary>
Public Class StockCountTests

    ''' <summary>The shipped STOCKTAKE_STATUS rows (NumField1 = eStocktakeStatus): their Param IDs by status.</summary>
    Friend Shared Function SeedStatuses(typConnection As clsConnectionVars) As Dictionary(Of eStocktakeStatus, Long)
        ' Keyed by the enum, so each status can later be turned into the Param row ID that
        ' Stocktake.StocktakeStatusID actually stores.
        Dim dicStatus As New Dictionary(Of eStocktakeStatus, Long)
        ' Every value of eStocktakeStatus is looked up, so a status added to the enum is looked up
        ' with no change here; two enum names sharing one value would just write the same key
        ' twice.
        For Each eStatus As eStocktakeStatus In [Enum].GetValues(GetType(eStocktakeStatus))
            ' The enum value itself is the number matched against the parameter's NumField1; the
            ' tests then compare StocktakeStatusID with these IDs, never with the raw enum
            ' numbers.
            dicStatus(eStatus) = clsParamVar.GetID(typConnection, "STOCKTAKE_STATUS", eStatus, ManageParameters.ReturnTypes.NumField1)
        Next
        ' Callers index this with dicStatus(eStocktakeStatus.X); a status with no matching row
        ' still gets whatever ID GetID returns for it.
        Return dicStatus
    End Function

    ''' <summary>Seeds a warehouse in a full stocktake holding 10 of product 7 in bin 3, and a stocktake of that bin
    ''' with the given status. Returns {warehouse, batch bin, stocktake, stocktake line} IDs.</summary>
    Private Shared Function SeedStocktake(typConnection As clsConnectionVars, lStatusID As Long) As Long()
        ' VB arrays take an upper bound, so lIDs(3) has four slots, 0 to 3, one for each ID
        ' returned.
        Dim lIDs(3) As Long
        With typConnection.dbcConnector
            ' The warehouse starts flagged InStocktake = 1, so the cancel test can check that
            ' cancelling clears it back to 0.
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description], [InStocktake]) VALUES ('WH1', 'Counted warehouse', 1)"))
            ' Identity must be read straight after each insert, because the next insert replaces
            ' it.
            lIDs(0) = .Identity
            ' This one Hashtable serves both stock inserts below, since each needs only the
            ' warehouse ID.
            Dim colWarehouse As New Hashtable From {{"@WarehouseID", lIDs(0)}}
            ' StocktakeQty starts equal to SOHQty (10) so that a released stocktake is visible as
            ' StocktakeQty dropping to 0.
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([WarehouseID], [ProductID], [BinLocationID], [SOHQty], [StocktakeQty]) VALUES (@WarehouseID, 7, 3, 10, 10)", colWarehouse))
            ' The batch bin is flagged InStockTake = 1, as it would be while a stocktake holds it;
            ' its ID becomes lIDs(1).
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([WarehouseID], [ProductID], [BinLocationID], [SOHQty], [InStockTake]) VALUES (@WarehouseID, 7, 3, 10, 1)", colWarehouse))
            lIDs(1) = .Identity
            ' The status is the only varying input; SnapshotNo is fixed at 'ST1' here, unlike
            ' InsertStocktake, which numbers its own.
            Assert.True(.ExecSQL("INSERT INTO [Stocktake] ([Description], [SnapshotNo], [WarehouseID], [StocktakeStatusID], [IsFullWarehouseStocktake], [DateCreated]) VALUES ('Bin 3', 'ST1', @WarehouseID, @StatusID, 1, GETDATE())", New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@StatusID", lStatusID}}))
            lIDs(2) = .Identity
            ' The line repeats warehouse, bin 3 and product 7 from the stock rows, and the count
            ' tests find it by exactly those three values; CountQty is left unset.
            Assert.True(.ExecSQL("INSERT INTO [StocktakeLine] ([StocktakeID], [WHBatchBinID], [WarehouseID], [BinLocationID], [ProductID], [SOHQty], [PageNo], [LineNo]) VALUES (@StocktakeID, @BinID, @WarehouseID, 3, 7, 10, 1, 1)", New Hashtable From {{"@StocktakeID", lIDs(2)}, {"@BinID", lIDs(1)}, {"@WarehouseID", lIDs(0)}}))
            lIDs(3) = .Identity
        End With
        ' Order is {warehouse, batch bin, stocktake, stocktake line}, so tests use lIDs(2) for the
        ' stocktake and lIDs(3) for its line.
        Return lIDs
    End Function

    Private Shared Function ReadValue(typConnection As clsConnectionVars, sSQL As String, lID As Long) As Decimal
        Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL.Replace("@ID", CStr(lID)))
        ' Takes row 0, column 0 and converts it to Decimal; no row throws, and a NULL value makes
        ' CDec throw, which is why a NULL column is checked another way further down.
        Return CDec(dtsData.Tables(0).Rows(0).Item(0))
    End Function

    <Fact>
    Public Sub CancellingAGeneratedStocktakeReleasesItsStockAndMarksItCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus = SeedStatuses(typConnection)
        Dim lIDs() As Long = SeedStocktake(typConnection, dicStatus(eStocktakeStatus.Generated))

        ' CancelStocktake takes the stocktake ID (lIDs(2)), not the line or warehouse ID.
        Assert.True(clsStocktake.CancelStocktake(lIDs(2), typConnection))

        ' The status is checked as a Param ID, so Cancelled must be found through dicStatus rather
        ' than compared as an enum.
        Assert.Equal(dicStatus(eStocktakeStatus.Cancelled), clsStocktake.GetStocktake(lIDs(2), False, typConnection).StocktakeStatusID)
        ' Cancelling is expected to release all three holds the seed set: the bin flag, the
        ' warehouse's StocktakeQty (10 to 0) and the warehouse's own InStocktake flag.
        Assert.Equal(0D, ReadValue(typConnection, "SELECT [InStockTake] FROM [WMS_ProdWHBatchBin] WHERE [ID] = @ID", lIDs(1)))
        Assert.Equal(0D, ReadValue(typConnection, "SELECT [StocktakeQty] FROM [WMS_ProdWH] WHERE [WarehouseID] = @ID", lIDs(0)))
        Assert.Equal(0D, ReadValue(typConnection, "SELECT [InStocktake] FROM [WMS_Warehouse] WHERE [ID] = @ID", lIDs(0)))
        ' An empty message history means the handler logged nothing during the run; every test
        ' ends with this check.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnUpdatedStocktakeCannotBeCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus = SeedStatuses(typConnection)
        ' The same seed as the cancel test, but starting from Updated.
        Dim lIDs() As Long = SeedStocktake(typConnection, dicStatus(eStocktakeStatus.Updated))

        ' An Updated stocktake is refused: the call returns False instead of throwing.
        Assert.False(clsStocktake.CancelStocktake(lIDs(2), typConnection))

        ' The refusal must leave the status untouched, still the Updated ID.
        Assert.Equal(dicStatus(eStocktakeStatus.Updated), clsStocktake.GetStocktake(lIDs(2), False, typConnection).StocktakeStatusID)
        ' Only the message key is checked, not its wording.
        Assert.Contains("clsStocktake_3", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CountsEnteredForALineAddUpToItsCountedQuantity()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus = SeedStatuses(typConnection)
        Dim lIDs() As Long = SeedStocktake(typConnection, dicStatus(eStocktakeStatus.Generated))

        ' With no counts yet the stocktake reads as incomplete and has no entered lines; both
        ' answers flip once counts exist.
        Assert.True(clsStocktake.IsStocktakeInComplete(lIDs(2), typConnection))
        Assert.False(clsStocktake.AreAnyStockLinesEntered(lIDs(2), typConnection))
        ' Two counts, 6 and 4, that must add up to 10 on the one line.
        For Each dCount As Double In {6.0, 4.0}
            Dim typCount As New cls_StocktakeLineCount With {.StocktakeID = lIDs(2), .CountQty = dCount, .EnteredQty = dCount}
            ' The line is given by warehouse, bin and product only, with no ID, so the insert has
            ' to find the seeded line from those values.
            typCount.StocktakeLine = New cls_StocktakeLine With {.StocktakeID = lIDs(2), .WarehouseID = lIDs(0), .BinLocationID = 3, .ProductID = 7}
            Assert.True(clsStocktakeLineCount.InsertStocktakeLineCount(typCount, typConnection))
            ' After the insert StocktakeLineID has been filled in with the seeded line's ID, which
            ' shows the lookup matched lIDs(3).
            Assert.Equal(lIDs(3), typCount.StocktakeLineID)
        Next

        ' 6 + 4 = 10: the line's CountQty is the sum of its counts, not the last one entered.
        Assert.Equal(10D, ReadValue(typConnection, "SELECT [CountQty] FROM [StocktakeLine] WHERE [ID] = @ID", lIDs(3)))
        ' Once its only line has a count, the stocktake is no longer incomplete.
        Assert.False(clsStocktake.IsStocktakeInComplete(lIDs(2), typConnection))
        Assert.True(clsStocktake.AreAnyStockLinesEntered(lIDs(2), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACountMovedToAnotherBatchLeavesItsOldLineUncounted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus = SeedStatuses(typConnection)
        Dim lIDs() As Long = SeedStocktake(typConnection, dicStatus(eStocktakeStatus.Generated))
        ' A single count of 5 against the seeded line.
        Dim typCount As New cls_StocktakeLineCount With {.StocktakeID = lIDs(2), .CountQty = 5, .EnteredQty = 5}
        typCount.StocktakeLine = New cls_StocktakeLine With {.StocktakeID = lIDs(2), .WarehouseID = lIDs(0), .BinLocationID = 3, .ProductID = 7}
        Assert.True(clsStocktakeLineCount.InsertStocktakeLineCount(typCount, typConnection))
        ' The count's ID is found through its line ID and converted from the Decimal ReadValue
        ' returns; reloading gives a typCount whose StocktakeLine reflects the saved row.
        typCount = clsStocktakeLineCount.GetStocktakeLineCount(CLng(ReadValue(typConnection, "SELECT [ID] FROM [StocktakeLineCount] WHERE [StocktakeLineID] = @ID", lIDs(3))), typConnection)
        ' No seeded line has batch "B2", so saving has to move the count to a different line.
        typCount.StocktakeLine.Serial_Batch = "B2"

        Assert.True(clsStocktakeLineCount.UpdateStocktakeLineCount(typCount, typConnection))

        ' The update rewrites typCount.StocktakeLineID, so the moved count now points at another
        ' line.
        Assert.NotEqual(lIDs(3), typCount.StocktakeLineID)
        ' The new line carries the moved count's 5.
        Assert.Equal(5D, ReadValue(typConnection, "SELECT [CountQty] FROM [StocktakeLine] WHERE [ID] = @ID", typCount.StocktakeLineID))
        ' The old line's CountQty must be NULL, not 0; ReadValue would throw on NULL, so the value
        ' is read and tested with IsDBNull directly.
        Assert.True(IsDBNull(typConnection.dbcConnector.GetDataSet("SELECT [CountQty] FROM [StocktakeLine] WHERE [ID] = " & lIDs(3)).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CompletingTheCountReleasesStockButAnUpdatedStocktakeKeepsItsStatus()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus = SeedStatuses(typConnection)
        Dim lIDs() As Long = SeedStocktake(typConnection, dicStatus(eStocktakeStatus.Generated))
        ' PreCounted is set straight in the table; no count rows are entered for the line.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [StocktakeLine] SET [PreCounted] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", lIDs(3)}}))

        ' The status is passed as the enum; the method maps it to the Param ID itself, as the next
        ' assert shows.
        Assert.True(clsStocktake.UpdateStocktakeStatusWithStatusEnum(lIDs(2), eStocktakeStatus.CountCompleted, typConnection))
        Assert.Equal(dicStatus(eStocktakeStatus.CountCompleted), clsStocktake.GetStocktake(lIDs(2), False, typConnection).StocktakeStatusID)
        ' Completing the count releases the bin flag, like cancelling does.
        Assert.Equal(0D, ReadValue(typConnection, "SELECT [InStockTake] FROM [WMS_ProdWHBatchBin] WHERE [ID] = @ID", lIDs(1)))
        ' Expected 10, the line's SOHQty, even though no count was entered, because the line was
        ' marked PreCounted.
        Assert.Equal(10D, ReadValue(typConnection, "SELECT [CountQty] FROM [StocktakeLine] WHERE [ID] = @ID", lIDs(3)))

        ' This UPDATE has no WHERE clause, so every Stocktake row is set to Updated, the seeded
        ' one included.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Stocktake] SET [StocktakeStatusID] = @StatusID", New Hashtable From {{"@StatusID", dicStatus(eStocktakeStatus.Updated)}}))
        ' Asking for Generated on an Updated stocktake still returns True, but the next assert
        ' shows the status is kept.
        Assert.True(clsStocktake.UpdateStocktakeStatusWithStatusEnum(lIDs(2), eStocktakeStatus.Generated, typConnection))
        Assert.Equal(dicStatus(eStocktakeStatus.Updated), clsStocktake.GetStocktake(lIDs(2), False, typConnection).StocktakeStatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheBatchCardsEnteredPickJobIsItsActiveOneAndIsReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Two slots, for the status parameters with values 1 and 2.
        Dim lStatus(1) As Long
        With typConnection.dbcConnector
            For nStatus As Integer = 0 To 1
                ' nStatus + 1 gives values 1 and 2; no return type is passed here, unlike the
                ' NumField1 lookups elsewhere.
                lStatus(nStatus) = clsParamVar.GetID(typConnection, "BATCH_PICK_JOB_STATUS", nStatus + 1)
            Next
            ' Issue 1 (B100-1, quantity 25) gets the value-2 status.
            Assert.True(.ExecSQL("INSERT INTO [FML_BatchPickJob] ([PickNumber], [BatchCardID], [WarehouseID], [StatusID], [PickQty], [IssueNo]) VALUES ('B100-1', 40, 2, @StatusID, 25, 1)", New Hashtable From {{"@StatusID", lStatus(1)}}))
            ' Issue 2 (B100-2, quantity 15) gets the value-1 status and is inserted last.
            Assert.True(.ExecSQL("INSERT INTO [FML_BatchPickJob] ([PickNumber], [BatchCardID], [WarehouseID], [StatusID], [PickQty], [IssueNo]) VALUES ('B100-2', 40, 2, @StatusID, 15, 2)", New Hashtable From {{"@StatusID", lStatus(0)}}))
        End With
        ' Identity still holds the second insert's ID, that of B100-2.
        Dim lActiveID As Long = typConnection.dbcConnector.Identity
        ' Filled in by BatchHasActivePickJob, which is handed this variable.
        Dim lFoundID As Long

        ' Batch card 40 has two jobs; the one reported is expected to be the value-1 status job,
        ' not the first one inserted.
        Assert.True(clsBatchPickJob.BatchHasActivePickJob(40, typConnection, lFoundID))
        Dim typPickJob As cls_FML_BatchPickJob = clsBatchPickJob.GetFML_BatchPickJob(lFoundID, typConnection)

        ' The ID found matches B100-2, so the active job is picked by its status.
        Assert.Equal(lActiveID, lFoundID)
        Assert.Equal("B100-2", typPickJob.PickNumber)
        ' PickQty is compared as the Double 15.0.
        Assert.Equal(15.0, typPickJob.PickQty)
        Assert.Equal(2, typPickJob.IssueNo)
        ' Batch card 41 has no jobs; here the ID argument is left out altogether.
        Assert.False(clsBatchPickJob.BatchHasActivePickJob(41, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The IDs of the shipped PALLET_LOAD_STATUS rows 1 and 2.</summary>
    Private Shared Function SeedPalletLoadParams(typConnection As clsConnectionVars) As Long()
        ' Slot 0 gets the status with NumField1 1 and slot 1 the one with NumField1 2.
        Dim lStatus(1) As Long
        With typConnection.dbcConnector
            For nStatus As Integer = 0 To 1
                lStatus(nStatus) = clsParamVar.GetID(typConnection, "PALLET_LOAD_STATUS", nStatus + 1, ManageParameters.ReturnTypes.NumField1)
            Next
        End With
        Return lStatus
    End Function

    <Fact>
    Public Sub PalletLoadIsNumberedHoldsItsPalletAndCanBeCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lStatus() As Long = SeedPalletLoadParams(typConnection)
        ' A bare package row, used only as the pallet the load will hold.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo]) VALUES ('P-77')"))
        Dim lPackageID As Long = typConnection.dbcConnector.Identity
        ' Value-1 status with one pallet; no ID is set, as the insert fills in typLoad.ID.
        Dim typLoad As New cls_WMS_PalletLoad With {.EnteredDate = Today, .StatusID = lStatus(0), .NumPallets = 1, .WarehouseID = 2}
        ' The load's single line ties it to the package.
        typLoad.PalletLines.Add(New cls_WMS_PalletLoadLine With {.PackageID = lPackageID})

        ' The insert saves the header and its pallet lines and sets typLoad.ID for the reads that
        ' follow.
        Assert.True(clsPalletLoad.InsertWMS_PalletLoad(typLoad, typConnection))
        Dim typRead As cls_WMS_PalletLoad = clsPalletLoad.GetWMS_PalletLoad(typLoad.ID, typConnection)

        ' The load number is generated on insert; the test expects "PL00001", five digits after
        ' the prefix.
        Assert.Equal("PL00001", typRead.LoadNo)
        Assert.Equal(1, typRead.NumPallets)
        ' With no load to exclude, the package is found in this load.
        Assert.True(clsPalletLoad.PalletExistsInLoad(lPackageID, typConnection))
        ' Passing the load's own ID excludes it, so the same package no longer counts, which is
        ' what a duplicate check while editing that load needs.
        Assert.False(clsPalletLoad.PalletExistsInLoad(lPackageID, typConnection, typLoad.ID))
        ' A value-1 load can be cancelled.
        Assert.True(clsPalletLoad.CancelPalletLoad(typLoad.ID, typConnection))
        ' Reading a removed load gives an object whose ID is 0, not Nothing.
        Assert.Equal(0L, clsPalletLoad.GetWMS_PalletLoad(typLoad.ID, typConnection).ID)
        ' Cancelling also frees the package: it is in no load any more.
        Assert.False(clsPalletLoad.PalletExistsInLoad(lPackageID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADespatchedPalletLoadCannotBeCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lStatus() As Long = SeedPalletLoadParams(typConnection)
        ' The value-2 status, with no pallet lines.
        Dim typLoad As New cls_WMS_PalletLoad With {.EnteredDate = Today, .StatusID = lStatus(1), .WarehouseID = 2}
        Assert.True(clsPalletLoad.InsertWMS_PalletLoad(typLoad, typConnection))

        ' A load with this status is refused and False is returned.
        Assert.False(clsPalletLoad.CancelPalletLoad(typLoad.ID, typConnection))

        ' The load still reads back under its own ID, so the refusal removed nothing.
        Assert.Equal(typLoad.ID, clsPalletLoad.GetWMS_PalletLoad(typLoad.ID, typConnection).ID)
        Assert.Contains("clsPalletLoad_6", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACycleCountIsNumberedTakesEachProductOnceAndGoesInactiveWhenEmptied()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A header with one line, for product 7.
        Dim typCount As New cls_WMS_CycleCountHeader With {.CountDate = Today, .WarehouseID = 2}
        typCount.CycleCountLines.Add(New cls_WMS_CycleCountLine With {.ProductID = 7})

        Assert.True(clsCycleCountHeader.InsertWMS_CycleCountHeader(typCount, typConnection))
        ' Product 8 is added twice and both calls return True.
        Assert.True(clsCycleCountHeader.AddProductLine(typCount.ID, 8, 0, typConnection))
        Assert.True(clsCycleCountHeader.AddProductLine(typCount.ID, 8, 0, typConnection))

        ' Cycle counts are numbered on insert with four digits, "CC0001", against five for pallet
        ' loads.
        Assert.Equal("CC0001", clsCycleCountHeader.GetWMS_CycleCountHeader(typCount.ID, typConnection).CountNumber)
        ' Only two lines, products 7 and 8, so the second add of 8 created no duplicate.
        Assert.Equal(2, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [WMS_CycleCountLine] WHERE [CycleCountID] = " & typCount.ID).Tables(0).Rows.Count)
        ' Removing both products leaves the header with no lines.
        Assert.True(clsCycleCountHeader.RemoveProductsFromCount(typCount.ID, New List(Of Long) From {7, 8}, typConnection))
        ' An emptied count turns inactive rather than being deleted: it still reads back.
        Assert.Equal(DBConnector.YesNoType.No, clsCycleCountHeader.GetWMS_CycleCountHeader(typCount.ID, typConnection).Active)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ANewDefaultCycleCountCategoryTakesTheDefaultFromThePrincipalsOtherCategory()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both categories ask to be the default for the same principal, 3.
        Dim typFirst As New cls_WMS_CycleCountCategory With {.Code = "A", .Description = "Fast movers", .PrincipalID = 3, .MinCounts = 12, .IsDefault = 1}
        Dim typSecond As New cls_WMS_CycleCountCategory With {.Code = "B", .Description = "Slow movers", .PrincipalID = 3, .MinCounts = 2, .IsDefault = 1}

        Assert.True(clsCycleCountCategory.InsertWMS_CycleCountCategory(typFirst, typConnection))
        ' The second insert, also marked default, is the one tested to keep the flag.
        Assert.True(clsCycleCountCategory.InsertWMS_CycleCountCategory(typSecond, typConnection))

        ' Inserting a second default clears the flag on the principal's other category.
        Assert.Equal(0, CInt(clsCycleCountCategory.GetWMS_CycleCountCategory(typFirst.ID, typConnection).IsDefault))
        Assert.Equal(1, CInt(clsCycleCountCategory.GetWMS_CycleCountCategory(typSecond.ID, typConnection).IsDefault))
        ' Only IsDefault changes on the first category; its MinCounts is still 12.
        Assert.Equal(12, clsCycleCountCategory.GetWMS_CycleCountCategory(typFirst.ID, typConnection).MinCounts)
        ' Code "B" is found for principal 3.
        Assert.True(clsCycleCountCategory.IsExist_WMS_CycleCountCategory("B", 3, typConnection))
        ' Excluding typSecond's own ID hides the only "B", so an edit of that category does not
        ' count as a duplicate of itself.
        Assert.False(clsCycleCountCategory.IsExist_WMS_CycleCountCategory("B", 3, typConnection, typSecond.ID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStocktakesDepartmentsAreSavedAgainstIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' ID 21 has no Stocktake row behind it; the departments are saved by ID alone.
        Dim typStocktake As New cls_Stocktake With {.ID = 21}
        ' Long literals, because DepartmentIDs holds Long values.
        typStocktake.DepartmentIDs.AddRange({5L, 6L})

        Assert.True(clsStocktakeDepartment.SaveStocktakeDepartments(typStocktake, typConnection))

        ' The filter string needs its own leading " WHERE"; the IDs are sorted before comparing,
        ' so the order the rows come back in does not matter.
        Assert.Equal({5, 6}, clsStocktakeDepartment.GetStocktakeDepartmentList(" WHERE [StocktakeID] = 21", typConnection).Select(Function(d) d.DepartmentID).OrderBy(Function(d) d).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PackageNumbersAreHandedOutInOrderSkippingReservedOnes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The Available status is stored by ID, converted to Long for the StatusID fields.
        Dim lAvailableID As Long = CLng(clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Available, typConnection))
        Dim lstNumbers As New List(Of cls_WMS_PackageNumber)
        ' Inserted out of order so that the next lookup shows it sorts by number, not by insert
        ' order.
        For Each sNumber As String In {"PAL002", "PAL001", "PAL003"}
            ' All three share PrefixID 1, the prefix the lookups below ask for.
            lstNumbers.Add(New cls_WMS_PackageNumber With {.PackageNumber = sNumber, .BarCode = "0009" & sNumber, .StatusID = lAvailableID, .PrefixID = 1})
        Next

        Assert.True(clsPackageNumber.InsertPackageNumbers(lstNumbers, typConnection))
        ' Expected PAL001, the lowest available number, even though PAL002 went in first.
        Dim typFirst As cls_WMS_PackageNumber = clsPackageNumber.GetNextAvailablePackageNumber(1, typConnection)
        ' Reserving the number takes it out of the available pool.
        Assert.True(clsPackageNumber.UpdatePackageNumberStatus(typFirst.ID, ePackageNumberStatus.Reserved, typConnection))

        Assert.Equal("PAL001", typFirst.PackageNumber)
        ' With PAL001 reserved, the next number handed out is PAL002.
        Assert.Equal("PAL002", clsPackageNumber.GetNextAvailablePackageNumber(1, typConnection).PackageNumber)
        ' GetEnumValue turns the stored status ID back into the enum for comparison.
        Assert.Equal(ePackageNumberStatus.Reserved, clsPackageNumberStatusVar.GetEnumValue(clsPackageNumber.GetWMS_PackageNumber(typFirst.ID, typConnection).StatusID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A warehouse with an area, bin A-01 in it and 10 of a grouped product there. Returns {warehouse, bin, product, batch bin}.</summary>
    Friend Shared Function SeedTenToCount(typConnection As clsConnectionVars) As Long()
        Dim lIDs(3) As Long
        With typConnection.dbcConnector
            ' The product's group comes from a PRODUCT_GROUP parameter added here.
            Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GROUP", "HARDWARE", 0)
            ' Unlike SeedStocktake's warehouse, this one is not flagged InStocktake.
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH6', 'Counted warehouse')"))
            lIDs(0) = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_WHArea] ([WarehouseID], [AreaCode], [Description], [Active]) VALUES (@WarehouseID, 'MAIN', 'Main area', 1)", New Hashtable From {{"@WarehouseID", lIDs(0)}}))
            ' .Identity is read while the Hashtable is built, before ExecSQL runs, so @AreaID is
            ' the area just inserted.
            Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [WHAreaID], [Code], [Description]) VALUES (@WarehouseID, @AreaID, 'A-01', 'Aisle A')", New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@AreaID", .Identity}}))
            lIDs(1) = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [ProductGroupID]) VALUES ('HINGE', 'Hinge', @GroupID)", New Hashtable From {{"@GroupID", lGroupID}}))
            lIDs(2) = .Identity
            ' Ten units in bin A-01; InStockTake is left unset, so no stocktake holds this stock
            ' yet.
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (@ProductID, @WarehouseID, @BinID, 10)", New Hashtable From {{"@ProductID", lIDs(2)}, {"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}}))
            lIDs(3) = .Identity
        End With
        Return lIDs
    End Function

    <Fact>
    Public Sub ANewStocktakeTakesTheWarehousesStockAndFindsNoConflict()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus = SeedStatuses(typConnection)
        Dim lIDs() As Long = SeedTenToCount(typConnection)
        ' A full-warehouse stocktake in Generated status; ID and SnapshotNo are left for the
        ' insert to fill.
        Dim typStocktake As New cls_Stocktake With {.Description = "Full count", .WarehouseID = lIDs(0), .StocktakeStatusID = dicStatus(eStocktakeStatus.Generated), .IsFullWarehouseStocktake = DBConnector.YesNoType.Yes, .DateCreated = Now}

        ' Checked before the insert: free stock in a fresh warehouse is no conflict.
        Assert.False(clsStocktake.StocktakeConflictExist(typStocktake, False, typConnection))
        ' The insert is expected to create lines from the warehouse's stock as well as the header.
        Assert.True(clsStocktake.InsertStocktake(typStocktake, False, False, False, typConnection))

        ' Row 0 is taken, since the warehouse holds a single batch bin.
        Dim rowLine As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [WHBatchBinID], [SOHQty], [LineNo] FROM [StocktakeLine] WHERE [StocktakeID] = " & typStocktake.ID).Tables(0).Rows(0)
        ' The line points at the seeded batch bin, takes its 10 on hand and is numbered 1.
        Assert.Equal(lIDs(3), CLng(rowLine("WHBatchBinID")))
        Assert.Equal(10D, CDec(rowLine("SOHQty")))
        Assert.Equal(1L, CLng(rowLine("LineNo")))
        ' The snapshot number is generated on insert as "ST0001".
        Assert.Equal("ST0001", clsStocktake.GetStocktake(typStocktake.ID, False, typConnection).SnapshotNo)
        ' Taking stock into the stocktake sets the bin's InStockTake flag to 1.
        Assert.Equal(1D, ReadValue(typConnection, "SELECT [InStockTake] FROM [WMS_ProdWHBatchBin] WHERE [ID] = @ID", lIDs(3)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StockHeldByAnotherStocktakeIsAConflict()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus = SeedStatuses(typConnection)
        Dim lIDs() As Long = SeedTenToCount(typConnection)
        ' An open (Generated) stocktake for the warehouse, with no lines.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Stocktake] ([Description], [WarehouseID], [StocktakeStatusID]) VALUES ('Open count', @WarehouseID, @StatusID)", New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@StatusID", dicStatus(eStocktakeStatus.Generated)}}))
        ' The bin is marked as held, as the open stocktake would leave it.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_ProdWHBatchBin] SET [InStockTake] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", lIDs(3)}}))

        ' Only WarehouseID is set on the candidate; held stock plus an open stocktake in that
        ' warehouse is a conflict.
        Assert.True(clsStocktake.StocktakeConflictExist(New cls_Stocktake With {.WarehouseID = lIDs(0)}, False, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStocktakeFlagLeftWithNoOpenStocktakeIsClearedAndIsNoConflict()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenToCount(typConnection)
        ' The bin is flagged but no Stocktake row exists for this warehouse.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_ProdWHBatchBin] SET [InStockTake] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", lIDs(3)}}))

        ' A flag with no open stocktake behind it is no conflict.
        Assert.False(clsStocktake.StocktakeConflictExist(New cls_Stocktake With {.WarehouseID = lIDs(0)}, False, typConnection))
        ' The conflict check also writes: it resets the stray flag to 0.
        Assert.Equal(0D, ReadValue(typConnection, "SELECT [InStockTake] FROM [WMS_ProdWHBatchBin] WHERE [ID] = @ID", lIDs(3)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CountsSummariseIntoEachLinesCountedQuantity()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus = SeedStatuses(typConnection)
        Dim lIDs() As Long = SeedStocktake(typConnection, dicStatus(eStocktakeStatus.Generated))
        ' Integer counts 3 and 5, despite the variable's name.
        For Each dCount As Integer In {3, 5}
            ' Raw inserts, not InsertStocktakeLineCount, so nothing has yet summed them onto the
            ' line.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [StocktakeLineCount] ([StocktakeID], [StocktakeLineID], [CountQty]) VALUES (@StocktakeID, @LineID, @Count)",
                                                           New Hashtable From {{"@StocktakeID", lIDs(2)}, {"@LineID", lIDs(3)}, {"@Count", dCount}}))
        Next

        ' Summarising takes the stocktake as read back from the database.
        Assert.True(clsStocktakeLineCount.SummariseCountLines(clsStocktake.GetStocktake(lIDs(2), False, typConnection), typConnection))

        ' 3 + 5 = 8 written to the line's CountQty.
        Assert.Equal(8D, ReadValue(typConnection, "SELECT [CountQty] FROM [StocktakeLine] WHERE [ID] = @ID", lIDs(3)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CycleCountGenerationCountsAPrincipalsStockedProductOnACountingDay()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' PrincipalID is set once the principal row exists.
        Dim typCategory As New cls_WMS_CycleCountCategory With {.Code = "A", .Description = "Fast movers", .MinCounts = 12}
        Dim lIDs(2) As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description], [UseCycleCounting]) VALUES ('WH7', 'Cycled warehouse', 1)"))
            lIDs(0) = .Identity
            ' The principal uses cycle counting with CycleCountLength 6.
            Assert.True(.ExecSQL("INSERT INTO [WMS_Principal] ([CycleCountLength], [UseCycleCounting]) VALUES (6, 1)"))
            lIDs(1) = .Identity
            typCategory.PrincipalID = lIDs(1)
            Assert.True(clsCycleCountCategory.InsertWMS_CycleCountCategory(typCategory, typConnection))
            ' The product belongs to the principal and sits in the new category.
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [PrincipalID], [CycleCountCategoryID]) VALUES ('BOLT', 'Bolt', @PrincipalID, @CategoryID)", New Hashtable From {{"@PrincipalID", lIDs(1)}, {"@CategoryID", typCategory.ID}}))
            lIDs(2) = .Identity
            Dim colStock As New Hashtable From {{"@ProductID", lIDs(2)}, {"@WarehouseID", lIDs(0)}, {"@PrincipalID", lIDs(1)}}
            ' The product has 10 in stock in this warehouse under the principal.
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [PrincipalID], [SOHQty]) VALUES (@ProductID, @WarehouseID, @PrincipalID, 10)", colStock))
            ' All seven day flags are set, so whatever day the test runs on is a counting day.
            Assert.True(.ExecSQL("INSERT INTO [WMS_CycleCountDays] ([WarehouseID], [PrincipalID], [MondayFlag], [TuesdayFlag], [WednesdayFlag], [ThursdayFlag], [FridayFlag], [SaturdayFlag], [SundayFlag]) VALUES (@WarehouseID, @PrincipalID, 1, 1, 1, 1, 1, 1, 1)", colStock))
        End With
        Dim clsGeneration As New clsCycleCountGeneration

        ' Asked for this warehouse, today and this principal.
        clsGeneration.GenerateCycleCounts(typConnection, lIDs(0), Today, 0, lIDs(1))

        ' The header is found by warehouse alone, so a single count is expected for it.
        Dim typCount As cls_WMS_CycleCountHeader = clsCycleCountHeader.GetWMS_CycleCountHeader(" WHERE [WarehouseID] = " & lIDs(0), typConnection)
        ' Only the date part is compared, so the time stored with CountDate does not matter.
        Assert.Equal(Today, typCount.CountDate.Date)
        Assert.Equal(lIDs(1), typCount.PrincipalID)
        ' The count's first line is the product seeded above.
        Assert.Equal(lIDs(2), CLng(typConnection.dbcConnector.GetDataSet("SELECT [ProductID] FROM [WMS_CycleCountLine] WHERE [CycleCountID] = " & typCount.ID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CycleCountGenerationPutsEachProductOnItsOwnPrincipalsCount()
        ' The due products come back in stock order: principal A's, then B's, then A's again.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lWarehouseID As Long
        ' Two principals, three products.
        Dim lPrincipalIDs(1), lProductIDs(2) As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description], [UseCycleCounting]) VALUES ('WH9', 'Cycled warehouse', 1)"))
            lWarehouseID = .Identity
            For nPrincipal As Integer = 0 To 1
                Assert.True(.ExecSQL("INSERT INTO [WMS_Principal] ([CycleCountLength], [UseCycleCounting]) VALUES (6, 1)"))
                lPrincipalIDs(nPrincipal) = .Identity
                ' Each principal gets its own category coded "A", so the same code may repeat
                ' across principals.
                Dim typCategory As New cls_WMS_CycleCountCategory With {.Code = "A", .Description = "Fast movers", .MinCounts = 12, .PrincipalID = lPrincipalIDs(nPrincipal)}
                Assert.True(clsCycleCountCategory.InsertWMS_CycleCountCategory(typCategory, typConnection))
                ' Both principals count on every day of the week.
                Assert.True(.ExecSQL("INSERT INTO [WMS_CycleCountDays] ([WarehouseID], [PrincipalID], [MondayFlag], [TuesdayFlag], [WednesdayFlag], [ThursdayFlag], [FridayFlag], [SaturdayFlag], [SundayFlag]) VALUES (@WarehouseID, @PrincipalID, 1, 1, 1, 1, 1, 1, 1)",
                                     New Hashtable From {{"@WarehouseID", lWarehouseID}, {"@PrincipalID", lPrincipalIDs(nPrincipal)}}))
            Next
            For nProduct As Integer = 0 To 2
                ' nProduct Mod 2 gives principals A, B, A for products 0, 1 and 2.
                Dim lPrincipalID As Long = lPrincipalIDs(nProduct Mod 2)
                Dim colStock As New Hashtable From {{"@Code", "P" & nProduct}, {"@PrincipalID", lPrincipalID}, {"@WarehouseID", lWarehouseID}}
                ' The subquery finds the principal's own category, one per principal here.
                Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [PrincipalID], [CycleCountCategoryID]) VALUES (@Code, @Code, @PrincipalID, (SELECT [ID] FROM [WMS_CycleCountCategory] WHERE [PrincipalID] = @PrincipalID))", colStock))
                lProductIDs(nProduct) = .Identity
                ' @ProductID is added to the same Hashtable once the product's ID is known.
                colStock("@ProductID") = lProductIDs(nProduct)
                Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [PrincipalID], [SOHQty]) VALUES (@ProductID, @WarehouseID, @PrincipalID, 10)", colStock))
            Next
        End With

        ' Principal 0 is passed here, and both principals' products end up counted, each on its
        ' own principal's header.
        Call New clsCycleCountGeneration().GenerateCycleCounts(typConnection, lWarehouseID, Today, 0, 0)

        ' Each line is paired with its header's principal, ordered by product ID, which follows
        ' insert order here.
        Dim dtbLines As DataTable = typConnection.dbcConnector.GetDataSet("SELECT H.[PrincipalID], L.[ProductID] FROM [WMS_CycleCountLine] AS L INNER JOIN [WMS_CycleCountHeader] AS H ON H.[ID] = L.[CycleCountID] ORDER BY L.[ProductID]").Tables(0)
        ' Product 2 must land on A's count again, not on B's count, which was the last one used.
        Assert.Equal({lPrincipalIDs(0) & "|" & lProductIDs(0), lPrincipalIDs(1) & "|" & lProductIDs(1), lPrincipalIDs(0) & "|" & lProductIDs(2)},
                     dtbLines.Rows.Cast(Of DataRow).Select(Function(r) r(0) & "|" & r(1)).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductWarehousesCycleCountCategoryFollowsItsDespatches()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lWarehouseID, lPrincipalID As Long
        Dim lProdWH(1) As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description], [UseCycleCounting]) VALUES ('WH8', 'Cycled warehouse', 1)"))
            lWarehouseID = .Identity
            ' The principal uses cycle counting.
            Assert.True(.ExecSQL("INSERT INTO [WMS_Principal] ([UseCycleCounting]) VALUES (1)"))
            lPrincipalID = .Identity
        End With
        ' FAST needs at least 2 despatches; SLOW needs none, so it takes whatever else falls
        ' through.
        Dim typFast As New cls_WMS_CycleCountCategory With {.Code = "A", .Description = "Fast movers", .PrincipalID = lPrincipalID, .MinDespatches = 2}
        Dim typSlow As New cls_WMS_CycleCountCategory With {.Code = "C", .Description = "Slow movers", .PrincipalID = lPrincipalID, .MinDespatches = 0}
        Assert.True(clsCycleCountCategory.InsertWMS_CycleCountCategory(typFast, typConnection))
        Assert.True(clsCycleCountCategory.InsertWMS_CycleCountCategory(typSlow, typConnection))
        With typConnection.dbcConnector
            For nProduct As Integer = 0 To 1
                ' The inline array picks "FAST" for product 0 and "SLOW" for product 1.
                Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [PrincipalID]) VALUES (@Code, @Code, @PrincipalID)", New Hashtable From {{"@Code", {"FAST", "SLOW"}(nProduct)}, {"@PrincipalID", lPrincipalID}}))
                ' Despatches are dated five days back.
                Dim colStock As New Hashtable From {{"@ProductID", .Identity}, {"@WarehouseID", lWarehouseID}, {"@PrincipalID", lPrincipalID}, {"@Despatched", Today.AddDays(-5)}}
                ' Active rows with no category yet; the update below fills it in.
                Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [PrincipalID], [Active]) VALUES (@ProductID, @WarehouseID, @PrincipalID, 1)", colStock))
                lProdWH(nProduct) = .Identity
                ' Only FAST gets orders, so SLOW has no despatches.
                If nProduct = 0 Then
                    ' Two orders, each shipping 3, give FAST two despatches, exactly its
                    ' MinDespatches of 2.
                    For nOrder As Integer = 1 To 2
                        Assert.True(.ExecSQL("INSERT INTO [CustomerOrder] ([WarehouseID], [DespatchDate]) VALUES (@WarehouseID, @Despatched)", colStock))
                        ' Each order line points at the order just created.
                        colStock("@OrderID") = .Identity
                        Assert.True(.ExecSQL("INSERT INTO [CustomerOrderLine] ([CustomerOrderID], [ProductID], [QtyOrdered], [QtyShipped]) VALUES (@OrderID, @ProductID, 3, 3)", colStock))
                    Next
                End If
            Next
        End With

        ' Categories are recalculated for every product in the warehouse.
        Call New clsCycleCountCategoryUpdate().UpdateWarehouseCategories(lWarehouseID, typConnection)

        ' The IDs are converted to Decimal to match ReadValue's return type.
        Assert.Equal(CDec(typFast.ID), ReadValue(typConnection, "SELECT [CycleCountCategoryID] FROM [WMS_ProdWH] WHERE [ID] = @ID", lProdWH(0)))
        Assert.Equal(CDec(typSlow.ID), ReadValue(typConnection, "SELECT [CycleCountCategoryID] FROM [WMS_ProdWH] WHERE [ID] = @ID", lProdWH(1)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WorkInProgressAStocktakeAltersIsRecordedAgainstIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Before any insert no record exists for stocktake 3.
        Assert.False(clsStocktakeWIPAffected.RecordsExistForStocktake(3, typConnection))

        ' IDs 3, 8 and 21 are not backed by seeded rows; AlterQty may be negative.
        Assert.True(clsStocktakeWIPAffected.InsertStocktakeWIPAffected(New cls_StocktakeWIPAffected With {.StocktakeID = 3, .StocktakeLineID = 8, .BatchCardID = 21, .AlterQty = -2.5}, typConnection))

        Assert.True(clsStocktakeWIPAffected.RecordsExistForStocktake(3, typConnection))
        ' The -2.5 read back is unchanged.
        Assert.Equal(-2.5, clsStocktakeWIPAffected.GetStocktakeWIPAffected(" WHERE [StocktakeID] = 3", typConnection).AlterQty)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub EnteringAStocktakesCountsSavesThemAndReleasesItsStock()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus = SeedStatuses(typConnection)
        Dim lIDs() As Long = SeedTenToCount(typConnection)
        Dim typStocktake As New cls_Stocktake With {.Description = "Full count", .WarehouseID = lIDs(0), .StocktakeStatusID = dicStatus(eStocktakeStatus.Generated), .IsFullWarehouseStocktake = DBConnector.YesNoType.Yes, .DateCreated = Now}
        ' Creates the stocktake and its line from the 10 in bin A-01.
        Assert.True(clsStocktake.InsertStocktake(typStocktake, False, False, False, typConnection))
        ' With the stocktake in place, the check for warehouse and principal 0 is expected to
        ' return True.
        Assert.True(clsStocktake.WarehousePrincipal_InStockTake(lIDs(0), 0, typConnection))
        ' The single line that the insert created.
        Dim typLine As cls_StocktakeLine = clsStocktakeLine.GetStocktakeLine(" WHERE [StocktakeID] = " & typStocktake.ID, typConnection)
        ' 9 counted against 10 on hand.
        typLine.CountQty = 9
        ' The header is read back so the entry saves the stored row with its new status and notes.
        Dim typEntry As cls_Stocktake = clsStocktake.GetStocktake(typStocktake.ID, False, typConnection)
        ' EntryCompleted is the status the entry is saved with.
        typEntry.StocktakeStatusID = dicStatus(eStocktakeStatus.EntryCompleted)
        typEntry.Notes = "Counted by two"

        ' Header and lines are saved in one call; the lines go in as an array.
        Assert.True(clsStocktake.SaveStocktakeEntry(typEntry, {typLine}, typConnection))

        ' The line keeps the entered 9, not its 10 on hand.
        Assert.Equal(9D, ReadValue(typConnection, "SELECT [CountQty] FROM [StocktakeLine] WHERE [ID] = @ID", typLine.ID))
        Assert.Equal("Counted by two", clsStocktake.GetStocktake(typStocktake.ID, False, typConnection).Notes)
        ' Saving the entry with EntryCompleted releases the bin flag that the insert had set.
        Assert.Equal(0D, ReadValue(typConnection, "SELECT [InStockTake] FROM [WMS_ProdWHBatchBin] WHERE [ID] = @ID", lIDs(3)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
