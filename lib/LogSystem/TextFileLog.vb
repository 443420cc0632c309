''' <summary>
''' Appends lines of text to a log file. The path given names the file; a folder (an existing one,
''' or a path ending in a separator) gets a file named Log.txt inside it, and an empty path means
''' Log.txt in the application's folder. Each line starts with the time it was written.
''' </summary>
Public Class TextFileLog

    Private ReadOnly _sFileName As String
    Private Shared ReadOnly _objLock As New Object

    Public Sub New(ByVal sPath As String)
        If String.IsNullOrEmpty(sPath) Then sPath = AppDomain.CurrentDomain.BaseDirectory
        If Directory.Exists(sPath) OrElse sPath.EndsWith(Path.DirectorySeparatorChar) OrElse sPath.EndsWith(Path.AltDirectorySeparatorChar) Then
            sPath = Path.Combine(sPath, "Log.txt")
        ElseIf Not Path.IsPathRooted(sPath) Then
            sPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sPath)
        End If
        _sFileName = sPath
    End Sub

    Public Sub WriteLog(ByVal sData As String)
        SyncLock _objLock
            Dim sFolder As String = Path.GetDirectoryName(_sFileName)
            If sFolder <> "" AndAlso Not Directory.Exists(sFolder) Then Directory.CreateDirectory(sFolder)
            File.AppendAllText(_sFileName, Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & sData & Environment.NewLine)
        End SyncLock
    End Sub

End Class
