' Holds one sales order record as public fields. Each field carries a sync attribute that marks it
' synced or not, and key fields also name a dependant class and a GUID lookup table. The
' constructor gives the line and charge arrays zero length, so Clone and the total properties can
' enumerate them on a fresh order. Clone copies the order, GetTotalVolume and GetTotalWeight fold
' the non-deleted lines into totals, and GetSubcontractorZone resolves a zone from SubcontractorID
' and DestinationAddressID and caches its ID in _SubcontractorZoneID. Every method passes
' exceptions to the connection's error handler and then returns whatever it had built so far.
Imports System.Reflection

''' <summary>
''' The Table attribute ties the class to the SalesOrder table name and flags it for sync through
''' icsSync.cls_Sync.
''' </summary>
<icsSync.cls_Sync.Table("SalesOrder", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_SalesOrder
    Inherits icsSync.cls_Sync

    ''' <summary>
    ''' ID is the only unsynced field here besides SalesOrderID, IndentPurchaseOrderID and
    ''' StockReOrderID that carries no lookup metadata at all.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=False)>
    Public ID As Long

    <icsSync.cls_Sync.Field(sync:=True)>
    Public OrderNo As String = ""
    <icsSync.cls_Sync.Field(sync:=True)>
    Public BackOrderNo As String = ""
    <icsSync.cls_Sync.Field(sync:=True)>
    Public OrderDate As Date
    ''' <summary>
    ''' Key fields carry GUIDLookup with a lookup table and dependant class. The Param.* keys
    ''' further down all share the PARAM lookup table and differ only in the name after Param.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=True, DependantClass:="DBStructure.cls_Debtor", GUIDLookup:=True, GUIDLookupTable:="Debtor")>
    Public CustomerID As Long
    ''' <summary>
    ''' ProspectID keeps its lookup metadata but is sync:=False. DestinationID, DestinationAreaID,
    ''' ChargeZoneID, DeliveryRunID, QuoteID, CreditInvoiceID, BulkPickSlipID and SubcontractorID
    ''' are set up the same way.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=False, DependantClass:="DBStructure.cls_Prospect", GUIDLookup:=True, GUIDLookupTable:="Prospect")>
    Public ProspectID As Long
    <icsSync.cls_Sync.Field(sync:=True, DependantClass:="DBStructure.cls_Employee", GUIDLookup:=True, GUIDLookupTable:="Employee")>
    Public EmployeeID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public CustomerReference As String = ""
    <icsSync.cls_Sync.Field(sync:=True)>
    Public Reference As String = ""
    <icsSync.cls_Sync.Field(sync:=True)>
    Public CustomerPickupFlag As Integer
    <icsSync.cls_Sync.Field(sync:=False, DependantClass:="DBStructure.cls_SenderReceiver", GUIDLookup:=True, GUIDLookupTable:="SenderReceiver")>
    Public DestinationID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public DestinationManAddress As Integer
    <icsSync.cls_Sync.Field(sync:=True)>
    Public DestinationName As String = ""
    <icsSync.cls_Sync.Field(sync:=True, DependantClass:="DBStructure.cls_Address", GUIDLookup:=True, GUIDLookupTable:="Address")>
    Public DestinationAddressID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public DestinationContactName As String = ""
    <icsSync.cls_Sync.Field(sync:=True)>
    Public DestinationTelephoneNo As String = ""
    <icsSync.cls_Sync.Field(sync:=False, DependantClass:="DBStructure.cls_PickupDeliveryArea", GUIDLookup:=True, GUIDLookupTable:="PickupDeliveryArea")>
    Public DestinationAreaID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public DeliveryFlag As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    <icsSync.cls_Sync.Field(sync:=True)>
    Public DeliveryDate As Date
    <icsSync.cls_Sync.Field(sync:=True)>
    Public DeliveryTimeFrom As Date
    <icsSync.cls_Sync.Field(sync:=True)>
    Public DeliveryTimeTo As Date
    ''' <summary>
    ''' WarehouseID is the only field with a FilterName. MFGWarehouseID points at the same
    ''' WMS_Warehouse lookup without one.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse", FilterName:="WarehouseId")>
    Public WarehouseID As Long
    <icsSync.cls_Sync.Field(sync:=True, DependantClass:="DBStructure.cls_WMS_BinLocation", GUIDLookup:=True, GUIDLookupTable:="WMS_BinLocation")>
    Public DispatchBinID As Long
    <icsSync.cls_Sync.Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SALES_ORDER_PHYSICAL_STATUS")>
    Public OperationalStatusID As Long
    <icsSync.cls_Sync.Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SALES_ORDER_FINANCIAL_STATUS")>
    Public FinancialStatusID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public Instructions As String = ""
    <icsSync.cls_Sync.Field(sync:=True)>
    Public OrderPrinted As Integer
    <icsSync.cls_Sync.Field(sync:=True)>
    Public DespatchDockedPrinted As Integer
    <icsSync.cls_Sync.Field(sync:=True)>
    Public AllowPartialBackorders As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    <icsSync.cls_Sync.Field(sync:=True)>
    Public [Operator] As String = ""
    ''' <summary>
    ''' The amount fields are Double, while ExciseDutyAmount, TotalCartons and ExchangeRate are
    ''' Decimal. None of these totals is calculated in this class; they are only stored.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=True)>
    Public SubTotal As Double
    <icsSync.cls_Sync.Field(sync:=True)>
    Public TotalExtraCharges As Double
    <icsSync.cls_Sync.Field(sync:=True)>
    Public Tax As Double
    <icsSync.cls_Sync.Field(sync:=True)>
    Public TotalAmount As Double
    ''' <summary>
    ''' The Local amounts are separate stored values. Nothing in this class derives them from the
    ''' plain totals through ExchangeRate or CurrencyID.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=True)>
    Public LocalSubTotal As Double
    <icsSync.cls_Sync.Field(sync:=True)>
    Public LocalTotalExtraCharges As Double
    <icsSync.cls_Sync.Field(sync:=True)>
    Public LocalTax As Double
    <icsSync.cls_Sync.Field(sync:=True)>
    Public LocalTotalAmount As Double
    <icsSync.cls_Sync.Field(sync:=True)>
    Public ExciseDutyAmount As Decimal
    <icsSync.cls_Sync.Field(sync:=True)>
    Public IsExciseExempt As Integer
    <icsSync.cls_Sync.Field(sync:=True)>
    Public Notes As String = ""
    <icsSync.cls_Sync.Field(sync:=True)>
    Public LastUpdated As Date
    ''' <summary>
    ''' LastUserID, EnteredByID, AssignedToID and DespatchedByID all reference the User lookup table
    ''' through ICS_Security.cls_User.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public LastUserID As Long
    <icsSync.cls_Sync.Field(sync:=False, DependantClass:="DBStructure.cls_ChargeZone", GUIDLookup:=True, GUIDLookupTable:="ChargeZone")>
    Public ChargeZoneID As Long
    <icsSync.cls_Sync.Field(sync:=False, DependantClass:="DBStructure.cls_DeliveryRun", GUIDLookup:=True, GUIDLookupTable:="DeliveryRun")>
    Public DeliveryRunID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public ConsignmentReference As String = ""
    <icsSync.cls_Sync.Field(sync:=True)>
    Public DateEntered As Date
    <icsSync.cls_Sync.Field(sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public EnteredByID As Long
    <icsSync.cls_Sync.Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SALESMAN")>
    Public SalesmanID As Long
    <icsSync.cls_Sync.Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SALES_AREA")>
    Public SalesAreaID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public TaxExemptFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(sync:=True)>
    Public TaxExempt As String = ""
    ''' <summary>
    ''' InvoiceID, CreditInvoiceID and ProFormaInvoiceID all reference FMS_InvoiceHeader, but only
    ''' CreditInvoiceID is left unsynced.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=True, DependantClass:="DBStructure.cls_FMS_InvoiceHeader", GUIDLookup:=True, GUIDLookupTable:="FMS_InvoiceHeader")>
    Public InvoiceID As Long
    <icsSync.cls_Sync.Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.CARRIER")>
    Public CarrierID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public IsDirectInvoice As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(sync:=True)>
    Public IsCreditNote As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(sync:=False, DependantClass:="DBStructure.cls_SalesOrder_Quote", GUIDLookup:=True, GUIDLookupTable:="SalesOrder_Quote")>
    Public QuoteID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public CreditStock As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    <icsSync.cls_Sync.Field(sync:=False, DependantClass:="DBStructure.cls_FMS_InvoiceHeader", GUIDLookup:=True, GUIDLookupTable:="FMS_InvoiceHeader")>
    Public CreditInvoiceID As Long
    <icsSync.cls_Sync.Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.CREDIT_REASON")>
    Public CreditReasonID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public DespatchDate As Date
    <icsSync.cls_Sync.Field(sync:=True)>
    Public InvoiceDate As Date
    <icsSync.cls_Sync.Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.TAX_TYPE")>
    Public TaxTypeID As Long
    ''' <summary>
    ''' SalesOrderID is a plain unsynced Long distinct from ID, and nothing in this class sets or
    ''' reads it.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=False)>
    Public SalesOrderID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public DeliveryRequired As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public AssignedToID As Long
    <icsSync.cls_Sync.Field(sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public DespatchedByID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public NumField1 As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public NumField2 As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public TextField1 As String = ""
    <icsSync.cls_Sync.Field(sync:=True)>
    Public TextField2 As String = ""
    <icsSync.cls_Sync.Field(sync:=True)>
    Public TextField3 As String = ""
    <icsSync.cls_Sync.Field(sync:=True)>
    Public FlagField1 As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(sync:=True)>
    Public FlagField2 As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(sync:=False, DependantClass:="DBStructure.cls_SalesOrderBulkSlip", GUIDLookup:=True, GUIDLookupTable:="SalesOrderBulkSlip")>
    Public BulkPickSlipID As Long
    <icsSync.cls_Sync.Field(sync:=False, DependantClass:="DBStructure.cls_TMS_Subcontractor", GUIDLookup:=True, GUIDLookupTable:="TMS_Subcontractor")>
    Public SubcontractorID As Long
    <icsSync.cls_Sync.Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.TRANSPORT_MODE")>
    Public TransportModeID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public TotalCartons As Decimal = 0
    <icsSync.cls_Sync.Field(sync:=True)>
    Public IsImported As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SALES_ORDER_TYPE")>
    Public OrderTypeID As Long = 0
    <icsSync.cls_Sync.Field(sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse")>
    Public MFGWarehouseID As Long = 0
    <icsSync.cls_Sync.Field(sync:=True, DependantClass:="DBStructure.cls_FMS_InvoiceHeader", GUIDLookup:=True, GUIDLookupTable:="FMS_InvoiceHeader")>
    Public ProFormaInvoiceID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public ExportedDate As Date
    <icsSync.cls_Sync.Field(sync:=True)>
    Public OrderChangedDate As Date
    <icsSync.cls_Sync.Field(sync:=True)>
    Public MaxNumberUsed As Integer = 0
    <icsSync.cls_Sync.Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SALES_ORDER_SOURCE")>
    Public OrderSourceID As Long = 0
    <icsSync.cls_Sync.Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.INCOTERMS")>
    Public IncotermID As Long = 0
    <icsSync.cls_Sync.Field(sync:=True)>
    Public ReceiverPort As String = ""
    <icsSync.cls_Sync.Field(sync:=True)>
    Public WeighbridgeDocket As String = ""
    <icsSync.cls_Sync.Field(sync:=False)>
    Public IndentPurchaseOrderID As Long = 0
    <icsSync.cls_Sync.Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.CURRENCY_TYPE")>
    Public CurrencyID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public ExchangeRate As Decimal
    <icsSync.cls_Sync.Field(sync:=True)>
    Public AllowReceiptByCarton As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(sync:=True)>
    Public ActualDespatchDate As Date
    <icsSync.cls_Sync.Field(sync:=False)>
    Public StockReOrderID As Long

    ''' <summary>
    ''' From here down, the child objects and lists are unsynced. Customer, Prospect,
    ''' DestinationAddress, Fleet, DepositDetails and the three lists start as new empty instances,
    ''' so they are not Nothing on a new order. The two arrays get zero length in the constructor.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=False)>
    Public Customer As New cls_Debtor
    <icsSync.cls_Sync.Field(sync:=False)>
    Public Prospect As New cls_Prospect
    <icsSync.cls_Sync.Field(sync:=False)>
    Public DestinationAddress As New cls_Address
    ''' <summary>
    ''' Entries may be Nothing. GetTotalWeight and GetTotalVolume skip Nothing entries as well as
    ''' lines flagged _IsDeleted.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=False)>
    Public SalesOrderLines() As cls_SalesOrderLine
    <icsSync.cls_Sync.Field(sync:=False)>
    Public SalesOrderExtraCharges() As cls_SalesOrderExtraCharge
    <icsSync.cls_Sync.Field(sync:=False)>
    Public SignatureImage As New List(Of cls_SignatureImage)
    <icsSync.cls_Sync.Field(sync:=False)>
    Public PackageLines As New List(Of cls_SalesOrderPackage)
    <icsSync.cls_Sync.Field(sync:=False)>
    Public Fleet As New cls_Fleet
    <icsSync.cls_Sync.Field(sync:=False)>
    Public DepositDetails As New cls_FMS_CashReceiptsHeader
    <icsSync.cls_Sync.Field(sync:=False)>
    Public PalletTrackingLines As New List(Of cls_WMS_PalletTracking)

    ''' <summary>
    ''' The underscore fields hold working state that is never synced. Of them, only
    ''' _decCubicConversionUnit and _SubcontractorZoneID are used in this class.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _CreateBackOrder As Boolean 'Used for Stock Invoicing
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _WarehouseSingleBin As Boolean
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _WarehouseInStocktake As Boolean
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _WarehouseDespatchLocationID As Long
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _WarehouseRFFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _CreditSalesOrderID As Long
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _CreditInvoiceTotal As Double
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _HasRefreshed As Boolean
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _OrigOperationalStatusID As Long
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _PrintPickingSlip As Boolean
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _IsQuote_Accepted As Boolean
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _HasFleetDetails As Boolean
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _BackOrdersNonFinancial As Boolean
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _FinanceDetails As Boolean
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _OrigLinesDespatched As DataSet
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _PromotionProductID As Long
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _UsePromotionPricing As Boolean
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _SubcontractorZoneID As Long
    ''' <summary>
    ''' GetTotalWeight multiplies total volume by this value. At its default of 0 the cubic weight
    ''' is 0, so a non-negative sum of line weights is returned unchanged.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _decCubicConversionUnit As Decimal = 0
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _CreateStockInWMS As Boolean = False
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _WMSPrincipalID As Long

    Public Sub New()

        ' ReDim with upper bound -1 makes an empty array that is not Nothing. Without it,
        ' SalesOrderLines.Clone in Clone and the For Each loops in the totals would throw on a new
        ' order.
        ReDim SalesOrderLines(-1)
        ReDim SalesOrderExtraCharges(-1)

    End Sub

    ''' <summary>
    ''' Starts from MemberwiseClone, a shallow copy. Every reference field not replaced here is the
    ''' same instance in both orders: Customer, Prospect, DestinationAddress, Fleet, DepositDetails,
    ''' PalletTrackingLines and _OrigLinesDespatched.
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_SalesOrder

        '---------------------------------------------------------------------------------
        ' 14 Jun 11 Creation
        '---------------------------------------------------------------------------------
        Dim typReturnSalesOrder As cls_SalesOrder = CType(MemberwiseClone(), cls_SalesOrder)

        Try

            ' Array.Clone gives new arrays, so resizing or reassigning entries in the copy leaves
            ' the source arrays alone. The line and charge objects inside them are still the same
            ' instances as the source's.
            With typReturnSalesOrder

                'Clone all lines
                .SalesOrderLines = SalesOrderLines.Clone

                'Clone all charges
                .SalesOrderExtraCharges = SalesOrderExtraCharges.Clone

                'Of the lists - Assign New Lists and copy all values - Don't want to copy references
                .SignatureImage = New List(Of cls_SignatureImage)
                For Each typSignatureImage In SignatureImage
                    ' Signatures and packages are cloned one item at a time into fresh lists.
                    ' Package clones take the connection; signature clones do not.
                    .SignatureImage.Add(typSignatureImage.Clone())
                Next
                .PackageLines = New List(Of cls_SalesOrderPackage)
                For Each typSalesOrderPackage In PackageLines
                    .PackageLines.Add(typSalesOrderPackage.Clone(typConnection))
                Next

            End With

        Catch ex As Exception
            ' On failure the error is reported and the partly built copy is still returned.
            ' Depending on where it stopped, the copy may still share the source's arrays or
            ' lists.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturnSalesOrder

    End Function

    ''' <summary>
    ''' As the Default property, order(typConnection) returns this weight. It sums TotalWeight over
    ''' non-Nothing, non-deleted lines and takes the cubic weight instead if that is larger. For
    ''' example, lines of 10 and 5 give 15, while a volume of 0.2 with a unit of 250 gives 50, so 50
    ''' is returned.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=False)> _
    Default Public ReadOnly Property GetTotalWeight(typConnection As clsConnectionVars) As Decimal
        Get

            '------------------------------------------------------------------------------------------
            ' 07 Apr 09 Sales Order's Total Weight is now the higher of the calculated weigt OR
            '               the total volume * SalesOrder.cubicconversionUnit
            ' 06 Sep 07 Written
            '------------------------------------------------------------------------------------------
            Dim decReturnValue As Decimal = 0

            Try
                For Each typSalesOrderLine In Me.SalesOrderLines
                    If (Not typSalesOrderLine Is Nothing) AndAlso (typSalesOrderLine._IsDeleted = False) Then
                        decReturnValue += typSalesOrderLine.TotalWeight
                    End If
                Next

                ' GetTotalVolume catches its own exceptions, so a failure there yields a partial
                ' volume rather than reaching this Catch.
                Dim decCubicTotalWeight As Decimal = _decCubicConversionUnit * GetTotalVolume(typConnection)
                If decCubicTotalWeight > decReturnValue Then
                    decReturnValue = decCubicTotalWeight
                End If
            Catch ex As Exception
                ' On an exception, the weight summed so far is returned, without the cubic
                ' comparison if it had not yet run.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return decReturnValue

        End Get
    End Property

    ''' <summary>
    ''' Uses the same line filter as GetTotalWeight but applies no conversion. With no lines, or
    ''' only Nothing or deleted ones, it returns 0.
    ''' </summary>
    <Field(sync:=False)>
    Public ReadOnly Property GetTotalVolume(typConnection As clsConnectionVars) As Decimal
        Get
            '------------------------------------------------------------------------------------------
            ' 16 Apr 14   Sales Order's Total Volume
            '------------------------------------------------------------------------------------------
            Dim decReturnValue As Decimal = 0

            Try
                For Each typSalesOrderLine In Me.SalesOrderLines
                    If (Not typSalesOrderLine Is Nothing) AndAlso (typSalesOrderLine._IsDeleted = False) Then
                        decReturnValue += typSalesOrderLine.TotalVolume
                    End If
                Next

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return decReturnValue

        End Get
    End Property

    ''' <summary>
    ''' Reading this property has a side effect: it stores the found zone's ID in
    ''' _SubcontractorZoneID. The cached ID therefore reflects the most recent read, made with the
    ''' SubcontractorID and DestinationAddressID current at that time.
    ''' </summary>
    <Field(sync:=False)>
    Public ReadOnly Property GetSubcontractorZone(typConnection As clsConnectionVars) As cls_TMS_SubcontractorZone
        Get

            '---------------------------------------------------------------------------------
            ' 03 Apr 13  Creation
            '---------------------------------------------------------------------------------
            Dim typSubcontractorZone As New cls_TMS_SubcontractorZone

            Try

                typSubcontractorZone = clsTMS_SubcontractorZone.GetSubcontractorZone(SubcontractorID, DestinationAddressID, typConnection)
                _SubcontractorZoneID = typSubcontractorZone.ID

            Catch ex As Exception
                ' If the lookup itself throws, the new empty zone created above is returned and
                ' _SubcontractorZoneID keeps its previous value.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return typSubcontractorZone

        End Get
    End Property

End Class
