Public Enum eEDIProcessingType
    ''' <summary>
    ''' StockMovement is the only member, so a default value of 0 matches no member.
    ''' </summary>
    StockMovement = 1
End Enum
