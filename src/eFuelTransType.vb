''' <summary>
''' Fuel transaction kinds: Bowser is 1 and Purchase is 2.
''' </summary>
Public Enum eFuelTransType
    Bowser = 1
    Purchase
End Enum
