''' <summary>
''' Two field-only records: one holds quantity, value and weight amounts for a product group; the
''' other carries the same figures plus multiple, code, message text and two flags.
''' </summary>
Public Class clsMinSales_Amounts
  Public ProductGroupID As Long
  Public Quantity As Decimal
  Public Value As Decimal
  Public Weight As Decimal
End Class
Public Class clsMinSales_Message
  Public ShowMessage As Boolean
  Public Warning As Boolean
  Public Message As String
  Public Quantity As Decimal
  Public Value As Decimal
  Public Weight As Decimal
  Public Multiple As Decimal
  Public Code As String
End Class
