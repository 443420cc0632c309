''' <summary>
''' What a pricing table (one of a pricing code's nine keys, or a part of the price) holds. The
''' value is the NumField1 of the table's PRICING_TABLE row; None (0) marks no table. PRICING_HEADER
''' is 26, the number the callers used before they named it.
''' </summary>
Public Enum enumPricingTableType
    None = 0
    fixed_nothing
    rate
    base
    blanket
    INVOICE
    PRICING_HEADER = 26
    Pricing_Codes_Main
    Pricing_Item
    Pricing_Calc_Method
    Flat_Or_Cumulative
    Debtor
    CREDITOR
    CUSTOMER_GROUP
    PRINCIPAL
    WAREHOUSE
    Product
    ProductStyle
    PRODUCT_GROUP
    PRODUCT_TYPE
    UnitOfMeasure
    PACKAGETYPE
    CHARGETYPE
    Charge_Zone
    Commodity_Code
    Service
    FreightType
    LoadType
    TransportMode
    VehicleType
    Carrier
    Driver
    Route
    Sender_Receiver
    Receiver
    FromDepot
    ToDepot
    FromPUDArea
    ToPUDArea
    FromDeliveryZone
    ToDeliveryZone
    fromArea
    toArea
    ToZone
    Arrive_DepFrom
    SUBCONTRACTORZONE
    Sub_Contractor_Code
    Sub_Contractor_Charge_Account
    Storage_Location_Type
    TotalItem
    TotalCubic
    ValueAddingType
    Ratecard_Return_Reciprocal
End Enum

''' <summary>How a value-added charge applies; ENTIRE (2), the minimum rate over the whole document, is the default.</summary>
Public Enum enumValueAddCalcType
    enumFlatRate = 1
    ENTIRE = 2
    enumPerUnit = 3
    enumPercent = 4
End Enum

''' <summary>
''' What a pricing code prices: the NumField1 of the PRICINGCODE_TYPE row that the code's TextField3
''' names. The transport types (0 and 100) have no member.
''' </summary>
Public Enum enumPricingType
    Warehouse_Handling = 1
    Warehouse_Storage = 2
    Customs_Handling = 3
    Declarations = 4
    Freight_Movement = 5
End Enum
