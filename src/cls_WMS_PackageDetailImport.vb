''' <summary>
''' Plain record for one imported package detail row. Its fields are public, and its strings start
''' empty rather than Nothing.
''' </summary>
Public Class cls_WMS_PackageDetailImport
    ' Database columns
    Public ID As Long
    Public FinishedGoodID As Long
    Public LineID As Long
    Public SSCC As String = ""
    Public ProductCode As String = ""
    Public ManufacturingDate As Date
    Public UseByDate As Date
    Public SerialBatch As String = ""
    Public Quantity As Double
    Public UOMID As Long
    Public DateTimePrinted As Date
    Public DocumentID As Long
    Public DocumentType As Long
    Public ImportStatus As Long

End Class
