''' <summary>
''' Holds one container line: four stored columns, plus underscore fields with joined product and
''' unit details that are read but never saved.
''' </summary>
Public Class cls_FML_ContainerLine
    Public ID As Long
    Public ProductID As Long
    Public Quantity As Decimal
    Public ContainerID As Long

    Public _ProductCode As String = ""
    Public _ProductDesc As String = ""
    Public _TraceabilityID As Long
    Public _UOMID As Long
    Public _UOMCode As String = ""
    Public _NonInventory As Integer
    Public _ProductShortDesc As String = ""
End Class
