' Stands in for the application server that the handler holds as its ServerInterface: the files
' saved on it are kept in memory; the other questions it answers are not asked by the tests.

''' <summary>A file server in memory for the jobs that keep files on the application server.</summary>
Public Class FileServerStandIn
    Implements SystemPublicInterface.iPublicInterface

    ''' <summary>The files saved, in order.</summary>
    Public ReadOnly Property SavedFiles As New List(Of SystemPublicInterface.cls_FileStructure)

    Public Function GetFile(ByVal sPath As String) As SystemPublicInterface.cls_FileStructure Implements SystemPublicInterface.iPublicInterface.GetFile
        Return SavedFiles.LastOrDefault(Function(typFile) Path.Combine(typFile.DirectoryFullPath, typFile.Filename) = sPath)
    End Function

    Public Function SaveFile(ByVal typFile As SystemPublicInterface.cls_FileStructure) As Boolean Implements SystemPublicInterface.iPublicInterface.SaveFile
        SavedFiles.Add(typFile)
        Return True
    End Function

    Public Function DeleteFile(ByVal sPath As String) As Boolean Implements SystemPublicInterface.iPublicInterface.DeleteFile
        Return True
    End Function

    Public Function GetDocumentStorage(ByVal lDocStorageID As Long, ByVal lUserID As Long, ByVal sDatabaseCode As String) As SystemPublicInterface.cls_FileStructure Implements SystemPublicInterface.iPublicInterface.GetDocumentStorage
        Return Nothing
    End Function

    Public Function GetErrorMessage() As String Implements SystemPublicInterface.iPublicInterface.GetErrorMessage
        Return ""
    End Function

    Public Function IsOkClosePeriod(ByVal sDatabaseCode As String, ByVal sGLPeriod As String) As SystemPublicInterface.cls_IsOkToClosePeriod_Result Implements SystemPublicInterface.iPublicInterface.IsOkClosePeriod
        Return Nothing
    End Function

End Class
