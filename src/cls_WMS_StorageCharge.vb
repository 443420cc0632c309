Imports System.Data.SqlClient
''' <summary>
''' Storage charge header. The three lists at the end hold working data alongside the stored fields.
''' </summary>
Public Class cls_WMS_StorageCharge
    Public ID As Long
    ''' <summary>
    ''' Starts as an empty string, not Nothing.
    ''' </summary>
    Public StorageChargeNo As String = ""
    Public PrincipalID As Long
    Public WarehouseID As Long
    Public StartDate As Date
    Public EndDate As Date
    Public ServiceChargeID As Long
    Public TotalBinDays As Integer
    Public ChargeTotal As Double
    Public EnteredByID As Long
    Public EnteredDate As Date
    Public LastUpdated As Date
    Public LastUserID As Long
    Public DebtorID As Long
    Public MultipleServiceCharges As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public CalculationMethod As eStorageCalculationType = eStorageCalculationType.cstStorageChargeBasedOnRecordedSOH ' Which type of calculation method are we going to use to calculate the storage charge.
    ' Not recorded in db but used for calculating the charges for the storage.
    Public StorageChargeSummary As New List(Of cls_WMS_StorageChargeSummary)
    Public StorageChargeDetail As New List(Of cls_WMS_StorageChargeDetail)
    ''' <summary>
    ''' These are the link objects that SaveStorageCharge_ServiceCharge stamps with a
    ''' StorageChargeID.
    ''' </summary>
    Public ServiceCharges As New List(Of cls_WMS_StorageCharge_ServiceCharge)

End Class
