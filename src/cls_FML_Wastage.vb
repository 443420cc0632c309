''' <summary>
''' Plain field holder for wastage data, linking a formula, a line and products to wastage, target
''' and declared amounts.
''' </summary>
Public Class cls_FML_Wastage

    Public ID As Long
    Public FormulaID As Long
    Public FormulaLineID As Long
    Public FinishedProductID As Long
    Public ProductID As Long
    Public Wastage As Decimal
    Public TargetAmount As Decimal
    Public DeclaredAmount As Decimal
    Public TargetUOMID As Long

End Class
