''' <summary>
''' Holds gross, net and tax amounts as three public Double fields that start at zero, and nothing
''' keeps them consistent with each other.
''' </summary>
Public Class clsThaiTax_Amounts
    Public GrossAmount As Double
    Public NetAmount As Double
    Public TaxAmount As Double
    Public Sub New()
    End Sub

End Class
