' Declares the TillTransaction record that clsTillTransaction loads, inserts and updates, synced
' through icsSync.Cls_Sync. Every field matches a column named in that class's SQL. ID and
' DepositID are marked Sync:=False. The other references carry GUID lookups to Till, TillRegister,
' User, Employee and SalesOrder.
Imports icsSync
<Cls_Sync.Table("TillTransaction", IsSync:=True, SyncType:=GetType(icsSync.Cls_Sync))> _
Public Class cls_TillTransaction
Inherits icsSync.Cls_Sync

    <Cls_Sync.Field(Sync:=False)> Public ID As Long
    <Cls_Sync.Field(Sync:=True, _
                    DependantClass:=GetType(cls_Till), _
                    GUIDLookup:=True, _
                    GUIDLookupTable:="Till")> Public TillID As Long
    <Cls_Sync.Field(Sync:=True, _
                    DependantClass:=GetType(cls_TillRegister), _
                    GUIDLookup:=True, _
                    GUIDLookupTable:="TillRegister")> Public TillRegisterID As Long
    <Cls_Sync.Field(Sync:=True)> Public TransactionType As Integer
    <Cls_Sync.Field(Sync:=True)> Public TypeID As Long
    ''' <summary>
    ''' A value of 1 is the case in which InsertTillTransaction also updates the till balance.
    ''' </summary>
    <Cls_Sync.Field(Sync:=True)> Public TenderType As Integer
    ''' <summary>
    ''' Stored as Double. It is converted to Decimal for clsTill.UpdateTillBalance and written with
    ''' the invariant culture in SQL.
    ''' </summary>
    <Cls_Sync.Field(Sync:=True)> Public Amount As Double
    <Cls_Sync.Field(Sync:=True)> Public TxnDateTime As Date
    <Cls_Sync.Field(Sync:=True, _
                    DependantClass:=GetType(ICS_Security.cls_User), _
                    GUIDLookup:=True, _
                    GUIDLookupTable:="User")> Public UserID As Long
    <Cls_Sync.Field(Sync:=True, _
                DependantClass:=GetType(DBStructure.cls_Employee), _
                GUIDLookup:=True, _
                GUIDLookupTable:="Employee")> Public EmployeeID As Long
    <Cls_Sync.Field(Sync:=True, _
                    DependantClass:=GetType(cls_SalesOrder), _
                    GUIDLookup:=True, _
                    GUIDLookupTable:="SalesOrder")> Public SalesOrderID As Long

    <Cls_Sync.Field(Sync:=False)> Public DepositID As Long
End Class
