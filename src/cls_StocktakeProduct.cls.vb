' Sync-mapped record for one StocktakeProduct row, linking a stocktake to a selected product.
Imports icsSync

<icsSync.cls_Sync.Table("StocktakeProduct", , , IsSync:=True, SyncType:=GetType(icsSync.cls_Sync))>
Public Class cls_StocktakeProduct
  Inherits cls_Sync

#Region " Variables "

  ''' <summary>
  ''' The shared SQL helpers leave ID out of the INSERT and use it only in the WHERE of UPDATE and
  ''' DELETE.
  ''' </summary>
  <cls_Sync.Field(False)> Public ID As Long
  <cls_Sync.Field(True, DependantClass:="DBStructure.cls_Stocktake", GUIDLookup:=True, GUIDLookupTable:="Stocktake")> Public StocktakeID As Long
  <cls_Sync.Field(True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")> Public ProductID As Long
#End Region

End Class
