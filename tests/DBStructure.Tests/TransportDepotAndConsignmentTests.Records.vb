''' <summary>Transport jobs on the stand-in database: subcontractor payments and zones, pallet loads, credits, pre-deliveries, containers, planning rows, item lines and the records corrected after they are saved.</summary>
Partial Public Class TransportDepotAndConsignmentTests

    <Fact>
    Public Sub SubcontractorPaymentHeaderAndLineAreSavedAndEditedOnTheirOwn()
        ' Every test opens its connection this way and, at its end, expects the connection's
        ' message handler to hold no history, so a method that reports a problem there fails the
        ' test even when it returns True.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typHeader As New cls_SubcontractorPaymentHeader With {.PaymentDate = #3/6/2026#, .SubcontractorID = 4, .HourlyRate = 45, .TotalPickupHours = 2, .TotalAmount = 90}
        Assert.True(clsSubcontractorPaymentHeader.InsertSubcontractorPaymentHeader(typHeader, typConnection))
        ' The header is found again by its SubcontractorID because that read gives the ID the
        ' detail line needs to point at its header.
        Dim typRead As cls_SubcontractorPaymentHeader = clsSubcontractorPaymentHeader.GetSubcontractorPaymentHeader(" WHERE [SubcontractorID] = 4", typConnection)
        ' LineTotalCost is given as the string "90" while the other amounts on the line are
        ' numbers.
        Dim typLine As New cls_SubcontractorPaymentDetail With {.SubcontractorPaymentHeaderID = typRead.ID, .WorkingDate = #3/2/2026#, .WorkingHours = 2, .HourlyRate = 45, .LineNotes = "Pickups", .LineTotalCost = "90"}
        Assert.True(clsSubcontractorPaymentDetail.InsertSubcontractorPaymentDetail(typLine, typConnection))

        ' Header and detail are then edited through their own Update calls and read back by ID, so
        ' each change must land on its own row.
        typRead.Notes = "Extra hour agreed"
        typRead.TotalPickupHours = 3
        typRead.TotalAmount = 135
        Assert.True(clsSubcontractorPaymentHeader.UpdateSubcontractorPaymentHeader(typRead, typConnection))
        ' The detail is found by its header ID, which gives the detail's own ID for the update and
        ' the reread.
        Dim typReadLine As cls_SubcontractorPaymentDetail = clsSubcontractorPaymentDetail.GetSubcontractorPaymentDetail(" WHERE [SubcontractorPaymentHeaderID] = " & typRead.ID, typConnection)
        typReadLine.WorkingHours = 3
        typReadLine.LineNotes = "Pickups and returns"
        Assert.True(clsSubcontractorPaymentDetail.UpdateSubcontractorPaymentDetail(typReadLine, typConnection))

        Dim typHeaderAgain As cls_SubcontractorPaymentHeader = clsSubcontractorPaymentHeader.GetSubcontractorPaymentHeader(typRead.ID, typConnection)
        ' PaymentNo was never set by the test, so SP0001 comes from the save, and the update must
        ' leave it as it was; the four values are joined with "|" so one comparison checks them
        ' all.
        Assert.Equal("SP0001|Extra hour agreed|3|135", String.Join("|", typHeaderAgain.PaymentNo, typHeaderAgain.Notes, typHeaderAgain.TotalPickupHours, typHeaderAgain.TotalAmount))
        Dim typLineAgain As cls_SubcontractorPaymentDetail = clsSubcontractorPaymentDetail.GetSubcontractorPaymentDetail(typReadLine.ID, typConnection)
        ' WorkingHours 3 and the new note show the detail update reached the row read back by its
        ' own ID.
        Assert.Equal("Pickups and returns|3", typLineAgain.LineNotes & "|" & typLineAgain.WorkingHours)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Hours and rates with fractions are saved while the thread culture is German, where 45.5 is
    ''' written "45,5", and are read back after the culture is restored, so the exact values coming
    ''' back show the save does not depend on the thread's separator.
    ''' </summary>
    <Fact>
    Public Sub SubcontractorPaymentWithFractionalHoursIsSavedWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typHeader As New cls_SubcontractorPaymentHeader With {.PaymentDate = #3/6/2026#, .SubcontractorID = 4, .HourlyRate = 45.5D, .TotalPickupHours = 2.5D, .TotalAmount = 113.75D}
        Dim typLine As New cls_SubcontractorPaymentDetail With {.WorkingDate = #3/2/2026#, .WorkingHours = 2.5, .HourlyRate = 45.5, .LineNotes = "Pickups", .LineTotalCost = "113.75"}
        ' The current culture is kept so the Finally block can put it back; without that, later
        ' code on the same thread would still format and parse numbers with a comma.
        Dim cltSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(clsSubcontractorPaymentHeader.InsertSubcontractorPaymentHeader(typHeader, typConnection))
            ' The header ID is looked up inside the Try so the detail insert also runs under
            ' de-DE.
            typLine.SubcontractorPaymentHeaderID = clsSubcontractorPaymentHeader.GetSubcontractorPaymentHeader(" WHERE [SubcontractorID] = 4", typConnection).ID
            Assert.True(clsSubcontractorPaymentDetail.InsertSubcontractorPaymentDetail(typLine, typConnection))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cltSaved
        End Try

        Dim typRead As cls_SubcontractorPaymentHeader = clsSubcontractorPaymentHeader.GetSubcontractorPaymentHeader(" WHERE [SubcontractorID] = 4", typConnection)
        ' The Decimal arrays are compared element by element, so 45.5, 2.5 and 113.75 must come
        ' back exactly.
        Assert.Equal({45.5D, 2.5D, 113.75D}, {typRead.HourlyRate, typRead.TotalPickupHours, typRead.TotalAmount})
        Dim typReadLine As cls_SubcontractorPaymentDetail = clsSubcontractorPaymentDetail.GetSubcontractorPaymentDetail(" WHERE [SubcontractorPaymentHeaderID] = " & typRead.ID, typConnection)
        Assert.Equal({2.5, 45.5}, {typReadLine.WorkingHours, typReadLine.HourlyRate})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Two flag calls move a pallet load from to-export to exported: the first read comes after
    ''' only the export flag is set, the second after exported is set and the export flag is cleared
    ''' again.
    ''' </summary>
    <Fact>
    Public Sub PalletLoadIsFlaggedForExportAndThenAsExported()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Add runs the insert with its extra arguments bound to @p0, @p1 and so on, and gives back
        ' the ID the test then uses for the new row.
        Dim lLoadID As Long = Add(typConnection, "INSERT INTO [WMS_PalletLoad] ([LoadNo], [EnteredDate], [NumPallets]) VALUES ('PL00001', @p0, 2)", #3/2/2026#)

        Assert.True(clsPalletLoad.flagExportPalletLoad(lLoadID, True, typConnection))
        Dim typToExport As cls_WMS_PalletLoad = clsPalletLoad.GetWMS_PalletLoad(lLoadID, typConnection)
        Assert.True(clsPalletLoad.flagExportedPalletLoad(lLoadID, True, typConnection))
        Assert.True(clsPalletLoad.flagExportPalletLoad(lLoadID, False, typConnection))
        Dim typExported As cls_WMS_PalletLoad = clsPalletLoad.GetWMS_PalletLoad(lLoadID, typConnection)

        ' CBool turns the flags into True/False text so both states fit one string, and the
        ' expected pair flips between the two reads.
        Assert.Equal("True|False", CBool(typToExport.isToExport) & "|" & CBool(typToExport.isExported))
        Assert.Equal("False|True", CBool(typExported.isToExport) & "|" & CBool(typExported.isExported))
        ' NumPallets still at 2 shows the flag calls left the load's other columns alone.
        Assert.Equal(2, typExported.NumPallets)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A zone updated with True has its postcode lines replaced, not added to, and a later update
    ''' through the overload without that flag keeps the single line there.
    ''' </summary>
    <Fact>
    Public Sub SubcontractorZoneEditedHasItsPostcodesReplaced()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The three postcode IDs come back in the order of the codes, so lPostcodes(2) is the row
        ' for 2330.
        Dim lPostcodes As Long() = {"2320", "2325", "2330"}.Select(Function(sCode) Add(typConnection, "INSERT INTO [Postcode] ([Postcode], [Suburb], [Active]) VALUES (@p0, @p1, 1)", sCode, "TOWN" & sCode)).ToArray()
        Dim typZone As New cls_TMS_SubcontractorZone With {.SubcontractorID = 4, .Code = "HUN", .Description = "Hunter", .TransitDays = 1}
        ' The zone is first saved with the postcodes 2320 and 2325 only.
        typZone.Lines.AddRange(lPostcodes.Take(2).Select(Function(l) New cls_TMS_SubcontractorZoneLine With {.PostCodeID = l}))
        Assert.True(clsTMS_SubcontractorZone.InsertTMS_SubcontractorZone(typZone, True, typConnection))

        typZone.Description = "Upper Hunter"
        typZone.TransitDays = 2
        ' A new list holding only 2330 is put in place of the two lines before the update with
        ' True.
        typZone.Lines = New List(Of cls_TMS_SubcontractorZoneLine) From {New cls_TMS_SubcontractorZoneLine With {.PostCodeID = lPostcodes(2)}}
        Assert.True(clsTMS_SubcontractorZone.UpdateTMS_SubcontractorZone(typZone, True, typConnection))
        Dim typRead As cls_TMS_SubcontractorZone = clsTMS_SubcontractorZone.GetTMS_SubcontractorZone(typZone.ID, typConnection)

        Assert.Equal("Upper Hunter", typRead.Description)
        ' TransitDays is compared as a Decimal, hence the D suffix on 2.
        Assert.Equal(2D, typRead.TransitDays)
        ' Assert.Single fails if the first two lines were still there next to 2330, so this checks
        ' both that the old lines went and that the new one came.
        Assert.Equal(lPostcodes(2), Assert.Single(clsTMS_SubcontractorZone.GetSubcontractorZone(typZone.ID, typConnection, True).Lines).PostCodeID)
        typZone.Description = "Hunter valley"
        ' The two-argument UpdateTMS_SubcontractorZone changes the description, and the line count
        ' read afterwards is still one.
        Assert.True(clsTMS_SubcontractorZone.UpdateTMS_SubcontractorZone(typZone, typConnection))
        Assert.Equal("Hunter valley", clsTMS_SubcontractorZone.GetTMS_SubcontractorZone(typZone.ID, typConnection).Description)
        Assert.Single(clsTMS_SubcontractorZone.GetSubcontractorZone(typZone.ID, typConnection, True).Lines)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CreditEditedKeepsItsNumberAndTakesItsChangedLine()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A charge type is saved first so the credit line can point at its ID, which the insert
        ' sets on typCharge.
        Dim typCharge As New cls_ExtraCharge With {.Code = "FREIGHT", .Description = "Freight", .GLAccountID = 41}
        Assert.True(clsExtraCharge.InsertExtraCharge(typCharge, typConnection))
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000001')")
        Dim typCredit As New cls_TMS_CNCredit With {.CreditDate = #3/10/2026#, .ConsignmentID = lConsignmentID, .SubTotal = 20, .Tax = 2, .Total = 22, .Notes = "Late delivery"}
        typCredit.CreditLines = {New cls_TMS_CNCreditLine With {.ConsignmentID = lConsignmentID, .ChargeTypeID = typCharge.ID, .ChargeQuantity = 1, .ChargeRate = 20, .LineTotal = 20, .Tax = 2}}
        ' InsertTMS_CNCredit gives back the credit number as text, here CC0001, and sets the ID
        ' used for the reads below.
        Assert.Equal("CC0001", clsCNCredit.InsertTMS_CNCredit(typCredit, typConnection))
        ' The read passes True and its CreditLines are then edited by index, so this read must
        ' bring the lines with the header.
        Dim typRead As cls_TMS_CNCredit = clsCNCredit.GetTMS_CNCredit(typCredit.ID, typConnection, True)

        typRead.Notes = "Late delivery, two days"
        typRead.SubTotal = 40
        typRead.Tax = 4
        typRead.Total = 44
        ' Quantity 2 at the rate of 20 gives the line total of 40 and tax of 4, matching the
        ' header's new subtotal and tax.
        typRead.CreditLines(0).ChargeQuantity = 2
        typRead.CreditLines(0).LineTotal = 40
        typRead.CreditLines(0).Tax = 4
        ' The edited line is the one read, carrying its ID, so the update is expected to change
        ' that line rather than add a second one.
        Assert.True(clsCNCredit.UpdateTMS_CNCredit(typRead, typConnection))
        Dim typAgain As cls_TMS_CNCredit = clsCNCredit.GetTMS_CNCredit(typCredit.ID, typConnection, True)

        ' The number stays CC0001 although the credit's totals and notes were rewritten.
        Assert.Equal("CC0001|Late delivery, two days", typAgain.ConsignCreditNo & "|" & typAgain.Notes)
        Assert.Equal(44D, typAgain.Total)
        ' Assert.Single makes sure there is still just the one line, now at 40.
        Assert.Equal(40.0, Assert.Single(typAgain.CreditLines).LineTotal)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A pre-delivery booking with one consignment line is saved, then its booked-with name and
    ''' booking date are changed and read back.
    ''' </summary>
    <Fact>
    Public Sub PreDeliveryBookingIsChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' GetID finds the Param row named PREDELIVERY_CONFIRM_RESULT whose NumField1 is 1 and
        ' returns that row's ID.
        Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", 1, ManageParameters.ReturnTypes.NumField1)
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000001')")
        Dim typBooking As New cls_TMS_CNPreDelivery With {.BookedWith = "Jo at the dock", .ConfirmationResultID = lConfirmedID, .BookinDate = #3/12/2026#, .DateCreated = #3/10/2026#}
        typBooking.CNPreDeliveryLines.Add(New cls_TMS_CNPreDeliveryLine With {.ConsignmentID = lConsignmentID, .ConfirmedDeliveryDate = #3/12/2026#, .Notes = "Rear gate"})
        Assert.True(clsCNPreDelivery.InsertTMS_CNPreDelivery(typBooking, typConnection))
        Dim typRead As cls_TMS_CNPreDelivery = clsCNPreDelivery.GetTMS_CNPreDelivery(typBooking.ID, typConnection)

        typRead.BookedWith = "Sam in receiving"
        typRead.BookinDate = #3/13/2026#
        Assert.True(clsCNPreDelivery.UpdateTMS_CNPreDelivery(typRead, typConnection))
        Dim typAgain As cls_TMS_CNPreDelivery = clsCNPreDelivery.GetTMS_CNPreDelivery(typBooking.ID, typConnection)

        Assert.Equal("Sam in receiving", typAgain.BookedWith)
        Assert.Equal(#3/13/2026#, typAgain.BookinDate)
        ' The confirmation result was not edited, so the update must carry it over unchanged.
        Assert.Equal(lConfirmedID, typAgain.ConfirmationResultID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A container is linked to manifest 5, its tracking is set to Arrived at depot 3, and it is
    ''' then taken off the manifest; the tracking row written for manifest 5 must outlive the
    ''' removal.
    ''' </summary>
    <Fact>
    Public Sub ContainerArrivesOnItsManifestAndIsTakenOffKeepingItsTracking()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typContainer As New cls_TMS_Container With {.ContainerNo = "TCLU1111111", ._DepotID = 2}
        Assert.True(clsTMS_Container.InsertTMS_Container(typContainer, typConnection))
        ' Manifest 5 is only built in memory; SaveManifestContainers stores its container links
        ' under that ID.
        Dim typManifest As New cls_TMS_Manifest With {.ID = 5, .FromDepotID = 2, .ToDepotID = 3, ._StatusNumeric = 1}
        typManifest.ManifestContainers.Add(New cls_TMS_ManifestContainer With {.ContainerID = typContainer.ID, .ContainerNo = "TCLU1111111", .SealNo = "S1"})
        Assert.True(clsTMS_ManifestContainer.SaveManifestContainers(typManifest, typConnection))
        ' Rows runs the query and returns its result as text, so CLng turns the Arrived status
        ' row's ID back into a number.
        Dim lArrivedID As Long = CLng(Rows(typConnection, "SELECT [ID] FROM [Param] WHERE [Param] = 'CONTAINER_TRACKING_STATUS' AND [NumField1] = " & CInt(eTMSContainerStatus.Arrived)))

        ' The status ID, manifest 5 and the container are passed with depot 3 last, the depot
        ' later found on the tracking row.
        Assert.True(clsTMS_ManifestContainer.UpdateContainerTracking(lArrivedID, 5, typContainer.ID, typConnection, 3))
        Assert.True(clsTMS_ManifestContainer.RemoveContainerFromManifest(typContainer.ID, 5, typConnection))

        ' No container rows remain for manifest 5 after the removal.
        Assert.Equal(0, clsTMS_ManifestContainer.GetManifestContainers(5, typConnection).Tables(0).Rows.Count)
        ' Rows joins the row's columns with "|", so this reads as status Arrived at depot 3.
        Assert.Equal(lArrivedID & "|3", Rows(typConnection, "SELECT [StatusID], [DepotID] FROM [TMS_ContainerTracking] WHERE [ManifestID] = 5"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Two planning rows are made for one consignment, one for a plain item and one for an item
    ''' tied to a customer order line on a back order; the plain row is then moved on, and the
    ''' listing without back orders keeps only that one.
    ''' </summary>
    <Fact>
    Public Sub PlanningRowsAreSavedMovedOnAndListedWithoutBackOrders()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000001')")
        Dim lLineID As Long = Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@p0)", lConsignmentID)
        ' The inner Add makes customer order SO100 with back-order number 01, and its ID feeds the
        ' outer insert of the order line.
        Dim lBackOrderLineID As Long = Add(typConnection, "INSERT INTO [CustomerOrderLine] ([CustomerOrderID]) VALUES (@p0)", Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo]) VALUES ('SO100', '01')"))
        Dim lBackOrderItemID As Long = Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [CustomerOrderLineID]) VALUES (@p0, @p1)", lLineID, lBackOrderLineID)
        Dim lItemID As Long = Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID]) VALUES (@p0)", lLineID)
        For Each lItem As Long In {lItemID, lBackOrderItemID}
            ' Both rows start in at location reference 40 with a set movement time, so the update
            ' below has an earlier time to beat.
            Assert.True(clsConsignmentPlanning.InsertTMS_ConsignmentPlanning(New cls_TMS_ConsignmentPlanning With {.ConsignmentID = lConsignmentID, .CNItemLineID = lItem, .LocationReferenceID = 40, .InActualFlag = 1, .LastMovementDate = #3/2/2026 8:00#}, typConnection))
        Next
        ' The row is found by the plain item's line ID.
        Dim typRow As cls_TMS_ConsignmentPlanning = clsConsignmentPlanning.GetTMS_ConsignmentPlanning(" WHERE [CNItemLineID] = " & lItemID, typConnection)

        typRow.OutActualFlag = 1
        Assert.True(clsConsignmentPlanning.UpdateTMS_ConsignmentPlanning(typRow, typConnection))

        Dim typRead As cls_TMS_ConsignmentPlanning = clsConsignmentPlanning.GetTMS_ConsignmentPlanning(typRow.ID, typConnection)
        ' Flags and location are joined so one check shows the out flag set while the in flag and
        ' location 40 stayed.
        Assert.Equal("1|1|40", typRead.InActualFlag & "|" & typRead.OutActualFlag & "|" & typRead.LocationReferenceID)
        ' The move is stamped with the time it is saved.
        Assert.True(typRead.LastMovementDate > #3/2/2026 8:00#)
        ' The same where text, naming the column with its table, feeds both listings below.
        Dim sWhere As String = " WHERE [TMS_ConsignmentPlanning].[ConsignmentID] = " & lConsignmentID
        ' Without the third argument both planning rows are listed.
        Assert.Equal(2, clsConsignmentPlanning.GetConsignmentPlanning(sWhere, typConnection).Count)
        ' With True the row whose item has the back-order line drops out, leaving the plain item
        ' alone.
        Assert.Equal(lItemID, Assert.Single(clsConsignmentPlanning.GetConsignmentPlanning(sWhere, typConnection, True)).CNItemLineID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A charge-zone code is found once saved, is not counted against the row that owns it, and an
    ''' unknown code is not found.
    ''' </summary>
    <Fact>
    Public Sub ChargeZoneCodeIsTakenOnce()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typZone As New cls_ChargeZone With {.Code = "MC", .Description = "Metro to country"}
        Assert.True(clsChargeZone.InsertChargeZone(typZone, typConnection))
        ' The ID is taken from the connector's Identity after the insert and set on the zone for
        ' the exclusion check.
        typZone.ID = typConnection.dbcConnector.Identity()

        Assert.True(clsChargeZone.IsExist_ChargeZone("MC", typConnection))
        ' Passing the zone's own ID leaves that row out of the search, so a record being edited
        ' does not clash with its own code.
        Assert.False(clsChargeZone.IsExist_ChargeZone("MC", typConnection, typZone.ID))
        ' CM is the same two letters reversed and must not match MC.
        Assert.False(clsChargeZone.IsExist_ChargeZone("CM", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A tracking entry for container 8 is saved and then corrected to depot 3 and a later arrival
    ''' time; the count of tracking rows for the container staying at one shows the correction
    ''' changed the row rather than adding another.
    ''' </summary>
    <Fact>
    Public Sub ContainerTrackingEntryIsRecordedAndCorrected()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lArrivedID As Long = CLng(Rows(typConnection, "SELECT [ID] FROM [Param] WHERE [Param] = 'CONTAINER_TRACKING_STATUS' AND [NumField1] = " & CInt(eTMSContainerStatus.Arrived)))
        Assert.True(clsTMS_ContainerTracking.InsertTMS_ContainerTracking(New cls_TMS_ContainerTracking With {.ContainerID = 8, .StatusID = lArrivedID, .DepotID = 2, .ManifestID = 5, .ArrivedDate = #3/2/2026 10:00#}, typConnection))
        ' The entry is read by its ContainerID, which gives the ID used for the reread.
        Dim typEntry As cls_TMS_ContainerTracking = clsTMS_ContainerTracking.GetTMS_ContainerTracking(" WHERE [ContainerID] = 8", typConnection, True)

        typEntry.DepotID = 3
        typEntry.ArrivedDate = #3/2/2026 11:15#
        Assert.True(clsTMS_ContainerTracking.UpdateTMS_ContainerTracking(typEntry, typConnection))

        Dim typRead As cls_TMS_ContainerTracking = clsTMS_ContainerTracking.GetTMS_ContainerTracking(typEntry.ID, typConnection)
        ' Container and manifest are unchanged by the update; only the depot moved.
        Assert.Equal("8|3|5", typRead.ContainerID & "|" & typRead.DepotID & "|" & typRead.ManifestID)
        Assert.Equal(#3/2/2026 11:15#, typRead.ArrivedDate)
        Assert.Equal(1, clsTMS_ContainerTracking.GetNoTrackingRecordsForContainer(8, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A consignment's container line is saved against the first of two containers, then moved to
    ''' the second with a new dehire date.
    ''' </summary>
    <Fact>
    Public Sub ConsignmentsContainerLineIsSavedAndMovedToAnotherContainer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lContainers As Long() = {"TCLU1111111", "TCLU2222222"}.Select(Function(sNo) Add(typConnection, "INSERT INTO [TMS_Container] ([ContainerNo]) VALUES (@p0)", sNo)).ToArray()
        Assert.True(clsConsignmentContainer.InsertTMS_ConsignmentContainer(New cls_TMS_ConsignmentContainer With {.ConsignmentID = 11, .ContainerID = lContainers(0), .DehireDueDate = #3/20/2026#}, typConnection))
        Dim typLine As cls_TMS_ConsignmentContainer = clsConsignmentContainer.GetTMS_ConsignmentContainer(" WHERE [ConsignmentID] = 11", typConnection)
        ' _ContainerNo was never set on the line saved, so the read fills it from the container
        ' the ContainerID points at.
        Assert.Equal("TCLU1111111", typLine._ContainerNo)

        typLine.ContainerID = lContainers(1)
        typLine.DehireDueDate = #3/24/2026#
        Assert.True(clsConsignmentContainer.UpdateTMS_ConsignmentContainer(typLine, typConnection))

        Dim typRead As cls_TMS_ConsignmentContainer = clsConsignmentContainer.GetTMS_ConsignmentContainer(typLine.ID, typConnection)
        ' After the move _ContainerNo shows the second container's number, so it follows
        ' ContainerID on each read.
        Assert.Equal("TCLU2222222", typRead._ContainerNo)
        Assert.Equal(#3/24/2026#, typRead.DehireDueDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Two container lines, items 101 and 102, are checked at location reference 40 as planning
    ''' rows are added and one of them is moved out.
    ''' </summary>
    <Fact>
    Public Sub ContainersAreAtTheirFinalDepotOnlyWhenEachIsInAtItsReturnLocation()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' These are the Param IDs of the tracking locations whose NumField1 is 3 and 8.
        Dim lLocation3 As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 3, ManageParameters.ReturnTypes.NumField1)
        Dim lLocation8 As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 8, ManageParameters.ReturnTypes.NumField1)
        ' A return type whose NumField1 is 1 is met at location 3, any other at location 8.
        Dim lReturn1 As Long = TestDatabase.AddParam(typConnection, "RETURN_OFFSITE_TYPE", "YARD", 1)
        Dim lReturn0 As Long = TestDatabase.AddParam(typConnection, "RETURN_OFFSITE_TYPE", "DEPOT", 0)
        Dim sContainer As String = "INSERT INTO [TMS_ConsignmentContainer] ([ConsignmentID], [CNItemLineID], [ReturnOffsiteTypeID]) VALUES (11, @p0, @p1)"
        ' Item 101 takes return type YARD, NumField1 1, and so is met at location 3; item 102
        ' takes DEPOT, NumField1 0, and needs location 8.
        Add(typConnection, sContainer, 101, lReturn1)
        Add(typConnection, sContainer, 102, lReturn0)
        Dim sIn As String = "INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [LocationReferenceTypeID], [LocationReferenceID], [InActualFlag], [OutActualFlag]) VALUES (11, @p0, @p1, 40, 1, 0)"
        ' Both items are in at location 3 on reference 40, with in flag 1 and out flag 0.
        Add(typConnection, sIn, 101, lLocation3)
        Add(typConnection, sIn, 102, lLocation3)

        ' The result is False, since item 102 is at location 3 and not at 8.
        Assert.False(clsCNItemLine.CheckAllContainersAtFinalLocation(11, 40, typConnection))
        ' The row for 102 at location 8 is kept as lLastID so it can be moved out further down.
        Dim lLastID As Long = Add(typConnection, sIn, 102, lLocation8)
        ' Now 101 is in at 3 and 102 at 8, so the check passes; on reference 41 there are no rows
        ' and it fails.
        Assert.True(clsCNItemLine.CheckAllContainersAtFinalLocation(11, 40, typConnection))
        Assert.False(clsCNItemLine.CheckAllContainersAtFinalLocation(11, 41, typConnection))
        ' A container that has left again is no longer there.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [TMS_ConsignmentPlanning] SET [OutActualFlag] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", lLastID}}))
        ' With the row at 8 flagged out, item 102 is no longer at its location and the check fails
        ' again.
        Assert.False(clsCNItemLine.CheckAllContainersAtFinalLocation(11, 40, typConnection))
        ' Consignment 12 has no container lines at all, and the check gives True.
        Assert.True(clsCNItemLine.CheckAllContainersAtFinalLocation(12, 40, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Validation of a manifest fails while a pickup line for a stock order from a sender with
    ''' PreDeliveryConfirmation set has no confirmation line, and passes once a DateConfirmed line
    ''' for that order is added.
    ''' </summary>
    <Fact>
    Public Sub PickupOfAFlaggedSendersStockOrderWaitsForItsConfirmation()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber], [EstStartDateTime], [EstFinishDateTime]) VALUES ('M000001', @p0, @p1)", #3/3/2026 14:00#, #3/5/2026 8:00#)
        Dim lSenderID As Long = Add(typConnection, "INSERT INTO [SenderReceiver] ([Code], [Name], [PreDeliveryConfirmation]) VALUES ('ACME', 'Acme Stores', 1)")
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [SenderID]) VALUES ('CN000001', @p0)", lSenderID)
        Dim lLineID As Long = Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@p0)", lConsignmentID)
        Dim lOrderID As Long = Add(typConnection, "INSERT INTO [StockOrder] ([OrderNo], [BackOrderNo]) VALUES ('ST5', '0')")
        Dim lOrderLineID As Long = Add(typConnection, "INSERT INTO [StockOrderLine] ([StockOrderID]) VALUES (@p0)", lOrderID)
        Dim lItemID As Long = Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [StockOrderLineID]) VALUES (@p0, @p1)", lLineID, lOrderLineID)
        ' The item line is put on the manifest as a Pickup, which ties the stock order to the
        ' manifest being validated.
        Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID], [ManifestType]) VALUES (@p0, @p1, @p2, @p3)", lManifestID, lConsignmentID, lItemID, CInt(e_ManifestType.Pickup))
        Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", clsPreDeliveryConfirmation.enumResult.DateConfirmed, ManageParameters.ReturnTypes.NumField1)
        ' The confirmation header for the sender and the manifest exists, but it has no lines yet.
        Dim lConfirmationID As Long = Add(typConnection, "INSERT INTO [TMS_PreDeliveryConfirmation] ([SenderReceiverID], [ManifestID]) VALUES (@p0, @p1)", lSenderID, lManifestID)
        ' The validation fills sDocuments with the documents still waiting and empties it once
        ' none are.
        Dim sDocuments As String = ""

        Assert.False(clsPreDeliveryConfirmation.ValidatePrePickupDelivConfirmation(lManifestID, sDocuments, typConnection))
        ' Each waiting document is one line: the consignment number, the text Stock Order and the
        ' order number joined to its back-order number with a dash, separated by tabs and ended by
        ' vbNewLine.
        Assert.Equal("CN000001" & vbTab & "Stock Order" & vbTab & "ST5-0" & vbNewLine, sDocuments)
        ' The confirmation line points at the stock order's ID with the DateConfirmed result found
        ' above.
        Add(typConnection, "INSERT INTO [TMS_PreDeliveryConfirmationLine] ([PreDeliveryConfirmationID], [ReferenceTableID], [ReferenceTableTypeID], [ConfirmResultID], [ConfirmedDeliveryDate], [DateCreated]) VALUES (@p0, @p1, 2, @p2, @p3, @p4)",
            lConfirmationID, lOrderID, lConfirmedID, #3/4/2026#, #3/1/2026 9:00#)
        Assert.True(clsPreDeliveryConfirmation.ValidatePrePickupDelivConfirmation(lManifestID, sDocuments, typConnection))
        ' The same variable is reset to empty on the passing run, so a caller reusing it is left
        ' with no stale list.
        Assert.Equal("", sDocuments)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' An existing item line is edited and a new one added in one SaveCNItemLines call; the new
    ''' line's ID replaces the placeholder -1 on the consignment's container line, and a planning
    ''' row is made for it.
    ''' </summary>
    <Fact>
    Public Sub ItemLinesAreSavedWithTheirTrackingAndANewOneTakesItsContainer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' These are the Param IDs for the Warehouse_Depot tracking location type and for the
        ' TRACKING_STATUS row whose NumField1 is 3, both expected on the planning row.
        Dim lDepotTypeID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Warehouse_Depot, ManageParameters.ReturnTypes.NumField1)
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", 3, ManageParameters.ReturnTypes.NumField1)
        Dim lLineID As Long = Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (11)")
        Dim lOldID As Long = Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ItemNo], [Weight], [Barcode]) VALUES (@p0, 1, 5, 'CN1-1')", lLineID)
        ' The old line is read from the database so it carries its ID, and the check below finds
        ' weight 7 on that same ID.
        Dim typOld As cls_TMS_CNItemLine = clsCNItemLine.GetTMS_CNItemLine(lOldID, typConnection)
        typOld.Weight = 7
        ' ID -1 marks the new line, and the same -1 is set as CNItemLineID on the container line;
        ' _TrackingLocationTypeID and _TrackingLocationID give the place written to the planning
        ' row.
        Dim typNew As New cls_TMS_CNItemLine With {.ID = -1, .ConsignmentLineID = lLineID, .ItemNo = 2, .Weight = 3, .Barcode = "CN1-2", ._TrackingLocationTypeID = lDepotTypeID, ._TrackingLocationID = 40}
        Dim typConsignment As New cls_TMS_Consignment With {.ID = 11}
        typConsignment.ContainerLines.Add(New cls_TMS_ConsignmentContainer With {.CNItemLineID = -1})

        ' The save runs inside a transaction that the test opens and commits itself, and each of
        ' the three steps must return True.
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        Assert.True(clsCNItemLine.SaveCNItemLines(New List(Of cls_TMS_CNItemLine) From {typOld, typNew}, 11, typConnection, typConsignment))
        Assert.True(typConnection.dbcConnector.CommitTransaction())

        Assert.Equal(7.0, clsCNItemLine.GetTMS_CNItemLine(lOldID, typConnection).Weight)
        Assert.Equal("CN1-2", clsCNItemLine.GetTMS_CNItemLine(" WHERE [ItemNo] = 2", typConnection).Barcode)
        ' After the save typNew.ID holds the new row's ID, and the container line now carries it
        ' in place of -1.
        Assert.Equal(typNew.ID, typConsignment.ContainerLines(0).CNItemLineID)
        ' The planning row for consignment 11 carries the new item, the depot type, location 40,
        ' the status found above and an in flag of 1.
        Assert.Equal(String.Join("|", typNew.ID, lDepotTypeID, 40, lScheduledID, 1), Rows(typConnection, "SELECT [CNItemLineID], [LocationReferenceTypeID], [LocationReferenceID], [StatusID], [InActualFlag] FROM [TMS_ConsignmentPlanning] WHERE [ConsignmentID] = 11"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A vehicle's item for attention gets a new description and required date and keeps its open
    ''' status.
    ''' </summary>
    <Fact>
    Public Sub VehiclesItemForAttentionIsRescheduled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The open status is the REPAIRS_ITEM_STATUS row whose NumField1 is 0.
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "REPAIRS_ITEM_STATUS", 0, ManageParameters.ReturnTypes.NumField1)
        Assert.True(clsTMS_ItemForAttention.InsertTMS_ItemForAttention(New cls_TMS_ItemForAttention With {.FleetID = 3, .EnteredDate = #3/2/2026#, .RequiredDate = #3/9/2026#, .ItemDesc = "Brake light", .StatusID = lOpenID}, typConnection))
        Dim typItem As cls_TMS_ItemForAttention = clsTMS_ItemForAttention.GetTMS_ItemForAttention(" WHERE [FleetID] = 3", typConnection)

        typItem.ItemDesc = "Brake and tail light"
        typItem.RequiredDate = #3/12/2026#
        Assert.True(clsTMS_ItemForAttention.UpdateTMS_ItemForAttention(typItem, typConnection))

        Dim typRead As cls_TMS_ItemForAttention = clsTMS_ItemForAttention.GetTMS_ItemForAttention(typItem.ID, typConnection)
        Assert.Equal("Brake and tail light", typRead.ItemDesc)
        Assert.Equal(#3/12/2026#, typRead.RequiredDate)
        ' Status was not touched by the edit and must come back unchanged.
        Assert.Equal(lOpenID, typRead.StatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub NotDeliveredReasonOfAManifestLineIsCorrected()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddParam adds a Param row under PDA_NOT_DELIVERED_REASON with the code and number given,
        ' and its result is used as the ReasonID.
        Dim lClosedID As Long = TestDatabase.AddParam(typConnection, "PDA_NOT_DELIVERED_REASON", "CLOSED", 1)
        Dim lRefusedID As Long = TestDatabase.AddParam(typConnection, "PDA_NOT_DELIVERED_REASON", "REFUSED", 2)
        Assert.True(clsTMSManifestLineNotDeliveredReason.InsertTMS_ManifestLineNotDeliveredReason(New cls_TMS_ManifestLineNotDeliveredReason With {.ManifestLineID = 12, .ReasonID = lClosedID, .ReasonNote = "Gate locked", .CreatedDateTime = #3/10/2026 4:00:00 PM#}, typConnection, False))
        Dim typReason As cls_TMS_ManifestLineNotDeliveredReason = clsTMSManifestLineNotDeliveredReason.GetTMS_ManifestLineNotDeliveredReason(" WHERE [ManifestLineID] = 12", typConnection)

        typReason.ReasonID = lRefusedID
        typReason.ReasonNote = "Receiver refused the pallet"
        Assert.True(clsTMSManifestLineNotDeliveredReason.UpdateTMS_ManifestLineNotDeliveredReason(typReason, typConnection))

        ' The reread goes through the same ManifestLineID filter as the first read.
        Dim typRead As cls_TMS_ManifestLineNotDeliveredReason = clsTMSManifestLineNotDeliveredReason.GetTMS_ManifestLineNotDeliveredReason(" WHERE [ManifestLineID] = 12", typConnection)
        Assert.Equal(lRefusedID, typRead.ReasonID)
        Assert.Equal("Receiver refused the pallet", typRead.ReasonNote)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A remittance line's paid amount and reference are corrected, while the proposed amount stays
    ''' at 180.5.
    ''' </summary>
    <Fact>
    Public Sub RemittanceLineIsCorrectedToThePaidAmount()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsTMS_ConsignmentBCTI.InsertTMS_ConsignmentBCTI(New cls_TMS_ConsignmentBCTI With {.DebtorID = 4, .BCTI_Reference = "RCTI-501", .BCTI_ProposedAmt = 180.5, .BCTI_PaymentAmt = 180.5, .BCTI_InvoiceDate = #3/1/2026#, .BCTI_FileDate = #3/3/2026#, .ConsignmentID = 30}, typConnection))
        Dim typLine As cls_TMS_ConsignmentBCTI = clsTMS_ConsignmentBCTI.GetTMS_ConsignmentBCTI(" WHERE [BCTI_Reference] = 'RCTI-501'", typConnection)

        typLine.BCTI_PaymentAmt = 170
        typLine.BCTI_Reference = "RCTI-501A"
        Assert.True(clsTMS_ConsignmentBCTI.UpdateTMS_ConsignmentBCTI(typLine, typConnection))

        ' Assert.Single over the list for consignment 30 shows the update left one row rather than
        ' adding one.
        Dim typRead As cls_TMS_ConsignmentBCTI = Assert.Single(clsTMS_ConsignmentBCTI.GetTMS_ConsignmentBCTIList(" WHERE [ConsignmentID] = 30", typConnection))
        Assert.Equal("RCTI-501A", typRead.BCTI_Reference)
        Assert.Equal(170.0, typRead.BCTI_PaymentAmt)
        ' Only the fields edited changed; the proposed amount is carried through the update as
        ' read.
        Assert.Equal(180.5, typRead.BCTI_ProposedAmt)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A consignment's change log entry is marked sent by clearing NotSent and stamping DateSent,
    ''' while DateUpdated keeps its first value.
    ''' </summary>
    <Fact>
    Public Sub ConsignmentChangeIsMarkedSent()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [DebtorID]) VALUES ('CN000001', 7)")
        Assert.True(clsTMS_ConsignmentChangeLog.InsertTMS_ConsignmentChangeLog(New cls_TMS_ConsignmentChangeLog With {.ConsignmentID = lConsignmentID, .DateUpdated = #3/10/2026 2:30:00 PM#, .NotSent = 1}, typConnection))
        ' The where text uses the alias CLG for the change log's ConsignmentID column.
        Dim typLog As cls_TMS_ConsignmentChangeLog = clsTMS_ConsignmentChangeLog.GetTMS_ConsignmentChangeLog(" WHERE CLG.[ConsignmentID] = " & lConsignmentID, typConnection)

        typLog.NotSent = 0
        typLog.DateSent = #3/10/2026 3:00:00 PM#
        Assert.True(clsTMS_ConsignmentChangeLog.UpdateTMS_ConsignmentChangeLog(typLog, typConnection))

        Dim typRead As cls_TMS_ConsignmentChangeLog = clsTMS_ConsignmentChangeLog.GetTMS_ConsignmentChangeLog(" WHERE CLG.[ConsignmentID] = " & lConsignmentID, typConnection)
        ' The same ID on the reread shows the update changed the first entry in place.
        Assert.Equal(typLog.ID, typRead.ID)
        ' NotSent is turned into an Integer before it is compared with 0.
        Assert.Equal(0, CInt(typRead.NotSent))
        Assert.Equal(#3/10/2026 3:00:00 PM#, typRead.DateSent)
        Assert.Equal(#3/10/2026 2:30:00 PM#, typRead.DateUpdated)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
