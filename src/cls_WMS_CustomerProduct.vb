' Plain data record pairing a customer ID with a product ID, with a code, description and
' comments, and Active defaulting to 1.
Imports ICS_Security

Public Class cls_WMS_CustomerProduct
    Public ID As Long
    Public CustomerID As Long
    Public ProductID As Long
    Public ProductCode As String = ""
    Public ProductDescription As String = ""
    Public Comments As String = ""
    Public Active As DBConnector.YesNoType = 1
    Public LastUpdated As Date
    Public _CurCurrencyID As Long
End Class
