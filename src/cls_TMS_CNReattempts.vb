''' <summary>
''' Re-attempt record for a consignment; ReattemptOption starts at NoOptionSelected and
''' ReattemptDate is kept as text.
''' </summary>
Public Class cls_TMS_CNReattempts
    Public ID As Long
    Public ConsignmentID As Long
    Public ReattemptOption As eCNReattemptOption = eCNReattemptOption.NoOptionSelected
    Public ReattemptDate As String = ""
    Public ReasonID As Long
    Public ChargeAmount As Double
    Public UserID As Long
End Class
