''' <summary>
''' This workstation's client of the session server. The record locks it takes carry its
''' SessionName, so a lock can be told apart from one the same user holds in another session.
''' </summary>
Public Class Winsock
    Public Property SessionName As String = ""
End Class
