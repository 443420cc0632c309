''' <summary>
''' Moves mail from a POP3 server into files on disk and pulls attachments out of saved message
''' files. GetEmail and GetEmail_SSL connect with the host, credentials and port held on the action.
''' They write each message as a text file into the target directory and delete it from the server,
''' returning True when the mailbox is emptied without an error. The public ExtractAttachment takes
''' one named file or all files matching a wildcard and hands each to the private overload, which
''' reads the text and calls ProcessAttachment; that method uses GetAttachmentEncoding and
''' SaveAttachment to decode and write each part. ExtractAttachment2 does the same job through a CDO
''' message object instead of text search, and errors throughout are reported through the
''' connection's handler, several catch blocks also leaving the message in the shared _sLog.
''' </summary>
Public Class clsDTEmail
    ''' <summary>
    ''' Shared across all calls. This class only ever assigns it an exception message, so it holds
    ''' the most recent failure from the methods that set it, not a running log.
    ''' </summary>
    Public Shared _sLog As String = ""
    Public Shared Function SendEmail(typConnection As clsConnectionVars, typAction As cls_DT_Action) As Boolean
        Dim bResult As Boolean = False

        Return bResult
    End Function

    Public Shared Function GetEmail(typConnection As clsConnectionVars, typAction As cls_DT_Action) As Boolean
        Dim bResult As Boolean = False

        Try

            ' Created outside the inner Try so that the Disconnect attempt below still runs after
            ' a failure during connect or download.
            Dim pop3Client As New CentralHandlerLibrary.Pop3Mail

            Try
                With typAction

                    pop3Client.Connect(.IPAddress, .Username, .Password, .PortNo)

                    ' An empty mailbox counts as success. Exit Try skips the folder setup and goes
                    ' straight to the Disconnect block.
                    If pop3Client.List().Count < 1 Then
                        bResult = True
                        Exit Try
                    End If

                    Dim sTargetFilePathAndName As String = ""
                    Dim sTargetFilename As String = ""

                    ' Trimming here, and adding the trailing backslash below, write back into the
                    ' action object, so the caller sees the normalized values afterwards.
                    .TargetFile = .TargetFile.Trim
                    .TargetDirectory = .TargetDirectory.Trim

                    If Not IO.Directory.Exists(.TargetDirectory) Then
                        IO.Directory.CreateDirectory(.TargetDirectory)
                    End If

                    If Not .TargetDirectory.EndsWith("\") Then
                        .TargetDirectory &= "\"
                    End If

                    Dim sFileExtension As String = ".eml"
                    ' The extension is taken from TargetFile. "mail.txt" gives ".txt", while
                    ' "mail." or "mail" keep the default ".eml". The rest of TargetFile is not
                    ' used in the saved names.
                    Dim iDotPos As Integer = .TargetFile.LastIndexOf(".")
                    If iDotPos >= 0 And Not .TargetFile.EndsWith(".") Then
                        sFileExtension = .TargetFile.Substring(iDotPos)
                    End If


                    ' List() is queried again on every pass and entry 0 is taken, so the loop ends
                    ' only when Delete makes the list shrink. Each message is written to disk
                    ' before it is deleted from the server.
                    While pop3Client.List().Count() > 0
                        Dim head As CentralHandlerLibrary.Pop3Mail.Pop3Message = CType(pop3Client.List()(0), CentralHandlerLibrary.Pop3Mail.Pop3Message)

                        Dim msg As CentralHandlerLibrary.Pop3Mail.Pop3Message = pop3Client.Retrieve(head)

                        ' Save the message to a file.
                        sTargetFilename = msg.number.ToString("000000000000") & "." & Guid.NewGuid.ToString & sFileExtension
                        ' Names join the zero-padded message number and a new GUID; for example,
                        ' number 42 gives "000000000042.<guid>.eml", so a number seen again in a
                        ' later run does not overwrite an earlier file.
                        sTargetFilePathAndName = typAction.TargetDirectory & sTargetFilename
                        Dim s As New IO.StreamWriter(sTargetFilePathAndName)
                        s.Write(msg.message)
                        s.Close()
                        pop3Client.Delete(head)
                        msg = Nothing

                    End While

                End With
                ' Reached only when every message has been saved and deleted; any exception above
                ' leaves bResult False.
                bResult = True
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            ' Disconnect has its own Try, so a failure there is reported without changing the
            ' result already decided.
            Try
                pop3Client.Disconnect()
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    Public Shared Function GetEmail_SSL(typConnection As clsConnectionVars, typAction As cls_DT_Action) As Boolean
        Dim bResult As Boolean = False

        Try
            Dim pop3Client As New CentralHandlerLibrary.POP3

            Try
                With typAction

                    ' The SSL argument is the Boolean result of comparing UseSSLEncryption with 1,
                    ' so any other value passes False.
                    pop3Client.Connect(.IPAddress, .Username, .Password, .PortNo, .UseSSLEncryption = 1)

                    If pop3Client.List().Count < 1 Then
                        bResult = True
                        Exit Try
                    End If

                    Dim sTargetFilePathAndName As String = ""
                    Dim sTargetFilename As String = ""

                    .TargetFile = .TargetFile.Trim
                    .TargetDirectory = .TargetDirectory.Trim

                    If Not IO.Directory.Exists(.TargetDirectory) Then
                        IO.Directory.CreateDirectory(.TargetDirectory)
                    End If

                    If Not .TargetDirectory.EndsWith("\") Then
                        .TargetDirectory &= "\"
                    End If

                    Dim sFileExtension As String = ".eml"
                    Dim iDotPos As Integer = .TargetFile.LastIndexOf(".")
                    If iDotPos >= 0 And Not .TargetFile.EndsWith(".") Then
                        sFileExtension = .TargetFile.Substring(iDotPos)
                    End If

                    While pop3Client.List().Count() > 0
                        Dim head As CentralHandlerLibrary.POP3Message = CType(pop3Client.List()(0), CentralHandlerLibrary.POP3Message)

                        Dim msg As CentralHandlerLibrary.POP3Message = pop3Client.Retrieve(head)

                        ' Save the message to a file.
                        sTargetFilename = msg.MailID.ToString("000000000000") & "." & Guid.NewGuid.ToString & sFileExtension
                        ' Same naming scheme as GetEmail, with MailID supplying the padded number.
                        sTargetFilePathAndName = typAction.TargetDirectory & sTargetFilename
                        Dim s As New IO.StreamWriter(sTargetFilePathAndName)
                        s.Write(msg.Message)
                        s.Close()
                        pop3Client.Delete(head)
                        msg = Nothing

                    End While

                End With
                bResult = True
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                ' Unlike GetEmail, this method also leaves failures in _sLog.
                _sLog = ex.Message
            End Try

            Try
                pop3Client.Disconnect()
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            _sLog = ex.Message
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Returns the lowercase Content-Transfer-Encoding value that applies to the attachment marker
    ''' at the given index, or an empty string when none is found or an error is reported.
    ''' </summary>
    Private Shared Function GetAttachmentEncoding(typConnection As clsConnectionVars, ByRef sFileContent As String, _
                                                  iAttachmentIdentifierIndex As Integer) As String
        Dim sResult As String = ""

        Try
            Dim iStart As Integer
            Dim iEnd As Integer
            Dim sSearch As String

            ' Encoding could be stated thousands of chars before attachment start index.
            sSearch = "Content-Transfer-Encoding: "
            ' The search window ends 500 characters past the marker, and LastIndexOf takes the
            ' nearest header before that point, which can be the part's own header just after the
            ' marker. For "Content-Transfer-Encoding: base64" followed by CR, the result is
            ' "base64".
            iStart = sFileContent.Substring(0, Math.Min(iAttachmentIdentifierIndex + 500, sFileContent.Length)).LastIndexOf(sSearch)
            If iStart < 0 Then Exit Try
            iStart = iStart + sSearch.Length

            If iStart < 0 Then Exit Try
            ' The value runs up to the next carriage return. With no CR after it, IndexOf gives -1
            ' and the method returns an empty string, which SaveAttachment handles in its default
            ' case.
            iEnd = sFileContent.IndexOf(vbCr, iStart)
            If iEnd <= iStart Then Exit Try

            sResult = sFileContent.Substring(iStart, iEnd - iStart).ToLower
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult
    End Function

    ' This function recursively calls itself if more than one attachment is contained withing the message.
    Private Shared Function ProcessAttachment(typConnection As clsConnectionVars, sAttachmentFolderPath As String, _
                                              ByRef sFileContent As String, iStartIndex As Integer, sSearchText As String) As List(Of String)
        ' Collects full paths of the attachments SaveAttachment wrote from this point onward. A
        ' part that fails to save is left out, but the search still continues past it.
        Dim lResult As New List(Of String)

        Try
            Dim iEndIndex As Integer
            Dim sFileData As String = ""
            Dim sAttachmentFileName As String = ""
            Dim sEncoding As String = ""

            If Not sAttachmentFolderPath.EndsWith("\") Then
                sAttachmentFolderPath &= "\"
            End If

            ' iStartIndex is the position the previous call reached. When no further marker
            ' exists, the recursion ends and an empty list is returned.
            iStartIndex = sFileContent.IndexOf(sSearchText, iStartIndex)
            If iStartIndex < 0 Then Exit Try

            ' The encoding is looked up from the marker position, before the index moves past it.
            sEncoding = GetAttachmentEncoding(typConnection, sFileContent, iStartIndex)

            iStartIndex += sSearchText.Length

            ' Filename
            iStartIndex = sFileContent.IndexOf("filename=""", iStartIndex)
            If iStartIndex < 0 Then Exit Try
            iStartIndex += "filename=""".Length
            iEndIndex = sFileContent.IndexOf("""", iStartIndex)
            If iEndIndex <= iStartIndex Then Exit Try
            If iEndIndex = 0 Then Exit Try
            If iStartIndex = 0 Then Exit Try
            sAttachmentFileName = sFileContent.Substring(iStartIndex, iEndIndex - iStartIndex)
            ' Slashes in the quoted name become underscores, so "a/b.pdf" is saved as "a_b.pdf"
            ' inside the folder rather than in a subfolder.
            sAttachmentFileName = sAttachmentFileName.Replace("/", "_")
            sAttachmentFileName = sAttachmentFileName.Replace("\", "_")

            ' Data
            iStartIndex = sFileContent.IndexOf(vbCrLf & vbCrLf, iEndIndex)
            If iStartIndex < 0 Then Exit Try
            iStartIndex += (vbCrLf & vbCrLf).Length
            ' The data starts after the first blank line that follows the file name and ends at
            ' the next blank line. If no blank line follows, IndexOf returns -1, and nothing more
            ' is saved from this part or from later ones.
            iEndIndex = sFileContent.IndexOf(vbCrLf & vbCrLf, iStartIndex)
            If iEndIndex <= iStartIndex Then Exit Try
            If iEndIndex = 0 Then Exit Try
            If iStartIndex = 0 Then Exit Try
            sFileData = sFileContent.Substring(iStartIndex, iEndIndex - iStartIndex)

            If SaveAttachment(typConnection, sAttachmentFolderPath & sAttachmentFileName, sFileData, sEncoding) Then
                lResult.Add(sAttachmentFolderPath & sAttachmentFileName)
            End If

            ' The next call searches from the start of this part's data, so each call handles one
            ' part and the recursion depth equals the number of parts found.
            lResult.AddRange(ProcessAttachment(typConnection, sAttachmentFolderPath, sFileContent, iStartIndex, sSearchText))

        Catch ex As Exception
            _sLog = ex.Message
            ' The message is kept in _sLog and the exception is passed up, which ends extraction
            ' for the whole file in the caller.
            Throw ex
        End Try

        Return lResult
    End Function

    ''' <summary>
    ''' Chooses a decoder by the lowercase encoding name. It returns True only when the file was
    ''' written, or for uuencode when the decoder returned a non-empty string; reported errors give
    ''' False.
    ''' </summary>
    Private Shared Function SaveAttachment(typConnection As clsConnectionVars, sFilePathAndName As String, ByRef sFileContent As String, sEncoding As String) As Boolean
        Dim bResult As Boolean = False

        Try
            Select Case sEncoding.ToLower
                Case "base64"
                    Dim vwriter As IO.FileStream = Nothing
                    Try
                        ' FileMode.Create replaces any existing file of the same name, so when two
                        ' attachments share a name, only the last one is kept.
                        vwriter = New IO.FileStream(sFilePathAndName, IO.FileMode.Create)
                        'writes the file
                        Dim binr As New IO.BinaryWriter(vwriter)
                        ' Convert chars from base-64 to binary
                        binr.Write(Convert.FromBase64String(sFileContent))
                        binr.Close()
                        bResult = True
                    Catch ex As Exception
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                        If vwriter IsNot Nothing Then
                            vwriter.Close()
                        End If
                    End Try

                Case "quoted-printable"
                    Dim twriter As IO.TextWriter = Nothing
                    Try
                        twriter = New IO.StreamWriter(sFilePathAndName)

                        ' Soft line breaks, "=" followed by CRLF, are removed before the text
                        ' reaches the decoder, so wrapped lines join up. The decoded result is
                        ' written as text.
                        twriter.Write(clsDTEmail_QuotedPrintable.Decode(typConnection, sFileContent.Replace("=" & vbCrLf, "").ToCharArray))

                        twriter.Close()
                        bResult = True
                    Catch ex As Exception
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                        If twriter IsNot Nothing Then
                            twriter.Close()
                        End If
                    End Try

                Case "uuencode"
                    Try
                        ' Only the directory of the target path is passed, so the name from the
                        ' filename header is not used in this case.
                        If clsDTEmail_UUEncode.Decode(typConnection, sFileContent.Replace("=" & vbCrLf, "").ToCharArray, _
                                                      IO.Path.GetDirectoryName(sFilePathAndName)) <> "" Then
                            bResult = True
                        End If
                    Catch ex As Exception
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                    End Try

                ' Any other value, including the empty string returned when no encoding header was
                ' found, is handled exactly like quoted-printable.
                Case Else
                    ' Used to be Quoted-Printable into a string anyway text! 6/9/2010
                    Dim twriter As IO.TextWriter = Nothing
                    Try
                        twriter = New IO.StreamWriter(sFilePathAndName)

                        twriter.Write(clsDTEmail_QuotedPrintable.Decode(typConnection, sFileContent.Replace("=" & vbCrLf, "").ToCharArray))

                        twriter.Close()
                        bResult = True
                    Catch ex As Exception
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                        If twriter IsNot Nothing Then
                            twriter.Close()
                        End If
                    End Try
            End Select
        Catch ex As Exception
            _sLog = ex.Message
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Reads the whole saved message as text and makes two full passes over it, first for
    ''' attachment parts and then for inline parts, returning the paths saved by both.
    ''' </summary>
    Private Shared Function ExtractAttachment(typConnection As clsConnectionVars, sFilename As String, sAttachmentFolderPath As String) As List(Of String)
        Dim lResult As New List(Of String)

        Try
            Dim sFileContent As String = ""
            Dim rReader As New IO.StreamReader(sFilename)
            Dim iStartIndex As Integer

            With rReader
                sFileContent = rReader.ReadToEnd
                Dim sSearchText As String = "Content-Disposition: attachment;"

                ' The lines below retrieve attachments into the designated folders based on content disposition

                ' Similar processing is then required for any inline attachments "Content-Disposition: inline;"
                lResult.AddRange(ProcessAttachment(typConnection, sAttachmentFolderPath, sFileContent, iStartIndex, sSearchText))
                sSearchText = "Content-Disposition: inline;"
                ' iStartIndex is never assigned, so both passes start at index 0. A part is picked
                ' up only by the pass whose marker text it carries exactly, including case and the
                ' single space.
                lResult.AddRange(ProcessAttachment(typConnection, sAttachmentFolderPath, sFileContent, iStartIndex, sSearchText))

                .Close()
            End With

        Catch ex As Exception
            _sLog = ex.Message
            Throw ex
        End Try

        Return lResult
    End Function

    ''' <summary>
    ''' Normalizes the action's folders and file pattern, then extracts attachments either from one
    ''' named file or from every file matching a wildcard.
    ''' </summary>
    Public Shared Function ExtractAttachment(typConnection As clsConnectionVars, typAction As cls_DT_Action) As Boolean
        Dim bResult As Boolean = False

        Try
            With typAction
                If Not .SourceDirectory.EndsWith("\") Then
                    .SourceDirectory &= "\"
                End If

                If Not .TargetDirectory.EndsWith("\") Then
                    .TargetDirectory &= "\"
                End If

                ' An empty SourceFile becomes "*.eml", which then takes the wildcard branch below.
                If .SourceFile.Trim = "" Then
                    .SourceFile = "*.eml"
                End If

                If .TargetFile.Trim = "" Then
                    .TargetFile = "*.eml"
                End If

                ' A missing source folder returns False without creating anything.
                If Not IO.Directory.Exists(.SourceDirectory) Then
                    ' Nothing to do!
                    Exit Try
                End If

                If Not IO.Directory.Exists(.TargetDirectory) Then
                    IO.Directory.CreateDirectory(.TargetDirectory)
                End If

                Dim lFileList As New List(Of String)
                Dim sFilename As String

                If .SourceFile.IndexOf("*") >= 0 Then
                    ' Wildcard
                    bResult = True
                    ' Dir with a pattern starts the enumeration, and Dir() with no argument
                    ' continues it. The private overload called inside does not use Dir, so the
                    ' enumeration is not reset.
                    sFilename = Dir(.SourceDirectory & .SourceFile)
                    While sFilename <> ""
                        If sFilename <> "." And sFilename <> ".." Then
                            ExtractAttachment(typConnection, .SourceDirectory & sFilename, .TargetDirectory)
                        End If
                        sFilename = Dir()
                    End While
                Else
                    ' For a single named file, True means at least one attachment was saved.
                    bResult = ExtractAttachment(typConnection, .SourceDirectory & .SourceFile, .TargetDirectory).Count > 0
                End If

            End With
        Catch ex As Exception
            _sLog = ex.Message
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Extracts attachments through a CDO message instead of text search, keeping each attachment's
    ''' own file name. It returns True after all files are done; the first exception stops
    ''' processing and returns False.
    ''' </summary>
    Public Shared Function ExtractAttachment2(typConnection As clsConnectionVars, typAction As cls_DT_Action) As Boolean
        ' Extract attachments
        Try

            Dim sSourceFilename As String = ""
            Dim msg As CDO.Message = New CDO.Message
            Dim vFiles() As String

            'get the file name from the source dir that matches the filter text (or any file if no filter is provided)
            sSourceFilename = CStr(IIf(typAction.SourceFile.Trim = "", "*.*", typAction.SourceFile))

            ' All attachments
            Dim att As CDO.IBodyPart
            Dim str As ADODB.Stream
            ' Trim removes backslashes at both ends before one is appended, so "C:\out\\" becomes
            ' "C:\out\".
            typAction.TargetDirectory = typAction.TargetDirectory.Trim(CChar("\")) & "\"
            ' GetFiles uses the pattern as given, and the default "*.*" takes every file in the
            ' folder.
            vFiles = System.IO.Directory.GetFiles(typAction.SourceDirectory, sSourceFilename)

            For Each sFilePath As String In vFiles
                ' The file is loaded into the message's own stream, and Flush commits it back into
                ' the message so that Attachments reflects this file.
                str = msg.GetStream()
                str.Type = ADODB.StreamTypeEnum.adTypeText
                str.LoadFromFile(sFilePath)
                str.Flush()

                For Each att In msg.Attachments
                    ' GetFileName drops any path from the attachment name. Names that are empty or
                    ' made only of spaces and dots are skipped, and the rest are written into
                    ' TargetDirectory under that name.
                    Dim sAttachmentFileName As String = IO.Path.GetFileName(att.FileName)
                    If sAttachmentFileName IsNot Nothing AndAlso sAttachmentFileName.Trim(" "c, "."c) <> "" Then
                        att.SaveToFile(typAction.TargetDirectory & sAttachmentFileName)
                    End If
                Next att
            Next

            Return True

        Catch ex As Exception
            _sLog = ex.Message
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try
    End Function

End Class
