''' <summary>
''' Collects format keys as string constants so callers select a date or number format by a fixed
''' name instead of typing the text.
''' </summary>
Public Class clsFormatName
    ' DATE FORMATS
    Public Const DATE_AndTime As String = "DATE_AndTime"
    Public Const DATE_CreditCard As String = "DATE_CreditCard"
    Public Const DATE_Day As String = "DATE_Day"
    Public Const DATE_DayandTime As String = "DATE_DayandTime"
    Public Const DATE_DDMMYY As String = "DATE_DDMMYY"
    Public Const DATE_Export As String = "DATE_Export"
    Public Const DATE_Long As String = "DATE_Long"
    Public Const DATE_LongTime As String = "DATE_LongTime"
    Public Const DATE_Medium As String = "DATE_Medium"
    Public Const DATE_Short As String = "DATE_Short"
    Public Const DATE_Time As String = "DATE_Time"
    ' NUMERIC FORMATS
    Public Const NUM_Currency As String = "Currency"
    Public Const NUM_CurrencySix As String = "CurrencySix"
    Public Const NUM_Decimal As String = "Decimal"
    Public Const NUM_DecimalFloat As String = "DecimalFloat"
    Public Const NUM_DecimalTwo As String = "DecimalTwo"
    Public Const NUM_Integer As String = "Integer"
    Public Const NUM_Percentage As String = "Percentage"
    Public Const NUM_Round_1 As String = "Round_1"
    Public Const NUM_Round_2 As String = "Round_2"
    Public Const NUM_Round_3 As String = "Round_3"
    Public Const NUM_Round_4 As String = "Round_4"
    Public Const NUM_SignedCurrency As String = "SignedCurrency"
    Public Const NUM_SignedDecimalTwo As String = "SignedDecimalTwo"

End Class
