''' <summary>
''' Holder matching the ten columns of TriggerQueue_ManifestLines_Consolidated; its two strings
''' start empty, so they are never Nothing unless assigned.
''' </summary>
Public Class cls_TriggerQueue_ManifestLines_Consolidated
    Public ID As Long
    Public ConsignmentID As Long
    Public ManifestID As Long
    Public ManifestType As Integer
    Public ItemsAffected As String = ""
    Public NewStatus As Long
    Public StatusChangedDateTime As Date
    Public CompletedFlag As Integer
    Public CompletedDateTime As Date
    Public ConsolidationGUID As String = ""
End Class
