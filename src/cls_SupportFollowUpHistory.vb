''' <summary>
''' Records one follow-up entry against a support note, linked by SupportNoteID; the description
''' starts as an empty string.
''' </summary>
Public Class cls_SupportFollowUpHistory
    Public ID As Long
    Public SupportNoteID As Long
    Public FollowUpDate As Date
    Public FollowUpDescription As String = ""
    Public FollowUpAllocateToID As Long
    Public FollowUpPriorityID As Long
    Public FollowUpStatusID As Long
    Public FollowUpEnteredByID As Long
    Public LastUpdated As Date
End Class
