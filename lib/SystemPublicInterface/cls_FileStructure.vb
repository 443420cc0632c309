''' <summary>
''' A file as the server interface hands it over: its name, the directory it lives in and its
''' bytes.
''' </summary>
Public Class cls_FileStructure
    Public Filename As String = ""
    Public DirectoryFullPath As String = ""
    Public FileContent As Byte()
End Class
