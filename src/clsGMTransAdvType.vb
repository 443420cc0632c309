''' <summary>
''' Names eight single-character codes as string constants; being Const, they can be used in Select
''' Case labels and compared with fields holding those letters.
''' </summary>
Public Class clsGMTransAdvType
    Public Const AcceptStockDelivery As String = "A"
    Public Const RegradeStock As String = "B"
    Public Const MissingStock As String = "C"
    Public Const DeliveryConfirmation As String = "D"
    Public Const UnableToDeliver As String = "E"
    Public Const PickupConfirmation As String = "F"
    Public Const UnableToPickup As String = "G"
    Public Const CancelPickupDelivery As String = "X"
End Class
