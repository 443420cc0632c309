' Plain holder pairing a record ID with a product ID and a warehouse ID.
Imports ICS
Imports ICS_Security
Imports DBConnector
Imports CommonLibrary
Imports CentralHandlerLibrary

Public Class cls_WMS_RecentOrderedProd
    Public ID As Long
    Public ProductID As Long
    Public WarehouseID As Long
End Class
