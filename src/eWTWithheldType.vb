''' <summary>
''' The payee on a withholding tax form (cls_WTFormPrintDetail.WithheldType).
''' </summary>
Public Enum eWTWithheldType
    Individual = 1
    Other_than_Individual = 2
End Enum
