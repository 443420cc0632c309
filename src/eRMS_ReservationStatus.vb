''' <summary>
''' Status of a reservation.
''' </summary>
Public Enum eRMS_ReservationStatus
    Active = 1
    SignedOut = 2
    Cancelled = 3
End Enum
