' Sync-mapped record for the StocktakeDepartment table, linking one stocktake to one department
' through two integer keys that are each marked for lookup in their own table.
Imports icsSync

<cls_Sync.Table("StocktakeDepartment", , , IsSync:=True, SyncType:=GetType(cls_Sync))>
Public Class cls_StocktakeDepartment
	Inherits cls_Sync

#Region " Variables "

	''' <summary>
	''' These keys are Integer, unlike the Long keys of the other stocktake records.
	''' </summary>
	<cls_Sync.Field(False)> Public ID As Integer
	<cls_Sync.Field(True, DependantClass:="DBStructure.cls_Stocktake", GUIDLookup:=True, GUIDLookupTable:="Stocktake")> Public StocktakeID As Integer
	<cls_Sync.Field(True, DependantClass:="DBStructure.cls_WMS_Department", GUIDLookup:=True, GUIDLookupTable:="WMS_Department")> Public DepartmentID As Integer

#End Region

End Class
