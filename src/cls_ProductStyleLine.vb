' Holds one size and colour pairing of a product, with its barcodes and active flag.
Imports DBConnector

Public Class cls_ProductStyleLine
    Public SizeID As Long                               'FK:[Product.ID]
    Public ColourID As Long                             'FK:[Product.ID]
    ''' <summary>
    ''' Because the key is ClientID, each client has at most one barcode per line.
    ''' </summary>
    Public Barcodes As New Dictionary(Of Long, String)  'ClientID/Barcode
    Public Active As YesNoType = YesNoType.Yes
    Public ProductID As Long                            'Child FK:[Product(ID)]
End Class
