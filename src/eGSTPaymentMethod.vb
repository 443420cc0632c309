''' <summary>
''' GST payment methods: Cash is 1 and Accrual is 2.
''' </summary>
Public Enum eGSTPaymentMethod
    Cash = 1
    Accrual
End Enum
