''' <summary>
''' Holds one document line, with a field for each column that clsThirdPartyDocumentLine reads and
''' writes; an ID of 0 marks a line not yet inserted.
''' </summary>
Public Class cls_ThirdPartyDocumentLine


    Public ID As Long
    Public ThirdPartyDocumentID As Long
    Public ProductNumber As String = ""
    Public ProductDescription As String = ""
    Public ProductWarehouse As String = ""
    Public Quantity As Double
    Public UnitOfMeasure As String = ""
    Public UnitPrice As Double
    Public PriceUOM As String = ""
    Public DiscountPercent As Double
    Public SubTotal As Double
    Public TaxTotal As Double
    Public TotalAmount As Double


End Class
