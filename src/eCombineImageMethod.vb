''' <summary>
''' Image combine methods. Unknown, at 0, is the default, and Replace is 3.
''' </summary>
Public Enum eCombineImageMethod
    Unknown = 0
    Horizontal = 1
    Vertical = 2
    Replace = 3
End Enum
