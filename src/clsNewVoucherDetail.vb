''' <summary>
''' Holds one voucher's ID, number, issue date, value, employee and product.
''' </summary>
Public Class clsNewVoucherDetail

    Public lVoucherID As Long
    Public sVoucherNo As String = ""
    Public dteIssueDate As Date
    Public dVoucherValue As Double
    Public lEmployeeID As Long
    Public lProductID As Long
End Class
