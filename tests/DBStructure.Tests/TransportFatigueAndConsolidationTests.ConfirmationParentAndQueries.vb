' Runs three jobs end to end against a freshly seeded test database. In the first, a pre-delivery
' confirmation has a date after its manifest's run, and the user declines taking the consignment
' off it. In the second, a ready consignment is consolidated for a receiver with no open parent,
' so a new parent is built from the consolidation defaults. In the third, a manual designer query
' is rebuilt from grid columns and keeps its sort. Each test opens its own connection and ends by
' checking that the handler's message history holds only what the test expects.
Imports System.Windows.Forms

Partial Class TransportFatigueAndConsolidationTests

    <Fact>
    Public Sub ConfirmationOutsideTheManifestDeclinedByTheUserLeavesTheManifestAndSavesNothing()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The Param row whose NumField1 holds DateConfirmed; the confirmation line below carries
        ' its ID as ConfirmResultID, which is what makes the line a confirmed date rather than
        ' another result.
        Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", CInt(clsPreDeliveryConfirmation.enumResult.DateConfirmed), ManageParameters.ReturnTypes.NumField1)
        Dim lManifestID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Manifest] ([BulkSlipPrintNeededFlag]) VALUES (0)")
        Dim lConsignmentID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [Instructions], [DeliveryDate]) VALUES ('CN000001', '', @p0)", #3/9/2026#)
        Dim lOrderID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo], [ConsignmentID], [DeliveryDate]) VALUES ('SO1', '00', @p0, @p1)", lConsignmentID, #3/9/2026#)
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ManifestFleetID], [ConsignmentID], [ManifestType]) VALUES (@p0, 2, @p1, @p2)", lManifestID, lConsignmentID, CInt(e_ManifestType.Pickup))
        ' The line's ConfirmedDeliveryDate is later than ManifestFinishDate, so the date falls
        ' outside the manifest's run, and the save must ask whether the consignment comes off the
        ' manifest.
        Dim typConfirmation As New cls_TMS_PreDeliveryConfirmation With {.SenderReceiverID = 3, .ManifestID = lManifestID, ._ManifestNumber = "M1", .ManifestStartDate = #3/10/2026#, .ManifestFinishDate = #3/14/2026#, .BookedWith = "Jo", .Lines = New List(Of cls_TMS_PreDeliveryConfirmationLine)}
        typConfirmation.Lines.Add(New cls_TMS_PreDeliveryConfirmationLine With {.ReferenceTableTypeID = clsPreDeliveryConfirmation.enumDocumentType.CustomerOrder, .ReferenceTableID = lOrderID, ._ConsignmentNumber = "CN000001",
                                                                                ._ConsignmentID = lConsignmentID, .ConfirmResultID = lConfirmedID, .ConfirmedDeliveryDate = #3/20/2026#, .Notes = "", .AttemptNumber = 1})
        ' The user answers the question about taking CN000001 off the manifest with No.
        Dim sAsked As String = Nothing
        ' Runs each time the UI message loop goes idle, which it does while the modal question is
        ' up. It records the first open form's button captions and closes that form with No. The
        ' sAsked guard makes only the first form found be answered; later idle calls do nothing.
        ' ToList copies the open forms first, so closing one does not disturb the loop.
        Dim hdlUser As EventHandler = Sub()
                                          For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToList()
                                              If sAsked Is Nothing Then
                                                  sAsked = String.Join("/", frmOpen.Controls.OfType(Of Button).Select(Function(b) b.Text))
                                                  frmOpen.DialogResult = DialogResult.No
                                              End If
                                          Next
                                      End Sub
        AddHandler Application.Idle, hdlUser
        ' Messages must really be shown here so the question opens as a form the Idle handler can
        ' answer. The Finally puts suppression back and unhooks the handler even if the save
        ' throws, so no later test has its forms answered by this handler.
        typConnection.chlHandler.SuppressMessages = False
        Dim bSaved As Boolean
        Try
            bSaved = clsPreDeliveryConfirmation.InsertOrUpdate_PreDeliveryConfirmation(typConfirmation, typConnection)
        Finally
            typConnection.chlHandler.SuppressMessages = True
            RemoveHandler Application.Idle, hdlUser
        End Try

        ' A No answer makes the whole save return False rather than saving the line without moving
        ' the consignment.
        Assert.False(bSaved)
        Assert.Contains("No", sAsked)
        ' All three stores are checked so that anything written before the question was asked
        ' would fail the test: the manifest line stays, no confirmation row exists, and the order
        ' keeps its first delivery date.
        Assert.Equal(lManifestID & "|" & lConsignmentID, TransportManifestJobsTests.Rows(typConnection, "SELECT [ManifestID], [ConsignmentID] FROM [TMS_ManifestLine]"))
        Assert.Equal("0", TransportManifestJobsTests.Rows(typConnection, "SELECT COUNT(*) FROM [TMS_PreDeliveryConfirmation]"))
        ' strftime reduces the stored value to year-month-day, so the comparison does not depend
        ' on how the date column's text or time part is stored.
        Assert.Equal("2026-03-09", TransportManifestJobsTests.Rows(typConnection, "SELECT strftime('%Y-%m-%d', [DeliveryDate]) FROM [CustomerOrder]"))
        ' The question, naming the consignment, is all the handler kept.
        Dim sHistory As String = typConnection.chlHandler.GetMessageHistory().Trim()
        ' Splitting on line feeds and dropping empty pieces counts the history's entries; exactly
        ' one means the question was the only message raised.
        Assert.Single(sHistory.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        Assert.EndsWith("clsPreDeliveryConfirmation_1: CN000001", sHistory)
    End Sub

    <Fact>
    Public Sub ReadyConsignmentWithNoOpenParentGetsANewParentFromTheConsolidationDefaults()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        ' The status lists are cleared before and again in the Finally, so this test reads its IDs
        ' from its own database and leaves none behind for the next test.
        TransportJobsTests.ClearStatusLists()
        Try
            Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Confirmed, ManageParameters.ReturnTypes.NumField1)
            Dim lSenderID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [SenderReceiver] ([Code], [Name]) VALUES ('HUB', 'Hub Freight')")
            Dim lReceiverID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [SenderReceiver] ([Code], [Name]) VALUES ('BOLT', 'Bolt Traders')")
            Dim lDebtorID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D100', 'Cold Foods')")
            ' The consolidation defaults name the parent's sender and customer.
            Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "CONSOLIDATED_CONSIGNMENT", 0)
            ' The group row was added after the CLIENT_PREFERENCES_GROUPNAME list may already have
            ' been read; Reset makes the next lookup see the new group.
            clsParamVar.Reset(typConnection, "CLIENT_PREFERENCES_GROUPNAME")
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Active]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'DEF_CONSOLIDATED_SENDER', 'Sender', @p0, 1), ('CLIENT_PREFERENCES_FIELDS', 'DEF_CONSOLIDATED_CUSTOMER', 'Customer', @p0, 1)", lGroupID)
            ' DefaultID holds row IDs, the sender's and the debtor's, which the new parent is
            ' expected to take as its SenderID and DebtorID.
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@p0, 'DEF_CONSOLIDATED_SENDER', @p1), (@p0, 'DEF_CONSOLIDATED_CUSTOMER', @p2)", lGroupID, lSenderID, lDebtorID)
            Dim typChild As New cls_TMS_Consignment With {.Consignment_Number = "CN000001", ._UseSuppliedConsignmentNo = True, .Consignment_Date = #3/2/2026#, .Consignment_Reference = "PO77", .SenderName = "Acme", .ReceiverID = lReceiverID}
            typChild.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 1, .Weight = 40}}
            Assert.True(clsConsignment.InsertConsignment(typChild, typConnection))
            ' The child's item row; the parent's copy of it must point back here through
            ' ChildCNItemLineID.
            Dim lItemID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ItemNo], [Items], [Weight], [Barcode]) VALUES (@p0, 1, 1, 40, 'CN000001-1')", typChild.ConsignmentLines(0).ID)
            ' No ConsolidatedParentID is given, so the receiver has no open parent and
            ' CreateConsolidatedConsignments must make one.
            Dim typReceiver As New clsConsolidatedConsignmentFunction.ReceiverInfo With {.ReceiverID = lReceiverID, .ReceiverName = "Bolt Traders"}
            typReceiver.ChildIDs.Add(typChild.ID)
            Dim lstParents As List(Of clsConsolidatedConsignmentFunction.ParentInfo) = Nothing

            ' The second argument is only the failure message, so a refused consolidation shows
            ' the handler's history instead of a bare False.
            Assert.True(clsConsolidatedConsignmentFunction.CreateConsolidatedConsignments(New Dictionary(Of Long, clsConsolidatedConsignmentFunction.ReceiverInfo) From {{lReceiverID, typReceiver}}, typConnection, lstParents), typConnection.chlHandler.GetMessageHistory())

            Dim typParent As clsConsolidatedConsignmentFunction.ParentInfo = Assert.Single(lstParents)
            ' The new parent takes the first consolidated number, and its reference is the same
            ' text as its number.
            Assert.Equal("CC0001|CC0001", typParent.Number & "|" & typParent.Reference)
            Assert.Equal(String.Join("|", 1, lSenderID, lReceiverID, lDebtorID, lConfirmedID), TransportManifestJobsTests.Rows(typConnection, "SELECT [IsConsolidatedParent], [SenderID], [ReceiverID], [DebtorID], [PhysicalStatusID] FROM [TMS_Consignment] WHERE [ID] = " & typParent.ID))
            Assert.Equal("1|" & typParent.ID, TransportManifestJobsTests.Rows(typConnection, "SELECT [IsConsolidatedChild], [ConsolidatedParentID] FROM [TMS_Consignment] WHERE [ID] = " & typChild.ID))
            ' The parent's line description is the child's line description and its sender name
            ' joined by a hyphen, e.g. Cartons and Acme give Cartons-Acme.
            Assert.Equal("Cartons-Acme|" & lItemID, TransportManifestJobsTests.Rows(typConnection, "SELECT L.[Description], I.[ChildCNItemLineID] FROM [TMS_ConsignmentLine] L JOIN [TMS_CNItemLine] I ON I.[ConsignmentLineID] = L.[ID] WHERE L.[ConsignmentID] = " & typParent.ID))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            TransportJobsTests.ClearStatusLists()
        End Try
    End Sub

    <Fact>
    Public Sub ManualQuerysFieldsTakenFromThePreviewGridKeepTheirSortAndTheQueryRunsSorted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        For Each sDepot As String In {"BNE|Brisbane", "SYD|Sydney", "MEL|Melbourne"}
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES (@p0, @p1)", sDepot.Split("|"c)(0), sDepot.Split("|"c)(1))
        Next
        ' The manual query returns all three depots; the filter drops MEL, leaving BNE and SYD.
        Dim typBuilder As New cls_DWZ_Builder(typConnection) With {.UseManualSQLString = DBConnector.YesNoType.Yes, .ManualSQLString = "SELECT [Code], [Name] FROM [TMS_Depot]", .sqlFilterString = "[Code] <> 'MEL'"}
        ' The designer rebuilds the fields from the preview grid's columns, keeping the sort the fields had: names descending.
        Dim lstSortFields As New List(Of cls_DWZ_Builder_Field) From {New cls_DWZ_Builder_Field With {.Name = "Name", .SortBy = DBConnector.YesNoType.Yes, .SortOrder = 1, .SortAscending = DBConnector.YesNoType.No}}
        ' Each grid column becomes a field. A column whose name matches an entry in lstSortFields
        ' takes that entry's sort, so the Name field sorts descending as order 1.
        For Each sColumn As String In {"Code", "Name"}
            Assert.True(typBuilder.AddField(New DevExpress.XtraGrid.Columns.GridColumn With {.FieldName = sColumn, .ColumnType = GetType(String)}, lstSortFields))
        Next
        ' A column named the same as a field already added, differing only in case, is refused
        ' with False, and no second field is made.
        Assert.False(typBuilder.AddField(New DevExpress.XtraGrid.Columns.GridColumn With {.FieldName = "name", .ColumnType = GetType(String)}, lstSortFields))

        ' As the report asks for it (cls_DWZ_Report.GenerateSelect): with the filter, which brings in the sort.
        Assert.Equal("SYD|Sydney;BNE|Brisbane", TransportManifestJobsTests.Rows(typConnection, typBuilder.SQLString(True, False)))
        ' Another view of the report starts unsorted.
        typBuilder.ClearSorting()
        ' ClearSorting removes the fields' sort, so the same call now yields a query with no ORDER
        ' BY.
        Assert.DoesNotContain("ORDER BY", typBuilder.SQLString(True, False))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AManualQueryAskedForWithItsFilterAndItsSortRuns()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        For Each sDepot As String In {"BNE|Brisbane", "SYD|Sydney", "MEL|Melbourne"}
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES (@p0, @p1)", sDepot.Split("|"c)(0), sDepot.Split("|"c)(1))
        Next
        Dim typBuilder As New cls_DWZ_Builder(typConnection) With {.UseManualSQLString = DBConnector.YesNoType.Yes, .ManualSQLString = "SELECT [Code], [Name] FROM [TMS_Depot]", .sqlFilterString = "[Code] <> 'MEL'"}
        ' The field is put straight on Fields with its alias and sort, without going through
        ' AddField's grid-column path.
        typBuilder.Fields.Add(New cls_DWZ_Builder_Field With {.Name = "Name", .FieldAlias = "Name", .SortBy = DBConnector.YesNoType.Yes, .SortOrder = 1, .SortAscending = DBConnector.YesNoType.No})

        ' With both arguments True the query carries the filter and the sort. MEL is dropped, and
        ' Sydney comes before Brisbane as names descend.
        Assert.Equal("SYD|Sydney;BNE|Brisbane", TransportManifestJobsTests.Rows(typConnection, typBuilder.SQLString(True, True)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
