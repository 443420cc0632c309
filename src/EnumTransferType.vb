''' <summary>
''' Transfer destinations, zero-based, from Local_PC at 0 to GoogleDrive at 6. FTP is bracketed.
''' </summary>
Public Enum EnumTransferType
    Local_PC = 0
    [FTP]
    WindowsNetwork
    Email
    WebServices
    Dropbox
    GoogleDrive
End Enum
