' Holds one ProdAltUOM row: an alternate unit of measure for a product and principal, with its
' conversion quantity, dimensions, weights, barcodes and prices. GetVolume derives a volume from
' the dimensions and falls back to the stored Volume.
Imports icsSync

<cls_Sync.Table("ProdAltUOM", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_ProdAltUOM
    Inherits cls_Sync

#Region " Constructor & Properties "
    ''' <summary>
    ''' Multiplies the three Double dimensions and converts the result to Decimal. If any dimension
    ''' is zero, the product is zero and the stored Volume is returned instead. For example, 2 x 3 x
    ''' 0.5 gives 3, while 2 x 3 x 0 returns Volume.
    ''' </summary>
    Public ReadOnly Property GetVolume() As Decimal
        Get
            Dim nVol As Decimal = Me.Length * Me.Width * Me.Height
            If nVol = 0 Then nVol = Me.Volume
            Return nVol
        End Get
    End Property

#End Region

#Region " Campos "
    <Field(Sync:=False)>
    Public ID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Principal", GUIDLookup:=True, GUIDLookupTable:="WMS_Principal")>
    Public PrincipalID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")>
    Public ProductID As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.UNIT_OF_MEASURE")>
    Public UOMID As Long
    <Field(Sync:=True)>
    Public Description As String = ""
    <Field(Sync:=True)>
    Public ConversionQty As Double
    <Field(Sync:=True)>
    Public Length As Double
    <Field(Sync:=True)>
    Public Width As Double
    <Field(Sync:=True)>
    Public Height As Double
    <Field(Sync:=True)>
    Public Volume As Double

    <Field(Sync:=True)>
    Public Weight As Double

    <Field(Sync:=True)>
    Public PrincipalBarcode As String = ""
    <Field(Sync:=True)>
    Public GTINBarcode As String = ""
    <Field(Sync:=True)>
    Public SKU As String = ""
    <Field(Sync:=True)>
    Public ListPrice As Double
    <Field(Sync:=True)>
    Public ListPriceDate As Date

    ''' <summary>
    ''' A new instance starts as not saleable, active, and not an alternate sales UOM.
    ''' </summary>
    <Field(Sync:=True)>
    Public Saleable As DBConnector.YesNoType = DBConnector.YesNoType.No
    <Field(Sync:=True)>
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

    <Field(Sync:=True)>
    Public CostPrice As Double

    <Field(Sync:=True)>
    Public MinFillWeight As Double
    <Field(Sync:=True)>
    Public MaxFillWeight As Double
    <Field(Sync:=True)>
    Public TargetWeight As Double
    <Field(Sync:=True)>
    Public DeclaredWeight As Double
    <Field(Sync:=True)>
    Public IsAltSalesUOM As DBConnector.YesNoType = DBConnector.YesNoType.No

    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.COMMODITY")>
    Public CommodityID As Long

#End Region 'Campos


#Region " OTROS "
    ''' <summary>
    ''' From here on, the fields carry Sync:=False and hold codes and descriptions that sit beside
    ''' the ID keys.
    ''' </summary>
    <Field(Sync:=False)>
    Public _UOM_Code As String = ""
    <Field(Sync:=False)>
    Public _UOM_Description As String = ""
    <Field(Sync:=False)>
    Public _ProductCode As String = ""
    <Field(Sync:=False)>
    Public _CommodityCode As String = ""
#End Region 'OTROS

End Class
