''' <summary>
''' SALES_ORDER_PHYSICAL_STATUS codes (NumField1) that the bulk pick slip tests: an unpicked
''' order is confirmed, a partial one part picked (the codes of eSalesOrdPhysicalStatus).
''' </summary>
Public Enum ENUM_SO_PHYSICAL_STATUS
    Unpicked = 2
    [Partial] = 6
    Picked = 7
End Enum
