''' <summary>The records kept around orders: daily sales, sales forecast offsets, minimum sales orders and the customer order change log, on the stand-in database.</summary>
Public Class OrderRecordsTests

    ''' <summary>Runs SQL with parameters and returns the new row's ID.</summary>
    Private Shared Function Insert(ByVal typConnection As clsConnectionVars, ByVal sSQL As String, ByVal hshParameters As Hashtable) As Long
        ' The connector's last error message becomes the assertion text, so a failed insert shows
        ' its cause. Identity is read straight after, before other SQL can replace it.
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, hshParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub DailySalesAddUpByDayAndOverTheMonthToDate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsDailySales.SaveDailySales(New cls_DailySales With {.SalesDate = New Date(2026, 5, 3, 9, 30, 0), .CashAmount = 100, .TotalInvoices = 100, .GLPeriodID = 5}, typConnection))
        ' A later sale the same day adds to that day's figures.
        Assert.True(clsDailySales.SaveDailySales(New cls_DailySales With {.SalesDate = New Date(2026, 5, 3, 16, 0, 0), .CashAmount = 20, .EftposAmount = 30, .TotalInvoices = 50, .GLPeriodID = 5}, typConnection))
        Assert.True(clsDailySales.SaveDailySales(New cls_DailySales With {.SalesDate = New Date(2026, 5, 4), .CashAmount = 7, .TotalInvoices = 7, .GLPeriodID = 5}, typConnection))

        ' The first flag is True only for the day whose _MonthToDate is read below.
        Dim typDay As cls_DailySales = clsDailySales.GetDailySales(New Date(2026, 5, 4), True, False, typConnection)
        Dim typEarlier As cls_DailySales = clsDailySales.GetDailySales(New Date(2026, 5, 3), False, False, typConnection)

        ' Day 3 sums both of its sales. Cash is 100 + 20 = 120, EFTPOS is 30 from the second sale
        ' alone, and invoices are 100 + 50 = 150. The last argument is the number of decimal
        ' places compared.
        Assert.Equal(120, typEarlier.CashAmount, 2)
        Assert.Equal(30, typEarlier.EftposAmount, 2)
        Assert.Equal(150, typEarlier.TotalInvoices, 2)
        Assert.Equal(7, typDay.CashAmount, 2)
        ' Month to date on day 4 covers day 3 and day 4 together: 150 + 7 = 157 in invoices.
        Assert.Equal(157, typDay._MonthToDate.TotalInvoices, 2)
        ' A day with no sales comes back with no figures.
        Assert.Equal(0, clsDailySales.GetDailySales(New Date(2026, 5, 9), False, False, typConnection).TotalInvoices, 2)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SalesForecastOffsetsAreSavedAndListedByPeriod()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typOffset As New cls_SalesForecastOffset With {.PeriodID = 3, .ProductID = 31, .WarehouseID = 4, .ForecastOffsetQty = 40}
        Assert.True(clsSalesForecastOffset.InsertSalesForecastOffset(typOffset, typConnection))
        Assert.True(clsSalesForecastOffset.InsertSalesForecastOffset(New cls_SalesForecastOffset With {.PeriodID = 4, .ProductID = 31, .WarehouseID = 4, .ForecastOffsetQty = 10}, typConnection))
        ' The period filter picks the first of the two offsets, both for product 31 in warehouse
        ' 4.
        Dim typRead As cls_SalesForecastOffset = clsSalesForecastOffset.GetSalesForecastOffset(" WHERE [PeriodID] = 3", typConnection)
        ' A negative offset is written over the saved 40 and must read back as -15.
        typRead.ForecastOffsetQty = -15

        Assert.True(clsSalesForecastOffset.UpdateSalesForecastOffset(typRead, typConnection))

        Assert.Equal(-15L, clsSalesForecastOffset.GetSalesForecastOffset(typRead.ID, typConnection).ForecastOffsetQty)
        ' Both offsets are still listed for product 31, period 3 then period 4, so updating the
        ' first kept its period.
        Assert.Equal({3L, 4L}, clsSalesForecastOffset.GetSalesForecastOffsetList(" WHERE [ProductID] = 31 ORDER BY [PeriodID]", typConnection).Select(Function(o) o.PeriodID).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub NewMinimumSalesOrderEndsTheOneBeforeIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typFirst As New cls_WMS_MinSalesOrder With {.CustomerID = 12, .Quantity = 10, .EffectiveFrom = New Date(2026, 1, 1)}
        Assert.True(clsMinSalesOrder.InsertWMS_MinSalesOrder(typFirst, typConnection))
        Dim typSecond As New cls_WMS_MinSalesOrder With {.CustomerID = 12, .Quantity = 20, .EffectiveFrom = New Date(2026, 6, 1)}

        ' Inserting a later minimum for the same customer must close the earlier one: the earlier
        ' EffectiveTo becomes the day before the later EffectiveFrom.
        Assert.True(clsMinSalesOrder.InsertWMS_MinSalesOrder(typSecond, typConnection))

        Dim typFirstRead As cls_WMS_MinSalesOrder = clsMinSalesOrder.GetWMS_MinSalesOrder(" WHERE [Quantity] = 10", typConnection)
        Assert.Equal(New Date(2026, 5, 31), typFirstRead.EffectiveTo.Date)
        Dim typSecondRead As cls_WMS_MinSalesOrder = clsMinSalesOrder.GetWMS_MinSalesOrder(" WHERE [Quantity] = 20", typConnection)
        Assert.Equal(9998, typSecondRead.EffectiveTo.Year)
        ' The earlier minimum is the one before the later, and the later one follows it.
        Assert.Equal(typFirstRead.ID, clsMinSalesOrder.GetWMS_MinSalesOrder(typSecondRead, True, typConnection).ID)
        Assert.Equal(typSecondRead.ID, clsMinSalesOrder.GetWMS_MinSalesOrder(typFirstRead, False, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ChangedFieldOfACustomerOrderIsLoggedWithItsReason()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Principal 5 logs changes of the customer reference, with reason LATE.
        Dim sParam As String = "INSERT INTO [Param] ([Param], [Code], [Description], [Active], [NumField1], [NumField2], [NumField3]) VALUES (@Param, @Code, @Code, 1, @Num1, @Num2, @Num3)"
        ' Three Param rows configure the log. The first names the field to watch by its Code. The
        ' second is the reason, with its principal in NumField1. The third links the reason, the
        ' field and the principal through NumField1 to NumField3.
        Dim lFieldID As Long = Insert(typConnection, sParam, New Hashtable From {{"@Param", "CUSTOMER_ORDER_CHANGE_LOG_FIELD"}, {"@Code", "CustomerReference"}, {"@Num1", 0}, {"@Num2", 0}, {"@Num3", 0}})
        Dim lReasonID As Long = Insert(typConnection, sParam, New Hashtable From {{"@Param", "CUSTOMER_ORDER_CHANGE_LOG_REASON"}, {"@Code", "LATE"}, {"@Num1", 5}, {"@Num2", 0}, {"@Num3", 0}})
        Insert(typConnection, sParam, New Hashtable From {{"@Param", "CUSTOMER_ORDER_CHANGE_LOG_REASON_FIELD"}, {"@Code", "LATE-REF"}, {"@Num1", lReasonID}, {"@Num2", lFieldID}, {"@Num3", 5}})
        ' The before and after orders differ in both the reference and the instructions. Only the
        ' reference has a field row, so the change to the instructions must be left out.
        Dim typBefore As New cls_CustomerOrder With {.ID = 9, .PrincipalID = 5, .CustomerReference = "PO-1", .Instructions = "Gate 2"}
        Dim typAfter As New cls_CustomerOrder With {.ID = 9, .PrincipalID = 5, .CustomerReference = "PO-2", .Instructions = "Gate 3"}

        ' The changed fields are worked out first and saved in a second step; the same list then
        ' feeds the reasons lookup.
        Dim lstChanges As List(Of cls_CustomerOrderChangeLog) = clsCustomerOrderChangeLog.GetLstChangedFields_ToLog(typBefore, typAfter, typConnection)
        clsCustomerOrderChangeLog.SaveCustomerOrderChangeLog(lstChanges, typConnection)

        ' Only the field the principal logs is kept.
        Dim typLogged As cls_CustomerOrderChangeLog = lstChanges.Single()
        Assert.Equal("LATE", typLogged._ReasonCode)
        ' The saved row is found by order ID 9. It must hold the field and reason IDs returned by
        ' the Param inserts, along with the old and new reference text.
        Dim typRead As cls_CustomerOrderChangeLog = clsCustomerOrderChangeLog.GetCustomerOrderChangeLog(" WHERE [CustomerOrderID] = 9", typConnection)
        Assert.Equal(lFieldID, typRead.ChangedFieldID)
        Assert.Equal(lReasonID, typRead.ReasonID)
        Assert.Equal("PO-1", typRead.ValueBefore)
        Assert.Equal("PO-2", typRead.ValueAfter)
        Assert.Equal("LATE", clsCustomerOrderChangeLog.GetCustomerOrderChangeLogReasons(lstChanges, typConnection).Tables(0).Rows.Cast(Of DataRow).Single()("ReasonCode").ToString())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
