' Holds one put-away line, matching the seven columns that clsPutAwayLine reads and writes.
Imports DBConnector

Public Class cls_WMS_PutAwayLine

    Public ID As Long
    Public ProductID As Long
    Public UOMID As Long
    Public StockQty As Double
    Public PickedQty As Double
    Public PutAwayID As Long
    Public PrincipalID As Long

End Class
