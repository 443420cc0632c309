''' <summary>
''' Journal review states numbered from Cancelled at 0 to Correcting_Posted at 7.
''' </summary>
Public Enum eJournalReviewProcessStatus
    Cancelled = 0
    Entered
    Approved
    Posted
    Imported
    Corrected
    Correcting
    Correcting_Posted
End Enum
