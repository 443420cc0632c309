' Stands in for the SMS provider's web service that clsSendSMS_MessageMedia posts to: a listener on
' 127.0.0.1 (a free port) that takes one HTTPS request, keeps its request line, headers and body, answers
' each destination number with a message ID, and stops by itself after that request or when its time is up.
' Its certificate is a throwaway one made for this stand-in (CN=127.0.0.1); the test that uses it accepts it.
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

''' <summary>A one-request HTTPS listener on this machine for the SMS sending tests.</summary>
Public Class SmsServerStandIn
    Implements IDisposable

    Private Const CertificateBase64 As String =
        "MIIJSQIBAzCCCQ8GCSqGSIb3DQEHAaCCCQAEggj8MIII+DCCA68GCSqGSIb3DQEHBqCCA6AwggOcAgEAMIIDlQYJKoZIhvcNAQcB" &
        "MBwGCiqGSIb3DQEMAQMwDgQIriSgHcdXeKECAggAgIIDaCLilgNDpClsMKsN4qeae6mOfqArMySCB2KYzd9nrVmxeiLzngALNVqz" &
        "Vsenr1qo4ghAgK69YvUVl+LAq8UmLhRWlEpnq0LO8ifplGCKojTg1V9hhm2DsMydtHFG0DzfRDpKAiIRDso4SbwXgzUyz5l7Wawr" &
        "fLKyVpMfyOYflGL49Q/8n/pQ/rEWR+1nmUUB8X4GTO3S/upwKrlgzBxXFs1QrIgmsuBjtbQMQECtfB6+yXgXHUftJVsp9fVJ360u" &
        "p90TgORC7YDR1IzgkPX8oE9E3c+hb0BD0MHRZoez3BlVsu7slfZgoHE09kMo43OR0cPavTE3UrITjBi/cHbYiPWWsCrOhKKkPQ1/" &
        "RMJNy4jNCcUlrBJn5x1nh/1YYT3e6e3R386OzyZShxSFFQVjUiKvkFRtBApRIXEd55eDrBF8VfefRyiSIDJOC2Y4W6yiF5t0EAEl" &
        "V9osJFbH89hJdvjJh+s/f2ITJGneKPSJYSjmh1Nxc16Y5eWW0lm5aMkTl05X51OMCV7Lgi46ixZSSe9PlvwRlqUos6CDuia7ka5m" &
        "QGc8di3NykEcv/l1Ph/TF4hooaiqXAM+1ilaF5FPE9mH0o7+2W5rDkwPWkwWghSooiMnXLdJj2Eej388nk0Rpw5dq7LgtoaD4/HA" &
        "yOpkgF8Mka380cNzAeEpFeTHwhsLwG3wVjZeMjsizmodv33npqS8K7Kgavz7BdmgHQF9NNk7Z5piSX2BKqKB+RBn4RRYDdNKBBKa" &
        "XNRdO154RPs+pHm8xPbXmLwwJ+9m5GlGKB6iCQc851d1RUPehI/pLZ5PhQ1YkJiotqqlNohvm1Ce6lDG3WUQ3wioX7n5rcsDaSGu" &
        "q//Izt6tjainf7AyByYCLrC5tH0BOkdiawz9uBUqXiA9QqRvvJfE82tU0AW1cp4k2OyXz//62Ca9w48/sZ2AOX/Co1uE2U9du9WJ" &
        "S8iDAF8nQhVtZa0mQsGfCvC+z/OnvAQpnvkSAsZBN859XwyKhjHDU2UMIv4EH+iDgv9xdoIVmqlOn44ClsIPukpTvpJqXcMV5Xf8" &
        "kKHm/YGCdyAS65DEXhM33mijJyWPaoo2JPZnZ9QNgMRTY7ai65E5nvRMR6uEmZax1paFSCPOZlHC6MdDpTF/kOJ9Ao91BAvZaqah" &
        "C+MYpRauMIIFQQYJKoZIhvcNAQcBoIIFMgSCBS4wggUqMIIFJgYLKoZIhvcNAQwKAQKgggTuMIIE6jAcBgoqhkiG9w0BDAEDMA4E" &
        "CPrNtCfP6jIAAgIIAASCBMhWyPGMCQxDqDUgN6YtJyH9O6SeIvMOAUfxNHCRrTwhCr04qLVlDzKAeXRs/kl5sLnIbHJ3qQlrSQi2" &
        "X2l25ZrNPtZP1kmiPf/DvvAVq2G6hL7oGIm5EAdWD/rnOffVzHGS504gilGNO7mUieF0zrQ93PFw4jzhOKbv5syElfgTknrPgiGU" &
        "l5OSf81tc5Uhs5W1thkdE+CH8sXqlohE6jQqTdsgYc8I+tmkEAAtnzFt4ycG3Cd1TmAIcjhVEAJfIfR6cus8nK7SECUIAYnjyJdM" &
        "Y7b4Av+EwTPVLExd8RrQMuyEC2uocK7WNeTwvG5bqGy1FFmC6vvdKGb9CRZRpbBj62N1lcqtdrLOi0dQ5RxgQAAi5uCJxs9cymE4" &
        "gwoLJxZzgZTGnbYnUvR0IT25sUZyUqZWubNKITYEZO0ooGBaUN/9+42Sqqehp2MEOm0D/9y+KMSeRvhWIfbYj/W16f+Oz9MtFRDk" &
        "uguO/D/5vkSytYUZJvqylFqfzT6/Gmg0QNgrs9Od3pGa1Vw64Xo2JW32uLhNMURoQI3f0kaLwiq+MkveqJic52R4sS4JkZgs6GJr" &
        "ngZpG+BvDXmhpEZI37iI42foIzhlnL5xKWBxRFB15OeorrIo060ahpFyRdmozztIf7DRj3WYbbmCiVKzZViT66xkEjbJ1vfhN6OJ" &
        "D0JIN6C7avqjHVyUXdem/jVzF3oVt9r11mlMUIkvjV2HmArMu90+kY15FlGMstf5UR5S1jfCFBxk6EmWZRz3iS0s2rxx0MiD/tGM" &
        "qY059G4HL658DxzD4NTKzfk+/rhhywqsDDoqyuoC74OAO93nD49ND3iBcjRThDGAFHi+dUt58pqAAA2KjnT/GN9BlMW0UKHYAuhm" &
        "q6+1OIHw2EQxKmNHzhvZsLyu0/1Ggbc1kriLcz/SBJHFzWwcMGOwg42Z1vyPeFeb3qszFgVQrxlrVLra+C7UBRMNehNJCH7I2XHN" &
        "/tyaqOtBYEuof6pXB/sg0/J5IIFBSPnpX6JAI9dmhOKfIIG9apOA5mm0vO+Fg/54vHnk3vFItgvAdlGOD1dxufnWRTgtTJJgKDoX" &
        "XpVIspmMTYA3MZHCjXAxJ/k2lsWxInJA+6J+myPU3c8xWoASBKNPm/0HDX2x9ox8BMkeX2/E7HDaDfh72pwF1j7BgWkCPf1NShb3" &
        "b+Q5jHsbolinxS4l5bBBezy/TzncHzn+c5b9MQbUN/pB369SxeYraZaTNCV9v/901gacjj85yW6qODhsietaOuAttitHmPCLJuLz" &
        "tc9g4JNpuydWL+EunB1yvIydF16e8lCxo5SVRKj4ElYQotrSWD6iq1L7i4Bi2FSofkc/P7Mp62T0QOnjt9JMfe7y5itB8EnL4WKV" &
        "NEO/lEWil5mJAI+Ue1LDyKX5d4BVtPjzSTWuiy1O9aYVSscqEnd9NMrnw3thEg6ufwvUsAb4/yEMDeGIYw8yijrFIv+Pxxzu3u0a" &
        "MbVkKDLHmRhTS0rrABHN/pvQPCi3KLQGSMdxomTOM+7G1uIXlSrIOJ9A/IoxjgnRABgcp5R37FNkp9kUyz5c6EPm+K/bLwEl+RTF" &
        "OQ6I79LRK7Ntl6S3c+q/bupShk0b1cSqZJP/mdVBvSId4AjTqhKZQcoxJTAjBgkqhkiG9w0BCRUxFgQUOlRc5hfsbrOVp4+wNmAI" &
        "zqZDbr4wMTAhMAkGBSsOAwIaBQAEFK9LDAhvPFQvIZJIhblUcLfN4a0mBAghwYN85lxA5gICCAA="
    Private ReadOnly _tcpListener As TcpListener
    Private ReadOnly _thrServe As Thread
    Private ReadOnly _iTimeoutMs As Integer

    ''' <summary>The request line, e.g. "POST /v1/messages HTTP/1.1".</summary>
    Public Property RequestLine As String = ""
    ''' <summary>The request's headers by name.</summary>
    Public ReadOnly Property Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The request's body.</summary>
    Public Property Body As String = ""

    Public Sub New(Optional ByVal iTimeoutMs As Integer = 15000)
        _iTimeoutMs = iTimeoutMs
        _tcpListener = New TcpListener(IPAddress.Loopback, 0)
        _tcpListener.Start()
        _thrServe = New Thread(AddressOf Serve) With {.IsBackground = True}
        _thrServe.Start()
    End Sub

    ''' <summary>The host and port to name in the provider's set-up.</summary>
    Public ReadOnly Property HostAndPort As String
        Get
            Return IPAddress.Loopback.ToString & ":" & CType(_tcpListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Waits until the request has been answered (or the listener gave up).</summary>
    Public Sub WaitForRequest()
        _thrServe.Join(_iTimeoutMs + 1000)
    End Sub

    Private Sub Serve()
        Try
            Dim arResult As IAsyncResult = _tcpListener.BeginAcceptTcpClient(Nothing, Nothing)
            If Not arResult.AsyncWaitHandle.WaitOne(_iTimeoutMs) Then Exit Sub
            Using tcpClient As TcpClient = _tcpListener.EndAcceptTcpClient(arResult)
                tcpClient.ReceiveTimeout = _iTimeoutMs
                tcpClient.SendTimeout = _iTimeoutMs
                Using stmSsl As New SslStream(tcpClient.GetStream())
                    ' Only TLS 1.2 is offered and no client certificate is asked for; a client
                    ' that wants another protocol version fails the handshake, and the exchange
                    ' ends in the empty catch.
                    stmSsl.AuthenticateAsServer(New X509Certificate2(Convert.FromBase64String(CertificateBase64), "standin"), False, System.Security.Authentication.SslProtocols.Tls12, False)
                    Dim rdrIn As New IO.StreamReader(stmSsl, Encoding.UTF8)
                    RequestLine = rdrIn.ReadLine()
                    Do
                        Dim sLine As String = rdrIn.ReadLine()
                        If String.IsNullOrEmpty(sLine) Then Exit Do
                        Dim iColon As Integer = sLine.IndexOf(":"c)
                        If iColon > 0 Then Headers(sLine.Substring(0, iColon).Trim) = sLine.Substring(iColon + 1).Trim
                    Loop
                    ' The body is read by Content-Length alone: a request sent with chunked
                    ' transfer coding, which every HTTP/1.1 recipient must be able to parse,
                    ' leaves Body empty here.
                    Dim iLength As Integer = If(Headers.ContainsKey("Content-Length"), CInt(Headers("Content-Length")), 0)
                    Dim chrBody(Math.Max(iLength, 1) - 1) As Char
                    Dim iRead As Integer = 0
                    While iRead < iLength
                        Dim iNow As Integer = rdrIn.Read(chrBody, iRead, iLength - iRead)
                        If iNow <= 0 Then Exit While
                        iRead += iNow
                    End While
                    Body = New String(chrBody, 0, iRead)
                    ' Each destination number gets a message ID made from it.
                    Dim lstAnswers As New List(Of String)
                    ' The numbers are found by a text pattern, not by JSON parsing, so a
                    ' destination_number written with spaces around its colon or with escaped
                    ' quotes gets no message ID.
                    For Each mtcNumber As RegularExpressions.Match In RegularExpressions.Regex.Matches(Body, """destination_number"":""([^""]*)""")
                        lstAnswers.Add("{""destination_number"":""" & mtcNumber.Groups(1).Value & """,""message_id"":""MSG-" & mtcNumber.Groups(1).Value & """,""status"":""queued""}")
                    Next
                    Dim sAnswer As String = "{""messages"":[" & String.Join(",", lstAnswers) & "]}"
                    ' Every request gets 202 Accepted with Connection: close, whatever its method,
                    ' path or body, so a malformed request is never answered with an error status
                    ' here.
                    Dim bytAnswer As Byte() = Encoding.UTF8.GetBytes("HTTP/1.1 202 Accepted" & vbCrLf & "Content-Type: application/json" & vbCrLf & "Content-Length: " & Encoding.UTF8.GetByteCount(sAnswer) & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & sAnswer)
                    stmSsl.Write(bytAnswer, 0, bytAnswer.Length)
                    stmSsl.Flush()
                End Using
            End Using
        Catch ex As Exception
            ' The test sees what arrived; a broken exchange leaves the fields empty.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _tcpListener.Stop()
    End Sub

End Class
