''' <summary>
''' Plain data holders with public fields only: a day row and a postcode row of a delivery run, each
''' linked to its run through DeliveryRunID, plus a delivery cycle setup with a Yes/No flag for each
''' weekday.
''' </summary>
Public Class cls_DeliveryRunDay
    Public ID As Long
    Public DeliveryRunID As Long
    Public OffsetDays As Integer
    Public StartTime As Date
End Class
Public Class cls_DeliveryRunPostCode
    Public ID As Long
    Public DeliveryRunID As Long
    ''' <summary>
    ''' PostCode and Suburb start as empty strings, so a row that was never filled still holds empty
    ''' text rather than Nothing.
    ''' </summary>
    Public PostCode As String = ""
    Public Suburb As String = ""
End Class
Public Class cls_TMS_DelivCycleSetup
    Public ID As Long
    Public StartDate As Date
    Public NumCycleWeeks As Integer
    Public Monday_Valid As DBConnector.YesNoType
    Public Tuesday_Valid As DBConnector.YesNoType
    Public Wednesday_Valid As DBConnector.YesNoType
    Public Thursday_Valid As DBConnector.YesNoType
    Public Friday_valid As DBConnector.YesNoType
    Public Saturday_valid As DBConnector.YesNoType
    Public Sunday_valid As DBConnector.YesNoType
    Public LastUpdated As Date
    Public LastUserID As Long
End Class
