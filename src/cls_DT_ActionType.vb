''' <summary>
''' Describes one action type: its code, description, EnumActionType value and active flag.
''' </summary>
Public Class cls_DT_ActionType
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public [Enum] As EnumActionType
    Public Active As Integer
End Class
