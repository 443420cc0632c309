''' <summary>
''' Layout of a withholding tax form (NumField1 of its format parameter).
''' </summary>
Public Enum eWTFormType
    Portrait = 1
    Portrait_WBreaks = 2
    Landscape = 3
    Landscape_WBreaks = 4
End Enum
