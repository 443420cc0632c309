''' <summary>
''' Holds one product's recommended material, labour, overhead, external, packaging and total costs
''' as public fields; nothing here computes the total.
''' </summary>
Public Class cls_MFG_CostUpdateLine

    Public ID As Long
    Public CostUpdateID As Long
    Public UpdateFlag As Integer
    Public ManualFlag As Integer
    Public ProductID As Long
    Public RecommMaterialCost As Double
    Public RecommLabourCost As Double
    Public RecommOverheadCost As Double
    Public RecommExternalCost As Double
    Public RecommPackagingCost As Double
    Public RecommTotalCost As Double
    Public _CustomerID As Long

End Class
