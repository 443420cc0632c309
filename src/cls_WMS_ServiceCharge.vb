Imports DBConnector
Imports ManageParameters

''' <summary>
''' Service charge header; Generated defaults to No. Customer, ServiceChargeLines and
''' _ParentWarehouseID hold related data and are not columns.
''' </summary>
Public Class cls_WMS_ServiceCharge

    Public ID As Long '////Int, Primary Key, Identity Column
    Public ServiceChargeNo As String = "" '////NVarChar(20)
    Public PrincipalID As Long '////Int
    Public DebtorID As Long '////Int
    Public WarehouseID As Long '////Int
    Public ChargeDate As Date '////DateTime
    Public CustomerReference As String = "" '////NVarChar(50)
    Public SubTotal As Decimal '////Decimal(18,2)
    Public Tax As Double '////Float
    Public ChargeTotal As Decimal '////Decimal(18,2)
    Public Notes As String = "" '////NVarChar(Max)
    Public StatusID As Long '////Int
    Public LastUpdated As Date '////DateTime
    Public InvoiceID As Long '////Int
    Public Generated As YesNoType = YesNoType.No '////Int
    Public ReceiverID As Long '////Int

    Public Customer As New cls_Debtor
    ''' <summary>
    ''' Nothing until assigned, not an empty array.
    ''' </summary>
    Public ServiceChargeLines() As cls_WMS_ServiceChargeLine
    Public _ParentWarehouseID As Long

End Class
