''' <summary>
''' Validation trigger events. Only Save, at value 1, exists.
''' </summary>
Public Enum eFieldValidationEvent
    Save = 1
End Enum
