' Plain data holders for customer order packing and shipping: a link between an order and a
' package that can copy itself, shipment detail lines with quantity, dimensions and weights,
' per-item barcode labels, and shipment weight and volume totals. Shipment details and their
' labels refer to each other, with the detail holding a list of labels and each label holding its
' parent detail.
Imports DBConnector
Public Class cls_CustomerOrderPackage
    Public ID As Int64
    Public CustomerOrderID As Int64
    Public PackageID As Int64
    Public CreatedAfterDespatch As YesNoType = 0

#Region "OTHER"
    'Copy the object
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_CustomerOrderPackage
        ' A default object is created first, so if MemberwiseClone throws, the error is reported
        ' and a fresh empty package link is returned instead of Nothing. MemberwiseClone copies
        ' each field as it stands, which gives a shallow copy.
        Dim typObject As New cls_CustomerOrderPackage
        Try
            typObject = CType(Me.MemberwiseClone(), cls_CustomerOrderPackage)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typObject
    End Function
#End Region

End Class

Public Class cls_CustomerOrderShipmentDetail
    '========================================================================================
    '   Shipment Detail Information
    '========================================================================================
    Public ID As Int64
    Public ReferenceTypeID As Int64 = 0
    Public ReferenceID As Int64 = 0
    Public Qty As Integer = 0
    Public PackageTypeID As Int64 = 0
    Public PackageCode As String = ""
    Public PackageWeight As Decimal = 0
    Public TotalWeight As Decimal = 0
    Public Length As Decimal = 0
    Public Width As Decimal = 0
    Public Height As Decimal = 0
    Public Volume As Decimal = 0
    Public _IsDeleted As Boolean = False
    Public _CommodityID As Int64 = 0
    Public _CommodityCode As String = ""
    ''' <summary>
    ''' Labels and details refer to each other. This list holds the labels, and each label points
    ''' back to its detail through _CustomerOrderShipmentDetail. Both sides of that link carry the
    ''' same Compare ignore setting.
    ''' </summary>
    <Compare(Ignore:=True)>
    Public _CustomerOrderShipmentDetailLabels As New List(Of cls_CustomerOrderShipmentDetailLabel)
    Public _BarcodeFormatEnum As Int64
End Class

Public Class cls_CustomerOrderShipmentDetailLabel
    Public ID As Int64
    Public ItemNo As Integer
    Public Barcode As String
    Public BarcodeFormatEnum As clsConsignmentBarcode.enumConsignmentBarcodeFormat
    <Compare(Ignore:=True)>
    Public _CustomerOrderShipmentDetail As cls_CustomerOrderShipmentDetail
End Class

Public Class cls_CustomerOrderShipmentTotals
    Public ID As Int64
    Public PackageWeight As Decimal = 0
    Public TotalWeight As Decimal = 0
    Public TotalVolume As Decimal = 0
End Class
