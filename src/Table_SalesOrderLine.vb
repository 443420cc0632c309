' Describes one sales order line as a set of public fields, plus a companion audit record. The
' line class derives from cls_Sync and tags the class and every stored field with cls_Sync
' attributes: the table name, a Sync flag per field, and, for key fields, a dependant class and a
' GUID lookup table. Fields prefixed with an underscore carry Sync:=False, as do a few plain keys.
' The underscore fields hold original values and looked-up codes and descriptions beside the
' stored columns. Clone copies a line along with its own copies of its batch detail lines.
Imports DBConnector.DBConnection
Imports CentralHandlerLibrary
Imports DBConnector
Imports CommonLibrary.CommonLibrary
Imports System.Reflection
Imports icsSync
Imports ICS_Security.ICS_Security

''' <summary>
''' The Table attribute names the SalesOrderLine table, sets IsSync and gives SyncType as a type
''' name string. Every field below carries its own cls_Sync.Field attribute except _ProductWeight
''' and _ProductVolume.
''' </summary>
<icsSync.cls_Sync.Table("SalesOrderLine", IsSync:=True, SyncType:="DBStructure.cls_Sync")> Public Class cls_SalesOrderLine
    Inherits cls_Sync

    ''' <summary>
    ''' The primary key is Sync:=False, while references to other rows name both a DependantClass
    ''' and the GUIDLookupTable to resolve the key in, as SalesOrderID does next with SalesOrder.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public ID As Long '    """ SalesOrderLine ID [Primary key]""" 
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_SalesOrder", GUIDLookup:=True, GUIDLookupTable:="SalesOrder")> Public SalesOrderID As Long '    """ Link back to order header [SalesOrder]""" 
    <cls_Sync.Field(Sync:=True)> Public LineNumber As String = "" '    """ Line Number or code (usually incremental)""" 
    <cls_Sync.Field(Sync:=False)> Public LineTypeID As Long '    """ ie; Kit product, purchase product, service product""" 
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")> Public ProductID As Long '    """ Inventory product [Product]""" 
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="ProdAltUOM", DependantClass:="DBStructure.cls_ProdAltUOM")> Public ProductUOMID As Long '    """ Qty Ordered by (may be different to product uom code)""" 
    <cls_Sync.Field(Sync:=True)> Public QtyOrdered As Double '    """ Ordered Quantity""" 
    <cls_Sync.Field(Sync:=True)> Public QtyShipped As Double '    """ Shipped Quantity""" 
    <cls_Sync.Field(Sync:=True)> Public BackOrderQty As Double '    """ Back Order Quantity""" 
    ''' <summary>
    ''' Held as Integer, unlike the other on/off flags such as ManualPrice, which use
    ''' DBConnector.YesNoType.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)> Public LineCompleted As Integer '    """ Indicator to determine if the line can be considered completed. This flag is switched on when the line is set as completed.""" 
    <cls_Sync.Field(Sync:=True)> Public UnitCost As Double '    """ Unit price for the product line.""" 
    ''' <summary>
    ''' TaxID, ExciseID and PackageTypeID all point at the PARAM lookup table and are told apart
    ''' only by their Param.* DependantClass (TAX, EXCISE_DUTY, PACKAGE_TYPE).
    ''' </summary>
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.TAX")> Public TaxID As Long
    <cls_Sync.Field(Sync:=True)> Public TaxRate As Double
    <cls_Sync.Field(Sync:=True)> Public Tax As Double
    <cls_Sync.Field(Sync:=True)> Public LineExtension As Double
    <cls_Sync.Field(Sync:=True)> Public LocalLineExtension As Double
    <cls_Sync.Field(Sync:=True)> Public LineTotal As Double
    <cls_Sync.Field(Sync:=True)> Public Comment As String = ""
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_InvoiceLines", GUIDLookup:=True, GUIDLookupTable:="FMS_InvoiceLines")> Public InvoiceLineID As Long
    <cls_Sync.Field(Sync:=False)> Public ConsolidPickingSlipID As Long
    <cls_Sync.Field(Sync:=True)> Public SOHQuantity As Double
    <cls_Sync.Field(Sync:=True)> Public DiscPercentage As Double
    <cls_Sync.Field(Sync:=True)> Public DiscountAmount As Double
    ''' <summary>
    ''' Decimal, while LocalUnitPrice and _OrigUnitPrice are Double, so assigning or comparing
    ''' between them converts types.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)> Public UnitPrice As Decimal
    <cls_Sync.Field(Sync:=True)> Public LocalUnitPrice As Double
    <cls_Sync.Field(Sync:=True)> Public DespatchDate As Date
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.EXCISE_DUTY")> Public ExciseID As Long
    <cls_Sync.Field(Sync:=True)> Public ExciseUnit As Double
    <cls_Sync.Field(Sync:=True)> Public ExciseRate As Double
    ''' <summary>
    ''' Initialised to YesNoType 0, the same value VB gives an enum field left unset; every
    ''' YesNoType field here starts this way.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)> Public ManualPrice As DBConnector.YesNoType = 0
    <cls_Sync.Field(Sync:=True)> Public SOHQtyOrdered As Double
    <cls_Sync.Field(Sync:=True)> Public SOHQtyShipped As Double
    <cls_Sync.Field(Sync:=True)> Public Tint As String = ""
    <cls_Sync.Field(Sync:=True)> Public CataloguePrice As DBConnector.YesNoType = 0 '    """divert to interface gui if set """ 
    ''' <summary>
    ''' Carries a DependantClass and GUID lookup table yet is Sync:=False, as are ConsignmentID,
    ''' SupplierCreditClaimID and LineForSenderReceiverID. The lookup metadata is present whichever
    ''' way Sync is set.
    ''' </summary>
    <cls_Sync.Field(Sync:=False, DependantClass:="DBStructure.cls_Vouchers", GUIDLookup:=True, GUIDLookupTable:="Vouchers")> Public VoucherID As Long
    <cls_Sync.Field(Sync:=True)> Public UnitPriceInclTax As Decimal
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse")> Public WarehouseID As Long
    <cls_Sync.Field(Sync:=False, DependantClass:="DBStructure.cls_TMS_Consignment", GUIDLookup:=True, GUIDLookupTable:="TMS_Consignment")> Public ConsignmentID As Long
    <cls_Sync.Field(Sync:=True)> Public FinancialCredit As DBConnector.YesNoType = 0
    ''' <summary>
    ''' Self-reference: DependantClass is this same class and the lookup table is SalesOrderLine, so
    ''' one line can point at another line.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_SalesOrderLine", GUIDLookup:=True, GUIDLookupTable:="SalesOrderLine")> Public OrigSalesOrderLineID As Long
    <cls_Sync.Field(Sync:=True)> Public ProductDesc As String = ""
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PromotionPrice", DependantClass:="Pricing.cls_PromotionPrice")> Public PromotionPriceID As Long
    <cls_Sync.Field(Sync:=True)> Public UnitPriceDiscPerc As Decimal
    <cls_Sync.Field(Sync:=True)> Public SystemPrice As Decimal
    <cls_Sync.Field(Sync:=True)> Public OnCostFreight As Decimal '    """ Allocated Freight 'SO scheduling""" 
    <cls_Sync.Field(Sync:=True)> Public TotalWeight As Decimal
    <cls_Sync.Field(Sync:=True)> Public TotalVolume As Decimal
    <cls_Sync.Field(Sync:=True)> Public PromoDiscValue As Decimal
    <cls_Sync.Field(Sync:=True)> Public KiloPriced As DBConnector.YesNoType = 0
    <cls_Sync.Field(Sync:=True)> Public TotalWeightEntered As Decimal
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PricingEffectiveDate", DependantClass:="Pricing.cls_PricingEffectiveDate")> Public PricingEffectiveID As Long
    <cls_Sync.Field(Sync:=False, DependantClass:="DBStructure.cls_FMS_CreditorInvoice", GUIDLookup:=True, GUIDLookupTable:="FMS_CreditorInvoice")> Public SupplierCreditClaimID As Long
    <cls_Sync.Field(Sync:=False, DependantClass:="DBStructure.cls_SenderReceiver", GUIDLookup:=True, GUIDLookupTable:="SenderReceiver")> Public LineForSenderReceiverID As Long
    <cls_Sync.Field(Sync:=True)> Public ManualCost As DBConnector.YesNoType = 0
    <cls_Sync.Field(Sync:=True)> Public ExternalConsignmentReference As String = ""
    <cls_Sync.Field(Sync:=True)> Public ExternalConsignmentStatus As String = ""
    <cls_Sync.Field(Sync:=True)> Public NonInventory As DBConnector.YesNoType = 0
    <cls_Sync.Field(Sync:=True)> Public ProductCostProvisionalFlag As DBConnector.YesNoType = 0
    ''' <summary>
    ''' The only field in the class marked IgnoreValidation:=True.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_PurchaseOrderLine", GUIDLookup:=True, GUIDLookupTable:="PurchaseOrderLine", IgnoreValidation:=True)> Public PurchaseOrderLineID As Long
    <cls_Sync.Field(Sync:=False)> Public HideOnReceipt As DBConnector.YesNoType = 0
    <cls_Sync.Field(Sync:=False)> Public ExcludeFromSalesStats As DBConnector.YesNoType = 0
    <cls_Sync.Field(Sync:=True)> Public TotalVolumeEntered As Decimal
    <cls_Sync.Field(Sync:=True)> Public VolumeUOMID As Long
    <cls_Sync.Field(Sync:=True)> Public SpecificGravity As Decimal
    ''' <summary>
    ''' Not synced. A separate _OrigLineID field exists further down, and nothing in this class ties
    ''' the two together.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public OrigLineID As Long ' - Determines if this line has been generated by dividing an original line that was modified (was a pick of some, back order rest) (For Audit of modified lines)
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PACKAGE_TYPE")> Public PackageTypeID As Long
    <cls_Sync.Field(Sync:=True)> Public DeliveryUnitCost As Decimal
    <cls_Sync.Field(Sync:=True)> Public RebateUnitCost As Decimal
    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so a new line always has a collection that
    ''' Clone can walk.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public BatchDetailLines As New List(Of cls_SalesOrderBatchDetail)

    ''New DAta for reponse

    <cls_Sync.Field(Sync:=False)> Public _OrigQtyOrdered As Double
    ''' <summary>
    ''' The _Orig fields sit beside the stored values of the same name. Some differ in type:
    ''' _OrigUnitPrice is Double against the Decimal UnitPrice, and _OrigManualPrice is Integer
    ''' against the YesNoType ManualPrice.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public _OrigQtyShipped As Double
    <cls_Sync.Field(Sync:=False)> Public _OrigProductID As Long
    <cls_Sync.Field(Sync:=False)> Public _OrigUnitPrice As Double
    <cls_Sync.Field(Sync:=False)> Public _OrigManualPrice As Integer
    <cls_Sync.Field(Sync:=False)> Public _OrigProductUOMID As Long
    <cls_Sync.Field(Sync:=False)> Public _OrigDiscPercentage As Double
    ''' <summary>
    ''' From here on the underscore fields hold codes, descriptions and IDs from related records
    ''' (product, UOM, tax, excise, bin, freight) kept on the line next to the keys. None of them is
    ''' synced.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public _ProductCode As String = ""
    <cls_Sync.Field(Sync:=False)> Public _ProductDesc As String = ""
    <cls_Sync.Field(Sync:=False)> Public _TraceabilityID As Long
    <cls_Sync.Field(Sync:=False)> Public _PackSize As Double
    <cls_Sync.Field(Sync:=False)> Public _ProductUOMCode As String = ""
    <cls_Sync.Field(Sync:=False)> Public _ProductUOMDescription As String = ""
    <cls_Sync.Field(Sync:=False)> Public _TaxCode As String = ""
    <cls_Sync.Field(Sync:=False)> Public _TaxDescription As String = ""
    <cls_Sync.Field(Sync:=False)> Public _ProductGroupID As Long
    <cls_Sync.Field(Sync:=False)> Public _ProductStyleID As Long
    <cls_Sync.Field(Sync:=False)> Public _ParamUOMID As Long
    <cls_Sync.Field(Sync:=False)> Public _IsDeleted As Boolean
    <cls_Sync.Field(Sync:=False)> Public _ExciseCode As String = ""
    <cls_Sync.Field(Sync:=False)> Public _ProdWHBatchBinID As Long
    <cls_Sync.Field(Sync:=False)> Public _BinLocationID As Long
    <cls_Sync.Field(Sync:=False)> Public _UOMConvQty As Decimal
    <cls_Sync.Field(Sync:=False)> Public _NonInventory As DBConnector.YesNoType = 0
    <cls_Sync.Field(Sync:=False)> Public _OrigLineID As Long
    <cls_Sync.Field(Sync:=False)> Public _ProductTypeID As Long
    <cls_Sync.Field(Sync:=False)> Public _SOHProductUOMID As Long
    <cls_Sync.Field(Sync:=False)> Public _SOHProductUOMCode As String = ""
    <cls_Sync.Field(Sync:=False)> Public _FreightTypeID As Long
    <cls_Sync.Field(Sync:=False)> Public _Bulk As Boolean
    <cls_Sync.Field(Sync:=False)> Public _RequiresDelivery As DBConnector.YesNoType = 0
    <cls_Sync.Field(Sync:=False)> Public _OrigDespatchDate As Date
    <cls_Sync.Field(Sync:=False)> Public _SundryItem As DBConnector.YesNoType = 0
    ''' <summary>
    ''' Holds the parent header object and is marked Compare(Ignore:=True). Because Clone uses
    ''' MemberwiseClone, a cloned line shares this same header instance with the original.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> <Compare(Ignore:=True)> Public _SalesOrder As cls_SalesOrder

    ''' <summary>
    ''' These two have no attributes at all, unlike every field above them.
    ''' </summary>
    Public _ProductWeight As Decimal
    Public _ProductVolume As Decimal

    ''' <summary>
    ''' Returns a copy in which value fields, strings and object references come straight from
    ''' MemberwiseClone, but BatchDetailLines is a new list of separately cloned details. Adding or
    ''' removing details on one line therefore leaves the other's list untouched. If anything
    ''' throws, the exception goes to typConnection.chlHandler.Err_Handler and the function ends
    ''' without a Return, so the caller gets Nothing.
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_SalesOrderLine
        Dim objClone As cls_SalesOrderLine
        Dim objBatchDet As cls_SalesOrderBatchDetail

        Try
            ' This is a shallow copy: after this line the clone and the original still share one
            ' BatchDetailLines list and one _SalesOrder object.
            objClone = CType(Me.MemberwiseClone, cls_SalesOrderLine)
            ' Replacing the list is what separates the clone's details from the original's.
            ' Without it, both lines would hold the very same List instance.
            objClone.BatchDetailLines = New List(Of cls_SalesOrderBatchDetail)
            For Each objBatchDet In BatchDetailLines
                ' Each detail is copied through its own Clone with the same connection vars, and
                ' the clone keeps the original order of the details.
                objClone.BatchDetailLines.Add(objBatchDet.Clone(typConnection))
            Next

            Return objClone
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Function

