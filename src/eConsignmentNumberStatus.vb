''' <summary>
''' Consignment number states: Available is 1, Used 2 and Cancelled 3.
''' </summary>
Public Enum eConsignmentNumberStatus
    Available = 1
    Used = 2
    Cancelled = 3
End Enum
