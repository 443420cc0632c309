''' <summary>
''' Records one status change of a support note, with who made it and when.
''' </summary>
Public Class cls_SupportStatusHistory
    Public ID As Long
    Public SupportNoteID As Long
    Public StatusID As Long
    Public StatusChangedDate As Date
    Public StatusChangedByID As Long
    Public LastUpdated As Date
End Class
