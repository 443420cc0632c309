''' <summary>
''' Signature image reference owners. Only SalesOrder, at 1, is defined, so a value of 0 matches no
''' member.
''' </summary>
Public Enum EnumSignatureImageReferenceType
    SalesOrder = 1
End Enum
