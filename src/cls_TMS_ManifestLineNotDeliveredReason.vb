''' <summary>
''' Holds a not-delivered reason for a manifest line; new instances get zero IDs, an empty note and
''' the current local time.
''' </summary>
Public Class cls_TMS_ManifestLineNotDeliveredReason
    Public ID As Long
    Public ManifestLineID As Long
    Public ReasonID As Long
    Public ReasonNote As String
    Public CreatedDateTime As Date
    Public CreatedUserID As Long

    Public Sub New()
        ID = 0
        ManifestLineID = 0
        ReasonID = 0
        ReasonNote = ""
        CreatedDateTime = Date.Now()
        CreatedUserID = 0
    End Sub
End Class
