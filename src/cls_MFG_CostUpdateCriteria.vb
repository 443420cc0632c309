' Bundles the filters and options for a cost update run as public fields with no behaviour; only
' DrillDownFormulas starts at a set value, No.
Imports DBConnector

Public Class cls_MFG_CostUpdateCriteria
    Public CostDate As Date
    Public ReportingGroupID As Long
    Public ProductGroupID As Long
    Public ProductID As Long
    Public UpToDate As Date
    Public SinceManufactured As Boolean
    Public UpdateID As Long
    Public NumDigitsRounding As Integer
    Public DrillDownFormulas As YesNoType = YesNoType.No
    Public IsCustomerCost As Boolean
    Public FormulaMode As Boolean
    Public CustomerID As Long
    Public CustomerOnly As Boolean
    Public ProductCount As Integer
End Class
