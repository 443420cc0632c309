''' <summary>
''' Holds a standard Distance between two location IDs for a supplier and type.
''' </summary>
Public Class cls_RunsheetStandardKM
    Public ID As Long
    Public SupplierID As Long
    Public TypeID As Long
    Public LocationFromID As Long
    Public LocationToID As Long
    Public Distance As Double
End Class
