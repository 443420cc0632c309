''' <summary>
''' Describes one grid column's layout, display, search and editing settings as a record of the
''' GridInfo table, marked for icsSync synchronisation. cls_GridTranslation below carries a plain,
''' attribute-free subset of the same identity, header and width fields. Every field of cls_GridInfo
''' is flagged Sync:=True except ID and _IsDeleted. ColumnHeaderImageID is the only field tied by
''' GUID lookup to another table.
''' </summary>
<icsSync.cls_Sync.Table("GridInfo", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_GridInfo
    Inherits icsSync.cls_Sync

    ''' <summary>
    ''' The row key is one of only two fields flagged Sync:=False; every other column up to
    ''' WebTooltip carries Sync:=True.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Name As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public DBFieldName As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public HeaderText As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public FieldType As Integer

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Format As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Position As Integer

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public ColWidth As Integer

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public WebColWidth As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public FixedWidth As DBConnector.YesNoType = DBConnector.YesNoType.No

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Alignment As Integer

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Search_Type As Integer

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Search_IsDefault As Integer

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Search_Category As Integer

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public IsWideColumn As Integer

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public IsReferenceField As Integer

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public ParameterName As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public MenuName As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public IsDisplayingCode As Integer

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public SummaryType As Integer

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public URLFormat As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public URLDataField As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public ReadonlyFlag As DBConnector.YesNoType = DBConnector.YesNoType.No

    ''' <summary>
    ''' Target is the only string field here with no "" initialiser, so it starts as Nothing rather
    ''' than empty and callers must allow for that.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Target As String

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public WebImageHeight As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public EditorType As Integer

    ''' <summary>
    ''' Holds a numeric Images row ID; the attribute names Images as its GUID lookup table and
    ''' cls_Images as its dependant class.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Images", GUIDLookup:=True, GUIDLookupTable:="Images")>
    Public ColumnHeaderImageID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public IsAlwaysExport As Integer

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public WebTooltip As String = ""

#Region "Additional Fields"

    ''' <summary>
    ''' Flagged Sync:=False and kept in its own region apart from the stored columns; nothing in
    ''' this class sets it.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _IsDeleted As Boolean

#End Region

End Class

#Region "Grid Translation"


''' <summary>
''' Has no sync attributes and no base class beyond Object. It declares only the ID, name, database
''' field, header text and width fields that cls_GridInfo also declares.
''' </summary>
Public Class cls_GridTranslation
    Inherits Object

    Public ID As Long
    Public Name As String = ""
    Public DBFieldName As String = ""
    Public HeaderText As String = ""
    Public ColWidth As Integer

End Class

#End Region
