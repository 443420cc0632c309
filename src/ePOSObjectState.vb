''' <summary>
''' Change state of a point-of-sale object.
''' </summary>
Public Enum ePOSObjectState
    NoChange = 0
    Insert = 1
    Update = 2
    Delete = 3
End Enum
