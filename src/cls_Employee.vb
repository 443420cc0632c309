''' <summary>
''' Maps the Employee table for icsSync synchronisation: number, name, active and counter-staff
''' flags, salesman and type, pricing debtor, discount limit, and default warehouse and depot. Links
''' to other records are numeric IDs, most flagged for GUID lookup. The address, phone, email and
''' POS group member objects are held in Sync:=False fields beside them.
''' </summary>
<icsSync.cls_Sync.Table("Employee", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_Employee
    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public EmployeeNo As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Name As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public LastUpdated As Date

    ''' <summary>
    ''' New employees default to active, whereas IsCounterStaff defaults to No.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="User", DependantClass:="ICS_Security.cls_User")>
    Public LastUserID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public IsCounterStaff As DBConnector.YesNoType = DBConnector.YesNoType.No

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SALESMAN")>
    Public SalesmanID As Long

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.EMPLOYEE_TYPE")>
    Public EmployeeTypeID As Long

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="Address", DependantClass:="DBStructure.cls_Address")>
    Public AddressID As Long

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="Debtor", DependantClass:="DBStructure.cls_Debtor")>
    Public PricingDebtorID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public CardNumber As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public MaxDiscount As Double

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse", DependantClass:="DBStructure.cls_WMS_Warehouse")>
    Public DefaultWarehouseID As Long

    ''' <summary>
    ''' Unlike DefaultWarehouseID above, this ID has no lookup table or dependant class in its
    ''' attribute.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public DefaultDepotID As Long

#Region "Extended Variables Added "

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public EmployeeAddress As New cls_Address

    ''' <summary>
    ''' These two arrays start as Nothing, while the address and POS list are created empty, so
    ''' callers must check them for Nothing before indexing.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public TelephoneNumbers() As cls_Telephone

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public EmailAddresses() As cls_Email

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public POSEmployeeGroupEmployee As New List(Of cls_POSEmployeeGroupEmployee)

#End Region


End Class
