''' <summary>
''' Plain data row of PickMethodPriority: one ranked pick method for a principal.
''' </summary>
Public Class cls_PickMethodPriority
    Public ID As Long
    Public PickMethodID As Long
    Public PickMethodEnum As EnumPickMethod = EnumPickMethod.Unknown
    Public Ranking As Integer
    Public PrincipalID As Long = 0
End Class
