''' <summary>
''' SALES_EXTRA_CHARGES codes (NumField1): the extra charges a sales order invoice can carry.
''' </summary>
Public Enum SalesExtraChargeType
    ExciseDuty = 1
End Enum
