''' <summary>
''' Holds a bin location, principal and product ID with quantity, volume and weight, and has no
''' behavior of its own.
''' </summary>
Public Class cls_BinUsage
    Public BinLocationID As Int64
    Public PrincipalID As Int64
    Public ProductID As Int64
    Public Quantity As Decimal
    Public Volume As Double
    Public Weight As Double
End Class
