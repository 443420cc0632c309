' Contract for a showable form that carries a sales order line's product, quantity, wanted date,
' IDs and a changed flag.
Imports System.Windows.Forms

Public Interface clsSalesOrderMakeProductInterface

    Sub Show()

    Property SalesOrderDetailHasChanged As Boolean
    Property Quantity As Decimal
    Property DateWanted As Date
    Property SalesOrderLineID As Int64
    Property ProductID As Int64
    Property ReferenceID As Int64

End Interface
