''' <summary>
''' BAS category codes. Each G-code is pinned to its own number (G07 is 7, G18 is 18), then W01
''' onward continue implicitly from 19.
''' </summary>
Public Enum eBASCategories
    G01 = 1
    G02
    G03
    G04
    G07 = 7
    G10 = 10
    G11
    G13 = 13
    G14
    G15
    G18 = 18
    W01
    W02
    W03
    W04
    _01C
    _01D
    _01E
    _01F
    _01G
    _05A
    _05B
    _06A
    _06B
    _007
    _07C
    _07D
End Enum
