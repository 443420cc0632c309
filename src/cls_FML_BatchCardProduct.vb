' One finished-product line of a batch card. _IsDeleted is not a column; SaveBatchCardProducts
' uses it to delete the line.
Imports DBConnector.DBConnector


Public Class cls_FML_BatchCardProduct
    Public ID As Long
    Public BatchCardID As Long
    Public ProductID As Long
    Public EstimatedQty As Double
    Public ProdAltUOMID As Long
    Public SOHEstimatedQty As Double
    Public SOHCompletedQty As Double
    Public PickedQty As Double
    Public _IsDeleted As Boolean

End Class
