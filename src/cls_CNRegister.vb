''' <summary>
''' Public fields hold one TMS_CNRegister row, filled by clsConsignmentNumber and used to build its
''' INSERT.
''' </summary>
Public Class cls_CNRegister
    Public ID As Long
    Public ConsignmentNumber As String = ""
    Public ConsignmentID As Long
    Public SenderReceiverID As Long
    Public StatusID As Long
    Public CreatedDate As Date
    Public CreatedBy As Long

    Public _NewStatusID As Long
End Class
