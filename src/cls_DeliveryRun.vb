''' <summary>
''' Holds a delivery run's settings plus its day and postcode child records. Both child lists are
''' created empty with the object, so callers can add or iterate without first checking for Nothing.
''' </summary>
Public Class cls_DeliveryRun

    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public DepotID As Long
    Public LastUpdated As DateTime
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public Notes As String = ""
    ''' <summary>
    ''' Unlike Active, which defaults to Yes, the scheduling flag starts as No.
    ''' </summary>
    Public DoNotScheduleFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public SubcontractorID As Long
    Public AutoManifestTimeFrom As DateTime
    Public AutoManifestTimeTo As DateTime

    Public _NextAvailDate As Date
    Public DeliveryRunDays As List(Of cls_DeliveryRunDay) = New List(Of cls_DeliveryRunDay)()
    Public DeliveryRunPostCodes As List(Of cls_DeliveryRunPostCode) = New List(Of cls_DeliveryRunPostCode)()
    Public CutOffTime As Date
    Public NextDayCutOffFlag As Boolean

End Class
