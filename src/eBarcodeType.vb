''' <summary>
''' Barcode symbologies numbered 1 to 5, from Code_39 to Code_EAN13.
''' </summary>
Public Enum eBarcodeType
    Code_39 = 1
    Code_128 = 2
    Code_EAN128 = 3
    Code_EAN8 = 4
    Code_EAN13 = 5
End Enum
