' Holds one kit line, which links two Product rows with a quantity, a sequence, a kit group and
' three yes/no flags. The Table and Field attributes mark the class and its members for sync and
' name the tables used for GUID lookups.
Imports DBConnector
Imports icsSync.cls_Sync

<Table("ProdKitProd", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_ProdKitProd
    Inherits icsSync.cls_Sync

    ''' <summary>
    ''' The primary key is left out of sync.
    ''' </summary>
    <Field(Sync:=False)> _
    Public ID As Long                   'PK
    ''' <summary>
    ''' Both product keys name the Product table for GUID lookup and cls_Product as the class they
    ''' depend on.
    ''' </summary>
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")> _
    Public ProductID As Long            'FK:[Product(ID)]
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")> _
    Public KitProductID As Long         'FK:[Product(ID)]
    <Field(Sync:=True)> _
    Public KitQuantity As Double        'NULL constraint
    <Field(Sync:=True)> _
    Public Sequence As String = ""      'NULL constraint
    ''' <summary>
    ''' The group key is looked up in PARAM under the KIT_PRODUCT_GROUP parameter.
    ''' </summary>
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.KIT_PRODUCT_GROUP")> _
    Public KitProductGroupID As Long    'FK:[Param.ID]. Code = KIT_PRODUCT_GROUP
    <Field(Sync:=True)> _
    Public ShowOnReceipt As YesNoType = 0   'NULL constraint
    <Field(Sync:=True)> _
    Public ExcludeFromSalesStats As YesNoType = 0 'NULL constraint
    <Field(Sync:=True)> _
    Public Mandatory As YesNoType = 0       'NULL constraint
    'Calculated field linked to [Param] where Code = KIT_PRODUCT_GROUP
    <Field(Sync:=False)> _
    Public _KitProductGroup As String
End Class
