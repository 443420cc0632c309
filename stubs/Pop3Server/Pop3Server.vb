' Stands in for a mail server's POP3 service (RFC 1939, plain, no SSL), which the data transfer jobs'
' "get e-mail" step (clsDTEmail.GetEmail) reads a mailbox from: one mailbox, the files of a folder
' (a message a file, in name order), one user and password, on 127.0.0.1 at a free port. Messages
' marked with DELE leave LIST at once and their files are removed at QUIT, as RFC 1939 says.

Public NotInheritable Class MailboxServer
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly _sFolder As String, _sUser As String, _sPassword As String
    Private ReadOnly _tcpListener As TcpListener

    Public Sub New(sFolder As String, sUser As String, sPassword As String)
        _sFolder = sFolder : _sUser = sUser : _sPassword = sPassword
        _tcpListener = New TcpListener(IPAddress.Loopback, 0)
        _tcpListener.Start()
        Port = CType(_tcpListener.LocalEndpoint, IPEndPoint).Port
        _tcpListener.BeginAcceptTcpClient(AddressOf Accepted, Nothing)
    End Sub

    Private Sub Accepted(ar As IAsyncResult)
        Dim tcpClient As TcpClient
        Try
            tcpClient = _tcpListener.EndAcceptTcpClient(ar)
        Catch ex As ObjectDisposedException
            Exit Sub
        End Try
        _tcpListener.BeginAcceptTcpClient(AddressOf Accepted, Nothing)
        Using tcpClient
            ' Both streams use ASCII, so any byte of a message outside ASCII reaches the client as
            ' a question mark, unlike a real POP3 server.
            Using srdIn As New StreamReader(tcpClient.GetStream(), Encoding.ASCII), swrOut As New StreamWriter(tcpClient.GetStream(), Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
                Dim lstFiles As List(Of String) = Directory.GetFiles(_sFolder).OrderBy(Function(f) f, StringComparer.Ordinal).ToList
                Dim lstDeleted As New HashSet(Of Integer)
                Dim sUser As String = Nothing, bSignedIn As Boolean = False
                swrOut.WriteLine("+OK POP3 stand-in ready")
                Do
                    Dim sLine As String = srdIn.ReadLine()
                    If sLine Is Nothing Then Exit Do
                    Dim sWords() As String = sLine.Split({" "c}, 2)
                    Dim sArg As String = If(sWords.Length > 1, sWords(1), "")
                    Dim iNumber As Integer = CInt(Val(sArg))
                    Dim bKnown As Boolean = bSignedIn AndAlso iNumber >= 1 AndAlso iNumber <= lstFiles.Count AndAlso Not lstDeleted.Contains(iNumber)
                    Select Case sWords(0).ToUpperInvariant
                        Case "USER" : sUser = sArg : swrOut.WriteLine("+OK")
                        Case "PASS"
                            bSignedIn = (sUser = _sUser AndAlso sArg = _sPassword)
                            swrOut.WriteLine(If(bSignedIn, "+OK signed in", "-ERR wrong user or password"))
                        ' LIST always sends the whole scan listing; a message number given after
                        ' LIST is ignored here, where RFC 1939 answers it with a single line.
                        Case "LIST"
                            If Not bSignedIn Then swrOut.WriteLine("-ERR sign in first") : Continue Do
                            swrOut.WriteLine("+OK")
                            For i As Integer = 1 To lstFiles.Count
                                If Not lstDeleted.Contains(i) Then swrOut.WriteLine(i & " " & New FileInfo(lstFiles(i - 1)).Length)
                            Next
                            swrOut.WriteLine(".")
                        Case "RETR"
                            If Not bKnown Then swrOut.WriteLine("-ERR no such message") : Continue Do
                            swrOut.WriteLine("+OK")
                            For Each sText As String In File.ReadAllText(lstFiles(iNumber - 1)).Replace(vbCrLf, vbLf).TrimEnd(ChrW(10)).Split(ChrW(10))
                                swrOut.WriteLine(If(sText.StartsWith("."), "." & sText, sText))
                            Next
                            swrOut.WriteLine(".")
                        Case "DELE"
                            If Not bKnown Then swrOut.WriteLine("-ERR no such message") : Continue Do
                            lstDeleted.Add(iNumber) : swrOut.WriteLine("+OK")
                        Case "QUIT"
                            For Each i As Integer In lstDeleted
                                File.Delete(lstFiles(i - 1))
                            Next
                            swrOut.WriteLine("+OK bye")
                            Exit Do
                        ' STAT, UIDL, TOP, NOOP and RSET, which RFC 1939 servers accept, get "-ERR
                        ' unknown command" here.
                        Case Else : swrOut.WriteLine("-ERR unknown command")
                    End Select
                Loop
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _tcpListener.Stop()
    End Sub
End Class
