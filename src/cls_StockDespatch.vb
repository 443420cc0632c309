''' <summary>
''' Holds one stock despatch header as public fields, with the receiver given both as IDs and as
''' copied name, contact and phone text. ReceiverAddress is created with each instance, and the
''' string fields start empty rather than Nothing.
''' </summary>
Public Class cls_StockDespatch

    Public ID As Long
    Public StockDespatchNo As String = ""
    Public StockDespatchDate As Date
    Public ShippingDate As Date
    Public ETD As Date
    Public PrincipalID As Long
    Public CustomerID As Long
    Public ReceiverID As Long
    Public _ReceiverCode As String = ""
    Public DeliveryAddressID As Long
    Public ReceiverManAddress As Integer
    Public ReceiverName As String = ""
    Public ReceiverContactName As String = ""
    Public ReceiverTelephoneNo As String = ""
    Public WarehouseID As Long
    Public StatusID As Long
    Public CustomerOrderID As Long
    Public Reference As String = ""
    Public Notes As String = ""
    Public UserID As Long
    Public CreatedDateTime As Date
    Public ReceiverAddress As New cls_Address

End Class
