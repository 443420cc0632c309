''' <summary>
''' Bank choices. None, at 0, is the default, and the banks are numbered 1 to 6.
''' </summary>
Public Enum eBankType
    None = 0
    CBA = 1
    ANZ = 2
    WBC = 3
    NAB = 4
    StGeorge = 5
    BendigoBank = 6
End Enum
