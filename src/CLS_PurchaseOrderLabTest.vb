''' <summary>
''' Holds one lab test line, linked to a purchase order line by PurchaseOrderLineID, with its
''' quantity, cost, tax and received figures stored as plain fields rather than computed.
''' </summary>
Public Class cls_PurchaseOrderLabTest
    Public ID As Long
    Public PurchaseOrderLineID As Long
    Public TestID As Long
    Public QtyOrdered As Double
    Public UnitCost As Double
    Public ExtCost As Double
    Public TaxAmount As Double
    Public TaxID As Long
    Public PurchaseCategoryID As Long
    Public Notes As String = ""
    Public LineTotal As Double
    Public ManualPrice As Integer
    Public QtyReceived As Double
    Public QtyBackOrder As Double

End Class
