' Holds cost rates stored against product, supplier, incoterm, order type and package type IDs;
' new templates start active, with Rate1 not treated as a percentage.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class cls_PurchaseOrderCostDetailTemplate

    Public ID As Long
    Public ProductID As Long
    Public SupplierID As Long
    Public IncotermID As Long
    Public PurchaseCostID As Long
    Public Rate1 As Double
    Public Rate1IsPercent As YesNoType = YesNoType.No
    Public Rate2Multiply As Double
    Public Rate3Divide As Double
    Public LastUpdated As Date
    Public UpdatedByID As Long
    Public Active As YesNoType = YesNoType.Yes


    Public OrderTypeID As Long
    Public PackageTypeID As Long

End Class
