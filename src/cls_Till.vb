' Declares the Till record for the "Till" table, inheriting from icsSync.Cls_Sync. Each public
' field has a Cls_Sync.Field attribute that marks whether it syncs. Reference IDs also name the
' class they depend on and the GUIDLookup table for that reference.
Imports icsSync
Imports DBConnector
<Cls_Sync.Table("Till", IsSync:=True, SyncType:=GetType(icsSync.Cls_Sync))> _
Public Class cls_Till
Inherits icsSync.Cls_Sync

    <Cls_Sync.Field(Sync:=False)> Public ID As Long
    <Cls_Sync.Field(Sync:=True)> Public Code As String = ""
    <Cls_Sync.Field(Sync:=True)> Public Description As String = ""
    <Cls_Sync.Field(Sync:=True, _
                DependantClass:=GetType(cls_FMS_BankAccount), _
                GUIDLookup:=True, _
                GUIDLookupTable:="FMS_BankAccount")> Public BankAccountID As Long
    ''' <summary>
    ''' PrinterID names its dependency as the string "Param.SALES_RECEIPT_PRINTER" with lookup table
    ''' PARAM. The bank account and com port references name a class type instead.
    ''' </summary>
    <Cls_Sync.Field(Sync:=True, _
                GUIDLookup:=True, _
                GUIDLookupTable:="PARAM", _
                DependantClass:="Param.SALES_RECEIPT_PRINTER")> Public PrinterID As Long
    <Cls_Sync.Field(Sync:=True, _
                DependantClass:=GetType(cls_ComPortCommands), _
                GUIDLookup:=True, _
                GUIDLookupTable:="ComPortCommands")> Public CashDrawerID As Long
    <Cls_Sync.Field(Sync:=True)> Public CashBalance As Double
    <Cls_Sync.Field(Sync:=True, _
               DependantClass:=GetType(cls_ComPortCommands), _
               GUIDLookup:=True, _
               GUIDLookupTable:="ComPortCommands")> Public CutPaperID As Long
    <Cls_Sync.Field(Sync:=True, _
               DependantClass:=GetType(ICS_Security.cls_User), _
               GUIDLookup:=True, _
               GUIDLookupTable:="User")> Public UserID As Long

    <Cls_Sync.Field(Sync:=True)> Public LastUpdated As Date
    <Cls_Sync.Field(Sync:=True)> Public Created As Date
    <Cls_Sync.Field(Sync:=True)> Public Active As YesNoType = YesNoType.Yes
    ''' <summary>
    ''' WarehouseID is the only field here that also gives a FilterName, "WarehouseId".
    ''' </summary>
    <Cls_Sync.Field(Sync:=True, DependantClass:=GetType(DBStructure.cls_WMS_Warehouse), GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse", FilterName:="WarehouseId")> Public WarehouseID As Long
    <Cls_Sync.Field(Sync:=True, _
                DependantClass:=GetType(cls_FMS_BankAccount), _
                GUIDLookup:=True, _
                GUIDLookupTable:="FMS_BankAccount")>
    Public PettyCashBankAccountID As Long

    ''' <summary>
    ''' Like ID, this field is marked Sync:=False, unlike the other fields.
    ''' </summary>
    <Cls_Sync.Field(Sync:=False)> Public _TillRegisterID As Long

End Class
