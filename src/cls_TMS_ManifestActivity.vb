''' <summary>
''' Holds one manifest activity row's columns plus the manifest ID and order position used when
''' saving its manifest line.
''' </summary>
Public Class cls_TMS_ManifestActivity

    Public ID As Long
    Public TypeID As Long
    Public Description As String = ""
    Public Notes As String = ""
    Public LastUpdated As Date
    Public LastUpdatedBy As Long
    Public DurationDay As Decimal
    Public DurationHour As Decimal
    Public DurationMinute As Decimal
    Public _OrderPosition As Integer
    Public _ManifestID As Long

End Class
