''' <summary>
''' Plain data holder for one barcode scan: the code, scan date, user, warehouse, depot, dock
''' location, manifest, action and quantity, plus underscore-prefixed fields alongside.
''' </summary>
Public Class cls_BarcodeScanLog
    Public ID As Long
    Public Barcode As String = ""
    Public ScanDate As DateTime
    Public UserID As Long
    Public WarehouseID As Long
    Public DepotID As Long
    Public ManifestID As Long
    Public ScanActionID As Long
    Public ManifestQueueID As Long
    Public DepotDockLocationID As Long
    Public ScanQuantity As Decimal

    Public CNItemLineID As Long
    Public _ConsignmentID As Long
    Public _ManifestID As Long
    Public _ManifestLineID As Long

End Class
