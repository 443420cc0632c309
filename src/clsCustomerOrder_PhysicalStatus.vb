Partial Public Class clsCustomerOrder
    ''' <summary>
    ''' CUSTOMER_ORDER_PHYSICAL_STATUS codes (NumField1) of orders waiting for stock; Confirmed
    ''' is eCustOrdPhysicalStatus.Confirmed.
    ''' </summary>
    Public Enum Enum_PhysicalStatus
        Confirmed = 2
        Orders_On_hold = 22
    End Enum

    ''' <summary>
    ''' CUSTOMER_ORDER_PHYSICAL_STATUS codes (NumField1) of orders that will not travel;
    ''' Physical_Cancelled is eCustOrdPhysicalStatus.Cancelled.
    ''' </summary>
    Public Enum e_PhysicalStatus
        Physical_Cancelled = 8
        Physical_Failed_Courier_Pickup = 23
    End Enum
End Class
