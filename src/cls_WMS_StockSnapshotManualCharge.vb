''' <summary>
''' Field holder with no logic: LineTotal is kept as set rather than derived from ChargeQuantity and
''' ChargeRate, and Notes starts empty.
''' </summary>
Public Class cls_WMS_StockSnapshotManualCharge
    Public ID As Long
    Public PrincipalID As Long
    Public StockSnapshotID As Long
    Public ChargeTypeID As Long
    Public ProductGroupID As Long
    Public ChargeQuantity As Double
    Public ChargeRate As Double
    Public UOMID As Long
    Public LineTotal As Double
    Public Notes As String = ""
    Public ReceiverID As Long
    Public _IsDeleted As Boolean
End Class
