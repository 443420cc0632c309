''' <summary>
''' Holds one stock movement between warehouses, areas and work centres, together with kit and
''' product-conversion settings and its lines and packages. StockMovementPackages is created with
''' each instance.
''' </summary>
Public Class cls_StockMovement

    Public ID As Long
    Public StockMovementNo As String = ""
    Public StockMovementDate As Date
    Public PrincipalID As Long
    Public FromWarehouseID As Long
    Public ToWarehouseID As Long
    Public Reference As String = ""
    Public Notes As String = ""
    Public CreatedDateTime As Date
    Public UserID As Long
    Public StatusID As Long
    Public LastUpdated As Date
    Public FromWhsAreaID As Long
    Public FromWorkCentreID As Long
    Public ToWhsAreaID As Long
    Public ToWorkCentreID As Long
    Public AssignedToID As Long
    Public ReplenishMethodID As Long
    Public ProdReportGroupID As Long
    Public StockMovementType As Integer = 0
    Public KitProductID As Long = 0
    Public KitBinLocationID As Long = 0
    ''' <summary>
    ''' Assigning Nothing to a Decimal gives its default, 0.
    ''' </summary>
    Public KitQuantity As Decimal = Nothing
    Public ConvertProduct As DBConnector.YesNoType
    Public MfgDate As Date
    Public SellPrice As Decimal
    Public ActualMovementDate As Date
    ''' <summary>
    ''' No initializer, so this array is Nothing until code assigns it, unlike the packages list
    ''' below.
    ''' </summary>
    Public StockMovementLines() As cls_StockMovementLine

    Public StockMovementPackages As New List(Of cls_StockMovementPackage)

    Public _WarehouseInStocktake As Boolean = False

End Class
