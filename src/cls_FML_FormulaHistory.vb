''' <summary>
''' Plain record of one logged formula action, its time and user.
''' </summary>
Public Class cls_FML_FormulaHistory
 
    Public ID As Long
    Public LogWhen As Date
    Public Action As Integer
    Public UserID As Long
    Public FormulaID As Long
End Class
