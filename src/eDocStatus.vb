''' <summary>
''' Document states, implicitly numbered from NewDoc at 1 to Obsolete at 5.
''' </summary>
Public Enum eDocStatus
    NewDoc = 1
    Incomplete
    Complete
    Outdated
    Obsolete
End Enum
