' Holds one cost line for a purchase order line: a cost basis, three rates, a flag saying whether
' the first rate is a percentage, the stored result and an active flag. Underscore-prefixed fields
' carry codes, descriptions, rate labels, display order and a per-unit cost.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class cls_PurchaseOrderCostDetail

    Public ID As Long
    Public PurchaseOrderID As Long
    Public PurchaseOrderLineID As Long
    Public PurchaseCostID As Long
    Public PurchaseCostMethodID As Long
    Public CostMethodENum As Integer
    Public CostLevel As Integer
    Public CostBasis As Double
    Public Rate1 As Double
    Public Rate1IsPercent As YesNoType = YesNoType.No
    Public Rate2Multiply As Double
    Public Rate3Divide As Double
    Public CostResult As Double
    Public Active As YesNoType = YesNoType.Yes

    Public _CostPerUnit As Double
    Public _CostCode As String = ""
    Public _CostDescription As String = ""
    Public _CostMethodCode As String = ""
    Public _CostMethodDescription As String = ""
    Public _DisplaySequence As Integer
    Public _CostRate1Des As String
    Public _CostRate2Des As String
    Public _CostRate3Des As String

End Class
