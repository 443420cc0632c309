''' <summary>
''' Holds one logged action on a procedure, with its user and time.
''' </summary>
Public Class cls_FML_ProcedureHistory
    Public ID As Long
    Public LogWhen As Date
    Public Action As Integer
    Public UserID As Long
    Public ProcedureID As Long

End Class
