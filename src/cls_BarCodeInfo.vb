' Defines fixed string keys for barcode uses, and a plain record describing one barcode's layout:
' symbology, sizes, orientation, text display, font and bookkeeping fields. Neither class has
' methods, so other code sets and reads the public fields directly.
Imports System.Drawing
''' <summary>
''' Holds only constants, so callers use the keys without creating an instance.
''' </summary>
Public Class clsBarCodeInfoName

    Public Const BatchCardLabel As String = "BATCH_CARD_LABEL"
    Public Const BatchCardLabelBatch As String = "BATCH_CARD_LABEL_BATCH"
    Public Const BinLabel As String = "BIN_LABEL"
    Public Const BulkPickSlip As String = "BULK_PICK_SLIP"
    Public Const Consignment As String = "CONSIGNMENT"
    Public Const ConsignmentLabel As String = "CONSIGNMENT_LABEL"
    Public Const CustomerOrder_OrderNo As String = "CUSTOMERORDER_ORDERNO"
    Public Const CustomerOrder_Reference As String = "CUSTOMERORDER_REFERENCE"
    Public Const Manifest As String = "MANIFEST"
    Public Const PackageLabel As String = "PACKAGE_LABEL"
    Public Const PackageAltLabel As String = "PACKAGE_ALT_LABEL"
    Public Const PackageProdLabel As String = "PACKAGE_PROD_LABEL"
    Public Const PackageAltProdLabel As String = "PACKAGE_ALT_PROD_LABEL"
    Public Const PackageSheet As String = "PACKAGE_SHEET"
    Public Const ProductLabel As String = "PRODUCT_LABEL"
    Public Const ProductBatchLabel As String = "PRODUCT_BATCH_LABEL"
    Public Const ProductLine As String = "PRODUCT_LINE"
    Public Const PurchaseOrderReceipt As String = "PO_RECEIPT"
    Public Const PurchaseOrderReceiptBatch As String = "PO_RECEIPT_BATCH"
    Public Const RMS_RecordLabel As String = "RMS_RECORDLABEL"
    Public Const StockOrder_OrderNo As String = "STOCKORDER_ORDERNO"
    Public Const StockOrder_Reference As String = "STOCKORDER_REFERENCE"
End Class
''' <summary>
''' Unset fields keep their type defaults, so sizes are zero and strings empty until assigned.
''' </summary>
Public Class cls_BarCodeInfo
    Public ID As Long
    Public Code As String = ""
    Public Name As String = ""
    Public Symbology As Integer
    Public CharSet As Integer
    ''' <summary>
    ''' Yes/no flags use DBConnector.YesNoType rather than Boolean; AutoModule starts at No, while
    ''' the display flags and Active start at Yes.
    ''' </summary>
    Public AutoModule As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public ModuleWidth As Decimal
    Public Width As Decimal
    Public Height As Decimal
    Public Orientation As Integer
    Public Alignment As Integer
    Public ShowText As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public ShowParentheses As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public Font As String = ""
    Public FontSize As Decimal
    ''' <summary>
    ''' System.Drawing.FontStyle is a flags enum, so bold, italic and other styles can be combined
    ''' in one value.
    ''' </summary>
    Public FontStyle As System.Drawing.FontStyle
    Public TextAlignment As Integer
    Public LastUpdated As Date
    Public UserID As Long
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    ''' <summary>
    ''' Starts at Yes, so a newly created record counts as modified before any field changes.
    ''' </summary>
    Public IsModified As DBConnector.YesNoType = DBConnector.YesNoType.Yes
End Class
