''' <summary>
''' Plain public fields: identifiers, a line number, and one text and one numeric value.
''' </summary>
Public Class cls_FML_EquipPropertyLine
    Public ID As Long
    Public EquipPropertyID As Long
    Public MasterPropertyID As Long
    Public LineNo As Integer
    Public ValueText As String = ""
    Public ValueNumber As Double


End Class
