''' <summary>
''' The DocumentType of a customer's WMS_ProductBatch rows: 14 is the customer order's invoice, as
''' clsCustomerOrder deletes them.
''' </summary>
Public Enum eCustomerTransType
    InvoiceToCustomer = 14
End Enum
