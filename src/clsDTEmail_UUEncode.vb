''' <summary>
''' Decodes uuencoded attachments of a saved mail.
''' </summary>
Public Class clsDTEmail_UUEncode

    ''' <summary>
    ''' Writes each file found between a "begin mode name" line and its "end" line into sFolder,
    ''' under the name the begin line gives, and returns the path of the last file written: "" when
    ''' the text holds none or the decoding fails (which is reported).
    ''' </summary>
    Public Shared Function Decode(ByVal typConnection As clsConnectionVars, ByVal chrContent() As Char, ByVal sFolder As String) As String
        Dim sLastFile As String = ""
        Try
            Dim sLines() As String = New String(chrContent).Replace(vbCr, "").Split(CChar(vbLf))
            Dim stmFile As IO.MemoryStream = Nothing
            Dim sFileName As String = ""
            For Each sLine As String In sLines
                If stmFile Is Nothing Then
                    If sLine.StartsWith("begin ") Then
                        Dim sParts() As String = sLine.Split(New Char() {" "c}, 3)
                        If sParts.Length = 3 Then
                            sFileName = IO.Path.GetFileName(sParts(2).Trim)
                            stmFile = New IO.MemoryStream
                        End If
                    End If
                ElseIf sLine.Trim = "end" Then
                    If Not IO.Directory.Exists(sFolder) Then IO.Directory.CreateDirectory(sFolder)
                    sLastFile = IO.Path.Combine(sFolder, sFileName)
                    IO.File.WriteAllBytes(sLastFile, stmFile.ToArray)
                    stmFile = Nothing
                ElseIf sLine.Length > 0 Then
                    ' The first character gives the line's byte count; every 4 characters that
                    ' follow carry 3 bytes, each character holding 6 bits offset by 32 (` is 0).
                    Dim iCount As Integer = (AscW(sLine(0)) - 32) And 63
                    Dim iPos As Integer = 1
                    Do While iCount > 0
                        Dim b(3) As Integer
                        For k As Integer = 0 To 3
                            b(k) = If(iPos + k < sLine.Length, (AscW(sLine(iPos + k)) - 32) And 63, 0)
                        Next
                        Dim bytes() As Byte = {CByte(((b(0) << 2) Or (b(1) >> 4)) And 255), CByte(((b(1) << 4) Or (b(2) >> 2)) And 255), CByte(((b(2) << 6) Or b(3)) And 255)}
                        stmFile.Write(bytes, 0, Math.Min(3, iCount))
                        iCount -= 3
                        iPos += 4
                    Loop
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sLastFile = ""
        End Try
        Return sLastFile
    End Function

End Class
