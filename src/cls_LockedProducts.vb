''' <summary>
''' Links a product ID to a SenderReceiver ID under its own ID.
''' </summary>
Public Class cls_LockedProducts
    Public ID As Long
    Public ProductID As Long
    Public SenderReceiverID As Long 'FK:[SenderReceiver(ID)]
End Class
