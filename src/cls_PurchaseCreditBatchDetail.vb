''' <summary>
''' Plain data holder for one batch detail of a purchase credit line, linked by PurchaseCreditID and
''' PurchaseCreditLineID; it has no behaviour, and its String fields start empty rather than
''' Nothing.
''' </summary>
Public Class cls_PurchaseCreditBatchDetail
    Public ID As Long
    Public PurchaseCreditID As Long
    Public PurchaseCreditLineID As Long
    Public QtyCredited As Double
    Public SOHQtyCredited As Double
    Public QtyDespatched As Double
    Public SOHQtyDespatched As Double
    Public ProdWHBatchBinID As Long
    Public SerialBatchID As Long
    Public SerialBatch As String = ""
    Public UseByDate As Date
    Public MfgDate As Date
    Public GradeID As Long
    Public Notes As String = ""
    Public PackageID As Long

    Public _BinLocationID As Long
    Public _GradeCode As String = ""
    Public _GradeDesc As String = ""
End Class
