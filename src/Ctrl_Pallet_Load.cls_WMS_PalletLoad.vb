''' <summary>
''' Plain data holders for a pallet load and its lines. The load keeps its header fields along with
''' a list of line objects and a separate list of Long line IDs.
''' </summary>
Public Class cls_WMS_PalletLoad
    Public ID As Int64
    Public LoadNo As String = ""
    Public EnteredDate As Date
    Public EnteredByID As Int64
    Public LastUpdated As Date
    Public LastUserID As Int64
    Public CustomerID As Int64
    Public StatusID As Int64
    Public NumPallets As Integer
    Public WarehouseID As Int64
    Public isToExport As DBConnector.YesNoType
    Public isExported As DBConnector.YesNoType

    Public _IsDespatch As Boolean
    Public PalletLines As New List(Of cls_WMS_PalletLoadLine)
    Public DeletedPalletLineIDs As New List(Of Long)

End Class
''' <summary>
''' One row ties a pallet load to a package and a sales order line, all by ID. The underscored
''' fields carry extra values alongside those links.
''' </summary>
Public Class cls_WMS_PalletLoadLine
    Public ID As Int64
    Public PalletLoadID As Int64
    Public PackageID As Int64
    Public SalesOrderLineID As Int64

    Public _SalesOrderID As Int64
    Public _PalletNo As String = ""

End Class
