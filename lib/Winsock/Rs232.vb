Imports System.IO.Ports

''' <summary>
''' A serial port opened by number (1 is COM1, or /dev/ttyS0 where there are no COM names) with
''' the settings stored for a device. Parity is System.IO.Ports.Parity's number (0 none, 1 odd,
''' 2 even, 3 mark, 4 space); StopBits is the count of stop bits (1 or 2, 0 for none).
''' </summary>
Public Class Rs232
    Private _spPort As SerialPort

    Public Sub Open(ByVal iPort As Integer, ByVal iBaudRate As Integer, ByVal iDataBits As Integer,
                    ByVal iParity As Integer, ByVal iStopBits As Integer, ByVal iBufferSize As Integer)
        Close()
        _spPort = New SerialPort(PortName(iPort), iBaudRate, CType(iParity, Parity), iDataBits, CType(iStopBits, StopBits))
        If iBufferSize > 0 Then
            _spPort.WriteBufferSize = iBufferSize
            _spPort.ReadBufferSize = iBufferSize
        End If
        _spPort.Open()
    End Sub

    Public Sub Write(ByVal bytData As Byte())
        If _spPort Is Nothing OrElse Not _spPort.IsOpen Then Throw New InvalidOperationException("The serial port is not open.")
        _spPort.Write(bytData, 0, bytData.Length)
    End Sub

    Public Sub Close()
        If _spPort IsNot Nothing Then
            If _spPort.IsOpen Then _spPort.Close()
            _spPort.Dispose()
            _spPort = Nothing
        End If
    End Sub

    Private Shared Function PortName(ByVal iPort As Integer) As String
        If Environment.OSVersion.Platform = PlatformID.Unix Then Return "/dev/ttyS" & (iPort - 1).ToString
        Return "COM" & iPort.ToString
    End Function
End Class
