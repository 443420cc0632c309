Public Class cls_TMS_Container

    Public ID As Long
    Public ContainerNo As String = ""
    Public Description As String = ""
    Public ContainerTypeID As Long
    ''' <summary>
    ''' A new object starts with Active = 1, and its text fields start as empty strings rather
    ''' than Nothing.
    ''' </summary>
    Public Active As Integer = 1
    Public CreatedDate As Date
    Public LastUpdated As Date
    Public CreatedBy As Long
    Public LastUpdatedBy As Long
    Public ConsignmentID As Long
    ' obsolete functionality
    ' ************  to be phased out - OPERATIONAL CODE KEPT FOR OLD PAGES
    Public _DepotID As Long
    Public _SenderReceiverID As Long

End Class
