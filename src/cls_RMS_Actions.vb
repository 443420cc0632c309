''' <summary>
''' Holds one action on a record: its scheduled and actual dates, the acting and authorising users,
''' and its status.
''' </summary>
Public Class cls_RMS_Actions

    Public ID As Long
    Public RecordID As Long
    Public ActionID As Long
    Public ScheduledDate As Date
    Public Comments As String
    Public ActionUserID As Long
    Public ActionDate As Date
    Public AuthoriseUserID As Long
    Public StatusID As Long

End Class
