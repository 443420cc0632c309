''' <summary>
''' Holds one link row: its ID, invoice ID, purchase order ID and amount.
''' </summary>
Public Class cls_FMS_CreditorInvoicePurchaseOrder
	Public ID As Long
	Public CreditorInvoiceID As Long
	Public PurchaseOrderID As Long
	Public Amount As Decimal

End Class
