''' <summary>
''' Thai withholding-tax (PND) forms.
''' </summary>
Public Enum ePNDForm
    PNDForm1a = 1
    PNDForm1aEx = 2
    PNDForm2 = 3
    PNDForm2a = 4
    PNDForm3 = 5
    PNDForm3a = 6
    PNDForm53 = 7
End Enum
