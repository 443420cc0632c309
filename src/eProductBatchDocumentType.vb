''' <summary>
''' The kind of document a WMS_ProductBatch row belongs to (its DocumentType).
''' </summary>
Public Enum eProductBatchDocumentType
    CustomerOrder = 1
End Enum
