''' <summary>
''' Field-only record tying customer or product identifiers to quantity, multiple, value and weight
''' amounts, held as Double, within an effective date range.
''' </summary>
Public Class cls_WMS_MinSalesOrder
  Public ID As Long
  Public CustomerGroupID As Long
  Public CustomerID As Long
  Public ProductGroupID As Long
  Public ProductID As Long
  Public Quantity As Double
  Public Multiple As Double
  Public Value As Double
  Public Weight As Double
  Public EffectiveFrom As Date
  Public EffectiveTo As Date
  Public Active As Integer = 1
  ''' <summary>
  ''' Starts at 1, the same default as Active.
  ''' </summary>
  Public _OrigActive As Integer = 1
End Class
