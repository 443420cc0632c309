''' <summary>Transport records kept beside the manifests and consignments: manifest lines and containers, pallet loads and
''' pallet exchanges, pre-trip answers, commodity debtors, scanned items, remittance (BCTI) lines and area-to-area routes, on
''' the stand-in database.</summary>
Public Class TransportRecordsTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub ManifestLinesAreRenumberedMovedAndFoundByConsignment()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineIDs As New List(Of Long)
        ' Three lines on manifest 7, two of them at the same position.
        For Each nConsignment As Integer In {11, 12, 13}
            ' OrderPosition is Min(n - 10, 2), so consignments 11, 12 and 13 get 1, 2 and 2, which
            ' puts a tie at position 2.
            Dim typLine As New cls_TMS_ManifestLine With {.ManifestID = 7, .ConsignmentID = nConsignment, .OrderPosition = Math.Min(nConsignment - 10, 2), .ManifestType = e_ManifestType.Delivery}
            Assert.True(clsManifestLine.InsertTMS_ManifestLine(typLine, typConnection), typConnection.chlHandler.GetMessageHistory())
            ' Identity is read after each insert, so lLineIDs holds the line IDs in insert order.
            lLineIDs.Add(typConnection.dbcConnector.Identity())
        Next

        ' The tie is broken by ID: positions 1, 2, 3.
        Assert.False(clsManifestLine.UniqueOrderPosition(7, typConnection))
        ' The first call returned False and renumbered the lines, so the second finds the
        ' positions unique.
        Assert.True(clsManifestLine.UniqueOrderPosition(7, typConnection))
        ' The third line moves up one and swaps with the second.
        Assert.True(clsManifestLine.MoveConsignmentOrActivityOrder(lLineIDs(2), -1, 3, 7, typConnection))
        Dim drwRows() As DataRow = clsManifestLine.GetTrackingIDsForManifest(7, "OrderPosition", typConnection)
        Assert.Equal({lLineIDs(0), lLineIDs(2), lLineIDs(1)}, drwRows.Select(Function(r) CLng(r("ID"))).ToArray())
        ' A swap does not change the largest position, which stays 3.
        Assert.Equal(3, clsManifestLine.GetManifestLargestOrderPosition(7, typConnection))
        ' The moved line now holds position 2.
        Assert.Equal(2, clsManifestLine.GetTMS_ManifestLine(lLineIDs(2), typConnection).OrderPosition)

        Dim lManifestID As Long
        ' Consignment 12 is on manifest 7, and the third argument receives that manifest's ID.
        Assert.True(clsManifestLine.IsConsignmentManifested(12, typConnection, lManifestID))
        Assert.Equal(7L, lManifestID)
        ' Consignment 14 has no line, and the out argument may be left off.
        Assert.False(clsManifestLine.IsConsignmentManifested(14, typConnection))
        ' The list matches when any of its types is on a line. Consignment 11 is a delivery line,
        ' so a list with Delivery is True.
        Assert.True(clsManifestLine.DoesManifestLineTypeExist(11, New List(Of e_ManifestType) From {e_ManifestType.Pickup, e_ManifestType.Delivery}, typConnection))
        ' With Pickup alone there is no match.
        Assert.False(clsManifestLine.DoesManifestLineTypeExist(11, New List(Of e_ManifestType) From {e_ManifestType.Pickup}, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestContainersAreTrackedOnTheManifestAndDroppedWhenTakenOff()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lContainerIDs As New List(Of Long)
        For Each sNo As String In {"TCLU1111111", "TCLU2222222"}
            ' Both containers start at depot 2; the insert writes each new ID back onto the
            ' object.
            Dim typContainer As New cls_TMS_Container With {.ContainerNo = sNo, ._DepotID = 2}
            Assert.True(clsTMS_Container.InsertTMS_Container(typContainer, typConnection), typConnection.chlHandler.GetMessageHistory())
            lContainerIDs.Add(typContainer.ID)
        Next
        ' Manifest 5 from depot 2 to depot 3, in transit, carries both containers.
        Dim typManifest As New cls_TMS_Manifest With {.ID = 5, .FromDepotID = 2, .ToDepotID = 3, ._StatusNumeric = 1}
        For ixC As Integer = 0 To 1
            ' The seal numbers S0 and S1 show later which manifest-container row survives.
            typManifest.ManifestContainers.Add(New cls_TMS_ManifestContainer With {.ContainerID = lContainerIDs(ixC), .ContainerNo = "TCLU" & ixC, .SealNo = "S" & ixC})
        Next

        ' One save writes the manifest-container rows and a tracking row per container.
        Assert.True(clsTMS_ManifestContainer.SaveManifestContainers(typManifest, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.Equal(2, clsTMS_ManifestContainer.GetManifestContainers(5, typConnection).Tables(0).Rows.Count)
        ' Tracking rows are joined to Param to read the status code and are ordered by container
        ' ID, so row 1 is the second container.
        Dim sTracking As String = "SELECT T.[ContainerID], T.[DepotID], S.[Code] FROM [TMS_ContainerTracking] AS T INNER JOIN [Param] AS S ON S.[ID] = T.[StatusID] WHERE T.[ManifestID] = 5 ORDER BY T.[ContainerID]"
        Dim dtbTracking As DataTable = typConnection.dbcConnector.GetDataTable(sTracking)
        Assert.Equal(2, dtbTracking.Rows.Count)
        ' Tracking takes the manifest's status, shown as the INTRANSIT code.
        Assert.Equal("INTRANSIT", dtbTracking.Rows(0)("Code"))
        ' The tracking depot is the manifest's ToDepotID, 3, not the container's depot, 2.
        Assert.Equal(3L, CLng(dtbTracking.Rows(1)("DepotID")))

        ' The first container is taken off: its row and its tracking on this manifest go, the second stays.
        typManifest.ManifestContainers.RemoveAt(0)
        ' Saving with one container left deletes the dropped container's row and its tracking on
        ' this manifest.
        Assert.True(clsTMS_ManifestContainer.SaveManifestContainers(typManifest, typConnection), typConnection.chlHandler.GetMessageHistory())
        Dim drwContainer As DataRow = Assert.Single(clsTMS_ManifestContainer.GetManifestContainers(5, typConnection).Tables(0).Rows.Cast(Of DataRow))
        ' The remaining row is the second container's, seal S1.
        Assert.Equal("S1", drwContainer("SealNo"))
        dtbTracking = typConnection.dbcConnector.GetDataTable(sTracking)
        ' Only the second container's tracking row is left.
        Assert.Equal(lContainerIDs(1), CLng(Assert.Single(dtbTracking.Rows.Cast(Of DataRow))("ContainerID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PalletLoadLinesAreSavedDeletedAndListedWithTheirProducts()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLoadID As Long = Add(typConnection, "INSERT INTO [WMS_PalletLoad] ([LoadNo]) VALUES ('PL-1')")
        Dim lProductID As Long = Add(typConnection, "INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('APL', 'Apples')")
        ' The order line names SalesOrderID 40 directly; that value comes back through Populate
        ' below.
        Dim lOrderLineID As Long = Add(typConnection, "INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [QtyShipped]) VALUES (40, @p0, 12)", lProductID)
        Dim lPackageIDs As New List(Of Long)
        For Each sPallet As String In {"P-1", "P-2"}
            lPackageIDs.Add(Add(typConnection, "INSERT INTO [WMS_Package] ([PalletNo]) VALUES (@p0)", sPallet))
        Next
        Dim typLoad As New cls_WMS_PalletLoad With {.ID = lLoadID}
        typLoad.PalletLines.Add(New cls_WMS_PalletLoadLine With {.PackageID = lPackageIDs(0), .SalesOrderLineID = lOrderLineID})
        typLoad.PalletLines.Add(New cls_WMS_PalletLoadLine With {.PackageID = lPackageIDs(1), .SalesOrderLineID = lOrderLineID})
        ' Both pallets go against the same order line.
        Assert.True(clsPalletLoadLine.SaveLines(typLoad, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The second pallet is taken off the load.
        Dim lstLines As List(Of cls_WMS_PalletLoadLine) = clsPalletLoadLine.GetPalletLoadLines(lLoadID, typConnection)
        ' Both pallets were saved.
        Assert.Equal(2, lstLines.Count)
        ' The load's list is replaced by the stored first line, which carries its ID. The second
        ' line's ID goes into DeletedPalletLineIDs, so the next save deletes that line.
        typLoad.PalletLines = New List(Of cls_WMS_PalletLoadLine) From {lstLines.First(Function(l) l.PackageID = lPackageIDs(0))}
        typLoad.DeletedPalletLineIDs.Add(lstLines.First(Function(l) l.PackageID = lPackageIDs(1)).ID)
        Assert.True(clsPalletLoadLine.SaveLines(typLoad, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The view joins each line to its package and product, giving PalletNo and ProductDesc.
        Dim dtvLines As DataView = clsPalletLoadLine.GetPalletLoadLinesView(lLoadID, typConnection)
        Assert.Equal(1, dtvLines.Count)
        Assert.Equal("P-1", dtvLines(0)("PalletNo"))
        Assert.Equal("Apples", dtvLines(0)("ProductDesc"))
        ' The line's _SalesOrderID is 40, taken from its order line.
        Assert.Equal(40L, clsPalletLoadLine.Populate_WMS_PalletLoadLine(dtvLines, typConnection)._SalesOrderID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DocumentsPalletExchangesReplaceItsEarlierOnes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' ReferenceTypeID is stored as this parameter ID, not as the enum value passed to the
        ' save.
        Dim lSalesOrderTypeID As Long = clsParamVar.GetID(typConnection, "PALLET_TRACK_REFERENCE_TYPE", ePalletTrackingReferenceType.SalesOrder, ManageParameters.ReturnTypes.NumField1)
        Dim lstFirst As New List(Of cls_WMS_PalletTracking) From {New cls_WMS_PalletTracking With {.PalletTypeID = 3, .QtyOut = 4}, New cls_WMS_PalletTracking With {.PalletTypeID = 4, .QtyOut = 1}}
        ' Document 90 gets two exchanges: pallet types 3 and 4.
        Assert.True(clsPalletTracking.SaveDocumentPalletTrackingRecords(ePalletTrackingReferenceType.SalesOrder, 90, lstFirst, typConnection))
        ' Saved again with one exchange: the document keeps that one alone.
        Dim lstSecond As New List(Of cls_WMS_PalletTracking) From {New cls_WMS_PalletTracking With {.PalletTypeID = 3, .QtyOut = 5, .QtyIn = 2, .PalletTransferNo = "PT-9"}}
        ' The second save for the same document replaces both earlier rows with one.
        Assert.True(clsPalletTracking.SaveDocumentPalletTrackingRecords(ePalletTrackingReferenceType.SalesOrder, 90, lstSecond, typConnection))

        ' GetSQL_WMS_PalletTracking returns the select with the filter appended, and the table is
        ' wrapped in a view for Populate.
        Dim dtvLines As New DataView(typConnection.dbcConnector.GetDataTable(clsPalletTracking.GetSQL_WMS_PalletTracking(typConnection, " WHERE [ReferenceID] = 90")))
        Assert.Equal(1, dtvLines.Count)
        ' Reads the view's row 0 into an object.
        Dim typRead As cls_WMS_PalletTracking = clsPalletTracking.Populate_WMS_PalletTracking(dtvLines, typConnection, 0)
        Assert.Equal(lSalesOrderTypeID, typRead.ReferenceTypeID)
        Assert.Equal(5.0, typRead.QtyOut)
        Assert.Equal("PT-9", typRead.PalletTransferNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PalletExchangesWithHalfPalletsAreSavedWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Half-pallet quantities: 2.5 out, 1.5 in, 0.5 exchanged.
        Dim lstExchanges As New List(Of cls_WMS_PalletTracking) From {New cls_WMS_PalletTracking With {.PalletTypeID = 3, .QtyOut = 2.5, .QtyIn = 1.5, .QtyExchange = 0.5}}
        Dim ciCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes 2.5 as "2,5", so the saved values only read back as 2.5 if the save does
        ' not depend on the thread's culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(clsPalletTracking.SaveDocumentPalletTrackingRecords(ePalletTrackingReferenceType.SalesOrder, 91, lstExchanges, typConnection))
        Finally
            ' Restored in Finally so a failed save does not leave a comma culture on this thread
            ' for other tests.
            Threading.Thread.CurrentThread.CurrentCulture = ciCulture
        End Try

        ' The read happens after the culture is restored, so only the save ran under de-DE.
        Dim typRead As cls_WMS_PalletTracking = clsPalletTracking.Populate_WMS_PalletTracking(New DataView(typConnection.dbcConnector.GetDataTable(clsPalletTracking.GetSQL_WMS_PalletTracking(typConnection, " WHERE [ReferenceID] = 91"))), typConnection, 0)
        Assert.Equal({2.5, 1.5, 0.5}, {typRead.QtyOut, typRead.QtyIn, typRead.QtyExchange})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PreTripAnswerKeepsItsQuestionsAndAnswers()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typAnswer As New cls_TMS_QAAnswer With {.ManifestID = 5, .DriverID = 6, .FleetID = 8, .ReferenceType = eQA_ReferenceType.TMS_QAAnswer, .AnswerTime = #3/2/2026 6:15:00 AM#}
        ' For this answer a fleet is allowed but not required.
        Dim typCriteria As clsTMSQAAnswer.CriteriaRequired = clsTMSQAAnswer.GetRequiredCriteria(typAnswer, typConnection)
        Assert.True(typCriteria.FleetIDAllowed)
        Assert.False(typCriteria.FleetIDRequired)

        ' The insert writes the new ID onto typAnswer, and the lines below use it.
        Assert.True(clsTMSQAAnswer.InsertTMS_QAAnswer(typAnswer, typConnection))
        For Each sQuestion As String In {"Tyres checked?", "Lights working?"}
            Assert.True(clsTMSQAAnswerLine.InsertTMS_QAAnswerLine(New cls_TMS_QAAnswerLine With {.QAAnswerID = typAnswer.ID, .Question = sQuestion, .AnswerText = "Yes"}, typConnection))
        Next
        Dim lstLines As List(Of cls_TMS_QAAnswerLine) = clsTMSQAAnswerLine.GetTMS_QAAnswerLines(" WHERE [QAAnswerID] = " & typAnswer.ID, typConnection)
        Assert.Equal(2, lstLines.Count)
        ' One answer changed, the other removed.
        lstLines(0).AnswerText = "No"
        ' The second argument is the update time; here it is the current time.
        Assert.True(clsTMSQAAnswerLine.UpdateTMS_QAAnswerLine(lstLines(0), Now, typConnection))
        ' The delete takes a bare condition, without the leading WHERE that the Get methods
        ' expect.
        Assert.True(clsTMSQAAnswerLine.DeleteTMS_QAAnswerLine("[ID] = " & lstLines(1).ID, typConnection))

        Dim typRead As cls_TMS_QAAnswer = clsTMSQAAnswer.GetTMS_QAAnswer(typAnswer.ID, typConnection)
        ' The header keeps its fleet and answer time.
        Assert.Equal(8L, typRead.FleetID)
        Assert.Equal(#3/2/2026 6:15:00 AM#, typRead.AnswerTime)
        ' Only the changed line is left, holding its new answer and its original question.
        Dim typLine As cls_TMS_QAAnswerLine = Assert.Single(clsTMSQAAnswerLine.GetTMS_QAAnswerLines(" WHERE [QAAnswerID] = " & typAnswer.ID, typConnection))
        Assert.Equal("No", typLine.AnswerText)
        Assert.Equal("Tyres checked?", typLine.Question)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CommodityDebtorIsKeptOncePerCommodityAndDebtor()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddParam adds a COMMODITY parameter coded FROZEN and returns its ID.
        Dim lCommodityID As Long = TestDatabase.AddParam(typConnection, "COMMODITY", "FROZEN", 1)
        Dim lDebtorID As Long = Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D100', 'Cold Foods')")

        ' The row blocks use (BlockUse Yes) and does not allow it (AllowUse No).
        Assert.True(clsTMSCommodityDebtor.InsertCommodityDebtor(New cls_TMS_CommodityDebtor With {.CommodityID = lCommodityID, .DebtorID = lDebtorID, .BlockUse = DBConnector.YesNoType.Yes, .AllowUse = DBConnector.YesNoType.No}, typConnection))

        Assert.True(clsTMSCommodityDebtor.IsExist(lCommodityID, lDebtorID, typConnection))
        Dim typRead As cls_TMS_CommodityDebtor = clsTMSCommodityDebtor.GetCommodityDebtor(" WHERE [CommodityID] = " & lCommodityID, typConnection)
        ' As with the other existence checks, passing the row's own ID excludes it, so it does not
        ' clash with itself.
        Assert.False(clsTMSCommodityDebtor.IsExist(lCommodityID, lDebtorID, typConnection, typRead.ID))
        ' The commodity and debtor codes are filled in from the parameter and the debtor rows.
        Assert.Equal("FROZEN", typRead._CommodityCode)
        Assert.Equal("D100", typRead._DebtorCode)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.BlockUse)
        ' Only Active changes; it is read back by ID after the update.
        typRead.Active = DBConnector.YesNoType.No
        Assert.True(clsTMSCommodityDebtor.UpdateCommodityDebtor(typRead, typConnection))
        Assert.Equal(DBConnector.YesNoType.No, clsTMSCommodityDebtor.GetCommodityDebtor(typRead.ID, typConnection).Active)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ScanFileMarksItsItemsScanned()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lItemIDs As New List(Of Long)
        For nItem As Integer = 1 To 2
            ' Two items on consignment 30, with barcodes CN30-1 and CN30-2; each ID is read from
            ' the connector's identity.
            Assert.True(clsTMS_CNItemDetail.InsertTMS_CNItemDetail(New cls_TMS_CNItemDetail With {.ConsignmentID = 30, .ItemNo = nItem, .BarCode = "CN30-" & nItem}, typConnection))
            lItemIDs.Add(typConnection.dbcConnector.Identity())
        Next
        Dim typScanFile As New cls_TMS_CNBarcodeScanFile With {.CNBarcodeScanFileLines = New List(Of cls_TMS_CNBarcodeScanFileLines)}
        typScanFile.CNBarcodeScanFileLines.Add(New cls_TMS_CNBarcodeScanFileLines With {.CNItemDetailID = lItemIDs(1)})
        ' A line with CNItemDetailID 0 matches no item, and the call below still returns True.
        typScanFile.CNBarcodeScanFileLines.Add(New cls_TMS_CNBarcodeScanFileLines With {.CNItemDetailID = 0})

        Assert.True(clsTMS_CNItemDetail.UpdateScanned(typScanFile, typConnection))

        ' The first item is not in the scan file and stays unscanned.
        Assert.Equal(0, clsTMS_CNItemDetail.GetTMS_CNItemDetail(lItemIDs(0), typConnection).Scanned)
        Dim typRead As cls_TMS_CNItemDetail = clsTMS_CNItemDetail.GetTMS_CNItemDetail(lItemIDs(1), typConnection)
        ' Only the listed item is marked scanned, and its barcode is unchanged.
        Assert.Equal(1, typRead.Scanned)
        Assert.Equal("CN30-2", typRead.BarCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RemittanceLineIsFoundByItsReferenceAndReconciled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Proposed and paid amounts are both 180.5.
        Dim typBCTI As New cls_TMS_ConsignmentBCTI With {.DebtorID = 4, .BCTI_Reference = "RCTI-501", .BCTI_ProposedAmt = 180.5, .BCTI_PaymentAmt = 180.5, .BCTI_InvoiceDate = #3/1/2026#, .BCTI_FileDate = #3/3/2026#, .ConsignmentID = 30}
        Assert.True(clsTMS_ConsignmentBCTI.InsertTMS_ConsignmentBCTI(typBCTI, typConnection))

        ' IsExist finds the reference with no ID to exclude.
        Assert.True(clsTMS_ConsignmentBCTI.IsExist_TMS_ConsignmentBCTI("RCTI-501", typConnection))
        Dim typRead As cls_TMS_ConsignmentBCTI = clsTMS_ConsignmentBCTI.GetTMS_ConsignmentBCTI(" WHERE [BCTI_Reference] = 'RCTI-501'", typConnection)
        ' Excluding the row's own ID means the reference is no clash with itself.
        Assert.False(clsTMS_ConsignmentBCTI.IsExist_TMS_ConsignmentBCTI("RCTI-501", typConnection, typRead.ID))
        ' A new line starts unreconciled.
        Assert.Equal(DBConnector.YesNoType.No, typRead.Reconciled)
        ' True is stored as YesNoType.Yes.
        Assert.True(clsTMS_ConsignmentBCTI.UpdateTMS_ConsignmentBCTI_Reconcile(typRead.ID, True, typConnection))

        ' One line is on consignment 30; it is reconciled and keeps its amount and invoice date.
        typRead = Assert.Single(clsTMS_ConsignmentBCTI.GetTMS_ConsignmentBCTIList(" WHERE [ConsignmentID] = 30", typConnection))
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.Reconciled)
        Assert.Equal(180.5, typRead.BCTI_PaymentAmt)
        Assert.Equal(#3/1/2026#, typRead.BCTI_InvoiceDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AreaToAreaRouteIsFoundBothWaysAndACustomersOwnRouteFirst()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lAreaA As Long = Add(typConnection, "INSERT INTO [PickupDeliveryArea] ([Code], [Description]) VALUES ('NTH', 'North')")
        Dim lAreaB As Long = Add(typConnection, "INSERT INTO [PickupDeliveryArea] ([Code], [Description]) VALUES ('STH', 'South')")
        Dim lZoneID As Long = Add(typConnection, "INSERT INTO [ChargeZone] ([Code], [Description]) VALUES ('Z1', 'Zone one')")
        ' A route for everyone, and one for debtor 57 alone that takes longer.
        Dim typGeneral As New cls_AreaToArea With {.SenderAreaID = lAreaA, .ReceiverAreaID = lAreaB, .ChargeZoneID = lZoneID, .NumberKMs = 120, .NumberHours = 2, .Customers = New List(Of cls_AreaToAreaCustomer)}
        Assert.True(clsAreaToArea.InsertAreaToArea(typGeneral, typConnection))
        ' The customer's route has the same areas and zone but takes 3 hours, for debtor 57 only.
        Dim typOwn As New cls_AreaToArea With {.SenderAreaID = lAreaA, .ReceiverAreaID = lAreaB, .ChargeZoneID = lZoneID, .NumberKMs = 120, .NumberHours = 3, .Customers = New List(Of cls_AreaToAreaCustomer)}
        typOwn.Customers.Add(New cls_AreaToAreaCustomer With {.DebtorID = 57})
        ' The general route does not clash with a customer's own.
        Assert.False(clsAreaToArea.Exists(typOwn, typConnection))
        ' Both routes are stored for the same pair of areas.
        Assert.True(clsAreaToArea.InsertAreaToArea(typOwn, typConnection))

        ' South to north is the reciprocal of the general route; debtor 57 gets its own.
        Dim typFound As cls_AreaToArea = clsAreaToArea.GetAreaToArea(lAreaB, lAreaA, typConnection)
        ' The match is the general route and not debtor 57's, because no debtor was given.
        Assert.Equal(typGeneral.ID, typFound.ID)
        Assert.Equal("NTH", typFound._SenderAreaCode)
        ' The charge zone description is filled in from ChargeZone.
        Assert.Equal("Zone one", typFound._ChargeZoneDesc)
        ' Debtor 57 gets its own route, 3 hours.
        Assert.Equal(3.0, clsAreaToArea.GetAreaToArea(lAreaA, lAreaB, 57, typConnection).NumberHours)
        ' Debtor 58 has no route of its own and gets the general one, 2 hours.
        Assert.Equal(2.0, clsAreaToArea.GetAreaToArea(lAreaA, lAreaB, 58, typConnection).NumberHours)
        ' A second route for debtor 57 clashes with its own.
        Dim typAgain As New cls_AreaToArea With {.SenderAreaID = lAreaB, .ReceiverAreaID = lAreaA, .Customers = New List(Of cls_AreaToAreaCustomer) From {New cls_AreaToAreaCustomer With {.DebtorID = 57}}}
        ' typAgain runs B to A, yet it clashes with debtor 57's A to B route, so the reverse
        ' direction is checked for customer routes too.
        Assert.True(clsAreaToArea.Exists(typAgain, typConnection))
        ' The customer's route made general again: its customers are cleared.
        typOwn.Customers.Clear()
        ' Updating with an empty customer list deletes the route's customer rows.
        Assert.True(clsAreaToArea.UpdateAreaToArea(typOwn, typConnection))
        Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [AreaToAreaCustomer]").Rows.Count)
        ' A route with no charge zone is read back whole.
        Dim typNoZone As New cls_AreaToArea With {.SenderAreaID = lAreaB, .ReceiverAreaID = lAreaA, .NumberKMs = 90, .NumberHours = 1, .Customers = New List(Of cls_AreaToAreaCustomer)}
        Assert.True(clsAreaToArea.InsertAreaToArea(typNoZone, typConnection))
        ' The row is still found by ID, and its receiver area code is NTH.
        Assert.Equal("NTH", clsAreaToArea.GetAreaToArea(typNoZone.ID, typConnection)._ReceiverAreaCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AfterAPickupTheNextStopsReceiverIsQueuedAnSms()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Transport and SMS installed, read in as the calling program does when it starts; the process-wide list is cleared after.
        CodeListsFinanceOrdersServicesTests.InstallModule(typConnection, ICS_Enums.enumICSModules.TMS)
        CodeListsFinanceOrdersServicesTests.InstallModule(typConnection, ICS_Enums.enumICSModules.SMS)
        Try
            ' The module check must see Transport as installed before the alert runs.
            Assert.True(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.TMS, typConnection, True))
            ' The next-job alert: its recipients are the consignment's receiver (the type's Value names that statement), and its template.
            Dim lStatementID As Long = Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [LastUpdated], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title]) VALUES ('smsNextJobReceiver', @p0, '', 0, GETDATE(), 0, 0, 0, 0, '', 'Next job receiver')",
                                           "SELECT [ReceiverTelephoneNo] AS [TelephoneNo] FROM [TMS_Consignment] WHERE [ID] = %DocumentID%")
            ' Add runs an UPDATE here and its identity is ignored. @p0 is the alert type's
            ' NumField1 and @p1 the statement ID as text, stored in the type's Value.
            Add(typConnection, "UPDATE [Param] SET [Value] = @p1 WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @p0", EnumEmailAndExportType.Consignment_NextJob_Alert, lStatementID.ToString)
            Dim lTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.Consignment_NextJob_Alert, ManageParameters.ReturnTypes.NumField1)
            ' A mobile-format parameter row for AU, so the receivers' phone numbers can be
            ' handled.
            Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('MOBILE_FORMATS', 'AU', '04', '614')")
            ' The template belongs to the alert type by its parameter ID.
            Assert.True(clsSMSTemplate.InsertSMSTemplate(New cls_SMSTemplate With {.TemplateName = "Next job", .TemplateForID = lTypeID, .Message = "Your driver is on the way"}, typConnection))
            ' Manifest 9: the first stop is delivered, the second (consignment 21) is next.
            Dim lDeliveredID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", 6, ManageParameters.ReturnTypes.NumField1)
            Dim lConsignmentIDs As New List(Of Long)
            For Each sPhone As String In {"0400 000 001", "0400 000 002"}
                ' The phone text is bound once as @p0 and used as both the consignment number and
                ' the receiver's phone.
                lConsignmentIDs.Add(Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [ReceiverTelephoneNo]) VALUES (@p0, @p0)", sPhone))
            Next
            For ixL As Integer = 0 To 1
                Assert.True(clsManifestLine.InsertTMS_ManifestLine(New cls_TMS_ManifestLine With {.ManifestID = 9, .ConsignmentID = lConsignmentIDs(ixL), .OrderPosition = ixL + 1, .LineStatusID = If(ixL = 0, lDeliveredID, 0), .ManifestType = e_ManifestType.Delivery}, typConnection))
            Next

            ' The check for manifest 9 queues an SMS for the stop after the delivered one.
            Assert.True(clsTMS_Manifest.CheckForNextJobSMSAfterPickupOrDelivery(9, typConnection))

            ' The log entry is found by the alert's type ID; its DocumentID is the second
            ' consignment.
            Dim typLog As cls_SMSLog = clsSMSLog.GetSMSLog(" WHERE [DocumentTypeID] = " & lTypeID, typConnection)
            Assert.Equal(lConsignmentIDs(1), typLog.DocumentID)
            ' The manifest is the log's second reference (not read back by the log's own select).
            Assert.Equal(9L, CLng(typConnection.dbcConnector.GetDataTable("SELECT [DocumentID_2] FROM [SMSLog] WHERE [ID] = @ID", New Hashtable From {{"@ID", typLog.ID}}).Rows(0)(0)))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Reflection sets the private shared _hstModulesInstalled to Nothing, so later tests
            ' do not see TMS and SMS as installed.
            GetType(clsModulesInstalled).GetField("_hstModulesInstalled", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub PreTripAnswerKeepsItsTripPlanWhenUpdated()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' TripPlanID 12 is set on insert.
        Dim typAnswer As New cls_TMS_QAAnswer With {.ManifestID = 5, .DriverID = 6, .FleetID = 8, .TripPlanID = 12, .ReferenceType = eQA_ReferenceType.TMS_QAAnswer, .AnswerTime = #3/2/2026 6:15:00 AM#}
        Assert.True(clsTMSQAAnswer.InsertTMS_QAAnswer(typAnswer, typConnection))

        ' Loaded, then saved back unchanged.
        Assert.True(clsTMSQAAnswer.UpdateTMS_QAAnswer(clsTMSQAAnswer.GetTMS_QAAnswer(typAnswer.ID, typConnection), typConnection))

        ' Reading and updating both carry TripPlanID, so a load-and-save round trip keeps 12.
        Assert.Equal(12L, clsTMSQAAnswer.GetTMS_QAAnswer(typAnswer.ID, typConnection).TripPlanID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnswerLineKeepsWhoEnteredItWhenUpdated()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' QAAnswerID 1 has no header row in this test; the line is read back by that ID alone.
        Dim typLine As New cls_TMS_QAAnswerLine With {.QAAnswerID = 1, .Question = "Tyres checked?", .AnswerText = "Yes", .EnteredByID = 7, .EnteredDate = #3/2/2026 6:15:00 AM#}
        Assert.True(clsTMSQAAnswerLine.InsertTMS_QAAnswerLine(typLine, typConnection))
        typLine.AnswerText = "No"
        typLine.LastUpdatedByID = 8
        ' The date passed becomes LastUpdated, and the update leaves EnteredByID and EnteredDate
        ' as they were.
        Assert.True(clsTMSQAAnswerLine.UpdateTMS_QAAnswerLine(typLine, #3/2/2026 7:00:00 AM#, typConnection))

        Dim typRead As cls_TMS_QAAnswerLine = Assert.Single(clsTMSQAAnswerLine.GetTMS_QAAnswerLines(" WHERE [QAAnswerID] = 1", typConnection))
        Assert.Equal("No", typRead.AnswerText)
        ' The entered fields keep their first values.
        Assert.Equal(7L, typRead.EnteredByID)
        Assert.Equal(#3/2/2026 6:15:00 AM#, typRead.EnteredDate)
        Assert.Equal(8L, typRead.LastUpdatedByID)
        ' The last-updated fields carry the update's user and the date that was passed.
        Assert.Equal(#3/2/2026 7:00:00 AM#, typRead.LastUpdated)
        ' With no update date given, the line keeps the one it holds.
        Assert.True(clsTMSQAAnswerLine.UpdateTMS_QAAnswerLine(typRead, Nothing, typConnection))
        ' Passing Nothing for the date keeps the 07:00 the line already held.
        Assert.Equal(#3/2/2026 7:00:00 AM#, Assert.Single(clsTMSQAAnswerLine.GetTMS_QAAnswerLines(" WHERE [QAAnswerID] = 1", typConnection)).LastUpdated)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RemittanceAmountsAreSavedUnderACommaDecimalCulture()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim ciBefore As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE, 180.5 is written "180,5". Saving and reading both run in this culture to
        ' show the amounts survive it.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' The proposed and paid amounts both have fractional parts, 180.5 and 175.25.
            Dim typBCTI As New cls_TMS_ConsignmentBCTI With {.DebtorID = 4, .BCTI_Reference = "RCTI-502", .BCTI_ProposedAmt = 180.5, .BCTI_PaymentAmt = 175.25, .ConsignmentID = 30}
            Assert.True(clsTMS_ConsignmentBCTI.InsertTMS_ConsignmentBCTI(typBCTI, typConnection))
            Dim typRead As cls_TMS_ConsignmentBCTI = clsTMS_ConsignmentBCTI.GetTMS_ConsignmentBCTI(" WHERE [BCTI_Reference] = 'RCTI-502'", typConnection)
            Assert.Equal(180.5, typRead.BCTI_ProposedAmt)
            typRead.BCTI_PaymentAmt = 170.75
            ' The update runs under the same culture; only the paid amount changes.
            Assert.True(clsTMS_ConsignmentBCTI.UpdateTMS_ConsignmentBCTI(typRead, typConnection))

            typRead = clsTMS_ConsignmentBCTI.GetTMS_ConsignmentBCTI(typRead.ID, typConnection)
            ' The proposed amount is unchanged by the update.
            Assert.Equal(180.5, typRead.BCTI_ProposedAmt)
            Assert.Equal(170.75, typRead.BCTI_PaymentAmt)
        Finally
            ' The culture is restored even when an assertion fails.
            Threading.Thread.CurrentThread.CurrentCulture = ciBefore
        End Try
        ' The message check runs after the culture is restored.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
