''' <summary>
''' Image document kinds, implicitly numbered from Product at 1 to ProductSalesGroup at 12.
''' </summary>
Public Enum eImageDocType
    Product = 1
    InvoiceSignature
    POD
    TripAnsSignature
    Other
    RMS_Record
    SCALE
    Equipment
    Debtor
    Warehouse
    ConsignmentPhoto
    ProductSalesGroup
End Enum
