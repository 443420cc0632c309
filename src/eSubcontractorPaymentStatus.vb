''' <summary>
''' Status of a subcontractor payment.
''' </summary>
Public Enum eSubcontractorPaymentStatus
    Entered = 1
    Cancelled = 2
End Enum
