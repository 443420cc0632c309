''' <summary>
''' Document a cash receipt subline pays.
''' </summary>
Public Enum eReceiptSubLineDoctype
    Undefined = 0
End Enum
