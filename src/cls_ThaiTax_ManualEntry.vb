''' <summary>
''' Holds one ThaiTax_ManualEntry row, with one field per column that clsThaiTax_ManualEntry reads
''' and writes. ID is assigned by the database on insert and keys updates and deletes. String fields
''' start empty, which the empty-ManualTaxNo check relies on.
''' </summary>
Public Class cls_ThaiTax_ManualEntry
    Public ID As Long
    Public ManualTaxNo As String = ""
    Public GLPeriodID As Long
    Public TaxCategory As Integer
    Public TaxCodeID As Long
    Public GrossAmount As Double
    Public NetAmount As Double
    Public TaxAmount As Double
    Public Percentage As Double
    Public TaxFreeAmount As Double
    Public TaxFreeCodeID As Long
    Public DocTypeID As Long
    Public DocNo As String = ""
    Public DocDate As Date
    Public RefCode As String = ""
    Public RefName As String = ""
    Public TaxIDCode As String = ""
    Public Description As String = ""
    Public UserID As Long
    Public LastUpdated As Date
End Class
