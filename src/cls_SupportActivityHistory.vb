''' <summary>
''' Plain record of a support note's activity span and status changer.
''' </summary>
Public Class cls_SupportActivityHistory
    Public ID As Long
    Public SupportNoteID As Long
    Public StartDate As Date
    Public EndDate As Date
    Public StatusChangedByID As Long

End Class
