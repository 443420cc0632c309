''' <summary>
''' Consignment date fields, zero-based, from ConsignmentDate at 0 to PODDate at 3.
''' </summary>
Public Enum eConsignDateNames
    ConsignmentDate = 0
    PickUpDate
    DeliveredDate
    PODDate
End Enum