End Class

''' <summary>
''' A plain class with no base type and no sync attributes. Each instance records previous and new
''' values for price, ordered quantity, UOM and discount percentage. These are the same four values
''' the line keeps _Orig copies of (_OrigUnitPrice, _OrigQtyOrdered, _OrigProductUOMID,
''' _OrigDiscPercentage).
''' </summary>
Public Class cls_SalesOrderLineAudit
    Public ID As Long '    """ SalesOrderAudit ID [Primary key]""" 
    Public OrderLineID As Long '    """ link to original SalesOrderLine record [SalesOrderLine]""" 
    Public DateChange As Date '    """ Date time audit happened""" 
    ''' <summary>
    ''' Double, matching _OrigUnitPrice, whereas UnitPrice on the line is Decimal.
    ''' </summary>
    Public PreviousPrice As Double '    """ Previous UnitPrice""" 
    Public NewPrice As Double '    """ New UnitPrice""" 
    Public PreviousOrdered As Double '    """ Previous QtyOrdered""" 
    Public OrderedQty As Double '    """ New QtyOrdered""" 
    ''' <summary>
    ''' A Long ID like ProductUOMID on the line, so PrevUOMID and UOMID pair up as the before and
    ''' after values of that key.
    ''' </summary>
    Public PrevUOMID As Long '    """ ID of previous ProductUOM""" 
    Public UOMID As Long '    """ New ProductUOMID""" 
    Public PrevDiscountPrec As Double '    """Previous DiscountPercentage""" 
    Public DiscountPerc As Double '    """ New Discount Percentage""" 
    Public UserID As Long '    """ ID of the user who perfored the operation [User]""" 

End Class
