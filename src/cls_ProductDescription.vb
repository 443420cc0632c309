Imports icsSync.cls_Sync

''' <summary>
''' One description of a given type for a product. It is synced like the kit lines.
''' </summary>
<Table("ProductDescription", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_ProductDescription
    Inherits icsSync.cls_Sync

    <Field(Sync:=False)> _
    Public ID As Long                                   'PK
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")> _
    Public ProductID As Long                            'FK:[Product(ID)]  '“Short Description” should be a separate Product Description Type
    ''' <summary>
    ''' Defaults to type 1, so the NOT NULL column always gets a value.
    ''' </summary>
    <Field(Sync:=True)> _
    Public ProductDescriptionTypeID As Long = 1         'FK:[Param(ID)] WHERE [Param]='PRODUCT_DESCRIPTION_TYPE'. NOT NULL constraint
    <Field(Sync:=True)> _
    Public FileTypeEnum As Long                         'FK:[Param(ID)] WHERE [Param]='FILE_TYPE'.
    <Field(Sync:=True)> _
    Public FileContents As String                       'MAX 200 characters for Short Description
    <Field(Sync:=True)> _
    Public SEOTitle As String
    <Field(Sync:=True)> _
    Public SEODescription As String

    ''' <summary>
    ''' Website links are not synced with this row and start empty.
    ''' </summary>
    <Field(Sync:=False)> _
    Public ProductWebsites As New List(Of cls_ProductWebsite)
End Class
