''' <summary>
''' Cheque states numbered from Available at 1 to Cancelled at 5.
''' </summary>
Public Enum eChequeStatus
    Available = 1
    Reserved
    Used
    Void
    Cancelled
End Enum
