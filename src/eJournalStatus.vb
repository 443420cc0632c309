''' <summary>
''' Journal states run from Entered at 0 to Distributed at 3, then Imported is pinned at 4.
''' </summary>
Public Enum eJournalStatus
    Entered = 0
    Cancelled
    Updated
    Distributed
    Imported = 4
End Enum
