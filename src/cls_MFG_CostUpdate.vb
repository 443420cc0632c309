' Carries one cost update as public fields with no methods, so code may read or set them in any
' order; the lines belonging to it sit in the MFGCostUpdateLines array.
Imports DBConnector

Public Class cls_MFG_CostUpdate

    Public ID As Long
    ''' <summary>
    ''' Both text fields start as empty strings rather than Nothing.
    ''' </summary>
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
    ''' Every YesNoType switch starts as No, so a new instance shows nothing until set.
    ''' </summary>
    Public ShowTheoryCols As YesNoType = YesNoType.No
    Public ShowLastActualCols As YesNoType = YesNoType.No
    Public ShowAverageCols As YesNoType = YesNoType.No
    Public ShowVarianceCols As YesNoType = YesNoType.No
    Public ShowMaterial As YesNoType = YesNoType.No
    Public ShowLabour As YesNoType = YesNoType.No
    Public ShowOverhead As YesNoType = YesNoType.No
    Public ShowExternal As YesNoType = YesNoType.No
    Public ShowPackaging As YesNoType = YesNoType.No
    Public ShowTotal As YesNoType = YesNoType.No
    Public FormulaFlag As YesNoType = YesNoType.No
    Public CustomerCostFlag As YesNoType = YesNoType.No
    Public CustomerID As Long
    Public CustomerStockOnly As YesNoType = YesNoType.No
    Public AddPercToMaterialCost As Double
    ''' <summary>
    ''' This array is Nothing until assigned, so check it before looping.
    ''' </summary>
    Public MFGCostUpdateLines() As cls_MFG_CostUpdateLine

End Class
