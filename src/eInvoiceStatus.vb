''' <summary>
''' Invoice states, zero-based, from Entered at 0 to Reserved at 4.
''' </summary>
Public Enum eInvoiceStatus
    Entered = 0
    Updated
    Distributed
    Cancelled
    Reserved
End Enum
