''' <summary>
''' Thai withholding-tax (PND) type.
''' </summary>
Public Enum ePNDType
    None = 0
End Enum
