''' <summary>
''' Holds one address correction: the original name, address, suburb, postcode, state and country
''' codes paired with replacement values. State and country replacements are kept as IDs plus code
''' and description, alongside an update date and an Active flag that defaults to Yes.
''' </summary>
Public Class cls_AddressCorrection
    Public ID As Long = 0
    Public Name As String = ""
    Public Address As String = ""
    Public Suburb As String = ""
    Public PostCode As String = ""
    Public StateCode As String = ""
    Public CountryCode As String = ""
    Public NameFix As String = ""
    Public AddressFix As String = ""
    Public SuburbFix As String = ""
    Public PostCodeFix As String = ""
    Public StateIDFix As Int64 = 0
    Public CountryIDFix As Int64 = 0
    Public LastUpdated As Date
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public _StateFixCode As String = ""
    Public _StateFixDescription As String = ""
    Public _CountryFixCode As String = ""
    Public _CountryFixDescription = ""
End Class
