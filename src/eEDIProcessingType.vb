Public Enum eEDIProcessingType
    ''' <summary>
    ''' StockMovement is the only member, so a default value of 0 matches no member.
    ''' </summary>
    StockMovement = 1
    ''' <summary>No type: rejected before an EDI_ProcessingLog row is written.</summary>
    Unknown = 0
End Enum
