''' <summary>
''' Field holder that clsWMSConsolChargeDoc maps to WMS_ConsolChargeDoc rows.
''' </summary>
Public Class cls_WMS_ConsolChargeDoc
    Public ID As Long
    Public ConsolChargeID As Long
    Public DocumentID As Long
    Public DocumentType As Integer
End Class
