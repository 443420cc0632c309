''' <summary>
''' Three outcomes, implicitly 0, 1 and 2. Stop is bracketed because it is a keyword.
''' </summary>
Public Enum EnumPalletQuantityValidationResultType
    None
    Warning
    [Stop]
End Enum
