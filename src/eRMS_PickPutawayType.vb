''' <summary>
''' What a records-management pick or putaway serves.
''' </summary>
Public Enum eRMS_PickPutawayType
    Reservation = 1
    Putaway = 2
    Transfer = 3
End Enum
