''' <summary>
''' Plain data holder for one generated hire charge, with no behaviour of its own.
''' </summary>
Public Class cls_WMS_HireCharge

    Public ID As Long
    Public EffectiveDate As Date
    Public DateGenerated As Date
    Public UserID As Long
    Public PrincipalID As Long
    Public WarehouseID As Long
    Public TotalBinDays As Integer
    Public ServiceChargeID As Long

End Class
