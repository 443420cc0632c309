''' <summary>
''' A plain holder of public fields for a driver document; both string fields start empty rather
''' than Nothing.
''' </summary>
Public Class cls_TMS_DriverDocument
    Public ID As Long
    Public FileName As String = ""
    Public DriverID As Long
    Public DisplayFileName As String = ""
    Public WhenAdded As Date
    Public AddedByID As Long


End Class
