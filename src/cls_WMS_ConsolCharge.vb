''' <summary>
''' Public-field data holder with no methods. ChargeNo starts as an empty string rather than
''' Nothing, while the other fields take type defaults.
''' </summary>
Public Class cls_WMS_ConsolCharge
    Public ID As Long
    Public ChargeNo As String = ""
    Public FromDate As Date
    Public ToDate As Date
    Public PrincipalID As Long
    Public WarehouseID As Long
    Public ServiceChargeID As Long
    Public DateEntered As Date
    Public EnteredByID As Long
    Public LastUpdated As Date
    Public LastUserID As Long
    Public ChargeTotal As Double
    Public _DebtorID As Long
End Class
