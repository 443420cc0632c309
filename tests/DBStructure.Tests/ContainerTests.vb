''' <summary>Transport containers: a container registered where it stands, moved, put on a consignment and carried on a manifest, on the stand-in database.</summary>
Public Class ContainerTests

    <Fact>
    Public Sub ContainerIsRegisteredAtItsDepotAndMovesWithItsTracking()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' _DepotID 2 places the new container at a depot. The update later in this test moves it
        ' to a sender or receiver instead.
        Dim typContainer As New cls_TMS_Container With {.ContainerNo = "TCLU1234567", .Description = "20 foot dry", ._DepotID = 2}

        ' The handler's message history is passed as the failure text, so a failed insert shows
        ' what went wrong.
        Assert.True(clsTMS_Container.InsertTMS_Container(typContainer, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.True(clsTMS_Container.IsExist_Container("TCLU1234567", typConnection))
        ' Passing the container's own ID as the third argument leaves its row out of the check, so
        ' only another row with the same number would count as a duplicate.
        Assert.False(clsTMS_Container.IsExist_Container("TCLU1234567", typConnection, typContainer.ID))
        Assert.Equal("20 foot dry", clsTMS_Container.GetTMS_Container(typContainer.ID, typConnection).Description)
        ' Insert filled typContainer.ID, which lets the tracking row be found by ContainerID.
        Dim typTracking As cls_TMS_ContainerTracking = clsTMS_ContainerTracking.GetTMS_ContainerTracking(" WHERE [ContainerID] = " & typContainer.ID, typConnection)
        ' A new container starts in transit (the seeded CONTAINER_TRACKING_STATUS with NumField1 3).
        Assert.Equal("INTRANSIT", typConnection.dbcConnector.GetDataTable("SELECT [Code] FROM [Param] WHERE [ID] = @ID", New Hashtable From {{"@ID", typTracking.StatusID}}).Rows(0)(0))
        Assert.Equal(2L, typTracking.DepotID)
        ' Moved to a receiver's yard: its tracking follows.
        typContainer._DepotID = 0
        typContainer._SenderReceiverID = 8
        Assert.True(clsTMS_Container.UpdateTMS_Container(typContainer, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' The tracking row is re-read by its ID to see what the update wrote to it.
        typTracking = clsTMS_ContainerTracking.GetTMS_ContainerTracking(typTracking.ID, typConnection)
        Assert.Equal(8L, typTracking.SenderReceiverID)
        Assert.Equal(0L, typTracking.DepotID)
        ' The move rewrote the existing tracking row and added no new one.
        Assert.Equal(1, clsTMS_ContainerTracking.GetNoTrackingRecordsForContainer(typContainer.ID, typConnection))
        ' An empty history shows that none of the calls above logged a message.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentsContainerIsSavedAndConfirmedOnItsManifest()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The container object is created inline and never kept, so its ID is fetched back by its
        ' number.
        Assert.True(clsTMS_Container.InsertTMS_Container(New cls_TMS_Container With {.ContainerNo = "TCLU1234567"}, typConnection))
        Dim lContainerID As Long = clsTMS_Container.GetTMS_Container(" WHERE [ContainerNo] = 'TCLU1234567'", typConnection).ID
        ' AddParam returns the new CONTAINER_TYPE parameter's ID, with 40 stored as its length.
        Dim lTypeID As Long = TestDatabase.AddParam(typConnection, "CONTAINER_TYPE", "40FT", 40)
        ' Identity must be read right after this insert, before any other insert changes it.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000001')"))
        Dim typConsignment As New cls_TMS_Consignment With {.ID = dbc.Identity, .ExtraChargeLines = {}}
        typConsignment.ContainerLines.Add(New cls_TMS_ConsignmentContainer With {.ContainerID = lContainerID, ._ContainerTypeID = lTypeID, .DehireDueDate = #3/20/2026#})

        Assert.True(clsConsignmentContainer.SaveContainers(typConsignment, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' Assert.Single also checks that saving wrote exactly one container line.
        Dim typLine As cls_TMS_ConsignmentContainer = Assert.Single(clsConsignmentContainer.GetTMS_ConsignmentContainerList(" WHERE [ConsignmentID] = " & typConsignment.ID, typConnection))
        Assert.Equal(lContainerID, typLine.ContainerID)
        Assert.Equal(#3/20/2026#, typLine.DehireDueDate)
        ' The consignment's container takes its type from the consignment.
        Assert.Equal(lTypeID, clsTMS_Container.GetTMS_Container(lContainerID, typConnection).ContainerTypeID)
        ' Carried on manifest 5: the container and its tracking on that manifest name the consignment.
        Assert.True(dbc.ExecSQL("UPDATE [TMS_ContainerTracking] SET [ManifestID] = 5 WHERE [ContainerID] = @ID", New Hashtable From {{"@ID", lContainerID}}))
        ' The tracking row already carries manifest 5, and this call is given the same manifest.
        Assert.True(clsTMS_Container.ConfirmConsignmentWithContainer(lContainerID, typConsignment.ID, 5, typConnection))
        Assert.Equal(typConsignment.ID, clsTMS_Container.GetTMS_Container(lContainerID, typConnection).ConsignmentID)
        Assert.Equal(typConsignment.ID, clsTMS_ContainerTracking.GetTMS_ContainerTracking(" WHERE [ContainerID] = " & lContainerID, typConnection).ConsignmentID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DetailedInvoiceOfAContainerConsignmentIsLaidOut()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The invoice prints on the shipped detailed layout. Its consignment heading is filled with what carried the consignment
        ' (dbo.GetCNContainerOrFleetInfo) and then left off the detailed layout.
        ' A 40-foot container (CONTAINER_TYPE NumField1 the length) on the consignment.
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Number = "CN000001", .Consignment_Date = #3/9/2026#, ._UseSuppliedConsignmentNo = True, .ReceiverName = "Bolt Traders", .ExtraChargeLines = {}}
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
        ' The container is inserted without a depot or type. SaveContainers later gives it the
        ' consignment's container type.
        Assert.True(clsTMS_Container.InsertTMS_Container(New cls_TMS_Container With {.ContainerNo = "TCLU1234567"}, typConnection))
        Dim lContainerID As Long = clsTMS_Container.GetTMS_Container(" WHERE [ContainerNo] = 'TCLU1234567'", typConnection).ID
        typConsignment.ContainerLines.Add(New cls_TMS_ConsignmentContainer With {.ContainerID = lContainerID, ._ContainerTypeID = TestDatabase.AddParam(typConnection, "CONTAINER_TYPE", "40FT", 40)})
        Assert.True(clsConsignmentContainer.SaveContainers(typConsignment, typConnection))
        Dim typInvoice As New cls_FMS_InvoiceHeader With {.CustID = 7, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = #3/10/2026#}
        ' NumField1 on the invoice line carries the consignment's ID, which is what ties the
        ' invoice to the consignment's containers.
        typInvoice.InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 100, .LineID = 1, .Notes = "Freight", .NumField1 = typConsignment.ID}}
        typInvoice.InvoiceDistributions = {}
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection))

        ' Each element of the returned array is one page of report markup.
        Dim sPages() As String = clsTMSInvoicePrint_Detail.GetInvoiceDetail_PrintPages(typInvoice.ID, typConnection)

        Dim sPage As String = Assert.Single(sPages)
        ' The shipped detailed layout: the invoice's number, the consignment's lines and its total.
        Assert.StartsWith("<REPORT><HEADER><LABEL X=""10"" Y=""10"">Invoice detail</LABEL><LABEL X=""150"" Y=""10"">INV0001</LABEL>", sPage)
        ' \S* accepts any currency sign or none before the amount.
        Assert.Matches(">Total \S*100\.00<", sPage)
        Assert.EndsWith("</FOOTER></REPORT>", sPage)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
