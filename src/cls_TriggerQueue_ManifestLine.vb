''' <summary>
''' Holder filled by clsTriggerQueue_ManifestLine through its first five fields; ManifestLineID and
''' TriggerActionEnum are never read or written there.
''' </summary>
Public Class cls_TriggerQueue_ManifestLine
    Public ID As Long
    Public TriggerQueueID As Long
    Public CompletedFlag As Integer
    Public CompletedDateTime As Date
    Public ConsolidationGUID As String = ""
    Public ManifestLineID As Long
    Public TriggerActionEnum As e_TriggerAction

End Class
