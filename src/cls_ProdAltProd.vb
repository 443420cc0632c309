' Holds one ProdAltProd row, which links a product to an alternative product with a rank and an
' auto-substitute flag.
Imports icsSync

''' <summary>
''' Product Class
''' </summary>
''' <remarks></remarks>
<cls_Sync.Table("ProdAltProd", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_ProdAltProd
    Inherits cls_Sync

    <Field(Sync:=False)>
    Public ID As Long
    ''' <summary>
    ''' Both keys name Product as their GUID lookup table, so each row joins two products.
    ''' </summary>
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")>
    Public ProductID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")>
    Public AltProdID As Long
    <Field(Sync:=True)>
    Public Rank As String = ""
    <Field(Sync:=True)>
    Public IsAutoSubstitute As DBConnector.YesNoType = DBConnector.YesNoType.No

    <Field(Sync:=False)>
    Public _AltProdCode As String = ""
    <Field(Sync:=False)>
    Public _ProductCode As String = ""

End Class
