''' <summary>An order put to the promotion pricing: who buys or sells, when, and its lines.</summary>
Public Class cls_GetPromoPriceHeader
    Public IsSalesOrder As Boolean
    Public CustomerID As Long
    Public CustomerGroupID As Long
    Public AltCustomerGroupID As Long
    Public CreditorID As Long
    Public CreditorGroupID As Long
    Public WarehouseID As Long
    Public OrderDate As Date
    Public PriceDate As Date
    Public PromoProductID As Long
    Public Lines As New List(Of cls_GetPromoPriceLine)
End Class

''' <summary>One order line put to the promotion pricing; IsPrevOrder marks a line of the order being replaced.</summary>
Public Class cls_GetPromoPriceLine
    Public ID As Long
    Public ProductID As Long
    Public ProductGroupID As Long
    Public ParamUOMID As Long
    Public Qty As Decimal
    Public UnitPrice As Decimal
    Public TaxID As Long
    Public PromotionPriceID As Long
    Public IsPrevOrder As Boolean
End Class

''' <summary>A line the promotion pricing adds or changes.</summary>
Public Class cls_GetPromoPriceResultLine
    Public ID As Long
    Public ProductID As Long
    Public ProductDesc As String = ""
    Public Param_UOMID As Long
    Public Qty As Decimal
    Public UnitPrice As Decimal
    Public TaxID As Long
    Public PromotionPriceID As Long
End Class

''' <summary>What the promotion pricing found: lines to add, lines to change and the IDs of lines to remove.</summary>
Public Class cls_GetPromoPriceResult
    Public PricedOK As Boolean
    Public NewLines As New List(Of cls_GetPromoPriceResultLine)
    Public UpdateLines As New List(Of cls_GetPromoPriceResultLine)
    Public RemoveLines As New List(Of Long)
End Class
