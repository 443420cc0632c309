Imports System.IO
Imports System.Net

#Region "clsDTFTP"

''' <summary>
''' FTP steps of a data transfer job, through System.Net's FtpWebRequest. The server is the
''' action's IPAddress and PortNo, signed in with its Username and Password, over TLS when
''' UseSSLEncryption is 1. The source side of a step is SourceDirectory and SourceFile, the
''' target side TargetDirectory and TargetFile; a blank or "*" file name takes every file. Upload
''' and Download write one line per file into _sLog.
''' </summary>
Public Class clsDTFTP

    Public Shared _sLog As String = ""

    ''' <summary>
    ''' Sends the local files to the server. Without bSaveFile the local file is removed once it
    ''' is sent (the file is moved); with it the local file is kept.
    ''' </summary>
    Public Shared Function Upload(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action, ByVal bSaveFile As Boolean) As Boolean
        _sLog = ""
        Return RunStep(typConnection, "Upload", True, Function()
            With typAction
                Dim sPattern As String = FilePattern(.SourceFile)
                If Not Directory.Exists(.SourceDirectory) Then Return False
                For Each sLocalFile As String In Directory.GetFiles(.SourceDirectory)
                    Dim sName As String = Path.GetFileName(sLocalFile)
                    If Not (sName Like sPattern) Then Continue For
                    Dim sTargetName As String = If(sPattern = .SourceFile AndAlso .TargetFile.Trim <> "" AndAlso .TargetFile.IndexOf("*") < 0, .TargetFile.Trim, sName)
                    Dim req As FtpWebRequest = NewRequest(typAction, .TargetDirectory, sTargetName, WebRequestMethods.Ftp.UploadFile)
                    Using stmIn As Stream = File.OpenRead(sLocalFile), stmOut As Stream = req.GetRequestStream()
                        stmIn.CopyTo(stmOut)
                    End Using
                    req.GetResponse().Close()
                    _sLog &= "Uploaded " & sName & vbNewLine
                    If Not bSaveFile Then File.Delete(sLocalFile)
                Next
            End With
            Return True
        End Function)
    End Function

    ''' <summary>
    ''' Fetches the server's files into the local target folder (created when missing). With
    ''' bRemoveFile each file is deleted on the server once it is fetched.
    ''' </summary>
    Public Shared Function Download(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action, ByVal bRemoveFile As Boolean) As Boolean
        _sLog = ""
        Return RunStep(typConnection, "Download", True, Function()
            With typAction
                If Not Directory.Exists(.TargetDirectory) Then Directory.CreateDirectory(.TargetDirectory)
                For Each sName As String In RemoteFiles(typAction, .SourceDirectory, .SourceFile)
                    Dim sTargetName As String = If(.SourceFile.IndexOf("*") < 0 AndAlso .TargetFile.Trim <> "" AndAlso .TargetFile.IndexOf("*") < 0, .TargetFile.Trim, sName)
                    Dim req As FtpWebRequest = NewRequest(typAction, .SourceDirectory, sName, WebRequestMethods.Ftp.DownloadFile)
                    Using resp As WebResponse = req.GetResponse(), stmIn As Stream = resp.GetResponseStream(), stmOut As Stream = File.Create(Path.Combine(.TargetDirectory, sTargetName))
                        stmIn.CopyTo(stmOut)
                    End Using
                    _sLog &= "Downloaded " & sName & vbNewLine
                    If bRemoveFile Then Run(typAction, .SourceDirectory, sName, WebRequestMethods.Ftp.DeleteFile)
                Next
            End With
            Return True
        End Function)
    End Function

    ''' <summary>Deletes the source files on the server.</summary>
    Public Shared Function File_Delete(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Return RunStep(typConnection, "File_Delete", False, Function()
            With typAction
                For Each sName As String In RemoteFiles(typAction, .SourceDirectory, .SourceFile)
                    Run(typAction, .SourceDirectory, sName, WebRequestMethods.Ftp.DeleteFile)
                Next
            End With
            Return True
        End Function)
    End Function

    ''' <summary>Moves the source files on the server into the target folder (a single file may take TargetFile as its new name).</summary>
    Public Shared Function File_Move(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Return RunStep(typConnection, "File_Move", False, Function()
            With typAction
                For Each sName As String In RemoteFiles(typAction, .SourceDirectory, .SourceFile)
                    Dim sTargetName As String = If(.SourceFile.IndexOf("*") < 0 AndAlso .TargetFile.Trim <> "" AndAlso .TargetFile.IndexOf("*") < 0, .TargetFile.Trim, sName)
                    Dim req As FtpWebRequest = NewRequest(typAction, .SourceDirectory, sName, WebRequestMethods.Ftp.Rename)
                    req.RenameTo = RemotePath(.TargetDirectory, sTargetName)
                    req.GetResponse().Close()
                Next
            End With
            Return True
        End Function)
    End Function

    ''' <summary>Creates the target folder on the server, with any missing parent folders.</summary>
    Public Shared Function Folder_Create(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Return RunStep(typConnection, "Folder_Create", False, Function()
            Dim sSoFar As String = ""
            For Each sPart As String In Split(typAction.TargetDirectory.Replace("\", "/"), "/")
                If sPart.Trim = "" Then Continue For
                sSoFar &= "/" & sPart.Trim
                Try
                    Run(typAction, sSoFar, "", WebRequestMethods.Ftp.MakeDirectory)
                Catch ex As WebException
                    ' A folder that already exists is answered with an error; the next level goes on.
                End Try
            Next
            Return sSoFar <> ""
        End Function)
    End Function

    ''' <summary>Deletes the target folder on the server, with the files in it.</summary>
    Public Shared Function Folder_Delete(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Return RunStep(typConnection, "Folder_Delete", False, Function()
            With typAction
                For Each sName As String In RemoteFiles(typAction, .TargetDirectory, "")
                    Run(typAction, .TargetDirectory, sName, WebRequestMethods.Ftp.DeleteFile)
                Next
                Run(typAction, .TargetDirectory, "", WebRequestMethods.Ftp.RemoveDirectory)
            End With
            Return True
        End Function)
    End Function

    ''' <summary>Moves (renames) the source folder on the server to the target folder.</summary>
    Public Shared Function Folder_Move(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Return RunStep(typConnection, "Folder_Move", False, Function()
            With typAction
                Dim req As FtpWebRequest = NewRequest(typAction, .SourceDirectory, "", WebRequestMethods.Ftp.Rename)
                req.RenameTo = RemotePath(.TargetDirectory, "")
                req.GetResponse().Close()
            End With
            Return True
        End Function)
    End Function

    ''' <summary>
    ''' Runs one step: its own result, or False (reported under sMethodName, and with bLogError
    ''' added to _sLog) when it fails.
    ''' </summary>
    Friend Shared Function RunStep(ByVal typConnection As clsConnectionVars, ByVal sMethodName As String, ByVal bLogError As Boolean, ByVal fnStep As Func(Of Boolean)) As Boolean
        Try
            Return fnStep()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(sMethodName, ex, MsgBoxStyle.Critical)
            If bLogError Then _sLog &= ex.Message
        End Try
        Return False
    End Function

    ''' <summary>A blank file name or "*.*" matches every file; any other name is a Like pattern.</summary>
    Friend Shared Function FilePattern(ByVal sFile As String) As String
        sFile = sFile.Trim
        If sFile = "" OrElse sFile = "*.*" Then Return "*"
        Return sFile
    End Function

    ''' <summary>The names of the files in a server folder that match the file pattern.</summary>
    Private Shared Function RemoteFiles(ByVal typAction As cls_DT_Action, ByVal sDirectory As String, ByVal sFile As String) As List(Of String)
        Dim lstFiles As New List(Of String)
        Dim sPattern As String = FilePattern(sFile)
        If sPattern.IndexOf("*") < 0 AndAlso sPattern.IndexOf("?") < 0 Then
            lstFiles.Add(sPattern)
            Return lstFiles
        End If
        Dim req As FtpWebRequest = NewRequest(typAction, sDirectory, "", WebRequestMethods.Ftp.ListDirectory)
        Using resp As WebResponse = req.GetResponse(), rdr As New StreamReader(resp.GetResponseStream())
            Do
                Dim sLine As String = rdr.ReadLine()
                If sLine Is Nothing Then Exit Do
                Dim sName As String = sLine.Trim.Replace("\", "/")
                If sName.Contains("/") Then sName = sName.Substring(sName.LastIndexOf("/") + 1)
                If sName <> "" AndAlso sName <> "." AndAlso sName <> ".." AndAlso sName Like sPattern Then lstFiles.Add(sName)
            Loop
        End Using
        Return lstFiles
    End Function

    Private Shared Sub Run(ByVal typAction As cls_DT_Action, ByVal sDirectory As String, ByVal sFile As String, ByVal sMethod As String)
        NewRequest(typAction, sDirectory, sFile, sMethod).GetResponse().Close()
    End Sub

    ''' <summary>The path of a file or folder on the server, from its root.</summary>
    Private Shared Function RemotePath(ByVal sDirectory As String, ByVal sFile As String) As String
        Dim sPath As String = "/" & sDirectory.Replace("\", "/").Trim("/"c)
        If sFile <> "" Then sPath = sPath.TrimEnd("/"c) & "/" & sFile
        Return sPath
    End Function

    Private Shared Function NewRequest(ByVal typAction As cls_DT_Action, ByVal sDirectory As String, ByVal sFile As String, ByVal sMethod As String) As FtpWebRequest
        With typAction
            Dim sUri As String = "ftp://" & .IPAddress.Trim & If(.PortNo > 0, ":" & .PortNo, "") & RemotePath(sDirectory, sFile)
            Dim req As FtpWebRequest = CType(WebRequest.Create(sUri), FtpWebRequest)
            req.Method = sMethod
            req.Credentials = New NetworkCredential(.Username, .Password)
            req.EnableSsl = (.UseSSLEncryption = 1)
            req.UseBinary = True
            req.UsePassive = True
            Return req
        End With
    End Function

End Class

#End Region
