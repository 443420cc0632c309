' Maps the FMS_GL_Account table for cls_Sync; Field attributes mark which members sync, tag both
' ID links for GUID lookup, and exclude the key and underscore fields.
Imports icsSync

<cls_Sync.Table("FMS_GL_Account", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_FMS_GL_Account
    Inherits cls_Sync

    ' Primary key
    <cls_Sync.Field(Sync:=False)>
    Public ID As Long

    ' Table Fields
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_GL_CostCentre", GUIDLookup:=True, GUIDLookupTable:="FMS_GL_CostCentre")>
    Public CostCentreID As Long

    ''' <summary>
    ''' Names cls_FMS_Account as its dependant class.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_Account", GUIDLookup:=True, GUIDLookupTable:="FMS_Account")>
    Public AccountID As Long

    ''' <summary>
    ''' Starts empty rather than Nothing.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)>
    Public GL_AccountNo As String = ""

    ''' <summary>
    ''' New records default to Yes.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)>
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

    ' Special Fields
    <cls_Sync.Field(Sync:=False)>
    Public _CurrencyID As Long

    <cls_Sync.Field(Sync:=False)>
    Public _CurrencyCode As String = ""
End Class
