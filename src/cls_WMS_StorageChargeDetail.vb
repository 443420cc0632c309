' Holds one dated line of a storage charge, naming the bin, product and package that were charged,
' with the quantity, charged quantity, rate and charge flag.
Imports System.Data.SqlClient
Public Class cls_WMS_StorageChargeDetail
    Public ID As Long
    Public StorageChargeID As Long
    Public PrincipalID As Long
    Public ChargeDate As Date
    Public BinLocationID As Long
    Public BinTypeID As Long
    Public ProductID As Long
    Public ProductGroupID As Long
    Public PackageID As Long
    Public PackageTypeID As Long
    Public ChargeTypeID As Long
    Public Qty As Double
    Public ChargeQty As Double
    Public ChargeRate As Double
    Public ChargeFlag As Integer
    Public ChargeByStorageUOMID As Long = 0
End Class
