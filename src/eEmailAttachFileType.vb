''' <summary>
''' Attachment file kinds. None is 0, and PDF to HTML run 1 to 12.
''' </summary>
Public Enum eEmailAttachFileType

    None = 0

    PDF = 1
    JPG = 2
    TIF = 3
    BMP = 4
    GIF = 5
    PNG = 6

    CSV = 7

    TXT = 8

    RTF = 9

    XLS = 10
    XLSX = 11

    HTML = 12

End Enum
