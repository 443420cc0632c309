''' <summary>
''' Import mapping kinds. The EDI codes start at 1001 and IMP_Debtor is 2001.
''' </summary>
Public Enum eImportMappingType
    EDI_SenderReceiver = 1001
    EDI_Debtor = 1002
    IMP_Debtor = 2001
End Enum
