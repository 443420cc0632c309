''' <summary>
''' Holds one consignment pallet row; clsTMS_ConsignmentPallet fills it from a dataset and builds
''' its SQL.
''' </summary>
Public Class cls_TMS_ConsignmentPallet

    Public ID As Long
    Public ConsignmentID As Long
    Public PalletCompanyID As Long
    Public QtyIn As Double
    Public QtyOut As Double
    Public PalletTransferNo As String = ""
    Public QtyExchange As Double

End Class
