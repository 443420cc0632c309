''' <summary>
''' Holds one equipment property set row's columns together with the list of its value lines.
''' </summary>
Public Class cls_FML_EquipProperty
    Public ID As Long
    Public EquipmentID As Long
    Public PropertySetID As Long
    Public EnteredByID As Long
    Public EnteredDate As Date
    Public UpdatedDate As Date
    Public UpdatedByID As Long

    Public Lines As New List(Of cls_FML_EquipPropertyLine)
End Class
