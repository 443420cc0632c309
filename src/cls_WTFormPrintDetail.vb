''' <summary>
''' Carries the data for printing one withholding-tax form: both parties' names, addresses and tax
''' IDs, the form type, the payment date, the withholding lines and the payment and tax totals. Both
''' addresses and WTLines start as Nothing.
''' </summary>
Public Class cls_WTFormPrintDetail
    Public FormNo As String = ""
    Public WithholderType As Integer
    Public WithholderName As String = ""
    Public WithholderAddress As cls_Address
    Public WithholderTaxID As String = ""
    Public WithheldType As Integer
    Public WithheldName As String = ""
    Public WithheldAddress As cls_Address
    Public WithheldTaxID As String = ""
    Public SequenceNo As String = ""
    Public PNDForm As ePNDForm
    Public DatePaid As Date
    Public WTLines As List(Of cls_FMS_WithholdingTax)
    Public TotalPaymentAmt As Decimal
    Public TotalTaxAmt As Decimal
    Public PayerType As eWTPayerType
    Public PayerTypeOtherDesc As String = ""
End Class
