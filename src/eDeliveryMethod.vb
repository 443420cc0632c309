''' <summary>
''' Delivery methods use the powers of two 1, 2, 4 and 8, although the enum is not marked Flags.
''' </summary>
Public Enum eDeliveryMethod
    Print = 1
    EDI = 2
    Email = 4
    Email_Print = 8
End Enum
