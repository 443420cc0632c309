''' <summary>
''' Holds one MFG_TimeCardDetail row's column values, which clsTimeCardDetail copies in and out.
''' </summary>
Public Class cls_MFG_TimeCardDetail
    Public ID As Long
    Public TimeCardID As Long
    Public StartDateTime As Date
    Public EndDateTime As Date
    Public TimeCardDetailTypePID As Long
    Public TimeCardUpdatedFlag As Integer
    Public EnteredByID As Long
    Public EnteredDate As Date
End Class
