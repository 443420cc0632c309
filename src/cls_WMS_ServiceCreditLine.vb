Imports DBConnector
Imports ManageParameters

''' <summary>
''' One line of a service credit, tied to its header by ServiceCreditID; DebitLine defaults to No.
''' </summary>
Public Class cls_WMS_ServiceCreditLine

    Public ID As Long '////Int, Primary Key, Identity Column
    Public ChargeTypeID As Long '////Int
    Public ProductGroupID As Long '////Int
    Public ChargeQuantity As Double '////Float
    Public ChargeRate As Double '////Float
    Public UOMID As Long '////Int
    Public TaxID As Long '////Int
    Public LineTotal As Double '////Float
    Public Tax As Double '////Float
    Public ServiceCreditID As Long '////Int
    Public ChargeZoneID As Long '////Int
    Public DebitLine As YesNoType = YesNoType.No '////Int
    Public DocumentRefTypeID As Long '////Int
    Public DocumentRefID As Long '////Int
    ''' <summary>
    ''' Notes has no default, so it is Nothing until set.
    ''' </summary>
    Public Notes As String '////VarChar(MAX)

    Public _ChargeTypeDesc As String = ""
    Public _UOMCode As String = ""

End Class
