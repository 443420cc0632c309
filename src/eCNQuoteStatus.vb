''' <summary>
''' Quote states: Cancelled is -1, Quoted 0 (the default) and Accepted 1.
''' </summary>
Public Enum eCNQuoteStatus
    Cancelled = -1
    Quoted = 0
    Accepted = 1
End Enum
