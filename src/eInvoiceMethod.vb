''' <summary>
''' Invoice methods use the powers of two 1, 2, 4 and 8, the same values as eDeliveryMethod.
''' </summary>
Public Enum eInvoiceMethod
    Print = 1
    EDI = 2
    Email = 4
    Email_Print = 8
End Enum
