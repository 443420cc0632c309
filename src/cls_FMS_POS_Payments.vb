''' <summary>
''' Pairs a payment type string with its decimal amount.
''' </summary>
Public Class cls_FMS_POS_Payments
    Public PaymentType As String = ""
    Public PaymentAmount As Decimal
End Class
