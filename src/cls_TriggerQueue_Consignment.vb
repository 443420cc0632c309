''' <summary>
''' Holder of four public fields for one consignment queue record.
''' </summary>
Public Class cls_TriggerQueue_Consignment
    Public ID As Long
    Public TriggerQueueID As Long
    Public CompletedFlag As Integer
    Public CompletedDateTime As Date
End Class
