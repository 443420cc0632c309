' Wraps a System.IO.Ports.SerialPort whose settings are held as strings and are parsed into the
' port only when OpenPort runs. Callers therefore set PortName, BaudRate, DataBits, Parity and
' StopBits first, then call OpenPort, WriteData and ClosePort. Outgoing data is sent either as
' text or as hex digits converted to bytes, depending on CurrentTransmissionType at the moment of
' each write. Incoming data arrives through the DataReceived event on another thread and is queued
' under a lock for GetIncomingMessage, LookIncomingMessage and ClearIncomingMessage. Each
' operation also records its latest status line in Message and Type, replacing the previous one.
Imports System.Text
Imports System.IO.Ports
Imports DBConnector
Imports ICS_Enums
Imports ICS_Security

Public Class clsCommManager

    ''' <summary>
    ''' Created with the object and reused across opens; OpenPort reapplies every stored setting to
    ''' it each time.
    ''' </summary>
    Private comPort As New SerialPort
    ''' <summary>
    ''' Filled by the DataReceived handler and read by callers on another thread, so every access
    ''' locks on the queue itself.
    ''' </summary>
    Private _IncomingMsg As New Queue(Of String)
    ''' <summary>
    ''' Settings are kept as text and converted only in OpenPort, so an invalid value goes unnoticed
    ''' until then.
    ''' </summary>
    Private _baudRate As String = String.Empty
    Private _parity As String = String.Empty
    Private _stopBits As String = String.Empty
    Private _dataBits As String = String.Empty
    Private _portName As String = String.Empty
    Private _DTREnable As Boolean = False
    Private _RTSEnable As Boolean = False
    Private _transType As TransmissionType
    ''' <summary>
    ''' Together with _mType this holds only the most recent status line written by OutgoingMessage.
    ''' </summary>
    Private _sMessage As String = ""
    Private _mType As MessageType
    Private _bWrite As Boolean = True
    Public Enum MessageType
        Incoming
        Outgoing
        Normal
        Warning
        [Error]
    End Enum
    Public Enum TransmissionType
        Text
        Hex
    End Enum

    Private _typConnection As clsConnectionVars


#Region " Constructors"

    ''' <summary>
    ''' The strings must parse at OpenPort: baud and data bits as integers, and parity and stop bits
    ''' as names of the Parity and StopBits enums.
    ''' </summary>
    Public Sub New(ByVal baud As String, ByVal par As String, ByVal sBits As String, ByVal dBits As String, ByVal name As String, ByVal typConnection As clsConnectionVars)
        Try

            _baudRate = baud
            _parity = par
            _stopBits = sBits
            _dataBits = dBits
            _DTREnable = False
            _RTSEnable = False
            _portName = name
            _typConnection = typConnection

            ' With the handler attached here, incoming data is queued whenever the port is open,
            ' whichever method opened it.
            AddHandler comPort.DataReceived, AddressOf comPort_DataReceived

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Leaves the numeric and enum settings empty, so OpenPort fails and returns False until they
    ''' are set through the properties; only the port name has a default.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try

            _baudRate = String.Empty
            _parity = String.Empty
            _stopBits = String.Empty
            _dataBits = String.Empty
            _DTREnable = False
            _RTSEnable = False
            _portName = "COM1"
            _typConnection = typConnection

            AddHandler comPort.DataReceived, AddressOf comPort_DataReceived
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region " Set Serial Port Values Methods (3)"

    ''' <summary>
    ''' obj must be a ComboBox, otherwise the cast fails and is reported; the names added are
    ''' exactly the strings that OpenPort's Enum.Parse accepts for Parity.
    ''' </summary>
    Public Sub SetParityValues(ByVal obj As Object)
        Try
            For Each sParity As String In System.Enum.GetNames(GetType(Parity))
                CType(obj, ComboBox).Items.Add(sParity)
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Sub SetStopBitValues(ByVal obj As Object)
        Try
            For Each sStopBits As String In System.Enum.GetNames(GetType(StopBits))
                CType(obj, ComboBox).Items.Add(sStopBits)
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Lists the port names the system reports at the moment of the call.
    ''' </summary>
    Public Sub SetPortNameValues(ByVal obj As Object)
        Try
            For Each sPort As String In SerialPort.GetPortNames()
                CType(obj, ComboBox).Items.Add(sPort)
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region " HexToByte/ByteToHex Methods (2)"

    ''' <summary>
    ''' Spaces are removed first, so "0A FF" and "0AFF" both give the bytes 10 and 255; on success
    ''' sMsg is replaced by the text without spaces.
    ''' </summary>
    Private Function HexToByte(ByRef sMsg As String, ByRef bError As Boolean) As Byte()
        Try
            Dim sNewMessage As String = ""
            sNewMessage = sMsg.Replace(" ", "")
            ' An even digit count keeps both / divisions whole; an odd count returns Nothing with
            ' bError set and sMsg replaced by a message for the caller to report.
            If sNewMessage.Length Mod 2 = 0 Then
                Dim comBuffer((sNewMessage.Length / 2) - 1) As Byte
                For i As Integer = 0 To sNewMessage.Length - 1 Step 2
                    comBuffer(i / 2) = CType(Convert.ToByte(sNewMessage.Substring(i, 2), 16), Byte)
                Next
                bError = False
                sMsg = sNewMessage
                Return comBuffer
            Else
                sMsg = "Invalid format"
                bError = True
                Return Nothing
            End If
        Catch ex As Exception
            ' A pair that is not hex makes Convert.ToByte throw; this catch sets bError and sMsg
            ' and the function returns Nothing, so WriteData reports it through its bError branch.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bError = True
            sMsg = "Unhandled Error"
        End Try
    End Function
    ''' <summary>
    ''' Each byte becomes two uppercase hex digits followed by a space, so {10, 255} gives "0A FF "
    ''' with a trailing space, which is why the capacity is three characters per byte.
    ''' </summary>
    Private Function ByteToHex(ByVal comByte() As Byte) As String
        Try
            Dim builder As New StringBuilder(comByte.Length * 3)
            For Each data As Byte In comByte
                builder.Append(Convert.ToString(data, 16).PadLeft(2, "0"c).PadRight(3, " "c))
            Next
            Return builder.ToString().ToUpper
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region " Open/Close ComPort (3)"

    Public Function OpenPort() As Boolean
        Try

            Dim sMsg As String = ""

            ' Closing first is needed because PortName cannot be changed on an open SerialPort.
            If comPort.IsOpen Then comPort.Close()

            ' An empty or malformed setting throws here, before Open, and the catch returns False
            ' with the exception text as the status.
            comPort.BaudRate = Integer.Parse(_baudRate)
            comPort.DataBits = Integer.Parse(_dataBits)
            comPort.StopBits = DirectCast([Enum].Parse(GetType(StopBits), _stopBits), StopBits)
            comPort.Parity = DirectCast([Enum].Parse(GetType(Parity), _parity), Parity)
            comPort.PortName = _portName
            comPort.DtrEnable = _DTREnable
            comPort.RtsEnable = _RTSEnable
            comPort.Open()

            sMsg = "Port [" & _portName & "] opened at " & Date.Now & Environment.NewLine
            OutgoingMessage(MessageType.Normal, sMsg)

            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            OutgoingMessage(MessageType.Error, ex.Message)
            Return False
        End Try
    End Function
    Public Function IsPortOpen() As Boolean
        Try
            Return (comPort.IsOpen)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    Public Sub ClosePort()
        Try

            Dim sMsg As String = ""

            ' On a port that is already closed this does nothing and records no status.
            If comPort.IsOpen Then
                sMsg = "Port [" & _portName & "] closed at " & Date.Now & Environment.NewLine
                OutgoingMessage(MessageType.Normal, sMsg)
                comPort.Close()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            OutgoingMessage(MessageType.Error, ex.Message)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' A closed port is opened here with whatever settings the SerialPort object already holds; the
    ''' stored strings are applied only by OpenPort.
    ''' </summary>
    Public Sub WriteData(ByVal sMsg As String)
        Try

            Dim sNewMessage As String = ""
            Dim bError As Boolean

            If Not (comPort.IsOpen = True) Then
                comPort.Open()
            End If

            ' The transmission type is read on every call, so changing it takes effect on the next
            ' write; Case Else behaves like Text.
            Select Case CurrentTransmissionType
                Case TransmissionType.Text
                    ' The string goes out through the SerialPort's text encoding, not as raw
                    ' character codes.
                    comPort.Write(sMsg)
                    sNewMessage = sMsg & Environment.NewLine
                    sNewMessage = If(sNewMessage Is Nothing, "", sNewMessage)
                    OutgoingMessage(MessageType.Outgoing, sNewMessage)
                Case TransmissionType.Hex
                    Try
                        ' HexToByte reports bad input through bError and sMsg rather than by
                        ' throwing, so in that case sMsg is recorded as the error status and
                        ' nothing is sent.
                        Dim newMsg() As Byte = HexToByte(sMsg, bError)
                        If bError Then
                            OutgoingMessage(MessageType.Error, sMsg)
                        Else
                            comPort.Write(newMsg, 0, newMsg.Length)
                            sNewMessage = ByteToHex(newMsg) & Environment.NewLine
                            sNewMessage = If(sNewMessage Is Nothing, "", sNewMessage)
                            OutgoingMessage(MessageType.Outgoing, sNewMessage)
                        End If
                    Catch ex As FormatException
                        sNewMessage = ex.Message & Environment.NewLine
                        sNewMessage = If(sNewMessage Is Nothing, "", sNewMessage)
                        OutgoingMessage(MessageType.Error, sNewMessage)
                    End Try
                Case Else
                    comPort.Write(sMsg)
                    sNewMessage = sMsg & Environment.NewLine
                    sNewMessage = If(sNewMessage Is Nothing, "", sNewMessage)
                    OutgoingMessage(MessageType.Outgoing, sNewMessage)
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            OutgoingMessage(MessageType.Error, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' SerialPort raises this event on a thread other than the caller's, hence the locks around the
    ''' queue. Each event adds one entry ending in a newline, so one device reply may be split
    ''' across several entries.
    ''' </summary>
    Private Sub comPort_DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
        Try

            Dim sNewMessage As String = ""

            Select Case CurrentTransmissionType
                Case TransmissionType.Text
                    sNewMessage = comPort.ReadExisting & Environment.NewLine
                    sNewMessage = If(sNewMessage Is Nothing, "", sNewMessage)
                    SyncLock _IncomingMsg
                        _IncomingMsg.Enqueue(sNewMessage)
                    End SyncLock
                Case TransmissionType.Hex
                    ' Reads exactly the bytes buffered at this moment and queues them as spaced
                    ' hex text, so the queue holds strings in either mode.
                    Dim bytes As Integer = comPort.BytesToRead
                    Dim comBuffer(bytes - 1) As Byte
                    comPort.Read(comBuffer, 0, bytes)
                    sNewMessage = ByteToHex(comBuffer) & Environment.NewLine
                    sNewMessage = If(sNewMessage Is Nothing, "", sNewMessage)
                    SyncLock _IncomingMsg
                        _IncomingMsg.Enqueue(sNewMessage)
                    End SyncLock
                Case Else
                    sNewMessage = comPort.ReadExisting & Environment.NewLine
                    sNewMessage = If(sNewMessage Is Nothing, "", sNewMessage)
                    SyncLock _IncomingMsg
                        _IncomingMsg.Enqueue(sNewMessage)
                    End SyncLock
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Each call overwrites the previous status and type, so only the latest remains.
    ''' </summary>
    Private Sub OutgoingMessage(ByVal mType As MessageType, ByVal sMsg As String)
        Try
            _mType = mType
            _sMessage = sMsg

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Removes and returns the oldest entry, or an empty string when the queue is empty.
    ''' </summary>
    Public Function GetIncomingMessage() As String
        Dim sMsg As String = ""
        Try

            SyncLock _IncomingMsg
                If _IncomingMsg.Count > 0 Then
                    sMsg = _IncomingMsg.Dequeue()
                End If
            End SyncLock

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sMsg
    End Function
    ''' <summary>
    ''' Same as GetIncomingMessage, but the entry stays in the queue.
    ''' </summary>
    Public Function LookIncomingMessage() As String
        Dim sMsg As String = ""
        Try

            SyncLock _IncomingMsg
                If _IncomingMsg.Count > 0 Then
                    sMsg = _IncomingMsg.Peek()
                End If
            End SyncLock

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sMsg
    End Function
    Public Sub ClearIncomingMessage()
        Try

            SyncLock _IncomingMsg
                _IncomingMsg.Clear()
            End SyncLock

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The new value is stored as given, and the port sees it only on the next OpenPort.
    ''' </summary>
    Public Property PortName() As String
        Get
            Return _portName
        End Get
        Set(ByVal value As String)
            _portName = value
        End Set
    End Property
    Public Property BaudRate() As String
        Get
            Return _baudRate
        End Get
        Set(ByVal value As String)
            _baudRate = value
        End Set
    End Property
    Public Property Parity() As String
        Get
            Return _parity
        End Get
        Set(ByVal value As String)
            _parity = value
        End Set
    End Property
    Public Property StopBits() As String
        Get
            Return _stopBits
        End Get
        Set(ByVal value As String)
            _stopBits = value
        End Set
    End Property
    Public Property DataBits() As String
        Get
            Return _dataBits
        End Get
        Set(ByVal value As String)
            _dataBits = value
        End Set
    End Property
    Public Property DTREnable() As Boolean
        Get
            Return _DTREnable
        End Get
        Set(ByVal value As Boolean)
            _DTREnable = value
        End Set
    End Property
    Public Property RTSEnable() As Boolean
        Get
            Return _RTSEnable
        End Get
        Set(ByVal value As Boolean)
            _RTSEnable = value
        End Set
    End Property
    ''' <summary>
    ''' Read by both WriteData and the receive handler, so one setting governs both directions.
    ''' </summary>
    Public Property CurrentTransmissionType() As TransmissionType
        Get
            Return _transType
        End Get
        Set(ByVal value As TransmissionType)
            _transType = value
        End Set
    End Property
    Public ReadOnly Property Message() As String
        Get
            Return _sMessage
        End Get
    End Property
    ''' <summary>
    ''' Shares its field with the status type set by OutgoingMessage, so a value set here is
    ''' overwritten by the next operation.
    ''' </summary>
    Public Property Type() As MessageType
        Get
            Return _mType
        End Get
        Set(ByVal value As MessageType)
            _mType = value
        End Set
    End Property
End Class
