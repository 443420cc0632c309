''' <summary>
''' Kind of job variance.
''' </summary>
Public Enum eMFGJobVariationType
    Invalid = 0
End Enum
