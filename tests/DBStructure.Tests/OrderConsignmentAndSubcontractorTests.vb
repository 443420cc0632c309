' Two database tests of customer order routines, each starting from a fresh connection from
' TestDatabase.Connect. The first builds a bulk slip, a consignment and an order joining them, and
' sets a security user. It then prints the slip's labels and checks only the handler's message
' log, read through Messages. The second seeds subcontractor charge accounts and delivery charge
' rows for a customer and a destination. It checks which subcontractor and accounts
' GetDefaultSubcontractor copies onto an order, and that a destination with no row gives False
' without logging a message.
Imports DBConnector

''' <summary>Orders: a bulk slip's consignment labels sent to its printer, and an order's default subcontractor found through its customer's and destination's delivery charge accounts, on the stand-in database.</summary>
Public Class OrderConsignmentAndSubcontractorTests

    ''' <summary>The messages kept by the handler, without their time stamps.</summary>
    Private Shared Function Messages(ByVal typConnection As clsConnectionVars) As String()
        ' Each log line is cut after its first 20 characters, so every entry must carry a stamp of
        ' that length; a shorter line would make Substring throw.
        Return typConnection.chlHandler.GetMessageHistory().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Substring(20)).ToArray
    End Function

    <Fact>
    Public Sub BulkSlipsConsignmentLabelsAreLaidOutForItsPrinter()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lEnteredID As Long = CustomerOrderTests.OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered)
        Dim typSlip As New cls_CustomerOrderBulkSlip With {.OrderDate = New Date(2026, 8, 3), .StatusID = lEnteredID, .WarehouseID = 4}
        ' The log is passed as the failure text so that a failed insert shows its reason.
        Assert.True(clsCustomerOrderBulkSlip.InsertCustomerOrderBulkSlip(typSlip, typConnection), typConnection.chlHandler.GetMessageHistory())
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [CustomerReference]) VALUES ('CN0001', 'PO77', 'C9')"))
        ' Identity is read right after the insert, before any later insert can replace it.
        Dim lConsignmentID As Long = dbc.Identity
        ' BulkPickSlipID and ConsignmentID are the links by which the slip reaches this
        ' consignment's label.
        Assert.True(dbc.ExecSQL("INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo], [WarehouseID], [BulkPickSlipID], [OperationalStatusID], [ConsignmentID]) VALUES ('CO1', '00', 4, @SlipID, @StatusID, @ConsignmentID)",
                                New Hashtable From {{"@SlipID", typSlip.ID}, {"@StatusID", lEnteredID}, {"@ConsignmentID", lConsignmentID}}))
        Assert.True(dbc.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')"))
        ' The security object takes the new user's key from Identity, so it must directly follow
        ' the User insert.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, dbc.Identity)

        ' A default PrinterSettings object names the printer the labels are sent to.
        clsCustomerOrderBulkSlip.PrintConsignmentLabels(typSlip.ID, typConnection, New Drawing.Printing.PrinterSettings)

        ' The slip's consignment label is laid out and sent to the printer given; the device is all that fails (this machine has none).
        Assert.Equal({"PrintLabel: No printers are installed."}, Messages(typConnection))
    End Sub

    <Fact>
    Public Sub OrdersDefaultSubcontractorComesFromItsDestinationsDefaultChargeAccount()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Charge accounts of subcontractors 41 and 42 (NumField1); the customer's account is not its default, the destination's is.
        Dim sAccount As String = "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SUBCONTRACTOR_CHARGE_ACCOUNTS', @Code, @Code, @SubcontractorID)"
        Assert.True(dbc.ExecSQL(sAccount, New Hashtable From {{"@Code", "ACC41"}, {"@SubcontractorID", 41}}))
        Dim lAccount41 As Long = dbc.Identity
        Assert.True(dbc.ExecSQL(sAccount, New Hashtable From {{"@Code", "ACC42"}, {"@SubcontractorID", 42}}))
        Dim lAccount42 As Long = dbc.Identity
        Dim sCharge As String = "INSERT INTO [DeliveryChargeAccount] ([ReferenceTypeEnum], [ReferenceID], [ChargeAccountID], [CalculateAccountID], [Default]) VALUES (@Type, @RefID, @ChargeID, @CalcID, @Default)"
        ' Type 1 with RefID 7 matches the order's CustomerID 7, and Default 0 keeps this row from
        ' being chosen.
        Assert.True(dbc.ExecSQL(sCharge, New Hashtable From {{"@Type", 1}, {"@RefID", 7}, {"@ChargeID", lAccount41}, {"@CalcID", lAccount41}, {"@Default", 0}}))
        ' Type 2 with RefID 8 matches DestinationID 8 and is the default, so its accounts are the
        ' ones used.
        Assert.True(dbc.ExecSQL(sCharge, New Hashtable From {{"@Type", 2}, {"@RefID", 8}, {"@ChargeID", lAccount42}, {"@CalcID", lAccount41}, {"@Default", 1}}))
        Dim typOrder As New cls_CustomerOrder With {.CustomerID = 7, .DestinationID = 8}

        Assert.True(clsCustomerOrderShipmentDetail.GetDefaultSubcontractor(typOrder, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The destination row gives charge account ACC42, whose NumField1 is 42, and its calc
        ' account ACC41, which yields these three values.
        Assert.Equal({42L, lAccount42, lAccount41}, {typOrder.SubcontractorID, typOrder.SubcontractorChargeAccountID, typOrder.SubcontractorCalcAccountID})
        ' Destination 9 has no row and the customer's row is not the default, so no subcontractor
        ' is found.
        Assert.False(clsCustomerOrderShipmentDetail.GetDefaultSubcontractor(New cls_CustomerOrder With {.CustomerID = 7, .DestinationID = 9}, typConnection))
        ' That False result writes nothing to the log.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
