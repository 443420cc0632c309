Imports CentralHandlerLibrary
Imports System.Reflection
Imports System.Web
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO
Imports SystemPublicInterface

''' <summary>
''' Reads a disk file into a cls_FileStructure and writes one back. Errors go to the
''' connection's handler and are never thrown to the caller.
''' </summary>
Public Class clsFile
    Implements IDisposable

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' This class holds no resources, so this only records that Dispose has run; repeat calls
    ''' change nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region " Public Methods "

    ''' <summary>
    ''' This function takes in the file path and filename, the structure needed to be populated and returns
    ''' the structure with the file contents populated.
    ''' </summary>
    ''' <param name="sFullPathFileName">The Local full path and filename</param>
    ''' <returns>Returns the filled structure. An empty structure if file has not been found.</returns>
    Public Shared Function GetLocalFile(ByVal sFullPathFileName As String, ByVal typConnection As clsConnectionVars) As cls_FileStructure
        'NOTE TO DEVELOPERS: the file Structure returns here must not, under NO circumstances contain anything other than actual FILE content.
        '                    If it is to be used in a future zipping a check is done to see if the content length is greater than Zero. If you
        '                    append anything, even just the filename (therefore making the Structure's content larger than zero), will cause problems
        '                    during the zip.
        Dim fsFileStructure As New cls_FileStructure
        Try
            ' An empty path or a missing file is not an error; the structure comes back with
            ' its default values, so callers test its content rather than catching anything.
            If sFullPathFileName <> "" Then
                If System.IO.File.Exists(sFullPathFileName) Then
                    With fsFileStructure
                        ' FileShare.Read lets other readers open the file at the same time,
                        ' but writers are refused while it is open.
                        Using fileset As New System.IO.FileStream(sFullPathFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                            Using bBinary As New System.IO.BinaryReader(fileset)
                                ' VB array bounds are inclusive, hence Length - 1: a 10-byte
                                ' file gives ByteFile(9), which is ten elements, and an empty
                                ' file gives ByteFile(-1), an empty array. A file over
                                ' Integer.MaxValue bytes makes CInt throw, which ends in the
                                ' Catch.
                                Dim ByteFile(CInt(fileset.Length - 1)) As Byte
                                bBinary.Read(ByteFile, 0, CType(fileset.Length, Integer)) ' Chunk File to bytes
                                bBinary.Close()
                                fileset.Close()
                                .FileContent = ByteFile
                                .Filename = System.IO.Path.GetFileName(sFullPathFileName)
                                ' GetFullPath is given the whole file name, so
                                ' DirectoryFullPath holds the folder plus the file name, not
                                ' the folder alone.
                                .DirectoryFullPath = System.IO.Path.GetFullPath(sFullPathFileName)
                                ByteFile = Nothing
                            End Using
                        End Using
                    End With
                End If
            End If
        Catch ex As Exception
            ' After a failure the structure is still returned, filled as far as it got.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return fsFileStructure
    End Function

    ''' <summary>
    ''' This function writes a file into the requested directory from a given structure.
    ''' </summary>
    ''' <param name="typFile">A populated file structure</param>
    ''' <param name="sLocalPathAndName">the location to save the file.</param>
    ''' <returns>True if the file is saved successfully</returns>
    Public Shared Function SaveToLocalDisk(ByVal typFile As cls_FileStructure, ByVal sLocalPathAndName As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSaved As Boolean = False
        Try
            ' An empty path saves nothing and returns False. A Nothing path throws here and is
            ' reported by the Catch.
            If sLocalPathAndName.Length >= 1 Then
                ' FileMode.Create replaces any existing file at this path and truncates it to
                ' zero length first.
                Using FSTemp As New FileStream(sLocalPathAndName, FileMode.Create)
                    Using BWTemp As New BinaryWriter(FSTemp)
                        ' Content is written only when the structure has a file name; without one, an
                        ' empty file is still created and the function returns True.
                        If typFile.Filename.Length > 0 Then
                            BWTemp.Write(typFile.FileContent)
                        End If
                        BWTemp.Close()
                        FSTemp.Close()
                    End Using
                End Using
                ' True means only that the file was created and closed without an exception.
                bSaved = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSaved
    End Function

#End Region

End Class
