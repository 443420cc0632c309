''' <summary>Transport jobs on the stand-in database: a consignment's open depot planning rows for a manifest, and a pre-delivery confirmation on a manifest that moves the dates and is then deleted.</summary>
Public Class TransportManifestJobsTests

    Friend Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>
    ''' Flattens a query result into one string, with columns joined by "|" and rows by ";". Two
    ''' rows of two columns read "a|b;c|d", and an empty result gives "". A Nothing table fails the
    ''' test, and the message carries the SQL followed by the connector's error.
    ''' </summary>
    Friend Shared Function Rows(typConnection As clsConnectionVars, sSQL As String) As String
        Dim dtbRows As DataTable = typConnection.dbcConnector.GetDataTable(sSQL)
        Assert.True(dtbRows IsNot Nothing, sSQL & " " & typConnection.dbcConnector.GetErrorException()?.Message)
        Return String.Join(";", dtbRows.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    <Fact>
    Public Sub ConsignmentsItemsStillAtADepotAreListedForTheManifestWithItsDepotsAndDebtor()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both location-type IDs are parameter rows found by the enum value held in NumField1, so
        ' the planning rows below store database IDs and not enum numbers.
        Dim lDepotID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Warehouse_Depot, ManageParameters.ReturnTypes.NumField1)
        Dim lReceiverID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Destination, ManageParameters.ReturnTypes.NumField1)
        ' The consignment has pickup depot 4, delivery depot 7 and debtor 9. The expected rows
        ' below show ConToDepotID 7, ConFromDepotID 4 and DebtorID 9, so these columns come from
        ' the consignment.
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [PickupDepotID], [DeliveryDepotID], [DebtorID]) VALUES ('CN000001', 4, 7, 9)")
        ' A second consignment whose item 16 sits in at the depot, so the result is shown to be
        ' filtered by consignment and not only by location and flags.
        Dim lOtherID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000002')")
        ' Item 11 is in at the depot, 12 is due in there; 13 has left, 14 is due in and out, 15 is due at the receiver, 16 is another consignment's.
        Dim sPlan As String = "INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [LocationReferenceTypeID], [StatusID], [InActualFlag], [InProposedFlag], [OutActualFlag], [OutProposedFlag]) VALUES (@p0, @p1, @p2, 5, @p3, @p4, @p5, @p6)"
        ' The statement binds @p0 as the consignment, @p1 as the item line, @p2 as the location
        ' type, then @p3 to @p6 as InActual, InProposed, OutActual and OutProposed, with StatusID
        ' fixed at 5.
        Add(typConnection, sPlan, lConsignmentID, 11, lDepotID, 1, 0, 0, 0)
        Add(typConnection, sPlan, lConsignmentID, 12, lDepotID, 0, 1, 0, 0)
        Add(typConnection, sPlan, lConsignmentID, 13, lDepotID, 1, 0, 1, 0)
        Add(typConnection, sPlan, lConsignmentID, 14, lDepotID, 0, 1, 0, 1)
        Add(typConnection, sPlan, lConsignmentID, 15, lReceiverID, 0, 1, 0, 0)
        Add(typConnection, sPlan, lOtherID, 16, lDepotID, 1, 0, 0, 0)

        ' Only items 11 and 12 are expected back. Each is at a depot with an in flag (actual or
        ' proposed) and no out flag. Items 13 and 14 carry an out flag, 15 is at a receiver
        ' location, and 16 belongs to lOtherID. The grid name passed in comes back in every row's
        ' GridName column.
        Dim dtvPlanning As DataView = clsConsignmentPlanning.GetConsignmentPlanningForManifest(lConsignmentID, "grdManifest", e_LocationReferenceType.Warehouse_Depot, typConnection)

        ' The view's own order is not relied on; sorting by item line makes the joined string
        ' fixed.
        dtvPlanning.Sort = "CNItemLineID"
        Dim sRows As String = String.Join(";", dtvPlanning.Cast(Of DataRowView).Select(Function(r) String.Join("|", r("CNItemLineID"), r("StatusID"), r("LocationReferenceTypeID"), r("GridName"), r("ConToDepotID"), r("ConFromDepotID"), r("DebtorID"))))
        Assert.Equal("11|5|" & lDepotID & "|grdManifest|7|4|9;12|5|" & lDepotID & "|grdManifest|7|4|9", sRows)
        ' An empty message history shows the call raised nothing through the handler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DateConfirmedWithinTheManifestMovesTheOrderAndConsignmentAndTheConfirmationIsLaterDeletedWithItsLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The confirmation's result is stored as the parameter ID whose NumField1 holds the
        ' DateConfirmed enum value.
        Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", CInt(clsPreDeliveryConfirmation.enumResult.DateConfirmed), ManageParameters.ReturnTypes.NumField1)
        ' The consignment and its order both start on 9 March, before the manifest's 10 to 14
        ' March window set below.
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [Instructions], [DeliveryDate]) VALUES ('CN000001', '', @p0)", #3/9/2026#)
        Dim lOrderID As Long = Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo], [ConsignmentID], [DeliveryDate]) VALUES ('SO1', '00', @p0, @p1)", lConsignmentID, #3/9/2026#)
        ' ManifestID 5 and SenderReceiverID 3 are the keys the read-back filters on.
        Dim typConfirmation As New cls_TMS_PreDeliveryConfirmation With {.SenderReceiverID = 3, .ManifestID = 5, .ManifestStartDate = #3/10/2026#, .ManifestFinishDate = #3/14/2026#, .BookedWith = "Jo", .Lines = New List(Of cls_TMS_PreDeliveryConfirmationLine)}
        ' The line refers to the customer order and confirms 12 March, which falls inside the 10
        ' to 14 March window. In contrast with TransportPreDeliveryDateTests, the only effect
        ' checked here is the moved dates.
        typConfirmation.Lines.Add(New cls_TMS_PreDeliveryConfirmationLine With {.ReferenceTableTypeID = clsPreDeliveryConfirmation.enumDocumentType.CustomerOrder, .ReferenceTableID = lOrderID,
                                                                                ._ConsignmentID = lConsignmentID, .ConfirmResultID = lConfirmedID, .ConfirmedDeliveryDate = #3/12/2026#, .Notes = "", .AttemptNumber = 1})

        ' On failure the handler's message history becomes the assertion message.
        Assert.True(clsPreDeliveryConfirmation.InsertOrUpdate_PreDeliveryConfirmation(typConfirmation, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The order's date has moved from 9 to 12 March. strftime reduces the stored value to a
        ' plain date so the time part cannot affect the comparison.
        Assert.Equal("2026-03-12", Rows(typConnection, "SELECT strftime('%Y-%m-%d', [DeliveryDate]) FROM [CustomerOrder]"))
        ' The consignment linked to the order moves with it.
        Assert.Equal("2026-03-12", Rows(typConnection, "SELECT strftime('%Y-%m-%d', [DeliveryDate]) FROM [TMS_Consignment]"))
        ' The filter is passed as raw SQL text, leading WHERE included, and the confirmation comes
        ' back with its lines.
        Dim typRead As cls_TMS_PreDeliveryConfirmation = clsPreDeliveryConfirmation.GetTMS_PreDeliveryConfirmation(" WHERE [ManifestID] = 5 AND [SenderReceiverID] = 3", typConnection)
        Assert.Equal(lOrderID, Assert.Single(typRead.Lines).ReferenceTableID)

        ' Deletes through the object that was read back, so the IDs of the header and its lines
        ' come from the database.
        Assert.True(clsPreDeliveryConfirmation.DeletePreDeliveryConfirmation(typRead, typConnection))

        ' Both counts are zero, so deleting the header also removed its line.
        Assert.Equal("0|0", Rows(typConnection, "SELECT (SELECT COUNT(*) FROM [TMS_PreDeliveryConfirmation]), (SELECT COUNT(*) FROM [TMS_PreDeliveryConfirmationLine])"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DiarysPreTripCheckIsSavedWithTheDriversSignatureAndReplacedWhenTheDiaryIsSavedAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A time zone row; its ID is given to the diary and is also the first argument of the
        ' pre-trip answer read below.
        Dim lTimeZoneID As Long = Add(typConnection, "INSERT INTO [TimeZone] ([Code], [Description], [TimeZoneID], [Offset], [DSTUsedFlag]) VALUES ('QLD', 'Brisbane', 'E. Australia Standard Time', 10, 0)")
        Dim typDiary As New cls_TMS_WorkDiary With {.DriverID = 1, .DiaryDate = #2026-03-02#, .TimeZoneID = lTimeZoneID}
        typDiary.DiaryLines.Add(New cls_TMS_WorkDiaryLine With {.LineTime = #2026-03-02 06:00#, .Location = "Depot", .WorkingFlag = 1})
        ' A 4-by-2 bitmap with one black pixel. Later the test only checks that a stored image
        ' comes back wider than one pixel.
        Dim bmpSignature As New Drawing.Bitmap(4, 2)
        bmpSignature.SetPixel(1, 1, Drawing.Color.Black)
        Dim typAnswer As New cls_TMS_PreTripAnswer With {.AnswerTime = #2026-03-02 06:00#, .QuestionSetID = 3, .VehicleTypeID = 4, .SignatureImage = bmpSignature}
        typAnswer.AnswerLines.Add(New cls_TMS_PreTripAnswerLine With {.LineNo = 1, .QuestionID = 7, .AnswerValue = 1})
        typDiary.PreTripAnswers.Add(typAnswer)
        ' One insert saves the diary, its line and its pre-trip answer with the signature. The
        ' next line reads typAnswer.ID, so the save writes the new ID back onto the object.
        Assert.True(clsWorkDiary.InsertTMS_WorkDiary(typDiary, typConnection), typConnection.chlHandler.GetMessageHistory())
        Dim lFirstID As Long = typAnswer.ID

        ' Saved again as the diary screen does: the check is replaced, not added to.
        typDiary.DiaryLines(0).ID = clsWorkDiaryLine.GetTMS_WorkDiaryLine(" WHERE [WorkDiaryID] = " & typDiary.ID, typConnection, True).ID
        ' The only data change is the answer value, from 1 to 2, so any new row has to come from
        ' the replacement itself.
        typAnswer.AnswerLines(0).AnswerValue = 2
        Assert.True(clsWorkDiary.UpdateTMS_WorkDiary(typDiary, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' A different ID after the update shows the answer was saved as a new row and not updated
        ' in place.
        Assert.NotEqual(lFirstID, typAnswer.ID)
        ' One answer line is left, linked to the new answer and holding value 2, so the first
        ' save's line is gone.
        Assert.Equal(typAnswer.ID & "|7|2", Rows(typConnection, "SELECT [PreTripAnswerID], [QuestionID], [AnswerValue] FROM [TMS_PreTripAnswerLine]"))
        ' The diary line's PreTripAnswerID is repointed to the replacement answer.
        Assert.Equal(typAnswer.ID, clsWorkDiaryLine.GetTMS_WorkDiaryLine(" WHERE [WorkDiaryID] = " & typDiary.ID, typConnection, True).PreTripAnswerID)
        ' Reading takes the time zone ID first; the answer time comes back as the 06:00 that was
        ' saved.
        Dim typRead As cls_TMS_PreTripAnswer = clsPreTripAnswer.GetTMS_PreTripAnswer(lTimeZoneID, " WHERE [ID] = " & typAnswer.ID, False, typConnection)
        Assert.Equal(#2026-03-02 06:00#, typRead.AnswerTime)
        Assert.Equal("3|4", typRead.QuestionSetID & "|" & typRead.VehicleTypeID)
        ' Reading the first ID gives an object with ID 0, so the old answer row was deleted and
        ' the reader returns an empty object, not Nothing.
        Assert.Equal(0L, clsPreTripAnswer.GetTMS_PreTripAnswer(lTimeZoneID, " WHERE [ID] = " & lFirstID, False, typConnection).ID)
        ' The signature is stored with the replacement answer and can be fetched by its ID.
        Dim imgSignature As Drawing.Image = clsPreTripAnswer.GetPreTripAnswerImage(typAnswer.ID, typConnection)
        Assert.NotNull(imgSignature)
        Assert.True(imgSignature.Width > 1)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DesignersViewIsFoundByItsIDAndItsNameIsTakenOnce()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' SQL_Statement is only stored as text here and is not run.
        Dim typView As New cls_DWZ_View With {.Name = "Orders", .Description = "Orders", .Notes = "Order numbers", .SQL_Statement = "SELECT [OrderNo] FROM [SalesOrder]"}
        Assert.True(clsDWZ_View.InsertDWZ_View(typView, typConnection))
        ' One row with one column comes back, so Rows returns just the ID and CLng can parse it.
        Dim lViewID As Long = CLng(Rows(typConnection, "SELECT [ID] FROM [DWZ_View] WHERE [Name] = 'Orders'"))

        Dim typRead As cls_DWZ_View = clsDWZ_View.GetDWZ_View(lViewID, typConnection)

        Assert.Equal("Orders|Order numbers|SELECT [OrderNo] FROM [SalesOrder]", typRead.Name & "|" & typRead.Notes & "|" & typRead.SQL_Statement)
        ' With no ID to exclude, an existing name counts as taken.
        Assert.True(clsDWZ_View.IsExist_DWZ_View("Orders", typConnection))
        ' Passing the view's own ID leaves it out of the check, so saving a view under its current
        ' name is no clash.
        Assert.False(clsDWZ_View.IsExist_DWZ_View("Orders", typConnection, lViewID))
        ' An unused name is free.
        Assert.False(clsDWZ_View.IsExist_DWZ_View("Invoices", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub VehicleTakenOffAManifestTemplateLeavesItsOtherVehicles()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Fleets 21 and 22 go on manifest 5, and fleet 21 also goes on manifest 6. This checks
        ' that a delete removes only one manifest's row and not the same fleet on another
        ' manifest.
        For Each lFleetID As Long In {21, 22}
            Assert.True(clsTMS_ManifestFleetTemplate.InsertTMS_ManifestFleet(New cls_TMS_ManifestFleet With {.ManifestID = 5, .FleetID = lFleetID, .Weight = 8000}, typConnection))
        Next
        Assert.True(clsTMS_ManifestFleetTemplate.InsertTMS_ManifestFleet(New cls_TMS_ManifestFleet With {.ManifestID = 6, .FleetID = 21}, typConnection))
        Dim typFirst As cls_TMS_ManifestFleet = clsTMS_ManifestFleetTemplate.GetManifestFleetClass(5, typConnection).First(Function(f) f.FleetID = 21)

        ' The delete uses the manifest-fleet row's own ID, not the fleet ID.
        Assert.True(clsTMS_ManifestFleetTemplate.Delete_SingleManifestFleet(typFirst.ID, typConnection))

        ' Manifest 5 keeps only fleet 22.
        Assert.Equal(22L, Assert.Single(clsTMS_ManifestFleetTemplate.GetManifestFleetClass(5, typConnection)).FleetID)
        ' Manifest 6 still has fleet 21, which shares its fleet ID with the deleted row.
        Assert.Equal(21L, Assert.Single(clsTMS_ManifestFleetTemplate.GetManifestFleetClass(6, typConnection)).FleetID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsolidatedManifestLineChangeIsQueuedAndThenMarkedCompleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The entry starts uncompleted; ItemsAffected is a comma-separated list kept as one
        ' string.
        Dim typQueued As New cls_TriggerQueue_ManifestLines_Consolidated With {.ConsignmentID = 8, .ManifestID = 5, .ManifestType = 1, .ItemsAffected = "11,12", .NewStatus = 3, .StatusChangedDateTime = #3/2/2026 9:30#, .ConsolidationGUID = "G-1"}
        Assert.True(clsTriggerQueue_ManifestLines_Consolidated.InsertTriggerQueue_ManifestLines_Consolidated(typQueued, typConnection))
        ' The entry is found by its GUID, so the ID the insert gave it does not need to be known.
        Dim typEntry As cls_TriggerQueue_ManifestLines_Consolidated = clsTriggerQueue_ManifestLines_Consolidated.GetTriggerQueue_ManifestLines_Consolidated(" WHERE [ConsolidationGUID] = 'G-1'", typConnection)

        ' Marks the entry done one minute after the status change.
        typEntry.CompletedFlag = 1
        typEntry.CompletedDateTime = #3/2/2026 9:31#
        Assert.True(clsTriggerQueue_ManifestLines_Consolidated.UpdateTriggerQueue_ManifestLines_Consolidated(typEntry, typConnection))

        Dim typRead As cls_TriggerQueue_ManifestLines_Consolidated = clsTriggerQueue_ManifestLines_Consolidated.GetTriggerQueue_ManifestLines_Consolidated(typEntry.ID, typConnection)
        ' The update keeps every field it did not change and stores the completed flag.
        Assert.Equal("8|5|11,12|3|1", typRead.ConsignmentID & "|" & typRead.ManifestID & "|" & typRead.ItemsAffected & "|" & typRead.NewStatus & "|" & typRead.CompletedFlag)
        Assert.Equal(#3/2/2026 9:31#, typRead.CompletedDateTime)
        ' The status-change time is unchanged by the update, which sets only the completed fields.
        Assert.Equal(#3/2/2026 9:30#, typRead.StatusChangedDateTime)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestLineIsMovedToAnotherVehicleInTheCallersTransaction()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both lines are on manifest 5 and fleet 31; consignment IDs 8 and 9 tell them apart.
        Dim sLine As String = "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [ManifestFleetID]) VALUES (5, @p0, 31)"
        Dim lMovedID As Long = Add(typConnection, sLine, 8)
        Add(typConnection, sLine, 9)

        ' The test opens the transaction itself. UpdateManifestFleet runs inside it and is
        ' expected to succeed without committing, because the commit follows as a separate call.
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        Assert.True(clsManifestLine.UpdateManifestFleet(lMovedID, 32, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())

        ' Only the moved line, consignment 8, is now on fleet 32.
        Assert.Equal("8|32;9|31", Rows(typConnection, "SELECT [ConsignmentID], [ManifestFleetID] FROM [TMS_ManifestLine] ORDER BY [ConsignmentID]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PalletLoadLinesAreSummedByProductWithTheirOrdersAndEachPalletBeneath()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLoadID As Long = Add(typConnection, "INSERT INTO [WMS_PalletLoad] ([LoadNo]) VALUES ('PL-1')")
        Dim lApplesID As Long = Add(typConnection, "INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('APL', 'Apples')")
        Dim lPearsID As Long = Add(typConnection, "INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('PRS', 'Pears')")
        Dim sOrder As String = "INSERT INTO [SalesOrder] ([OrderNo], [DeliveryDate]) VALUES (@p0, @p1)"
        Dim lFirstOrderID As Long = Add(typConnection, sOrder, "SO1", #3/12/2026#)
        Dim lSecondOrderID As Long = Add(typConnection, sOrder, "SO2", #3/12/2026#)
        Dim sLine As String = "INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [QtyShipped]) VALUES (@p0, @p1, @p2)"
        ' Three order lines: SO1 apples 10, SO2 apples 5 and SO2 pears 7, all wanted on 12 March.
        Dim lstOrderLineIDs As New List(Of Long) From {Add(typConnection, sLine, lFirstOrderID, lApplesID, 10), Add(typConnection, sLine, lSecondOrderID, lApplesID, 5), Add(typConnection, sLine, lSecondOrderID, lPearsID, 7)}
        Dim typLoad As New cls_WMS_PalletLoad With {.ID = lLoadID}
        ' One pallet per order line: P-1 holds SO1 apples, P-2 holds SO2 apples and P-3 holds SO2
        ' pears.
        For iPallet As Integer = 0 To 2
            Dim lPackageID As Long = Add(typConnection, "INSERT INTO [WMS_Package] ([PalletNo]) VALUES (@p0)", "P-" & (iPallet + 1))
            typLoad.PalletLines.Add(New cls_WMS_PalletLoadLine With {.PackageID = lPackageID, .SalesOrderLineID = lstOrderLineIDs(iPallet)})
        Next
        Assert.True(clsPalletLoadLine.SaveLines(typLoad, typConnection), typConnection.chlHandler.GetMessageHistory())
        Dim dtvLines As DataView = clsPalletLoadLine.GetPalletLoadLinesView(lLoadID, typConnection)

        ' ProcessPalletLines turns the per-pallet view into one row per product. Apples get 2
        ' pallets, quantity 10 + 5 = 15 and orders "SO1, SO2"; pears get 1 pallet, quantity 7 and
        ' order SO2. DateWanted comes from the orders' delivery date.
        clsPalletLoad.ProcessPalletLines(dtvLines, typConnection)

        ' The sort puts APL first, so dtvLines(0) below is the apples row.
        dtvLines.Sort = "ProductCode"
        ' Quantity goes through CDec so the comparison reads "15" whatever numeric type the column
        ' holds.
        Dim sProducts As String = String.Join(";", dtvLines.Cast(Of DataRowView).Select(Function(r) String.Join("|", r("ProductCode"), r("NumPallets"), CDec(r("Quantity")), r("OrderNo"), CDate(r("DateWanted")).ToString("yyyy-MM-dd"))))
        Assert.Equal("APL|2|15|SO1, SO2|2026-03-12;PRS|1|7|SO2|2026-03-12", sProducts)
        ' The "ProductPallets" relation links each product row to its pallets; apples hold P-1 and
        ' P-2.
        Dim sPallets As String = String.Join(",", dtvLines(0).Row.GetChildRows("ProductPallets").Select(Function(r) r("PalletNo").ToString))
        Assert.Equal("P-1,P-2", sPallets)
        ' The pallet table in the same DataSet keeps all three pallets.
        Assert.Equal(3, dtvLines.Table.DataSet.Tables("grdPalletLoadPallets").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
