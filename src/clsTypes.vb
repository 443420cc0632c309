''' <summary>
''' Holds a stock regrade header with its list of lines, and one line in cls_StockRegradeLine, whose
''' fields clsStockRegradeLine reads from rows and writes into SQL. Fields prefixed with an
''' underscore are not written by that class's insert and update statements. The WMS fields are
''' filled only when a query returns those columns.
''' </summary>
Public Class cls_StockRegrade

    Public ID As Long
    Public RegradeNo As String = ""
    Public RegradeDate As Date
    Public PurchaseOrderID As Long
    Public BatchCardID As Long
    Public MFGJobID As Long
    Public WarehouseID As Long
    Public ProductID As Long
    Public ProductGroupID As Long
    Public CustomerID As Long
    Public PrincipalID As Long
    Public OnlyOwnStock As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public ReasonID As Long
    Public Notes As String = ""
    Public EnteredByID As Long
    Public DateEntered As Date

    Public StockRegradeLines As New List(Of cls_StockRegradeLine)

    Public _UsePackages As Boolean
    Public _ShowUngraded As DBConnector.YesNoType = DBConnector.YesNoType.No
End Class

Public Class cls_StockRegradeLine
    Public ID As Long
    Public RegradeID As Long
    Public LineNumber As Integer
    Public PrincipalID As Long
    Public ProductID As Long
    Public Serial_Batch As String = ""
    Public MfgDate As Date
    Public UseByDate As Date
    Public OldGradeID As Long
    Public SOHQty As Double
    Public NewGradeID As Long
    Public SOHRegradeQty As Double
    Public BinLocationID As Long

    Public Notes As String = ""

    Public PackageID As Long

    Public _WMS_WBatchBinID As Long
    Public _WMS_SOHQty As Decimal
    Public _SaveLine As Boolean
End Class
