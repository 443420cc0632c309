''' <summary>
''' Validation rules: Required is 1, MaxLength 2 and MinLength 3.
''' </summary>
Public Enum eFieldValidationType
    Required = 1
    MaxLength
    MinLength
End Enum
