''' <summary>
''' Consignment item line with its barcode; Clone makes a memberwise copy, which fully separates it
''' since every field is a value type or string.
''' </summary>
Public Class cls_TMS_CNItemDetail
    Implements ICloneable
    Public ID As Long
    Public ConsignmentID As Long
    Public ConsignmentLineID As Long
    Public ItemNo As Int32
    Public ItemType As Int32
    Public BarCode As String = String.Empty
    Public Scanned As Int32
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone
    End Function
End Class
