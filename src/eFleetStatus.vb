''' <summary>
''' Fleet states: Purchase 0 to Repair 4, then Stolen 6, Retired 8 and Sold 9. Values 5 and 7 have
''' no name.
''' </summary>
Public Enum eFleetStatus
    Purchase
    Available
    Reserved
    Unavailable
    Repair
    Stolen = 6
    Retired = 8
    Sold
End Enum
