' Stands in for the SMTP server that clsMail sends through: a listener on 127.0.0.1 (a free port)
' that takes one message, keeps what it was told, and stops by itself after that message or when
' its time is up.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>A one-message SMTP listener on this machine for the mail tests.</summary>
Public Class SmtpStandIn
    Implements IDisposable

    Private ReadOnly _tcpListener As TcpListener
    Private ReadOnly _thrServe As Thread
    Private ReadOnly _evtDone As New ManualResetEvent(False)
    Private ReadOnly _iTimeoutMs As Integer
    Private ReadOnly _iPort As Integer

    ''' <summary>The sender given in MAIL FROM.</summary>
    Public Property MailFrom As String = ""
    ''' <summary>Each address given in RCPT TO, in order.</summary>
    Public ReadOnly Property Recipients As New List(Of String)
    ''' <summary>The message text sent after DATA (headers and body), without the closing dot.</summary>
    Public Property Data As String = ""

    Public Sub New(Optional ByVal iTimeoutMs As Integer = 15000)
        _iTimeoutMs = iTimeoutMs
        _tcpListener = New TcpListener(IPAddress.Loopback, 0)
        _tcpListener.Start()
        _iPort = CType(_tcpListener.LocalEndpoint, IPEndPoint).Port
        _thrServe = New Thread(AddressOf Serve) With {.IsBackground = True}
        _thrServe.Start()
    End Sub

    Public ReadOnly Property Host As String
        Get
            Return IPAddress.Loopback.ToString
        End Get
    End Property

    Public ReadOnly Property Port As Integer
        Get
            Return _iPort
        End Get
    End Property

    ''' <summary>Waits until the message has been taken (or the listener gave up); True when a message came.</summary>
    Public Function WaitForMessage() As Boolean
        _evtDone.WaitOne(_iTimeoutMs + 1000)
        Return Data <> ""
    End Function

    Private Sub Serve()
        Try
            Dim arResult As IAsyncResult = _tcpListener.BeginAcceptTcpClient(Nothing, Nothing)
            If Not arResult.AsyncWaitHandle.WaitOne(_iTimeoutMs) Then Exit Sub
            Using tcpClient As TcpClient = _tcpListener.EndAcceptTcpClient(arResult)
                tcpClient.ReceiveTimeout = _iTimeoutMs
                tcpClient.SendTimeout = _iTimeoutMs
                Using stmNet As NetworkStream = tcpClient.GetStream()
                    Dim rdrIn As New IO.StreamReader(stmNet, Encoding.ASCII)
                    Dim wrtOut As New IO.StreamWriter(stmNet, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
                    wrtOut.WriteLine("220 localhost SMTP stand-in")
                    Do
                        Dim sLine As String = rdrIn.ReadLine()
                        If sLine Is Nothing Then Exit Do
                        Dim sVerb As String = sLine.Split(" "c)(0).ToUpperInvariant
                        Select Case sVerb
                            Case "EHLO", "HELO"
                                wrtOut.WriteLine("250 localhost")
                            Case "MAIL"
                                MailFrom = AddressInLine(sLine)
                                wrtOut.WriteLine("250 OK")
                            Case "RCPT"
                                Recipients.Add(AddressInLine(sLine))
                                wrtOut.WriteLine("250 OK")
                            Case "DATA"
                                wrtOut.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                                Dim sbData As New StringBuilder
                                Do
                                    Dim sDataLine As String = rdrIn.ReadLine()
                                    If sDataLine Is Nothing OrElse sDataLine = "." Then Exit Do
                                    If sDataLine.StartsWith("..") Then sDataLine = sDataLine.Substring(1)
                                    sbData.Append(sDataLine).Append(vbCrLf)
                                Loop
                                Data = sbData.ToString
                                wrtOut.WriteLine("250 OK queued")
                            Case "QUIT"
                                wrtOut.WriteLine("221 Bye")
                                Exit Do
                            Case Else
                                wrtOut.WriteLine("250 OK")
                        End Select
                    Loop
                End Using
            End Using
        Catch ex As Exception
            ' A broken or timed-out conversation ends the listener; the test sees no message.
        Finally
            _tcpListener.Stop()
            _evtDone.Set()
        End Try
    End Sub

    ''' <summary>The address between the angle brackets of MAIL FROM:&lt;a&gt; or RCPT TO:&lt;a&gt;.</summary>
    Private Shared Function AddressInLine(ByVal sLine As String) As String
        Dim iStart As Integer = sLine.IndexOf("<"c)
        Dim iEnd As Integer = sLine.IndexOf(">"c, iStart + 1)
        If iStart < 0 OrElse iEnd < 0 Then Return sLine.Substring(sLine.IndexOf(":"c) + 1).Trim
        Return sLine.Substring(iStart + 1, iEnd - iStart - 1)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            _tcpListener.Stop()
        Catch
        End Try
        _thrServe.Join(_iTimeoutMs + 1000)
    End Sub

End Class
