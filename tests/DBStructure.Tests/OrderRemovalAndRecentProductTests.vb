' Checks what happens when a made product leaves a saved sales order, plus round trips for
' recently ordered products and customer order bulk slips. Each removal test builds the work made
' for sales order line ID 77, either a scheduled master batch or a manufacturing job, and flags
' its product as made. It then passes HasMakeProductBeenRemoved the order as saved and a DataSet
' of the edited lines without that product. The call must return True and leave its prompt and
' outcome in the handler's history, which Messages reduces to comparable text. It must also delete
' the batch with its cards and plans, or cancel the job.
Imports DBConnector

''' <summary>Orders jobs: a removed made product, recently ordered products and bulk slips, on the stand-in database.</summary>
Public Class OrderRemovalAndRecentProductTests

    ''' <summary>The messages kept by the handler, without their time stamps.</summary>
    Private Shared Function Messages(ByVal typConnection As clsConnectionVars) As String()
        ' Entries are split on CR-LF with empty ones dropped. Each entry needs at least 20
        ' characters, or Substring throws and the test fails.
        Return typConnection.chlHandler.GetMessageHistory().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Substring(20)).ToArray
    End Function

    <Fact>
    Public Sub MadeProductRemovedFromAnOrderDeletesTheMasterBatchMadeForItsLine()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A scheduled master batch of PAINT with its two cards (as MasterBatchTests schedules one), made for sales order line 77.
        Dim typShift As New cls_Shift With {.Code = "DAY", .Name = "DAY", .StartTime = #1/1/1900 8:00:00 AM#, .EndTime = #1/1/1900 4:30:00 PM#, .BreakMinutes = 30, .Active = YesNoType.Yes,
            .MondayFlag = YesNoType.Yes, .TuesdayFlag = YesNoType.Yes, .WednesdayFlag = YesNoType.Yes, .ThursdayFlag = YesNoType.Yes, .FridayFlag = YesNoType.Yes}
        ' The shift is inserted just before NewMasterBatch, which is handed the connector's
        ' Identity, so that value is the new shift's ID.
        Assert.True(clsShift.InsertShift(typShift, typConnection))
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = MasterBatchTests.NewMasterBatch(typConnection, lResin, typConnection.dbcConnector.Identity)
        ' Sales order line ID 77 is what ties the batch to the order line that is removed below.
        typMaster.SalesOrderLineID = 77
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))
        Dim typPlanner As New clsMasterBatchPlanning(eBatchSchedulingContents.MasterBatchLevel, typConnection)
        typPlanner.MasterBatchID = typMaster.ID
        typPlanner.ScheduleType = eBatchSchedulingType.PlanOverManyDaysLeaveCurrent
        typPlanner.DatePossibleStart = #2/1/2027#
        ' Scheduling gives the batch its cards and card plans, the rows that must all be gone
        ' afterwards.
        Assert.True(typPlanner.AllocateMasterBatchSchedule(typConnection))
        ' PAINT's product is flagged as made, so its absence from the edited lines is what the
        ' check must find.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [MakeItem] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", typMaster.ProductID}}))
        ' Setup must leave no messages, so the history compared below holds only those from the
        ' removal check.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The order as it was saved (PAINT and product 31), and its lines as now edited: product 31 alone.
        Dim typOrder As New cls_SalesOrder With {.SalesOrderLines = {New cls_SalesOrderLine With {.ID = 77, .ProductID = typMaster.ProductID, .QtyOrdered = 300},
                                                                    New cls_SalesOrderLine With {.ID = 78, .ProductID = 31, .QtyOrdered = 5}}}
        ' dtsLines holds the lines as now edited, product 31 alone, so the product of line ID 77
        ' is missing from it.
        Dim dtsLines As New DataSet
        dtsLines.Tables.Add("Lines").Columns.Add("ProductID", GetType(Long))
        dtsLines.Tables(0).Rows.Add(31L)

        Assert.True(clsSalesOrderMakeProduct.HasMakeProductBeenRemoved(typOrder, dtsLines, typConnection))

        ' The user is asked about PAINT's batch, answers Yes, and is told one batch went.
        Assert.Equal({"frmSalesOrder_89: 1, PAINT", "frmSalesOrder_91: 1"}, Messages(typConnection))
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        ' The batch header, its cards and its card plans are all deleted.
        Assert.Equal(0, dbc.GetDataSet("SELECT [ID] FROM [FML_MasterBatch]").Tables(0).Rows.Count)
        Assert.Equal(0, dbc.GetDataSet("SELECT [ID] FROM [FML_BatchCard]").Tables(0).Rows.Count)
        Assert.Equal(0, dbc.GetDataSet("SELECT [ID] FROM [FML_BatchCardPlan]").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub MadeProductRemovedFromAnOrderCancelsTheManufacturingJobMadeForItsLine()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The cancelled status ID is read from the MFG_JOB_STATUS params before anything changes,
        ' to compare with the job's StatusID at the end. The scheduled ID is the job's starting
        ' status.
        Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Cancelled, ManageParameters.ReturnTypes.NumField1)
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lFrame As Long = MfgJobTests.SeedProduct(typConnection, "FRAME")
        Dim typJob As cls_MFG_Job = MfgJobTests.NewJob(lFrame, MfgJobTests.SeedProduct(typConnection, "TUBE"), lScheduledID)
        typJob.SalesOrderLineID = 77
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [MakeItem] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", lFrame}}))
        Dim typOrder As New cls_SalesOrder With {.SalesOrderLines = {New cls_SalesOrderLine With {.ID = 77, .ProductID = lFrame, .QtyOrdered = 10}}}
        Dim dtsLines As New DataSet
        ' The edited lines table gets no rows, so the order's one line, for FRAME, counts as
        ' removed.
        dtsLines.Tables.Add("Lines").Columns.Add("ProductID", GetType(Long))

        Assert.True(clsSalesOrderMakeProduct.HasMakeProductBeenRemoved(typOrder, dtsLines, typConnection))

        Assert.Equal({"frmSalesOrder_90: 1, FRAME", "frmSalesOrder_92: 1"}, Messages(typConnection))
        ' The job's row is still there to read and now carries the cancelled status, rather than
        ' being deleted as the master batch was.
        Assert.Equal(lCancelledID, CLng(typConnection.dbcConnector.GetDataSet("SELECT [StatusID] FROM [MFG_Job] WHERE [ID] = " & typJob.ID).Tables(0).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub RecentlyOrderedProductEditedIsReadBackByItsID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsRecentOrderedProd.InsertWMS_RecentOrderedProd(New cls_WMS_RecentOrderedProd With {.ProductID = 31, .WarehouseID = 4}, typConnection))
        ' Identity is read directly after the insert, so it is the new row's ID.
        Dim typRead As cls_WMS_RecentOrderedProd = clsRecentOrderedProd.GetWMS_RecentOrderedProd(typConnection.dbcConnector.Identity, typConnection)
        typRead.WarehouseID = 5

        Assert.True(clsRecentOrderedProd.UpdateWMS_RecentOrderedProd(typRead, typConnection))

        Dim typAgain As cls_WMS_RecentOrderedProd = clsRecentOrderedProd.GetWMS_RecentOrderedProd(typRead.ID, typConnection)
        Assert.Equal(31, typAgain.ProductID)
        Assert.Equal(5, typAgain.WarehouseID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CustomerOrderBulkSlipDeletedIsNoLongerFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typSlip As New cls_CustomerOrderBulkSlip With {.OrderDate = New Date(2026, 8, 3), .WarehouseID = 4}
        Assert.True(clsCustomerOrderBulkSlip.InsertCustomerOrderBulkSlip(typSlip, typConnection))
        Dim typOther As New cls_CustomerOrderBulkSlip With {.OrderDate = New Date(2026, 8, 4), .WarehouseID = 4}
        Assert.True(clsCustomerOrderBulkSlip.InsertCustomerOrderBulkSlip(typOther, typConnection))

        Assert.True(clsCustomerOrderBulkSlip.DeleteCustomerOrderBulkSlip(typSlip.ID, typConnection))

        ' The filtered list finds nothing for the deleted slip's ID.
        Assert.Equal(0, clsCustomerOrderBulkSlip.GetBulkSlipList(" WHERE [ID] = " & typSlip.ID, True, typConnection).Count)
        ' The other slip keeps the number it was given as the second slip, CB0002, after the first
        ' slip is deleted.
        Assert.Equal("CB0002", clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(typOther.ID, typConnection).SlipNumber)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
