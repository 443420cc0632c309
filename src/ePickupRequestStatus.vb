''' <summary>
''' Status of a pickup request.
''' </summary>
Public Enum ePickupRequestStatus
    Undefined = 0
End Enum
