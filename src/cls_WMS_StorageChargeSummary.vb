' Holds one dated total of a storage charge, grouped by bin type, product group, package type and
' charge type, with its bin count, quantity, rate and total.
Imports System.Data.SqlClient
Public Class cls_WMS_StorageChargeSummary
    Public ID As Long
    Public StorageChargeID As Long
    Public PrincipalID As Long
    Public ChargeDate As Date
    Public BinTypeID As Long
    Public ProductGroupID As Long
    Public PackageTypeID As Long
    Public ChargeTypeID As Long
    Public NumBins As Integer
    Public ChargeQty As Double
    Public ChargeRate As Double
    Public ChargeTotal As Double
    Public ChargeByStorageUOMID As Long = 0
End Class
