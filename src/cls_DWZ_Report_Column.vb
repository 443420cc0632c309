Imports DBConnector
Imports icsSync

''' <summary>
''' One column's settings for a saved report, linked to it through DWZReportID and synced under
''' DWZ_Report_Column.
''' </summary>
<Serializable()>
<cls_Sync.Table("DWZ_Report_Column", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_DWZ_Report_Column
  Inherits cls_Sync

  <cls_Sync.Field(Sync:=False)>
  Public ID As Long
  <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_DWZ_Report", GUIDLookup:=True, GUIDLookupTable:="DWZ_Report")>
  Public DWZReportID As Long
  <cls_Sync.Field(Sync:=True)>
  Public ColumnName As String = ""
  ''' <summary>
  ''' AbsoluteIndex and VisibleIndex are stored separately, so the two can hold different values.
  ''' </summary>
  <cls_Sync.Field(Sync:=True)>
  Public AbsoluteIndex As Integer
  <cls_Sync.Field(Sync:=True)>
  Public VisibleIndex As Integer
  <cls_Sync.Field(Sync:=True)>
  Public ColumnTypeName As String = ""
  <cls_Sync.Field(Sync:=True)>
  Public FormatString As String = "" 'Store Different between FieldsFormatModule and BKCODE:PositiveOptimumDecimalNumber, PositiveOptimumDecimalNumberUDFs, and NegativeTwo2fDecimalNumber, NegativeTwo2fDecimalNumberUDFs
  <cls_Sync.Field(Sync:=True)>
  Public GroupIndex As Integer
  ''' <summary>
  ''' GroupInterval is the only column setting not synced, so each database keeps its own value.
  ''' </summary>
  <cls_Sync.Field(Sync:=False)>
  Public GroupInterval As String
  <cls_Sync.Field(Sync:=True)>
  Public HeaderDisplayFormat As String = "" 'Friendly display of the column name when showing these columns on a report
  <cls_Sync.Field(Sync:=True)>
  Public HeaderSummaryType As Integer = 6 'Reserved for future use to total up the data by column
  <cls_Sync.Field(Sync:=True)>
  Public HeaderFormat As String = ""
  <cls_Sync.Field(Sync:=True)>
  Public FooterName As String = ""
  <cls_Sync.Field(Sync:=True)>
  Public FooterSummaryType As Integer = 6 'Reserved for future use to total up the data by column
  <cls_Sync.Field(Sync:=True)>
  Public FooterFormat As String = ""
  <cls_Sync.Field(Sync:=True)>
  Public Active As YesNoType = YesNoType.Yes
  <cls_Sync.Field(Sync:=True)>
  Public ColumnWidth As Integer
  <cls_Sync.Field(Sync:=True)>
  Public ColumnSummaryType As Integer = 6
  <cls_Sync.Field(Sync:=True)>
  Public ColumnSummaryFormat As String = ""
  <cls_Sync.Field(Sync:=True)>
  Public Sortorder As Integer
End Class
