' Holds the fields of one consignment item line as public members, and its Clone method gives
' callers a field-by-field copy of the whole record.
Imports System.Drawing

Public Class cls_TMS_CNItemLine : Implements ICloneable

    Public ID As Long
    Public ConsignmentLineID As Long
    Public ItemNo As Integer
    Public Items As Double
    Public Pallets As Double
    Public PalletSpaces As Double
    Public Weight As Double
    Public Cubic As Double
    Public DGWeightValue As Double
    Public Barcode As String = String.Empty
    Public LastScanDate As Date
    Public PODID As Long
    Public CustomerOrderLineID As Long
    Public StockOrderLineID As Long
    Public ChildCNItemLineID As Long
    Public Barcode2D As String = ""
    Public ArticleNumber As String = ""
    Public BarcodeImage As Image
    Public _TrackingLocationID As Long
    Public _TrackingLocationTypeID As Long

    Public _IsDeleted As Boolean

#Region "ICloneable"

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the copy and the original share the same
    ''' BarcodeImage object, and changing or disposing it affects both.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone

        Return MemberwiseClone()

    End Function

#End Region

End Class
