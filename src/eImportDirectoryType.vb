''' <summary>
''' Import directory kinds. Only Consignment, at value 1, is defined.
''' </summary>
Public Enum eImportDirectoryType
    Consignment = 1
End Enum
