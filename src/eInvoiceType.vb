''' <summary>
''' The kind of a WMS invoice, held in its NumField4. Credit notes are raised as adjustments.
''' </summary>
Public Enum eInvoiceType
    ADJ = 2
End Enum
