''' <summary>
''' Three Long keys tying a formula to a container, with no behaviour.
''' </summary>
Public Class cls_FML_FormulaContainer
 
    Public ID As Long
    Public FormulaID As Long
    Public ContainerID As Long
End Class
