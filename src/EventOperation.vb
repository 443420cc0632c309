''' <summary>
''' Event operations: Encode is 0, Decode 1 and CRC32 3. No member has the value 2.
''' </summary>
Public Enum EventOperation
    Encode = 0
    Decode = 1
    CRC32 = 3
End Enum
