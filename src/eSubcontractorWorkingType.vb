''' <summary>
''' Work a subcontractor does.
''' </summary>
Public Enum eSubcontractorWorkingType
    Pickup = 1
    Delivery = 2
End Enum
