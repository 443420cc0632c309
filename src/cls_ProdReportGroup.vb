' Holds one ProdReportGroup row, which assigns a product to a PRODUCT_REPORTING_GROUP parameter.
Imports icsSync

''' <summary>
''' Custom Report Group
''' </summary>
''' <remarks></remarks>
<cls_Sync.Table("ProdReportGroup", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_ProdReportGroup
    Inherits cls_Sync

#Region "Campos"

    <Field(Sync:=False)>
    Public ID As Long
    ''' <summary>
    ''' GroupID resolves through PARAM, while ProductID resolves through Product.
    ''' </summary>
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRODUCT_REPORTING_GROUP")>
    Public GroupID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")>
    Public ProductID As Long

#End Region

End Class
