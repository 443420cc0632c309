' Sync-mapped record for one StocktakeLineCount row: a quantity counted against a stocktake line,
' with who entered and last changed it, when, its unit of measure and its count area.
Imports icsSync

<cls_Sync.Table("StocktakeLineCount",, IsSync:=True, SyncType:=GetType(cls_Sync))>
Public Class cls_StocktakeLineCount
  Inherits cls_Sync

#Region " Variables "
  <cls_Sync.Field(False)> Public ID As Long
  <cls_Sync.Field(True, DependantClass:="DBStructure.cls_Stocktake", GUIDLookup:=True, GUIDLookupTable:="Stocktake")> Public StocktakeID As Long
  <cls_Sync.Field(True, DependantClass:="DBStructure.cls_StocktakeLine", GUIDLookup:=True, GUIDLookupTable:="StocktakeLine")> Public StocktakeLineID As Long
  <cls_Sync.Field(True)> Public CountQty As Double
  <cls_Sync.Field(True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public EnteredByID As Long
  <cls_Sync.Field(True)> Public EnteredDate As Date
  <cls_Sync.Field(True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public LastUserID As Long
  <cls_Sync.Field(True)> Public LastUpdated As Date
  ''' <summary>
  ''' UOMID and LocationID both look up the PARAM table, each with its own Param dependant class.
  ''' </summary>
  <cls_Sync.Field(True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.UNIT_OF_MEASURE")> Public UOMID As Long
  <cls_Sync.Field(True)> Public EnteredQty As Double
  <cls_Sync.Field(True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.STOCKTAKE_COUNT_AREA")> Public LocationID As Long
  ''' <summary>
  ''' Starts as an empty string rather than Nothing.
  ''' </summary>
  <cls_Sync.Field(True)> Public Reference As String = ""
  ''' <summary>
  ''' Holds a whole cls_StocktakeLine object rather than a key, is marked Field(False) like ID, and
  ''' is created empty with each instance.
  ''' </summary>
  <cls_Sync.Field(False)> Public StocktakeLine As New cls_StocktakeLine

#End Region

End Class
