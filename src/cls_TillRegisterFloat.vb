' Declares TillRegisterFloat rows synced through icsSync.Cls_Sync. Each row holds a Quantity and
' an Amount for one denomination and payment method within a till register. The register,
' denomination, payment method and both user references are flagged for GUID lookup.
Imports icsSync
Imports DBConnector
<Cls_Sync.Table("TillRegisterFloat", IsSync:=True, SyncType:=GetType(icsSync.Cls_Sync))> _
Public Class cls_TillRegisterFloat
Inherits icsSync.Cls_Sync

    <Cls_Sync.Field(Sync:=False)> Public ID As Long
    <Cls_Sync.Field(Sync:=True, _
                    DependantClass:=GetType(cls_TillRegister), _
                    GUIDLookup:=True, _
                    GUIDLookupTable:="TillRegister")> Public TillRegisterID As Long
    ''' <summary>
    ''' DenominationID and PaymentMethodID point at PARAM rows. They name their dependencies by the
    ''' strings "Param.DENOMINATION" and "Param.TENDER_TYPE" rather than by class types.
    ''' </summary>
    <Cls_Sync.Field(Sync:=True, _
                    GUIDLookup:=True, _
                    GUIDLookupTable:="PARAM", _
                    DependantClass:="Param.DENOMINATION")> Public DenominationID As Long
    <Cls_Sync.Field(Sync:=True, _
                    GUIDLookup:=True, _
                    GUIDLookupTable:="PARAM", _
                    DependantClass:="Param.TENDER_TYPE")> Public PaymentMethodID As Long
    <Cls_Sync.Field(Sync:=True)> Public Quantity As Long
    <Cls_Sync.Field(Sync:=True)> Public IsClosingBalance As YesNoType
    <Cls_Sync.Field(Sync:=True)> Public LastUpdated As Date
    <Cls_Sync.Field(Sync:=True, _
                    DependantClass:=GetType(ICS_Security.cls_User), _
                    GUIDLookup:=True, _
                    GUIDLookupTable:="User")> Public UpdatedBy As Long
    <Cls_Sync.Field(Sync:=True, _
                DependantClass:=GetType(ICS_Security.cls_User), _
                GUIDLookup:=True, _
                GUIDLookupTable:="User")> Public ApprovedBy As Long
    <Cls_Sync.Field(Sync:=True)> Public Amount As Decimal
    ''' <summary>
    ''' Reference has no initializer, so it is Nothing on a new object, unlike the string fields of
    ''' cls_Till, which default to "".
    ''' </summary>
    <Cls_Sync.Field(Sync:=True)> Public Reference As String
End Class
