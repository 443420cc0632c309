''' <summary>
''' Holds an export's type, path, filename and dialog flag (on by default).
''' </summary>
Public Class cls_ExportFileInfo

#Region " Class Variables "
    Public Export_Type As EnumEmailAndExportType
    Public Path As String = ""
    Public Filename As String = ""
    Public ShowSaveAsDialog As Boolean = True

#End Region

End Class
