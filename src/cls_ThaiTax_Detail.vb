''' <summary>
''' Holds one tax detail line: amounts, tax code, period, source document and counterparty
''' references, plus classification flags. GetSingleTaxDetail in clsThaiTax_ManualEntry fills such
''' lines for manual entries.
''' </summary>
Public Class cls_ThaiTax_Detail
    Public ID As Long
    Public GLPeriodID As Long
    Public TaxCategory As Integer
    Public TaxCodeID As Long
    Public GrossAmount As Double
    Public NetAmount As Double
    Public TaxAmount As Double
    Public Percentage As Double
    Public DocTypeID As Long
    Public DocID As Long
    Public DocDate As Date
    Public RefID As Long
    Public RefCode As String = ""
    Public RefName As String = ""
    Public TaxIDCode As String = ""
    Public CompBranch As String = ""
    Public TxnDate As DateTime
    ''' <summary>
    ''' A new line defaults to claimable, not individual and not overseas, with Normal status, until
    ''' a caller changes these flags.
    ''' </summary>
    Public Claimable As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public Individual As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public Overseas As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public PNDType As ePNDType
    Public Status As eThaiTaxStatus = eThaiTaxStatus.Normal
    Public ReplDetailID As Long
    Public Notes As String

    Public _OrigUpdated As Boolean
End Class
