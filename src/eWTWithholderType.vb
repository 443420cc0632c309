''' <summary>
''' The withholder on a withholding tax form (cls_WTFormPrintDetail.WithholderType): this company.
''' </summary>
Public Enum eWTWithholderType
    me_company = 1
End Enum
