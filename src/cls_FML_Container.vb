''' <summary>
''' Plain data holder for one container record: public fields with string defaults of empty, plus an
''' array of its container lines.
''' </summary>
Public Class cls_FML_Container
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public Capacity As Decimal
    Public Type As String = ""
    Public ProductID As Long
    Public LastUpdated As Date
    Public Active As Integer
    Public KiloCapacityFlag As DBConnector.YesNoType = DBConnector.YesNoType.No

    'lines
    Public ContainerLines() As cls_FML_ContainerLine
End Class
