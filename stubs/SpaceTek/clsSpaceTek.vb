' Stands in for the SpaceTek mobile-shelving controller of an RMS storage unit, reached over the
' network or a serial port. No device is here: the stand-in keeps the link in memory, reports the
' carriages a setting gives, and records each command it is sent. The controller's address comes
' from the setting SpaceTekAddress (default this machine), never from the caller.
Imports System.Configuration

Public Class clsSpaceTek

    Public Enum ConnectionTypes
        IP
        LocalSerial
    End Enum

    Public Shared Property ConnectionType As ConnectionTypes
    Public Shared Property Carriages As Integer
    Public Shared Property SystemMode As Integer
    Public Shared Property SystemModeText As String = ""

    ''' <summary>Where the stand-in's link points (address:port or serial port); empty when not connected.</summary>
    Public Shared Property ConnectedTo As String = ""

    ''' <summary>Each command sent over a link, in order.</summary>
    Public Shared ReadOnly Property SentCommands As New List(Of String)

    ''' <summary>Network link: the address is the SpaceTekAddress setting, the port the caller's.</summary>
    Public Shared Function Connect(ByVal sIPAddress As String, ByVal iPort As Integer, ByVal typConnection As Object, ByVal bShowMessage As Boolean) As Boolean
        Dim sAddress As String = ConfigurationManager.AppSettings("SpaceTekAddress")
        If String.IsNullOrEmpty(sAddress) Then sAddress = "127.0.0.1"
        ConnectedTo = sAddress & ":" & iPort
        Return True
    End Function

    ''' <summary>Serial link on the given port name.</summary>
    Public Shared Function Connect(ByVal sLocalPort As String, ByVal typConnection As Object) As Boolean
        If String.IsNullOrEmpty(sLocalPort) Then Return False
        ConnectedTo = sLocalPort
        Return True
    End Function

    Public Shared Sub FlushInputBuffers(ByVal typConnection As Object)
    End Sub

    ''' <summary>
    ''' Reads the carriage count (setting SpaceTekCarriages, default 10) and the system mode
    ''' (1, "Normal"). False when not connected.
    ''' </summary>
    Public Shared Function GetCarriagesAndSystemMode(ByVal typConnection As Object) As Boolean
        If ConnectedTo = "" Then Return False
        Dim iCarriages As Integer
        If Not Integer.TryParse(ConfigurationManager.AppSettings("SpaceTekCarriages"), iCarriages) Then iCarriages = 10
        Carriages = iCarriages
        SystemMode = 1
        SystemModeText = "Normal"
        Return True
    End Function

    Public Shared Sub SendRemote(ByVal sCommand As String, ByVal typConnection As Object)
        If ConnectedTo = "" Then Return
        SentCommands.Add(sCommand)
    End Sub

    Public Shared Sub Disconnect(ByVal typConnection As Object)
        ConnectedTo = ""
    End Sub
End Class
