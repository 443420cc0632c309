''' <summary>
''' Status of a transport container.
''' </summary>
Public Enum eTMSContainerStatus
    Proposed = 1
    Departed = 2
    InTransit = 3
    Arrived = 4
End Enum
