''' <summary>
''' Product field a principal's default fills.
''' </summary>
Public Enum ePrincipalProductDefaultFieldType
    Undefined = 0
End Enum
