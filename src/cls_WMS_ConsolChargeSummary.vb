''' <summary>
''' Field holder mapped by clsWMSConsolChargeSummary; ChargeDate stays at the Date default when the
''' loaded column is DBNull.
''' </summary>
Public Class cls_WMS_ConsolChargeSummary
    Public ID As Long
    Public ChargeTypeID As Long
    Public ProductGroupID As Long
    Public ChargeQuantity As Double
    Public UOMID As Long
    Public ChargeZoneID As Long
    Public LineTotal As Double
    Public ConsolChargeID As Long
    Public ChargeDate As Date
    Public ChargeRate As Double
End Class
