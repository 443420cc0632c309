''' <summary>
''' Holds one printed withholding-tax line: its tax, description, rate, payment date, amounts and
''' line type.
''' </summary>
Public Class cls_WTFormPrintLine
    Public TaxID As Long

    Public TaxDescription As String

    Public TaxRate As Decimal

    Public DatePaid As DateTime

    Public PaymentAmount As Decimal

    Public TaxAmount As Decimal

    Public WTLineType As ManageParameters.cls_Param

End Class
