''' <summary>
''' Form modifier contexts: None is 0, the default, and POS is 1.
''' </summary>
Public Enum eFormModifierContext
    None = 0
    POS
End Enum
