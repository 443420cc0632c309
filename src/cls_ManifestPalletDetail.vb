''' <summary>
''' Plain holder for a pallet company name and its total pallet quantity.
''' </summary>
Public Class cls_ManifestPalletDetail

    Public PalletCompany As String = ""
    Public TotalPalletQty As Decimal = 0

End Class
