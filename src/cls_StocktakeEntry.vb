''' <summary>
''' Pairs a stocktake line's ID with a whole-number counted quantity, unlike the line's own
''' fractional CountQty.
''' </summary>
Public Class cls_StocktakeEntry
    Public StocktakeLineID As Long
    Public CountQty As Long
    Public Sub New()

    End Sub
End Class
