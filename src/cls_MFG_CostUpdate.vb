Imports DBConnector

Public Class cls_MFG_CostUpdate

    Public ID As Long
    Public FolioNo As String = ""
    Public UpdateNo As String = ""
    Public CostDate As Date
    Public ReportGroupID As Long
    Public ProductGroupID As Long
    Public ProductID As Long
    Public UpdatedSinceDate As Date
    Public ManufactSinceFlag As Integer
    Public LastUpdated As Date
    Public LastUserID As Long
    Public DefaultMethod As Integer
    ''' <summary>
    ''' Every Yes/No option starts as iNo, so a new instance has every option off until it is set.
    ''' </summary>
    Public ShowTheoryCols As YesNoType = YesNoType.iNo
    Public ShowLastActualCols As YesNoType = YesNoType.iNo
    Public ShowAverageCols As YesNoType = YesNoType.iNo
    Public ShowVarianceCols As YesNoType = YesNoType.iNo
    Public ShowMaterial As YesNoType = YesNoType.iNo
    Public ShowLabour As YesNoType = YesNoType.iNo
    Public ShowOverhead As YesNoType = YesNoType.iNo
    Public ShowExternal As YesNoType = YesNoType.iNo
    Public ShowPackaging As YesNoType = YesNoType.iNo
    Public ShowTotal As YesNoType = YesNoType.iNo
    Public FormulaFlag As YesNoType = YesNoType.iNo
    Public CustomerCostFlag As YesNoType = YesNoType.iNo
    Public CustomerID As Long
    Public CustomerStockOnly As YesNoType = YesNoType.iNo
    Public AddPercToMaterialCost As Double
    ''' <summary>
    ''' Declared without a size, so this is Nothing until assigned. For Each over it throws then, so
    ''' check it first.
    ''' </summary>
    Public MFGCostUpdateLines() As cls_MFG_CostUpdateLine

End Class
