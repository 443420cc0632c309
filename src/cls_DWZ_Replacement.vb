''' <summary>
''' A plain pair of public text fields, OldText and NewText, both starting empty.
''' </summary>
Public Class cls_DWZ_Replacement
    Public OldText As String = ""
    Public NewText As String = ""
End Class
