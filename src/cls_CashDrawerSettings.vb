' Groups integer serial-line settings, a buffer size and a character string as public fields with
' no behaviour.
Option Strict Off
Option Explicit On
Public Class cls_CashDrawerSettings
    Public Port As Integer
    Public BaudRate As Integer
    Public DataBits As Integer
    Public Parity As Integer
    Public StopBits As Integer
    Public BufferSize As Integer
    Public Characters As String
End Class
