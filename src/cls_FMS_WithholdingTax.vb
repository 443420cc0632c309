''' <summary>
''' Holds one withholding-tax amount linked to a reference and an invoice, with its rate, withheld
''' amount and payment amount. Clone returns a field-by-field copy of it.
''' </summary>
Public Class cls_FMS_WithholdingTax
    Public ID As Long
    Public RefType As eWTReferenceType
    Public RefID As Long
    Public TaxID As Long
    Public TaxRate As Double
    Public WTAmount As Double
    Public PaymentAmount As Double
    Public InvoiceID As Long

    Public _TaxCode As String = ""
    Public _TaxDesc As String = ""

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_WithholdingTax
        Dim typWithholdingTax As New cls_FMS_WithholdingTax

        Try
            ' MemberwiseClone makes a shallow copy, so assigning fields on the clone leaves the
            ' original unchanged. If the copy fails, a fresh default object is returned.
            typWithholdingTax = DirectCast(MemberwiseClone(), cls_FMS_WithholdingTax)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWithholdingTax
    End Function
End Class
