''' <summary>
''' Enumerations of DBStructure's record types.
''' </summary>
Public Class typEnums
    ''' <summary>
    ''' SALES_ORDER_PHYSICAL_STATUS codes (NumField1) as a sales order's shipment sees them.
    ''' </summary>
    Public Enum eSalesOrderOptStat
        Entered_Future = 1
        Back_Order = 2
        Entered_Waiting = 3
        Part_Picked_Shipped = 4
        Part_Received = 5
        Fully_Delivered = 6
    End Enum
End Class
