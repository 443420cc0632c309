''' <summary>
''' Invoice formats numbered from Detail at 1 to BCTI at 4.
''' </summary>
Public Enum eInvoiceFormatType
    Detail = 1
    Consolidated
    SalesReceipt
    BCTI
End Enum
