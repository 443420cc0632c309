''' <summary>
''' Holds one package's stock movement and bin IDs, plus its package lines, which start as an empty
''' list.
''' </summary>
Public Class cls_StockMovementPackage
    Public ID As Long
    Public StockMovementID As Long
    Public PackageID As Long
    Public FromBinLocationID As Long
    Public ToBinLocationID As Long
    Public _PackageLines As New List(Of cls_WMS_PackageLine)
End Class
