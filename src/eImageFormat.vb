''' <summary>
''' Image formats numbered from Gif at 1 to Png at 5. A value of 0 matches no member.
''' </summary>
Public Enum eImageFormat
    Gif = 1
    Tiff
    Jpeg
    Bmp
    Png
End Enum
