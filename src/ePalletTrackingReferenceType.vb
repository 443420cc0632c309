''' <summary>
''' Document a pallet tracking row refers to.
''' </summary>
Public Enum ePalletTrackingReferenceType
    PurchaseOrder = 1
    SalesOrder = 2
End Enum
