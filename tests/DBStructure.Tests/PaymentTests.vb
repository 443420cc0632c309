''' <summary>Transport payments: drivers' hourly payments and their one-off payments, subcontractors and their payments, on the stand-in database.</summary>
Public Class PaymentTests

    ''' <summary>The shipped SUBCONTRACTOR_PAYMENT_STATUS rows (NumField1 the status), which driver payments share; returns the Entered status's ID.</summary>
    Private Shared Function SeedPaymentStatuses(ByVal typConnection As clsConnectionVars, ByRef lCancelledID As Long) As Long
        ' The Cancelled ID goes back through the ByRef argument, so one call gives the caller both
        ' IDs; both lookups find the SUBCONTRACTOR_PAYMENT_STATUS row by the enum value held in
        ' NumField1. The tests later compare a cancelled header's StatusID with the Cancelled ID.
        lCancelledID = clsParamVar.GetID(typConnection, "SUBCONTRACTOR_PAYMENT_STATUS", eSubcontractorPaymentStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
        Return clsParamVar.GetID(typConnection, "SUBCONTRACTOR_PAYMENT_STATUS", eSubcontractorPaymentStatus.Entered, ManageParameters.ReturnTypes.NumField1)
    End Function

    ''' <summary>
    ''' Takes a driver payment header with two lines through insert, read-back, a line-replacing
    ''' update and cancellation, all on one connection.
    ''' </summary>
    <Fact>
    Public Sub DriverPaymentIsNumberedKeepsItsLinesAndIsCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lCancelledID As Long
        Dim lEnteredID As Long = SeedPaymentStatuses(typConnection, lCancelledID)
        ' The test sets the header totals to agree with its lines: 5 + 3 = 8 hours, and 8 × 30 =
        ' 240 for cost, net and total. The test does not show whether saving recomputes them.
        Dim typPayment As New cls_TMS_DriverPaymtHeader With {.PaymentDate = #3/6/2026#, .DriverID = 7, .HourlyRate = 30, .Notes = "Week 10", .TotalDeliveryHours = 8, .TotalDeliveryCost = 240, .NetAmount = 240, .TotalAmount = 240, .StatusID = lEnteredID}
        typPayment.Detail = {New cls_TMS_DriverPaymtDetail With {.WorkingDate = #3/2/2026#, .WorkingHours = 5, .HourlyRate = 30, .LineNotes = "Monday"},
                             New cls_TMS_DriverPaymtDetail With {.WorkingDate = #3/3/2026#, .WorkingHours = 3, .HourlyRate = 30, .LineNotes = "Tuesday"}}

        ' The handler's message history is the failure text, so a failed save shows what was
        ' logged.
        Assert.True(clsDriverPaymt.InsertDriverPaymt(typPayment, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' DP0001 holds only if this is the first driver payment numbered on this connection's
        ' database, and the filter finds it through driver 7 alone.
        Dim typRead As cls_TMS_DriverPaymtHeader = clsDriverPaymtHeader.GetDriverPaymtHeader(" WHERE [DriverID] = 7", typConnection)
        Assert.Equal("DP0001", typRead.PaymentNo)
        Assert.Equal(240D, typRead.TotalAmount)
        ' Fetches one line by header ID and its LineNotes text, checking that the 3-hour Tuesday
        ' line was stored against the new header's ID.
        Assert.Equal(3.0, clsDriverPaymtDetail.GetDriverPaymtDetail(" WHERE [DriverPaymtHeaderID] = " & typRead.ID & " AND [LineNotes] = 'Tuesday'", typConnection).WorkingHours)
        ' Saving again replaces the lines with the ones it holds.
        typRead.Detail = {New cls_TMS_DriverPaymtDetail With {.WorkingDate = #3/4/2026#, .WorkingHours = 8, .HourlyRate = 30, .LineNotes = "Wednesday"}}
        ' Assert.Single further down fails on zero rows or on more than one. So the update must
        ' have removed the Monday and Tuesday lines as well as adding Wednesday.
        Assert.True(clsDriverPaymt.UpdateDriverPaymt(typRead, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' GetSQL_DriverPaymtDetail only builds the query text, and the connector runs it. That
        ' gives every matching row, where GetDriverPaymtDetail returns a single record.
        Dim dsLines As DataSet = typConnection.dbcConnector.GetDataSet(clsDriverPaymtDetail.GetSQL_DriverPaymtDetail(" WHERE [DriverPaymtHeaderID] = " & typRead.ID, typConnection))
        Assert.Equal("Wednesday", Assert.Single(dsLines.Tables(0).Rows.Cast(Of DataRow)())("LineNotes").ToString)
        ' Cancelling takes only the header ID. The reload through the ID overload shows that it
        ' sets the header's StatusID to the Cancelled ID from the seed helper.
        Assert.True(clsDriverPaymt.CancelDriverPaymt(typRead.ID, typConnection))
        Assert.Equal(lCancelledID, clsDriverPaymtHeader.GetDriverPaymtHeader(typRead.ID, typConnection).StatusID)
        ' An empty history at the end shows that nothing was logged at any step of the sequence,
        ' including the calls whose results were only asserted True.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A one-off payment has no lines. Its number carries the P prefix and is checked along with
    ''' one field update.
    ''' </summary>
    <Fact>
    Public Sub DriversOneOffPaymentIsNumberedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typPayment As New cls_TMS_DriverPayment With {.PaymentDate = #3/6/2026#, .DriverID = 7, .RunsheetID = 12, .Amount = 55.5, .Remarks = "Tolls"}

        Assert.True(clsDriverPayment.InsertTMS_DriverPayment(typPayment, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_TMS_DriverPayment = clsDriverPayment.GetTMS_DriverPayment(" WHERE [DriverID] = 7", typConnection)
        Assert.Equal("P0001", typRead.PaymentNo)
        Assert.Equal(55.5, typRead.Amount)
        typRead.Remarks = "Tolls and parking"
        Assert.True(clsDriverPayment.UpdateTMS_DriverPayment(typRead, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' Reading by ID again shows that the new remark was written to the database, not only kept
        ' in the object.
        Assert.Equal("Tolls and parking", clsDriverPayment.GetTMS_DriverPayment(typRead.ID, typConnection).Remarks)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Follows the driver payment test for a subcontractor: 2 pickup hours at 45 give the 90 set
    ''' for cost, net and total, and the number takes the SP prefix.
    ''' </summary>
    <Fact>
    Public Sub SubcontractorPaymentIsNumberedKeepsItsLinesAndIsCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lCancelledID As Long
        Dim lEnteredID As Long = SeedPaymentStatuses(typConnection, lCancelledID)
        Dim typPayment As New cls_SubcontractorPaymentHeader With {.PaymentDate = #3/6/2026#, .SubcontractorID = 4, .HourlyRate = 45, .TotalPickupHours = 2, .TotalPickupCost = 90, .NetAmount = 90, .TotalAmount = 90, .StatusID = lEnteredID}
        typPayment.Detail = {New cls_SubcontractorPaymentDetail With {.WorkingDate = #3/2/2026#, .WorkingHours = 2, .HourlyRate = 45, .LineNotes = "Pickups"}}

        Assert.True(clsSubcontractorPayment.InsertSubcontractorPayment(typPayment, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_SubcontractorPaymentHeader = clsSubcontractorPaymentHeader.GetSubcontractorPaymentHeader(" WHERE [SubcontractorID] = 4", typConnection)
        Assert.Equal("SP0001", typRead.PaymentNo)
        Assert.Equal(90D, typRead.TotalAmount)
        ' Only the line changes, to 3 hours. The header keeps its 2-hour, 90 totals, and the test
        ' does not check them after the update.
        typRead.Detail = {New cls_SubcontractorPaymentDetail With {.WorkingDate = #3/2/2026#, .WorkingHours = 3, .HourlyRate = 45, .LineNotes = "Pickups and returns"}}
        Assert.True(clsSubcontractorPayment.UpdateSubcontractorPayment(typRead, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' The same single-row check as for drivers: the earlier "Pickups" line has to be gone
        ' after the update.
        Dim dsLines As DataSet = typConnection.dbcConnector.GetDataSet(clsSubcontractorPaymentDetail.GetSQL_SubcontractorPaymentDetail(" WHERE [SubcontractorPaymentHeaderID] = " & typRead.ID, typConnection))
        Assert.Equal("Pickups and returns", Assert.Single(dsLines.Tables(0).Rows.Cast(Of DataRow)())("LineNotes").ToString)
        Assert.True(clsSubcontractorPayment.CancelSubcontractorPayment(typRead.ID, typConnection))
        Assert.Equal(lCancelledID, clsSubcontractorPaymentHeader.GetSubcontractorPaymentHeader(typRead.ID, typConnection).StatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A subcontractor row points to a creditor row. It is checked by creditor ID, found by the
    ''' creditor's code, and read back with the creditor's name.
    ''' </summary>
    <Fact>
    Public Sub SubcontractorIsRegisteredAgainstItsCreditorAndFoundByItsCode()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The creditor is inserted with plain SQL. Identity is read on the next line, before any
        ' other insert, so it still holds this creditor's new ID.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('TRK01', 'Fast Trucks')"))
        Dim lCreditorID As Long = typConnection.dbcConnector.Identity
        Dim typSubcontractor As New cls_TMS_Subcontractor With {.CreditorID = lCreditorID, .AdminFeePercentage = 5, .Licence = "HC-7781", .ExpiryDate = #6/30/2027#, .VehicleRegistration = "XYZ789", .ConnotePrefix = "FT"}

        Assert.True(clsSubcontractor.InsertSubcontractor(typSubcontractor, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' IsExist_Subcontractor takes the creditor ID, not a subcontractor ID.
        ' FindFirstSubcontractor takes the creditor's code and returns the subcontractor's own ID.
        Assert.True(clsSubcontractor.IsExist_Subcontractor(lCreditorID, typConnection))
        Dim lID As Long = clsSubcontractor.FindFirstSubcontractor("TRK01", typConnection)
        Dim typRead As cls_TMS_Subcontractor = clsSubcontractor.GetSubcontractor(lID, typConnection)
        Assert.Equal("HC-7781", typRead.Licence)
        Assert.Equal(#6/30/2027#, typRead.ExpiryDate)
        ' The creditor's name comes back on the read subcontractor, so GetSubcontractor fills the
        ' linked Creditor as well as its own fields.
        Assert.Equal("Fast Trucks", typRead.Creditor.Name)
        typRead.VehicleRegistration = "ABC123"
        Assert.True(clsSubcontractor.UpdateSubcontractor(typRead, typConnection), typConnection.chlHandler.GetMessageHistory())
        Assert.Equal("ABC123", clsSubcontractor.GetSubcontractor(lID, typConnection).VehicleRegistration)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Builds a subcontractor, a consignment and a manifest linking them. An upload table is then
    ''' validated, its failed row dropped, and the rest inserted and processed, and the charge is
    ''' traced onto the manifest's costs.
    ''' </summary>
    <Fact>
    Public Sub SubcontractorInvoiceIsCheckedSavedAndChargedToItsManifest()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('TRK01', 'Fast Trucks')"))
        ' The subcontractor carries only its creditor link, which is enough for
        ' FindFirstSubcontractor to find it by the code TRK01.
        Assert.True(clsSubcontractor.InsertSubcontractor(New cls_TMS_Subcontractor With {.CreditorID = dbc.Identity}, typConnection))
        Dim lSubcontractorID As Long = clsSubcontractor.FindFirstSubcontractor("TRK01", typConnection)
        ' A consignment as saved: its texts blank, not missing.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [CustomerName], [CustomerAddress], [CustomerContactName], [SealNo]) VALUES ('CN000001', '', '', '', '', '')"))
        Dim lConsignmentID As Long = dbc.Identity
        ' The manifest belongs to this subcontractor, and its number M00001 is the one the upload
        ' rows name.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Manifest] ([ManifestNumber], [SubcontractorID]) VALUES ('M00001', @SubcontractorID)", New Hashtable From {{"@SubcontractorID", lSubcontractorID}}))
        Dim lManifestID As Long = dbc.Identity
        ' The manifest line ties the consignment to the manifest; the valid upload row names both
        ' of them.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID]) VALUES (@ManifestID, @ConsignmentID)", New Hashtable From {{"@ManifestID", lManifestID}, {"@ConsignmentID", lConsignmentID}}))
        ' The uploaded file's rows: one for the consignment the subcontractor carried, one for a consignment nobody knows.
        Dim tblUpload As New DataTable
        ' The string columns include Error, where ValidateImport leaves its messages for each row.
        For Each sColumn As String In {"SubcontractorCode", "InvoiceNo", "ConsignmentNo", "ManifestNo", "Error"}
            tblUpload.Columns.Add(sColumn, GetType(String))
        Next
        tblUpload.Columns.Add("Charges", GetType(Decimal))
        tblUpload.Columns.Add("ID", GetType(Long))
        tblUpload.Columns.Add("Duplicate", GetType(Integer))
        tblUpload.Columns.Add("Reversed", GetType(Integer))
        ' Rows.Add takes values in column order: the five strings (Error blank), then Charges, ID,
        ' Duplicate and Reversed.
        tblUpload.Rows.Add("TRK01", "INV-77", "CN000001", "M00001", "", 300D, 0L, 0, 0)
        tblUpload.Rows.Add("TRK01", "INV-77", "CN999999", "M00001", "", 50D, 0L, 0, 0)

        ' ValidateImport writes into the table's rows as it checks them and returns the number of
        ' failures.
        Dim typResult As ValidateImportResult = clsTMS_SubcontractorInvoiceUpload.ValidateImport(tblUpload, typConnection)

        ' Only the unknown consignment counts as an error, so the row for CN000001 passes
        ' validation.
        Assert.Equal(1, typResult.ErrorCount)
        Assert.Contains("CN999999 Consignment not found.", tblUpload.Rows(1)("Error").ToString)
        ' With the failed row removed and the table's changes accepted, ToList sees only the 300
        ' charge.
        tblUpload.Rows(1).Delete()
        tblUpload.AcceptChanges()
        Assert.True(clsTMS_SubcontractorInvoiceUpload.InsertSubcontractorInvoices(clsTMS_SubcontractorInvoiceUpload.ToList(Of cls_TMS_SubcontractorInvoiceUpload)(tblUpload), typConnection))
        ' Processing works on the invoices already stored, not on the list, so it runs after the
        ' insert.
        Assert.True(clsTMS_SubcontractorInvoiceUpload.ProcessSubcontractorInvoices(typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The charge becomes the consignment's cost on the manifest, which the manifest's subcontractor cost now totals.
        Dim rCost As DataRow = dbc.GetDataSet("SELECT [Cost], [Override] FROM [TMS_ManifestConsignmentCost] WHERE [ManifestID] = @ID", New Hashtable From {{"@ID", lManifestID}}).Tables(0).Rows(0)
        ' The 300 charge is stored as the consignment's cost on the manifest, with Override set to
        ' 1.
        Assert.Equal(300.0, CDbl(rCost("Cost")))
        Assert.Equal(1, CInt(rCost("Override")))
        ' The manifest has one consignment, so its subcontractor cost totals that single 300 cost.
        Assert.Equal(300D, CDec(dbc.GetDataSet("SELECT [SubcontractorCost] FROM [TMS_Manifest] WHERE [ID] = @ID", New Hashtable From {{"@ID", lManifestID}}).Tables(0).Rows(0)(0)))
        ' After the run, the stored upload row for INV-77 is marked Processed = 1.
        Assert.Equal(1, clsTMS_SubcontractorInvoiceUpload.GetTMS_SubcontractorInvoiceUpload(" WHERE [InvoiceNo] = 'INV-77'", typConnection).Processed)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Two runs, each charging its own manifest, with a hand-set cost on the first manifest between
    ''' them.
    ''' </summary>
    <Fact>
    Public Sub ALaterInvoiceRunLeavesTheManifestsOfAnEarlierRunAlone()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('TRK01', 'Fast Trucks')"))
        Assert.True(clsSubcontractor.InsertSubcontractor(New cls_TMS_Subcontractor With {.CreditorID = dbc.Identity}, typConnection))
        Dim lSubcontractorID As Long = clsSubcontractor.FindFirstSubcontractor("TRK01", typConnection)
        Dim lstManifestIDs As New List(Of Long)
        ' Each pass adds consignment CN00000n and manifest M0000n, each with a blank text record,
        ' and links them with a manifest line.
        For Each sNo As String In {"1", "2"}
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [CustomerName], [CustomerAddress], [CustomerContactName], [SealNo]) VALUES (@No, '', '', '', '', '')", New Hashtable From {{"@No", "CN00000" & sNo}}))
            Dim lConsignmentID As Long = dbc.Identity
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Manifest] ([ManifestNumber], [SubcontractorID]) VALUES (@No, @SubcontractorID)", New Hashtable From {{"@No", "M0000" & sNo}, {"@SubcontractorID", lSubcontractorID}}))
            ' The manifest's ID is taken from Identity before the manifest line insert, and that
            ' line then uses it through Last.
            lstManifestIDs.Add(dbc.Identity)
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID]) VALUES (@ManifestID, @ConsignmentID)", New Hashtable From {{"@ManifestID", lstManifestIDs.Last}, {"@ConsignmentID", lConsignmentID}}))
        Next
        ' The first run charges manifest 1; its subcontractor cost is then set by hand before a second run charges manifest 2.
        For Each sNo As String In {"1", "2"}
            ' Each run stores one invoice for its own consignment and manifest, at 300.
            Dim lstUpload As New List(Of cls_TMS_SubcontractorInvoiceUpload) From {New cls_TMS_SubcontractorInvoiceUpload With {.SubcontractorCode = "TRK01", .InvoiceNo = "INV-" & sNo, .ConsignmentNo = "CN00000" & sNo, .ManifestNo = "M0000" & sNo, .Charges = 300D}}
            Assert.True(clsTMS_SubcontractorInvoiceUpload.InsertSubcontractorInvoices(lstUpload, typConnection))
            Assert.True(clsTMS_SubcontractorInvoiceUpload.ProcessSubcontractorInvoices(typConnection), typConnection.chlHandler.GetMessageHistory())
            ' The 450 written after the first run has to survive the second run's processing.
            If sNo = "1" Then Assert.True(dbc.ExecSQL("UPDATE [TMS_Manifest] SET [SubcontractorCost] = 450 WHERE [ID] = @ID", New Hashtable From {{"@ID", lstManifestIDs(0)}}))
        Next

        ' If the second run had recalculated manifest 1, it would be back at 300; 450 shows that
        ' run left it alone.
        Assert.Equal(450D, CDec(dbc.GetDataSet("SELECT [SubcontractorCost] FROM [TMS_Manifest] WHERE [ID] = @ID", New Hashtable From {{"@ID", lstManifestIDs(0)}}).Tables(0).Rows(0)(0)))
        ' Manifest 2 gets its cost from the second invoice alone.
        Assert.Equal(300D, CDec(dbc.GetDataSet("SELECT [SubcontractorCost] FROM [TMS_Manifest] WHERE [ID] = @ID", New Hashtable From {{"@ID", lstManifestIDs(1)}}).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A zone is found by subcontractor, suburb and postcode while it is active. It blocks another
    ''' zone's duplicate code and postcodes, and once inactive it does neither.
    ''' </summary>
    <Fact>
    Public Sub SubcontractorZoneIsFoundByItsPostcodesWhileActive()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lstPostcodeIDs As New List(Of Long)
        For Each sSuburb As String In {"MAITLAND", "CESSNOCK"}
            ' Both postcode rows are inserted active, with 2320 for the first suburb and 2325 for
            ' the second; each new ID is collected for the zone lines.
            Assert.True(dbc.ExecSQL("INSERT INTO [Postcode] ([Postcode], [Suburb], [Active]) VALUES (@Postcode, @Suburb, 1)", New Hashtable From {{"@Postcode", If(sSuburb = "MAITLAND", "2320", "2325")}, {"@Suburb", sSuburb}}))
            lstPostcodeIDs.Add(dbc.Identity)
        Next
        Dim typZone As New cls_TMS_SubcontractorZone With {.SubcontractorID = 4, .Code = "HUN", .Description = "Hunter", .TransitDays = 1}
        ' Each zone line holds one postcode ID, so the zone covers both postcodes.
        typZone.Lines.AddRange(lstPostcodeIDs.Select(Function(l) New cls_TMS_SubcontractorZoneLine With {.PostCodeID = l}))

        Assert.True(clsTMS_SubcontractorZone.InsertTMS_SubcontractorZone(typZone, True, typConnection))

        ' The lookup takes the subcontractor ID, the suburb and the postcode, and here returns the
        ' zone just inserted.
        Assert.Equal(typZone.ID, clsTMS_SubcontractorZone.GetSubcontractorZone(4, "CESSNOCK", "2325", typConnection).ID)
        ' Read with True as its third argument, the zone comes back with both of its postcode
        ' lines.
        Assert.Equal(2, clsTMS_SubcontractorZone.GetSubcontractorZone(typZone.ID, typConnection, True).Lines.Count)
        ' A second zone of the subcontractor may take neither its code nor its postcodes.
        Dim typOther As New cls_TMS_SubcontractorZone With {.SubcontractorID = 4, .Code = "HUN", .Description = "Upper Hunter"}
        typOther.Lines.Add(New cls_TMS_SubcontractorZoneLine With {.PostCodeID = lstPostcodeIDs(0)})
        ' typOther has no ID yet, but it reuses the code HUN for the same subcontractor, so the
        ' existence check reports True.
        Assert.True(clsTMS_SubcontractorZone.IsExistTMS_SubcontractorZone(typOther, False, typConnection))
        ' The conflict message names the clashing suburb and postcode, then the existing zone's
        ' code and description.
        Assert.Equal("Duplicate found MAITLAND 2320 in Zone HUN Hunter", clsTMS_SubcontractorZone.CheckPostCodesNotExistInZones(typOther, typConnection))
        ' Once inactive it serves none.
        Assert.True(clsTMS_SubcontractorZone.SetActive(typZone.ID, False, typConnection))
        ' A lookup that finds no active zone returns a record with ID 0 rather than Nothing.
        Assert.Equal(0L, clsTMS_SubcontractorZone.GetSubcontractorZone(4, "CESSNOCK", "2325", typConnection).ID)
        ' An empty string means no clash: an inactive zone's postcodes no longer block other
        ' zones.
        Assert.Equal("", clsTMS_SubcontractorZone.CheckPostCodesNotExistInZones(typOther, typConnection))
        ' The whole zone sequence has to run without logging a message.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
