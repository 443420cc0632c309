''' <summary>
''' Attention states: Open is 0, the unset default, and Closed is 1.
''' </summary>
Public Enum cls_Attention_Status
    Open = 0
    Closed = 1
End Enum
