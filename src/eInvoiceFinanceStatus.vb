''' <summary>
''' Invoice finance states: Saved is 1, Updated 2 and Sent 3.
''' </summary>
Public Enum eInvoiceFinanceStatus
    Saved = 1
    Updated
    Sent
End Enum
