''' <summary>
''' Holds one cost row of a formula: its ID, FormulaID, CostID, CostValue and ParentProductID.
''' </summary>
Public Class cls_FML_FormulaCost

    Public ID As Long
    Public FormulaID As Long
    Public CostID As Long
    Public CostValue As Double
    Public ParentProductID As Long

End Class
