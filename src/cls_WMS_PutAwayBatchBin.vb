' Holds one batch or serial entry of a put-away as plain public fields, with its package lines in
' a list that starts empty. MixName is the only string field left as Nothing by default.
Imports DBConnector

Public Class cls_WMS_PutAwayBatchBin

    Public ID As Long
    Public PutAwayID As Long
    Public PrincipalID As Long
    Public ProductID As Long

    Public SerialBatch As String = ""
    Public GradeID As Long
    Public UseByDate As DateTime
    Public MfgDate As DateTime
    Public StockQty As Double
    Public PickedQty As Double
    Public BinLocationID As Long
    Public UOMID As Long
    Public PackageID As Long

    Public MixName As String
    Public IssueNo As Integer

    Public PackageLines As New List(Of cls_WMS_PackageLine)

End Class
