''' <summary>
''' Kind of job variance.
''' </summary>
Public Enum eMFGJobVariationType
    Invalid = 0
    Exchange = 1
    Substitute = 2
End Enum
