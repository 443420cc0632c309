' Describes one FormsReportFormat row for the icsSync base class. The class attribute names the
' table and sync type. Each field attribute marks whether the field syncs and, for keys, which
' lookup table and dependant class a GUID lookup uses.
Imports DBConnector

<icsSync.cls_Sync.Table("FormsReportFormat", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_FormsReportFormat
    Inherits icsSync.cls_Sync

    ''' <summary>
    ''' Marked not to sync, unlike the key fields below.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long

    ''' <summary>
    ''' Keys into PARAM are marked for GUID lookup, each with its own dependant parameter class.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, _
                  GUIDLookup:=True, _
                  GUIDLookupTable:="PARAM", _
                  DependantClass:="Param.ICS_SYSTEM_MODULE")>
    Public SystemModuleID As Long

    <icsSync.cls_Sync.Field(Sync:=True, _
                  GUIDLookup:=True, _
                  GUIDLookupTable:="PARAM", _
                  DependantClass:="Param.ICS_FORMS_REPORT_ITEM")>
    Public ReportItemID As Long

    <icsSync.cls_Sync.Field(Sync:=True, _
                  GUIDLookup:=True, _
                  GUIDLookupTable:="PARAM", _
                  DependantClass:="Param.ICS_FORMS_REPORT_FORMAT")>
    Public UseReportFormatID As Long

    ''' <summary>
    ''' Looks up DWZ_Form rather than PARAM, depending on DBStructure.cls_DWZ_Form.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, _
                DependantClass:="DBStructure.cls_DWZ_Form", _
                GUIDLookup:=True, _
                GUIDLookupTable:="DWZ_Form")>
    Public DWZFormID As Long

    <icsSync.cls_Sync.Field(Sync:=True, _
                  GUIDLookup:=True, _
                  GUIDLookupTable:="PARAM", _
                  DependantClass:="Param.ICS_FORMS_REPORT_DESTINATION")>
    Public DefaultOutputTypeID As Long

    ''' <summary>
    ''' Not synced, like ID.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public FormOverrideID As Long

    ''' <summary>
    ''' Both user stamps resolve through the User table via ICS_Security.cls_User.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, _
                  DependantClass:="ICS_Security.cls_User", _
                  GUIDLookup:=True, _
                  GUIDLookupTable:="User")>
    Public CreatedByID As Long
    <icsSync.cls_Sync.Field(Sync:=True, _
                  DependantClass:="ICS_Security.cls_User", _
                  GUIDLookup:=True, _
                  GUIDLookupTable:="User")>
    Public UpdatedByID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public DateCreated As DateTime

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public DateUpdated As DateTime

    ''' <summary>
    ''' New instances start Active as Yes.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Active As YesNoType = YesNoType.Yes

    'default logic flags, used in Merge
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _IsModified As Boolean = False

End Class
