''' <summary>
''' Data classes for a time zone and its daylight-saving date ranges. The attributes mark each
''' cls_TimeZone field with Sync True or False; ID and DSTDates are marked False.
''' </summary>
<icsSync.cls_Sync.Table("TimeZone", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_TimeZone
  Inherits icsSync.cls_Sync
  <icsSync.cls_Sync.Field(Sync:=False)>
  Public ID As Long
  <icsSync.cls_Sync.Field(Sync:=True)>
  Public Code As String = ""
  <icsSync.cls_Sync.Field(Sync:=True)>
  Public Description As String = ""
  <icsSync.cls_Sync.Field(Sync:=True)>
  Public TimeZoneID As String = ""
  <icsSync.cls_Sync.Field(Sync:=True)>
  Public Offset As Double
  <icsSync.cls_Sync.Field(Sync:=True)>
  Public DSTUsedFlag As DBConnector.YesNoType
  <icsSync.cls_Sync.Field(Sync:=True)>
  Public LastUpdated As Date
  <icsSync.cls_Sync.Field(Sync:=False)>
  Public DSTDates As New List(Of cls_TimeZoneDSTDate)

End Class

''' <summary>
''' Holds one start/end pair. TimeZoneID is overwritten from the parent zone's ID when the dates are
''' saved.
''' </summary>
Public Class cls_TimeZoneDSTDate
  Public ID As Long
  Public TimeZoneID As Long
  Public StartDate As Date
  Public EndDate As Date
End Class
