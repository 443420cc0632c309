Public Class cls_WELNEVIKRegisterDetail

    Public ID As Long
    Public WELNEVIKRegisterHeaderID As Long
    Public InvoiceID As Long

    ''' <summary>
    ''' Populate_WELNEVIKRegisterDetail never fills this field, and the insert and update SQL never save
    ''' it.
    ''' </summary>
    Public _InvoiceNo As String
End Class
