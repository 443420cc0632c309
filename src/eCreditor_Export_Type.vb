''' <summary>
''' Creditor export kinds: LocalSub is 0 and Linehaul is 1.
''' </summary>
Public Enum eCreditor_Export_Type
    LocalSub = 0
    Linehaul
End Enum
