''' <summary>
''' The amounts are held as Double even though their columns are MONEY. GetSingleBasDetail converts
''' them to Decimal when building detail lines.
''' </summary>
<icsSync.cls_Sync.Table("FMS_BAS_ManualEntry", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_FMS_BAS_ManualEntry
    Inherits icsSync.cls_Sync

    'ID BIGINT NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Int64

    ''' <summary>
    ''' BASPeriodID is synced through a GUID lookup on FMS_BAS_Calendar, with cls_FMS_BAS_Calendar
    ''' as the dependant class.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_BAS_Calendar", GUIDLookup:=True, GUIDLookupTable:="FMS_BAS_Calendar")>
    Public BASPeriodID As Int64

    ''' <summary>
    ''' BASCategoryID is resolved through the PARAM table. GetBasDetail compares it against the
    ''' looked-up G10, G11 and G14 IDs, so it must hold an ID from that lookup.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.BAS_CATEGORY")>
    Public BASCategoryID As Int64

    'BASNo NVARCHAR(50)  DEFAULT ' ' NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public BASNo As String = ""

    'Auto generated from BAS_DOCUMENT_TYPE
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.BAS_DOCUMENT_TYPE")>
    Public DocTypeID As Int64

    'DocNo CHAR(50)  DEFAULT ' ' NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public DocNo As String = ""

    'DocDate DATETIME  DEFAULT (getdate()) NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public DocDate As Date

    'RefCode CHAR(20)  DEFAULT ' ' NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public RefCode As String = ""

    'RefName NVARCHAR(255)  DEFAULT ' ' NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public RefName As String = ""

    'ABNNo NVARCHAR(20)  DEFAULT ' ' NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public ABNNo As String = ""

    'Description NVARCHAR(255)  DEFAULT ' ' NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Description As String = ""

    'GrossAmount MONEY  DEFAULT ((0)) NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public GrossAmount As Double

    'NetAmount MONEY  DEFAULT ((0)) NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public NetAmount As Double

    'GSTAmount MONEY  DEFAULT ((0)) NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public GSTAmount As Double

    'GSTFreeAmount MONEY  DEFAULT ((0)) NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public GSTFreeAmount As Double

    'CreatedByUserID Set to the currently logged on user
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public CreatedByUserID As Int64

    'CreatedDate DATETIME  DEFAULT (getdate()) NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public CreatedDate As Date

    'LastUpdated DATETIME  DEFAULT (getdate()) NOT NULL 
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public LastUpdated As Date

End Class
