Imports ICS_Enums

''' <summary>
''' One line of a service charge, tied to its header by ServiceChargeID.
''' </summary>
Public Class cls_WMS_ServiceChargeLine

    Public ID As Long '////Int, Primary Key, Identity Column
    Public ChargeTypeID As Long '////Int
    Public ProductGroupID As Long '////Int
    Public ChargeQuantity As Double '////Float
    Public ChargeRate As Double '////Float
    Public UOMID As Long '////Int
    Public TaxID As Long '////Int
    Public LineTotal As Double '////Float
    Public Tax As Double '////Float
    Public ServiceChargeID As Long '////Int
    Public ChargeZoneID As Long '////Int
    Public Notes As String '////VarChar(MAX)
    Public StockSnapshotSummaryID As Long '////Int

    ''' <summary>
    ''' Underscored members carry no column annotation; the code strings default to empty.
    ''' </summary>
    Public _ChargeTypeCode As String = ""
    Public _ChargeTypeDesc As String = ""
    Public _ChargeZoneCode As String = ""
    Public _ProductGroupCode As String = ""
    Public _UOMCode As String = ""
    Public _TaxCode As String = ""

    Public _BinClassID As Long
    Public _ApplyFuelLevy As Boolean


End Class
