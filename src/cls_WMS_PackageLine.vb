''' <summary>
''' A line within a package. Fields with a leading underscore are not stored and are filled when the
''' line is loaded or moved.
''' </summary>
Public Class cls_WMS_PackageLine
    ' Database columns
    Public ID As Long
    Public PackageID As Long                            ' Parent ID
    Public ProductID As Long                            ' Product Id 
    Public UseByDate As Date                            ' Expiration date 
    Public MfgDate As Date                              ' Manufacturing date 
    Public SerialBatch As String = ""                      ' S/N Number  / Also used in WMS STOCK TRANSFER linking to the serial number ID
    Public Quantity As Double                          ' Current Quantity 
    Public GradeID As Long
    Public OrigQuantity As Long

    Public ChildPackageID As Long

    'Extra, not stored in database
    Public _BinLocationID As Long
    Public _ProductCode As String = ""
    Public _ProductDesc As String = ""
    Public _GradeCode As String = ""
    Public _GradeDesc As String = ""
    Public _UOMCode As String = ""
    Public _PrevPackageID As Long
    Public _ProdWHBatchBinID As Long
    Public _CustomerID As Long
    Public _OrigQty As Decimal
    Public _OrigPalletLineQuantity As Decimal
    Public _ShippedQuantity As Decimal
    Public _NewPackageQuantity As Decimal          ' This is the dynamic value as we move the package up and down the package ID list

    ''' <summary>
    ''' A shallow copy is enough here because every field is a value type or an immutable string, so
    ''' the copy shares nothing mutable.
    ''' </summary>
    Public Function Clone() As cls_WMS_PackageLine

        Return MemberwiseClone()

    End Function

End Class
