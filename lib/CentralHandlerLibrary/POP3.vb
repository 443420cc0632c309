Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' A POP3 mailbox session (RFC 1939), plain or over SSL: log in, list the messages, fetch and mark
''' them for deletion; the deletions take effect at Disconnect. Pop3Mail and POP3 are its two faces.
''' A server's "-ERR" answer raises an exception that carries the server's text.
''' </summary>
Friend Class Pop3Session

    Private _tcpClient As TcpClient
    Private _srdReader As StreamReader
    Private _stmStream As Stream

    Public Sub Connect(ByVal sServer As String, ByVal sUserName As String, ByVal sPassword As String, ByVal iPort As Integer, ByVal bUseSSL As Boolean)
        If iPort <= 0 Then iPort = If(bUseSSL, 995, 110)
        _tcpClient = New TcpClient(sServer, iPort)
        _stmStream = _tcpClient.GetStream()
        If bUseSSL Then
            Dim sslStream As New SslStream(_stmStream, False)
            sslStream.AuthenticateAsClient(sServer)
            _stmStream = sslStream
        End If
        _srdReader = New StreamReader(_stmStream, Encoding.ASCII)
        ReadResponse()
        SendCommand("USER " & sUserName)
        SendCommand("PASS " & sPassword)
    End Sub

    ''' <summary>The numbers and sizes of the messages not marked for deletion.</summary>
    Public Function List() As List(Of KeyValuePair(Of Long, Long))
        SendCommand("LIST")
        Dim lstMessages As New List(Of KeyValuePair(Of Long, Long))
        For Each sLine As String In ReadMultiLine().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim sParts() As String = sLine.Split(" "c)
            lstMessages.Add(New KeyValuePair(Of Long, Long)(CLng(sParts(0)), CLng(sParts(1))))
        Next
        Return lstMessages
    End Function

    ''' <summary>The whole message (headers and body) as the server holds it.</summary>
    Public Function Retrieve(ByVal lNumber As Long) As String
        SendCommand("RETR " & lNumber)
        Return ReadMultiLine()
    End Function

    Public Sub Delete(ByVal lNumber As Long)
        SendCommand("DELE " & lNumber)
    End Sub

    Public Sub Disconnect()
        If _tcpClient Is Nothing Then Exit Sub
        Try
            SendCommand("QUIT")
        Finally
            _srdReader.Dispose()
            _tcpClient.Close()
            _tcpClient = Nothing
        End Try
    End Sub

    Private Function SendCommand(ByVal sCommand As String) As String
        Dim bytCommand() As Byte = Encoding.ASCII.GetBytes(sCommand & vbCrLf)
        _stmStream.Write(bytCommand, 0, bytCommand.Length)
        _stmStream.Flush()
        Return ReadResponse()
    End Function

    Private Function ReadResponse() As String
        Dim sLine As String = _srdReader.ReadLine()
        If sLine Is Nothing Then Throw New IOException("The POP3 server closed the connection.")
        If Not sLine.StartsWith("+OK") Then Throw New IOException("POP3 server: " & sLine)
        Return sLine
    End Function

    ' The lines after a "+OK" answer up to the closing ".", with the byte-stuffing undone.
    Private Function ReadMultiLine() As String
        Dim stbText As New StringBuilder
        Do
            Dim sLine As String = _srdReader.ReadLine()
            If sLine Is Nothing OrElse sLine = "." Then Exit Do
            If sLine.StartsWith("..") Then sLine = sLine.Substring(1)
            stbText.Append(sLine).Append(vbCrLf)
        Loop
        Return stbText.ToString
    End Function

End Class

''' <summary>A plain POP3 mailbox (see Pop3Session).</summary>
Public Class Pop3Mail

    Public Class Pop3Message
        Public number As Long
        Public bytes As Long
        Public message As String
    End Class

    Private ReadOnly _pop3Session As New Pop3Session

    Public Sub Connect(ByVal sServer As String, ByVal sUserName As String, ByVal sPassword As String, ByVal iPort As Integer)
        _pop3Session.Connect(sServer, sUserName, sPassword, iPort, False)
    End Sub

    Public Function List() As ArrayList
        Dim arlMessages As New ArrayList
        For Each kvpMessage In _pop3Session.List()
            arlMessages.Add(New Pop3Message With {.number = kvpMessage.Key, .bytes = kvpMessage.Value})
        Next
        Return arlMessages
    End Function

    Public Function Retrieve(ByVal msgHead As Pop3Message) As Pop3Message
        Return New Pop3Message With {.number = msgHead.number, .bytes = msgHead.bytes, .message = _pop3Session.Retrieve(msgHead.number)}
    End Function

    Public Sub Delete(ByVal msgHead As Pop3Message)
        _pop3Session.Delete(msgHead.number)
    End Sub

    Public Sub Disconnect()
        _pop3Session.Disconnect()
    End Sub

End Class

''' <summary>One message of a POP3 mailbox: its number on the server and, once fetched, its text.</summary>
Public Class POP3Message
    Public MailID As Long
    Public Size As Long
    Public Message As String
End Class

''' <summary>A POP3 mailbox, plain or over SSL (see Pop3Session).</summary>
Public Class POP3

    Private ReadOnly _pop3Session As New Pop3Session

    Public Sub Connect(ByVal sServer As String, ByVal sUserName As String, ByVal sPassword As String, ByVal iPort As Integer, ByVal bUseSSL As Boolean)
        _pop3Session.Connect(sServer, sUserName, sPassword, iPort, bUseSSL)
    End Sub

    Public Function List() As List(Of POP3Message)
        Return _pop3Session.List().Select(Function(kvp) New POP3Message With {.MailID = kvp.Key, .Size = kvp.Value}).ToList
    End Function

    Public Function Retrieve(ByVal msgHead As POP3Message) As POP3Message
        Return New POP3Message With {.MailID = msgHead.MailID, .Size = msgHead.Size, .Message = _pop3Session.Retrieve(msgHead.MailID)}
    End Function

    Public Sub Delete(ByVal msgHead As POP3Message)
        _pop3Session.Delete(msgHead.MailID)
    End Sub

    Public Sub Disconnect()
        _pop3Session.Disconnect()
    End Sub

End Class
