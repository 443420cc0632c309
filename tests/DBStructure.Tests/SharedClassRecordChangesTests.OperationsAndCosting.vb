''' <summary>
''' The shared classes: tyres, downtime, UN numbers, cycle count
''' categories, departments, principal defaults, installed modules, opening hours, interval records, signatures,
''' cost centre mappings, put-aways, stored triggers and grid drop-downs.
''' </summary>
Partial Public Class SharedClassRecordChangesTests

    <Fact>
    Public Sub AFittedTyresInspectionIsSavedWithTheKilometresItHasRun()
        ' Each test connects to its own database through TestDatabase, so rows seeded here meet no
        ' other test's rows.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typType As cls_TMS_TyreType = Nothing
        ' Saves a tyre and hands back its type through the ByRef argument.
        Dim typTyre As cls_TMS_Tyre = FleetJobsTests.SaveTyre(typConnection, typType)
        Dim lTruckID As Long = Add(typConnection, "INSERT INTO [Fleet] ([FleetNo], [RegistrationNo]) VALUES ('T001', 'ABC123')")
        ' The tyre is fitted in position 3 at 120000 km on both odometers, with 22 mm of tread at
        ' both start and current.
        Assert.True(clsTyreMovement.InsertTMS_TyreMovement(New cls_TMS_TyreMovement With {.TyreID = typTyre.ID, .FleetID = lTruckID, .DateIn = #3/2/2026 08:00#, .ActualOdomStart = 120000, .IndicatedOdomStart = 120000,
                                                                                          .TreadDepthStart = 22, .TreadDepthCurrent = 22, .CurrentPosition = 3}, typConnection))

        ' Inspected on the truck at 123500 km with 20 mm of tread left.
        Dim typMovement As cls_TMS_TyreMovement = clsTyreMovement.GetTMS_TyreMovement(typTyre.ID, lTruckID, typConnection)
        ' Both the actual and the indicated readings are moved to 123500, so the distance run is
        ' the same by either odometer.
        typMovement.ActualOdomLast = 123500
        typMovement.IndicatedOdomLast = 123500
        typMovement.TreadDepthCurrent = 20
        ' Takes an array of movements. The True argument is passed the same way on the empty call
        ' below.
        Assert.True(clsTyreMovement.UpdateMovements({typMovement}, True, typConnection))

        ' The movement is reread by its own key, not by tyre and truck, and shows the new tread
        ' depth.
        Assert.Equal(20, clsTyreMovement.GetTMS_TyreMovement(typMovement.ID, typConnection).TreadDepthCurrent)
        Dim typRead As cls_TMS_Tyre = clsTyre.GetTMS_Tyre(typTyre.ID, typConnection)
        ' The tyre takes its current values from the movement. Distance run is 123500 − 120000 =
        ' 3500 km, alongside 20 mm of tread and position 3.
        Assert.Equal("20 3500 3", typRead.CurrentTreadDepth & " " & typRead.CurrentMovement & " " & typRead.CurrentPosition)
        ' Two odometer reading rows are expected for the truck once the movement has been inserted
        ' and updated.
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [TMS_OdometerReading] WHERE [FleetID] = @p0", New Hashtable From {{"@p0", lTruckID}}).Rows.Count)
        ' An empty array of movements still reports success.
        Assert.True(clsTyreMovement.UpdateMovements({}, True, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADowntimeRecordIsCorrectedAndRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The stop runs from 9:15 to 9:45, recorded as 30 minutes.
        Assert.True(clsDowntime.InsertFML_Downtime(New cls_FML_Downtime With {.WorkCentreID = 4, .ShiftID = 2, .ShiftStartTime = #3/2/2027 6:00:00 AM#, .StartTime = #3/2/2027 9:15:00 AM#,
                                                                           .EndTime = #3/2/2027 9:45:00 AM#, .DurationMinutes = 30, .Reason = "Pump blocked"}, typConnection))
        ' The new record's key comes from Identity straight after the insert.
        Dim typStop As cls_FML_Downtime = clsDowntime.GetFML_Downtime(typConnection.dbcConnector.Identity, typConnection)
        ' The end time and the duration are both set by the caller. 9:15 to 10:05 is 50 minutes,
        ' so the two stay consistent.
        typStop.EndTime = #3/2/2027 10:05:00 AM#
        typStop.DurationMinutes = 50
        Assert.True(clsDowntime.UpdateFML_Downtime(typStop, typConnection))
        Dim typRead As cls_FML_Downtime = clsDowntime.GetFML_Downtime(typStop.ID, typConnection)
        ' The duration comes back as a Long.
        Assert.Equal(50L, typRead.DurationMinutes)
        Assert.Equal(#3/2/2027 10:05:00 AM#, typRead.EndTime)

        ' Deleted with the record just read.
        Assert.True(clsDowntime.DeleteFML_Downtime(typRead, typConnection))
        ' Reading a deleted key returns an empty record with ID 0, not Nothing.
        Assert.Equal(0L, clsDowntime.GetFML_Downtime(typStop.ID, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnUnNumberIsCorrectedAndLookedUpWithItsClass()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The class 3 parameter. Its key replaces the class key the UN number was first saved
        ' with.
        Dim lFlammableID As Long = TestDatabase.AddParam(typConnection, "DG_CLASS", "3", 0)
        ' The UN number's own number serves as its key. MakeUNID builds the display text from that
        ' number.
        Assert.True(clsDangerousGoodsUNID.InsertDG_UNIDInfo(New cls_DG_UNIDInfo With {.ID = 1203, .UNIDText = clsDangerousGoodsUNID.MakeUNID(1203), .DGClassID = 2, .DGClassText = "2", .DGProperShippingDescription = "Petrol"}, typConnection))
        Dim typUNID As cls_DG_UNIDInfo = clsDangerousGoodsUNID.GetDG_UNIDInfo(1203, typConnection)
        ' Both the class key and its text are changed, together with the shipping description.
        typUNID.DGClassID = CInt(lFlammableID)
        typUNID.DGClassText = "3"
        typUNID.DGProperShippingDescription = "Motor spirit"
        Assert.True(clsDangerousGoodsUNID.UpdateDG_UNIDInfo(typUNID, typConnection))

        ' The consignment's line looks it up by its number and takes its class.
        Dim lID As Long, sCode As String = "UN 1203", sDescription As String = "", sClass As String = "", lClassID As Long
        ' Searches by the typed code "UN 1203". The key, description, class text and class key
        ' come back through ByRef arguments.
        Assert.True(New clsDangerousGoodsUNID().GetFullClassDetails(lID, sCode, sDescription, "", "", AdvancedTextBox.eSearchField.Code, typConnection, sClass, lClassID))
        ' The number, description and class text are joined for one comparison, and all three show
        ' the update.
        Assert.Equal("1203 Motor spirit 3", lID & " " & sDescription & " " & sClass)
        ' The class key returned is the class 3 parameter's key.
        Assert.Equal(lFlammableID, lClassID)
        ' An unknown number returns False. The trailing ByRef outputs are left out of this call.
        Assert.False(New clsDangerousGoodsUNID().GetFullClassDetails(lID, "UN 9999", sDescription, "", "", AdvancedTextBox.eSearchField.Code, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACycleCountCategoryChangedToThePrincipalsDefaultTakesItFromTheOther()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both categories belong to principal 3. Only the first starts as the default.
        Dim typFirst As New cls_WMS_CycleCountCategory With {.Code = "A", .Description = "Fast movers", .PrincipalID = 3, .MinCounts = 12, .IsDefault = 1}
        Dim typSecond As New cls_WMS_CycleCountCategory With {.Code = "B", .Description = "Slow movers", .PrincipalID = 3, .MinCounts = 2}
        Assert.True(clsCycleCountCategory.InsertWMS_CycleCountCategory(typFirst, typConnection))
        Assert.True(clsCycleCountCategory.InsertWMS_CycleCountCategory(typSecond, typConnection))
        ' Principal 3 has a default, and principal 4 has no categories at all.
        Assert.True(clsCycleCountCategory.DoesPrincipalHaveDefault(3, typConnection))
        Assert.False(clsCycleCountCategory.DoesPrincipalHaveDefault(4, typConnection))

        ' The second category is reread before it is changed, so the update carries every stored
        ' field.
        Dim typChanged As cls_WMS_CycleCountCategory = clsCycleCountCategory.GetWMS_CycleCountCategory(typSecond.ID, typConnection)
        typChanged.MinCounts = 4
        ' Makes the second category the principal's default as well.
        typChanged.IsDefault = 1
        Assert.True(clsCycleCountCategory.UpdateWMS_CycleCountCategory(typChanged, typConnection))
        ' The new minimum and the default flag are joined for one comparison.
        Assert.Equal("4 1", clsCycleCountCategory.GetWMS_CycleCountCategory(typSecond.ID, typConnection).MinCounts & " " & CInt(clsCycleCountCategory.GetWMS_CycleCountCategory(typSecond.ID, typConnection).IsDefault))
        ' Saving B as default clears A's flag, so the principal keeps exactly one default.
        Assert.Equal(0, CInt(clsCycleCountCategory.GetWMS_CycleCountCategory(typFirst.ID, typConnection).IsDefault))
        ' The principal still has a default after the swap.
        Assert.True(clsCycleCountCategory.DoesPrincipalHaveDefault(3, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADepartmentMovedUnderAnotherIsFoundThere()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        For Each sCode In {"STORE", "GARDEN", "TOOLS"}
            ' All three departments start active, with no parent.
            Assert.True(clsDepartment.InsertWMS_Department(New cls_WMS_Department With {.Code = sCode, .Description = sCode, .Active = DBConnector.YesNoType.Yes}, typConnection))
        Next
        ' Finds the department by a raw WHERE clause on its code.
        Dim lGardenID As Long = clsDepartment.GetWMS_Department(" WHERE [Code] = 'GARDEN'", typConnection).ID
        Dim typTools As cls_WMS_Department = clsDepartment.GetWMS_Department(" WHERE [Code] = 'TOOLS'", typConnection)
        ' Moves TOOLS under GARDEN and renames it in the same save.
        typTools.ParentDepartmentID = lGardenID
        typTools.Description = "Garden tools"
        Assert.True(clsDepartment.UpdateWMS_Department(typTools, typConnection))

        ' Reread by key, the department shows its new description.
        Assert.Equal("Garden tools", clsDepartment.GetWMS_Department(typTools.ID, typConnection).Description)
        ' The result holds GARDEN itself followed by TOOLS, the child moved under it.
        Assert.Equal({"GARDEN", "TOOLS"}, clsDepartment.FindAllChildDepartments(lGardenID, typConnection).Select(Function(d) d.Code).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APrincipalsChargingDefaultIsChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Two unit-of-measure parameters. Their keys are the charging units being swapped.
        Dim lEachID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "EACH", 0)
        Dim lPalletID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "PALLET", 0)
        ' The default starts by charging customer orders per EACH.
        Assert.True(clsPrincipalDefault.InsertWMS_PrincipalDefault(New cls_PrincipalDefault With {.PrincipalID = 5, .WarehouseID = 1, .CustOrderChargingUOM = lEachID}, typConnection))

        ' Found by a raw WHERE clause on the principal.
        Dim typDefault As cls_PrincipalDefault = clsPrincipalDefault.GetWMS_PrincipalDefault(" WHERE [PrincipalID] = 5", typConnection)
        typDefault.CustOrderChargingUOM = lPalletID
        Assert.True(clsPrincipalDefault.UpdateWMS_PrincipalDefault(typDefault, typConnection))
        ' This read joins in the unit's code. After the update the code is PALLET.
        Assert.Equal("PALLET", clsPrincipalDefault.GetPrincipalDefault(5, 1, 3, typConnection)._CO_ChargingUOMCode)
        ' Read by the default's own key, the stored unit key is PALLET's.
        Assert.Equal(lPalletID, clsPrincipalDefault.GetPrincipalDefault(typDefault.ID, typConnection).CustOrderChargingUOM)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheInstalledModulesAreListedAsActiveOrNot()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The MODULES_INSTALLED group holds one preference per module, keyed by module name.
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "MODULES_INSTALLED", 0)
        ' The keys of the Yes and No parameters are stored as the preferences' defaults.
        Dim lYesID As Long = clsYesNoVar.Yes(typConnection)
        Dim lNoID As Long = clsYesNoVar.No(typConnection)
        Assert.True(clsClientPreferences.InsertClientPreferences(New cls_ClientPreferences With {.GroupNameID = lGroupID, .FieldName = "icsTransport", .DefaultID = lYesID}, typConnection))
        Assert.True(clsClientPreferences.InsertClientPreferences(New cls_ClientPreferences With {.GroupNameID = lGroupID, .FieldName = "icsCRM", .DefaultID = lNoID}, typConnection))

        ' Returns module name to active flag, one entry per preference in the group, here two.
        Dim hshModules As Hashtable = clsModulesInstalled.GetModuleNamesActive(typConnection)
        Assert.Equal(2, hshModules.Count)
        ' A module whose default is Yes reads as True, and one whose default is No reads as False.
        Assert.True(CBool(hshModules("icsTransport")))
        Assert.False(CBool(hshModules("icsCRM")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReceiversOpeningHoursAreChangedFromTypedTimes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Monday's parameter. Its key is both the start day and the end day of the opening hours.
        Dim lMondayID As Long = TestDatabase.AddParam(typConnection, "DAYOFWEEK", "MON", 2)
        ' Opening hours run from 8:00 to 17:00 for sender/receiver 15.
        Assert.True(clsOpenTimes.InsertOpenTimes(New cls_OpenTimes With {.Type = ReferenceType.SENDERRECEIVER, .SenderReceiverID = 15, .StartDayID = lMondayID, .EndDayID = lMondayID,
                                                                         .StartTime = #8:00:00 AM#, .EndTime = #5:00:00 PM#, .Description = "Weekday"}, typConnection))

        ' Typed as the grid takes them: "7.3" is half past seven, "18" six in the evening.
        Dim typHours As cls_OpenTimes = clsOpenTimes.GetOpenTimes(" WHERE OT.[SenderReceiverID] = 15", typConnection)
        ' TimeToDate reads the typed text as hours and minutes: "7.3" gives 07:30 and "18" gives
        ' 18:00.
        typHours.StartTime = clsOpenTimes.TimeToDate(typConnection, "7.3")
        typHours.EndTime = clsOpenTimes.TimeToDate(typConnection, "18")
        ' Saves only the changed times over the existing record.
        Assert.True(clsOpenTimes.UpdateOpenTimes(typHours, typConnection))

        ' OT is the alias the query uses for the opening hours table, so conditions must be
        ' written against it.
        Dim typRead As cls_OpenTimes = clsOpenTimes.GetOpenTimes(" WHERE OT.[ID] = " & typHours.ID, typConnection)
        ' The times are formatted in 24-hour style, and the start day's code is joined in from the
        ' day parameter.
        Assert.Equal("07:30 18:00 MON", typRead.StartTime.ToString("HH:mm") & " " & typRead.EndTime.ToString("HH:mm") & " " & typRead._StartDayCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnIntervalReadingIsCorrectedAndTheRecordSignedOffAndBothAreLogged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The record has 16 intervals of 30 minutes, starting at 6:00.
        Dim typRecord As New cls_FML_QCIntervalRecord With {.WorkCentreID = 4, .ShiftID = 2, .BatchCardID = 9, .QuestionSetID = 3, .AnswerDate = #3/2/2027#,
                                                           .IntervalStartTime = #3/2/2027 6:00:00 AM#, .IntervalMinutes = 30, .NumberOfIntervals = 16}
        ' Saving sets the record's ID, which the line below refers to.
        Assert.True(clsQCIntervalRecord.InsertFML_QCIntervalRecord(typRecord, typConnection))
        Dim typLine As New cls_FML_QCIntervalRecordLine With {.FML_QCIntervalRecordID = typRecord.ID, .QuestionID = 7, .QuestionSetLineNo = 1}
        ' Every interval column is filled so none is left as Nothing. Only the first two hold
        ' readings, 20 and 21, and the rest are empty text.
        For iInterval As Integer = 0 To cls_FML_QCIntervalRecordLine.kiNumberIntervalColumns - 1
            typLine.atypInterval(iInterval) = New cls_FML_QCIntervalRecordLine.clsQCReading With {.Text = If(iInterval < 2, CStr(20 + iInterval), "")}
        Next
        Assert.True(clsQCIntervalRecordLine.InsertFML_QCIntervalRecordLine(typLine, typConnection))

        ' The second reading is corrected, then a supervisor signs the record off.
        Dim typRead As cls_FML_QCIntervalRecordLine = clsQCIntervalRecordLine.GetFML_QCIntervalRecordLine(typLine.ID, typConnection)
        ' The second reading, index 1, changes from 21 to 25.
        typRead.atypInterval(1).Text = "25"
        ' The flag at index 1 is set by hand alongside the edit. The log's entry for this reading
        ' is expected to follow it.
        typRead._abValueChanged(1) = True
        Assert.True(clsQCIntervalRecordLine.UpdateFML_QCIntervalRecordLine(typRead, typConnection))
        Dim typSigned As cls_FML_QCIntervalRecord = clsQCIntervalRecord.GetFML_QCIntervalRecord(typRecord.ID, typConnection)
        ' The supervisor's key and the sign-off time are saved as an update to the record.
        typSigned.SupervisorSignID = 5
        typSigned.SupervisorSignDate = #3/2/2027 2:00:00 PM#
        Assert.True(clsQCIntervalRecord.UpdateFML_QCIntervalRecord(typSigned, typConnection))

        ' Each reading is reread from a fresh read of the line. The first is unchanged and the
        ' second shows the correction.
        Assert.Equal({"20", "25"}, {clsQCIntervalRecordLine.GetFML_QCIntervalRecordLine(typLine.ID, typConnection).atypInterval(0).Text, clsQCIntervalRecordLine.GetFML_QCIntervalRecordLine(typLine.ID, typConnection).atypInterval(1).Text})
        ' The sign-off key is read back as a Long.
        Assert.Equal(5L, clsQCIntervalRecord.GetFML_QCIntervalRecord(typRecord.ID, typConnection).SupervisorSignID)
        ' Created twice; the line saved, and its second reading; the record signed off by the supervisor.
        Dim dtbLog As DataTable = typConnection.dbcConnector.GetDataTable("SELECT L.[ReferenceSubID], L.[UpdateUserID], P.[Code] FROM [UserUpdateLog] AS L INNER JOIN [Param] AS P ON P.[ID] = L.[UserUpdateTypeID] ORDER BY L.[ID]")
        ' The record's and the line's inserts each log CREATED. The line's save logs SAVED once
        ' with sub ID 0, and again with sub ID 2 for the corrected second reading. The sign-off
        ' logs SUPERVISOR.
        Assert.Equal({"0 CREATED", "0 CREATED", "0 SAVED", "2 SAVED", "0 SUPERVISOR"}, dtbLog.Rows.Cast(Of DataRow).Select(Function(r) r("ReferenceSubID") & " " & r("Code")).ToArray())
        ' The sign-off entry is logged under the supervisor's key, 5.
        Assert.Equal(5L, CLng(dtbLog.Rows(4)("UpdateUserID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReplacedSignatureIsPrintedWithTheInvoice()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A blank 4-by-2 bitmap is stored as the first signature for invoice 70.
        Assert.True(clsSignatureImage.InsertSignatureImage(New cls_SignatureImage With {.ImageContent = New Drawing.Bitmap(4, 2), .ReferenceID = 31, .ReferenceTypeEnum = EnumSignatureImageReferenceType.SalesOrder, .InvoiceID = 70}, typConnection))
        ' Reads the signature back with the same WHERE clause that the SQL builder takes.
        Dim typSignature As cls_SignatureImage = clsSignatureImage.Populate_SignatureImage(typConnection.dbcConnector.GetDataSet(clsSignatureImage.GetSQL_SignatureImage(typConnection, " WHERE [InvoiceID] = 70")), typConnection)

        ' Signed again on the device: a wider signature replaces the first.
        Dim bmpSignature As New Drawing.Bitmap(6, 2)
        ' Marks one pixel black so the printed image can be told apart from the blank first one.
        bmpSignature.SetPixel(5, 1, Drawing.Color.Black)
        typSignature.ImageContent = bmpSignature
        ' Saves the new image over the same record.
        Assert.True(clsSignatureImage.UpdateSignatureImage(typSignature, typConnection))

        Dim hstImages As New Hashtable
        ' Puts the invoice's signature image into the hashtable under the given key, which is the
        ' key the report reads.
        clsInvoice.SetInvoiceSignature(70, hstImages, "Signature", typConnection)
        Dim bmpPrinted As Drawing.Bitmap = CType(hstImages("Signature"), Drawing.Bitmap)
        ' The width of 6 and the black pixel show that the replacement, not the first image, is
        ' printed.
        Assert.Equal(6, bmpPrinted.Width)
        Assert.Equal(Drawing.Color.Black.ToArgb, bmpPrinted.GetPixel(5, 1).ToArgb)
        ' The update replaced the image in place, so only one signature row remains.
        Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [SignatureImage]").Rows.Cast(Of DataRow))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AChildsCostCentreMappingIsPointedAtAnotherCostCentre()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Two group cost centres. The mapping is moved from SALES to RETAIL.
        Dim lSalesID As Long = Add(typConnection, "INSERT INTO [FMS_GL_CostCentre] ([Code], [Description]) VALUES ('SALES', 'Group sales')")
        Dim lRetailID As Long = Add(typConnection, "INSERT INTO [FMS_GL_CostCentre] ([Code], [Description]) VALUES ('RETAIL', 'Group retail')")
        ' The child's cost centre 12 is mapped to SALES. The call takes the connector separately
        ' from the connection.
        Assert.True(clsChildCostCentreMapping.SaveChildCostCentreMappingFromChild(New cls_ChildCostCentreMapping With {.CompanyChildID = 1, .ChildCostCentreID = 12, .ChildCostCentreCode = "BNE-SALES", .ChildCostCentreDesc = "Sales", .CostCentreID = lSalesID},
                                                                                typConnection.dbcConnector, typConnection))

        ' Found by a raw WHERE clause on the child company.
        Dim typMapping As cls_ChildCostCentreMapping = clsChildCostCentreMapping.GetChildCostCentreMapping(" WHERE [CompanyChildID] = 1", typConnection)
        typMapping.CostCentreID = lRetailID
        Assert.True(clsChildCostCentreMapping.UpdateChildCostCentreMapping(typMapping, typConnection))
        Dim typRead As cls_ChildCostCentreMapping = clsChildCostCentreMapping.GetChildCostCentreMapping(" WHERE [CompanyChildID] = 1", typConnection)
        ' The mapping now points at RETAIL, while the child's own code stays as it was.
        Assert.Equal(lRetailID, typRead.CostCentreID)
        Assert.Equal("BNE-SALES", typRead.ChildCostCentreCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACancelledPutAwayGivesBackTheStockItHeldAndCannotBeCancelledTwice()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        ' Seeds a product with a unit of 12, handing the product's key back through lProductID.
        Dim lUOMID As Long = PurchasingTests.SeedProductUOM(typConnection, lProductID, 12)
        Dim lReceiptBinID As Long = Add(typConnection, "INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (1, 'RCV', 'Receiving')")
        Dim lShelfBinID As Long = Add(typConnection, "INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (1, 'A-01', 'Aisle A')")
        Add(typConnection, "INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty]) VALUES (@p0, 1, 36)", lProductID)
        Add(typConnection, "INSERT INTO [WMS_ProdWHBatch] ([ProductID], [WarehouseID], [Serial_Batch], [SOHQty]) VALUES (@p0, 1, 'B1', 36)", lProductID)
        ' The receiving bin holds all 36 of batch B1, matching the warehouse and batch totals
        ' seeded above.
        Add(typConnection, "INSERT INTO [WMS_ProdWHBatchBin] ([ProductID], [WarehouseID], [BinLocationID], [Serial_Batch], [SOHQty]) VALUES (@p0, 1, @p1, 'B1', 36)", lProductID, lReceiptBinID)
        ' Saved without issuing: 12 of the receiving bin's 36 are held for it.
        Dim typPutAway As New cls_WMS_PutAway With {.WarehouseID = 1, .BinLocationID = lReceiptBinID, .PutAwayDate = Today}
        ' Moves 12 of batch B1 from the receiving bin to shelf A-01.
        typPutAway.BatchBins.Add(New cls_WMS_PutAwayBatchBin With {.ProductID = lProductID, .SerialBatch = "B1", .StockQty = 12, .PickedQty = 12, .BinLocationID = lShelfBinID, .UOMID = lUOMID})
        ' False saves the put-away without issuing it, so stock is only reserved.
        Assert.True(clsPutAway.InsertWMS_PutAway(typPutAway, False, typConnection))
        Dim sReserved As String = "SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = @p0"
        ' Reading the receiving bin shows 12 reserved out of its 36.
        Assert.Equal(12D, CDec(typConnection.dbcConnector.GetDataTable(sReserved, New Hashtable From {{"@p0", lReceiptBinID}}).Rows(0)(0)))

        ' Cancelling releases the reservation and sets the Cancelled status.
        Assert.True(clsPutAway.CancelPutaway(typPutAway.ID, typConnection))
        ' Nothing stays reserved in the receiving bin.
        Assert.Equal(0D, CDec(typConnection.dbcConnector.GetDataTable(sReserved, New Hashtable From {{"@p0", lReceiptBinID}}).Rows(0)(0)))
        ' The put-away's status is compared by the key of the Cancelled status.
        Assert.Equal(clsPutAwayStatusVar.GetStatusID(ePutawayStatus.Cancelled, typConnection), clsPutAway.GetWMS_PutAway(typPutAway.ID, typConnection).StatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' A second cancel of the same put-away returns False.
        Assert.False(clsPutAway.CancelPutaway(typPutAway.ID, typConnection))
        ' The refusal is reported through the handler's message history under that message key.
        Assert.Contains("clsPutAway_2", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ATriggerNotReleasedHereIsKeptFoundByNameAndChangedWithoutBeingCreated()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The trigger text is held only as data in the record.
        Dim typTrigger As New cls_SQL_Triggers With {.Name = "trgBranchStamp", .Description = "Stamps a branch when changed", .Notes = "Customer specific", .Active = 1,
                                                     .SQL_Statement = "CREATE TRIGGER [dbo].[trgBranchStamp] ON [Branch] AFTER UPDATE AS UPDATE [Branch] SET [LastUpdated] = GETDATE()"}
        Assert.True(clsSQL_Triggers.InsertSQL_Triggers(typTrigger, typConnection))
        ' Found by its name once saved.
        Assert.True(clsSQL_Triggers.IsExist_SQL_Triggers("trgBranchStamp", typConnection))

        Dim typRead As cls_SQL_Triggers = clsSQL_Triggers.GetSQL_Triggers(" WHERE [Name] = 'trgBranchStamp'", typConnection)
        ' Excluding its own key, the name has no other record.
        Assert.False(clsSQL_Triggers.IsExist_SQL_Triggers("trgBranchStamp", typConnection, typRead.ID))
        typRead.Notes = "Customer specific, kept for the next release"
        ' Only the notes change on the saved record.
        Assert.True(clsSQL_Triggers.UpdateSQL_Triggers(typRead, typConnection))
        ' Reread by key, the record shows the new notes.
        Assert.Equal("Customer specific, kept for the next release", clsSQL_Triggers.GetSQL_Triggers(typRead.ID, typConnection).Notes)
        ' Released neither from the base nor here: the database does not get it.
        Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [name] FROM sys.objects WHERE [type] = 'TR'").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AGridCellsDropDownIsFilledFromAParameterListAndItsChoiceFoundByIDOrKind()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Two TASKWEEKENDTYPE parameters, saved LAST first and SKIP second, each with its enum
        ' value.
        Dim lLastDayID As Long = TestDatabase.AddParam(typConnection, "TASKWEEKENDTYPE", "LAST", eShortMonthDayAction.LastDay)
        Dim lSkipID As Long = TestDatabase.AddParam(typConnection, "TASKWEEKENDTYPE", "SKIP", eShortMonthDayAction.Skip)
        ' The helper reads its parameter lists through this connection.
        Dim objHelper As New clsXtraGridEditorHelper(typConnection)
        Dim cboEditor As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox

        ' Fills the editor from the parameter list. The last two arguments ask for a blank choice
        ' to head the list.
        objHelper.InitParamObjectComboBox("TASKWEEKENDTYPE", cboEditor, "(none)", True)

        ' The empty choice first, then the list in the order of its kinds.
        Assert.Equal({"", "SKIP", "LAST"}, cboEditor.Items.Cast(Of Object).Select(Function(o) o.ToString).ToArray())
        ' Finds the item for a parameter key and returns its code.
        Assert.Equal("SKIP", objHelper.GetParamGridObjectFromID(cboEditor, lSkipID).Code)
        ' Finds an item by enum value and returns that parameter's key.
        Assert.Equal(lLastDayID, objHelper.GetParamGridObjectFromEnum(cboEditor, eShortMonthDayAction.LastDay).ID)
        ' An enum value with no parameter gives an object whose ID is 0.
        Assert.Equal(0L, objHelper.GetParamGridObjectFromEnum(cboEditor, eShortMonthDayAction.FirstDayOfNextMonth).ID)
        ' Given an item of the list, the same item comes back.
        Assert.Same(cboEditor.Items(2), objHelper.GetParamGridObject(cboEditor.Items(2)))
        ' Plain text is not an item of the list, so the result's ID is 0.
        Assert.Equal(0L, objHelper.GetParamGridObject("LAST").ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProofOfDeliveryKeptAsAPdfIsShownWithThePdfIcon()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The default POD image location is given in TextField1.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('POD_IMAGE_LOCATION', 'DEFAULT', 'Default', 'pods')")
        Using bmpIcon As New Drawing.Bitmap(5, 3), stmIcon As New MemoryStream
            bmpIcon.Save(stmIcon, Drawing.Imaging.ImageFormat.Png)
            ' The icon is stored as PNG bytes under the name PDF_ICON, with its size of 5 by 3.
            Assert.True(clsImages.InsertImages(New cls_Images With {.Name = "PDF_ICON", .ImageContent = stmIcon.ToArray, .Width = 5, .Height = 3, .Filename = "pdf.png"}, typConnection))
        End Using
        ' The consignment's proof of delivery is stored as a PDF file name.
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [PODImageFilename]) VALUES ('CN000002', 'POD_CN000002_1.pdf')")

        Dim typPOD As cls_POD = clsPOD.GetPODDetail(lConsignmentID, typConnection)
        ' The file name is kept as stored.
        Assert.Equal("POD_CN000002_1.pdf", typPOD.PODImageFilename)
        ' For a PDF the image shown is the 5-by-3 icon.
        Assert.Equal("5x3", typPOD.PODImage.Width & "x" & typPOD.PODImage.Height)
        ' Assert.Same requires the very object that GetPDFIcon returns.
        Assert.Same(typPOD.PODImage, clsPOD.GetPDFIcon(typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABatchCardsLabourIsCostedFromItsTimeCardsAtTheEmployeesRateWithTheWorkCentresOverhead()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The employee type's numeric value of 30 is the hourly rate that the costs below are
        ' worked from.
        Dim lTypeID As Long = TestDatabase.AddParam(typConnection, "EMPLOYEE_TYPE", "OPERATOR", 30)
        Dim lEmployeeID As Long = Add(typConnection, "INSERT INTO [Employee] ([EmployeeNo], [Name], [Active], [EmployeeTypeID]) VALUES ('E07', 'Kim Lee', 1, @p0)", lTypeID)
        ' The work centre adds 10% overhead.
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 8, .OverheadPerc = 10}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        ' Eight normal hours, an hour and a half at time and a half, an hour at double time on batch card 9; another card's hour aside.
        Assert.True(clsTimeCard.SaveMFG_TimeCard(New cls_MFG_TimeCard With {.EmployeeID = lEmployeeID, .WorkCentreID = typCentre.ID, .BatchCardID = 9, .TimeCardDate = #3/2/2027#, .NormalHours = 8, .TimeHalfHours = 1.5, .DoubleHours = 1}, typConnection))
        ' Card 10's hour is another card's time, so it adds nothing to card 9.
        Assert.True(clsTimeCard.SaveMFG_TimeCard(New cls_MFG_TimeCard With {.EmployeeID = lEmployeeID, .WorkCentreID = typCentre.ID, .BatchCardID = 10, .TimeCardDate = #3/3/2027#, .NormalHours = 1}, typConnection))

        ' The hours are summed plainly: 8 + 1.5 + 1 = 10.5.
        Assert.Equal(10.5D, clsTimeCard.GetBatchCardHours(9, typConnection))
        Dim decLabour As Decimal = 0, decOverhead As Decimal = 0
        ' The labour and overhead come back through the two ByRef Decimals.
        Assert.True(clsTimeCard.SetTotalLabourCost(0, 9, decLabour, decOverhead, typConnection))
        ' Hours are weighted by their rates: (8 + 1.5 × 1.5 + 1 × 2) × 30 = 12.25 × 30 = 367.5.
        Assert.Equal(367.5D, decLabour)
        ' Overhead is the work centre's 10% of the labour: 367.5 × 0.1 = 36.75.
        Assert.Equal(36.75D, decOverhead)
        ' Found by batch card, the time card keeps its 8 normal hours.
        Assert.Equal(8D, CDec(clsTimeCard.GetMFG_TimeCard(" WHERE [BatchCardID] = 9", typConnection).NormalHours))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASelectionsFieldIsAddedAndCorrectedOnItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A saved selection for the debtor listing, named by its code.
        Dim typSelection As New cls_SelectionHeader With {.ProgramsReference = "frmDebtorListing", .Code = "NSW", .Description = "NSW customers"}
        Assert.True(clsSelectionHeader.InsertSelectionHeader(typSelection, typConnection))

        ' A selection field is added on its own, pointing at the header's key.
        Assert.True(clsSelectionDetail.InsertSelectionDetail(New cls_SelectionDetail With {.SelectionHeaderID = typSelection.ID, .ProgramsFieldName = "StateCode", .FieldDescription = "State", .SelectionType = "=", .Value1 = "NSW", .Active = 1}, typConnection))
        ' Found by a raw WHERE clause on the header's key.
        Dim typField As cls_SelectionDetail = clsSelectionDetail.GetSelectionDetail(" WHERE [SelectionHeaderID] = " & typSelection.ID, typConnection)
        typField.Value1 = "VIC"
        Assert.True(clsSelectionDetail.UpdateSelectionDetail(typField, typConnection))

        ' Read with the header, passing True, the details show the one field with its new value.
        Assert.Equal("StateCode = VIC", String.Join(" ", From d In clsSelectionHeader.GetSelectionHeader(typSelection.ID, typConnection, True).SelectionDetails Select d.ProgramsFieldName & " " & d.SelectionType & " " & d.Value1))
        ' Reread by its own key, the field has the new value.
        Assert.Equal("VIC", clsSelectionDetail.GetSelectionDetail(typField.ID, typConnection).Value1)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheDaysSinceTheLastReconciliationPutTheShiftsStaffHoursOnTheBatchCardsCompleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The day shift runs from 6:00 to 14:00 on every day of the week, so the day before today
        ' always has it.
        Dim typDay As New cls_Shift With {.Code = "DAY", .Name = "DAY", .StartTime = #1/1/1900 6:00:00 AM#, .EndTime = #1/1/1900 2:00:00 PM#, .MondayFlag = DBConnector.YesNoType.Yes,
                                          .TuesdayFlag = DBConnector.YesNoType.Yes, .WednesdayFlag = DBConnector.YesNoType.Yes, .ThursdayFlag = DBConnector.YesNoType.Yes,
                                          .FridayFlag = DBConnector.YesNoType.Yes, .SaturdayFlag = DBConnector.YesNoType.Yes, .SundayFlag = DBConnector.YesNoType.Yes}
        Assert.True(clsShift.InsertShift(typDay, typConnection))
        ' The key comes from Identity straight after the insert. The work centre link and the
        ' staff rows use typDay.ID.
        typDay.ID = typConnection.dbcConnector.Identity
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 8}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        ' Links the shift to the work centre so the reconciliation looks at that shift there.
        Add(typConnection, "INSERT INTO [MFG_WorkCentreShift] ([WorkCentreID], [ShiftID], [Preference]) VALUES (@p0, @p1, 1)", typCentre.ID, typDay.ID)
        Dim lEmployeeID As Long = Add(typConnection, "INSERT INTO [Employee] ([EmployeeNo], [Name], [Active]) VALUES ('E07', 'Kim Lee', 1)")
        ' Yesterday's day shift: Kim worked it and batch card 8 was completed in it. Time cards were last reconciled the day before.
        Dim dtYesterday As Date = Today.AddDays(-1)
        ' Card 8 is completed at 11:00, inside the shift.
        Add(typConnection, "INSERT INTO [FML_BatchCardCompletion] ([BatchCardID], [ProductID], [WorkCentreID], [ShiftID], [CompletionDate], [ActualQty], [UOMID], [IsReversed], [ReverseCompletionID]) VALUES (8, 3, @p0, @p1, @p2, 50, 0, 0, 0)",
            typCentre.ID, typDay.ID, dtYesterday.AddHours(11))
        ' The staff row starts at 6:00, with a batch card of 0.
        Dim lStaffID As Long = Add(typConnection, "INSERT INTO [FML_BatchCardStaff] ([WarehouseID], [WorkCentreID], [ShiftID], [BatchCardID], [ShiftStartDate]) VALUES (3, @p0, @p1, 0, @p2)", typCentre.ID, typDay.ID, dtYesterday.AddHours(6))
        ' The employee worked from 6:00 to 14:00: eight hours.
        Add(typConnection, "INSERT INTO [FML_BatchCardStaffEmployee] ([BatchCardStaffID], [EmployeeID], [StartDateTime], [EndDateTime]) VALUES (@p0, @p1, @p2, @p3)", lStaffID, lEmployeeID, dtYesterday.AddHours(6), dtYesterday.AddHours(14))
        ' The last reconciliation was two days ago, so only yesterday's shift remains to be done.
        Add(typConnection, "INSERT INTO [FML_TSTimeCardUpdate] ([WorkCentreID], [ShiftID], [ShiftStartDate], [TimeCardsUpdatedFlag]) VALUES (0, 0, @p0, 1)", Today.AddDays(-2))

        ' Puts each reconciled shift's staff hours onto the batch cards completed in it.
        Assert.True(clsTimeCard.ReconcileBatchCards(typConnection))

        ' The employee gets exactly one time card.
        Dim typCard As cls_MFG_TimeCard = Assert.Single(clsTimeCard.GetMFG_TimeCards(" WHERE [EmployeeID] = " & lEmployeeID, typConnection))
        ' Card 8 takes all 8 hours, dated yesterday.
        Assert.Equal("8 8 " & dtYesterday.ToString("yyyy-MM-dd"), typCard.BatchCardID & " " & typCard.NormalHours & " " & typCard.TimeCardDate.ToString("yyyy-MM-dd"))
        Dim dtbUpdates As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ShiftStartDate], [TimeCardsUpdatedFlag] FROM [FML_TSTimeCardUpdate] WHERE [WorkCentreID] = @p0", New Hashtable From {{"@p0", typCentre.ID}})
        ' The reconciliation records yesterday's 6:00 shift start for the work centre.
        Assert.Equal(dtYesterday.AddHours(6), CDate(Assert.Single(dtbUpdates.Rows.Cast(Of DataRow))("ShiftStartDate")))
        ' The shift is marked as having its time cards updated.
        Assert.Equal(1, CInt(dtbUpdates.Rows(0)("TimeCardsUpdatedFlag")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AShiftsHoursAreSplitEquallyBetweenBatchCardsCompletedWithNoProductionRate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typDay As New cls_Shift With {.Code = "DAY", .Name = "DAY", .StartTime = #1/1/1900 6:00:00 AM#, .EndTime = #1/1/1900 2:00:00 PM#, .MondayFlag = DBConnector.YesNoType.Yes,
                                          .TuesdayFlag = DBConnector.YesNoType.Yes, .WednesdayFlag = DBConnector.YesNoType.Yes, .ThursdayFlag = DBConnector.YesNoType.Yes,
                                          .FridayFlag = DBConnector.YesNoType.Yes, .SaturdayFlag = DBConnector.YesNoType.Yes, .SundayFlag = DBConnector.YesNoType.Yes}
        ' The same every-day shift from 6:00 to 14:00 as in the reconciliation test above.
        Assert.True(clsShift.InsertShift(typDay, typConnection))
        ' Taken from Identity straight after the insert, as in the test above.
        typDay.ID = typConnection.dbcConnector.Identity
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 8}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        ' The shift is linked to the work centre.
        Add(typConnection, "INSERT INTO [MFG_WorkCentreShift] ([WorkCentreID], [ShiftID], [Preference]) VALUES (@p0, @p1, 1)", typCentre.ID, typDay.ID)
        Dim lEmployeeID As Long = Add(typConnection, "INSERT INTO [Employee] ([EmployeeNo], [Name], [Active]) VALUES ('E07', 'Kim Lee', 1)")
        ' Yesterday Kim worked the eight-hour day shift, in which batch cards 8 and 9 were each completed once.
        Dim dtYesterday As Date = Today.AddDays(-1)
        ' Card 8 completes at 10:00 and card 9 at 11:00, both inside the shift.
        For Each lBatchCardID As Long In {8L, 9L}
            Add(typConnection, "INSERT INTO [FML_BatchCardCompletion] ([BatchCardID], [ProductID], [WorkCentreID], [ShiftID], [CompletionDate], [ActualQty], [UOMID], [IsReversed], [ReverseCompletionID]) VALUES (@p0, 3, @p1, @p2, @p3, 50, 0, 0, 0)",
                lBatchCardID, typCentre.ID, typDay.ID, dtYesterday.AddHours(lBatchCardID + 2))
        Next
        Dim lStaffID As Long = Add(typConnection, "INSERT INTO [FML_BatchCardStaff] ([WarehouseID], [WorkCentreID], [ShiftID], [BatchCardID], [ShiftStartDate]) VALUES (3, @p0, @p1, 0, @p2)", typCentre.ID, typDay.ID, dtYesterday.AddHours(6))
        ' An eight-hour shift for the employee.
        Add(typConnection, "INSERT INTO [FML_BatchCardStaffEmployee] ([BatchCardStaffID], [EmployeeID], [StartDateTime], [EndDateTime]) VALUES (@p0, @p1, @p2, @p3)", lStaffID, lEmployeeID, dtYesterday.AddHours(6), dtYesterday.AddHours(14))
        ' The last reconciliation was two days ago.
        Add(typConnection, "INSERT INTO [FML_TSTimeCardUpdate] ([WorkCentreID], [ShiftID], [ShiftStartDate], [TimeCardsUpdatedFlag]) VALUES (0, 0, @p0, 1)", Today.AddDays(-2))

        ' Shares the shift's hours across the cards completed in it.
        Assert.True(clsTimeCard.ReconcileBatchCards(typConnection))

        ' Two cards with no production rate split 8 hours equally: 8 ÷ 2 = 4 each.
        Assert.Equal("8 4;9 4", String.Join(";", From c In clsTimeCard.GetMFG_TimeCards(" WHERE [EmployeeID] = " & lEmployeeID & " ORDER BY [BatchCardID]", typConnection) Select c.BatchCardID & " " & c.NormalHours))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
