''' <summary>
''' Print request document kinds, explicitly numbered 0 to 12. None, at 0, is also the default of an
''' unset value.
''' </summary>
Public Enum EnumPrintRequestDocumentType
    None = 0
    SalesOrderDespatch = 1
    PalletLoad = 2
    Consignment = 3
    PalletLabel = 4
    SalesPickingSlip = 5
    CustomerOrder = 6
    ConsignmentLabel = 7
    CustomerOrderDespatch = 8
    CustOrdBulkPickConsignLabels = 9
    CustOrdDocumentStorageThirdPartyInvoice = 10
    Manifest = 11
    CustOrderBulkPickSlip = 12
End Enum
