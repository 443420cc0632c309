' Controls a serial-port RFID reader through one shared clsCommManager. Each command code is
' turned into a hex text frame, the frame is sent, and the reply is decoded. The constructor lists
' the serial ports, can narrow them to ports named in a settings file, and keeps the first port
' that answers a serial-number request. Every Cmd_ method follows the same path: SetMessage builds
' the frame, WriteMessage sends it, IncomingMessage polls for a reply, and GetIncomingData checks
' the frame layout and fills a cls_AAE_RFIDMessage according to the reply's type. Any exception
' goes to the connection's Err_Handler, and the method then returns whatever it had built so far.
Imports CommonLibrary.basRegistry
Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsAAE_RFIDScanner

    ''' <summary>
    ''' Shared by every instance of the class. The first constructor creates it with its own
    ''' connection variables. Later instances reuse that manager and apply the same port settings to
    ''' it again.
    ''' </summary>
    Private Shared CommMgr As clsCommManager = Nothing

    ''' <summary>
    ''' Holds this instance's connection variables. Apart from being passed to the manager's
    ''' constructor, it is only used for its chlHandler, which receives every error report in the
    ''' class.
    ''' </summary>
    Dim _typConnection As clsConnectionVars
    Private MessageColor() As System.Drawing.Color = {System.Drawing.Color.Blue, System.Drawing.Color.Green, System.Drawing.Color.Black, System.Drawing.Color.Orange, System.Drawing.Color.Red}
    ''' <summary>
    ''' Filled by CommMgr.SetPortNameValues in the constructor. It serves only as the ordered list
    ''' of candidate port names and is not added to any form here.
    ''' </summary>
    Private cboPorts As ComboBox
    ''' <summary>
    ''' These serial settings are given to CommMgr as strings in the constructor, after the manager
    ''' exists and before any port is opened.
    ''' </summary>
    Private Const PARITY As String = "None"
    Private Const STOPBITS As String = "One"
    Private Const DATABITS As String = "8"
    Private Const BAUDRATE As String = "36000"

    'Set by port open event
    Dim _bPortOpen As Boolean = False

    ''' <summary>
    ''' Set to True once LoadPortsFromFile reads at least one Port entry. From then on the
    ''' constructor tries only ports whose exact names are keys in _hstAvailablePorts, where each
    ''' entry's key and value are the same port name.
    ''' </summary>
    Dim _bAvailablePorts As Boolean = False
    Dim _hstAvailablePorts As Hashtable = New Hashtable

    ''' <summary>
    ''' Outgoing and incoming frames share one layout. It is the preamble, then PART1, the
    ''' four-digit type, PART2 and a two-digit byte count. When the count isn't zero, PART3 and the
    ''' data follow. PART4 always ends the frame. PART1 also serves as one of the two accepted
    ''' setting values.
    ''' </summary>
    Private Const AAE As String = "414145"
    Private Const PART1 As String = "01"
    Private Const PART2 As String = "02"
    Private Const PART3 As String = "03"
    Private Const PART4 As String = "04"

    ''' <summary>
    ''' Used as the count field of a frame with no data, as the other accepted value for the
    ''' two-value settings, and as the value ClosePort sends to Cmd_InvCyclic.
    ''' </summary>
    Private Const ZERO As String = "00"

#Region "Commands"
    'Get information commands
    Public Const GETSERIALNO As String = "0101"
    ''' <summary>
    ''' Each code is written into the type field of an outgoing frame. The same code is compared
    ''' with the reply's type field, both in the Cmd_ methods and in the Select Case of
    ''' GetIncomingData, so a reply counts as matching only when its type echoes the request.
    ''' </summary>
    Public Const GETREADERTYPE As String = "0102"
    Public Const GETHARDWAREREV As String = "0103"
    Public Const GETSOFTWAREREV As String = "0104"
    Public Const GETBOOTLOADERREV As String = "0105"
    Public Const GETCURRENTSTATE As String = "0107"
    Public Const GETSTATUSREG As String = "0108"

    Public Const GETATTENUATION As String = "0201"
    Public Const GETFREQUENCY As String = "0204"
    Public Const GETSENSITIVITY As String = "0203"

    'Initialization commands
    Public Const REBOOT As String = "0301"
    ''' <summary>
    ''' The 03xx commands that take a setting pass it as the frame's data part. Heartbeat and
    ''' antenna accept only the exact text '00' or '01'; the other setters check only for blank or
    ''' wrongly sized input.
    ''' </summary>
    Public Const SETHEARTBEAT As String = "0302"
    Public Const SETANTENNA As String = "0303"
    Public Const SETATTENUATION As String = "0304"
    Public Const SETFREQUENCY As String = "0305"
    Public Const SETSENSITIVITY As String = "0306"
    Public Const FACTORYSETTINGS As String = "0320"
    Public Const SAVESETTINGS As String = "0321"

    'Set/Get Parameter
    Public Const SETPARAM As String = "0330"
    Public Const GETPARAM As String = "0331"

    'RFID READ AND WRITE
    Public Const INVSINGLE As String = "5001"
    Public Const INVCYCLIC As String = "5002"
    Public Const READFROMTAG As String = "5003"
    Public Const WRITETOTAG As String = "5004"
    Public Const LOCKTAG As String = "5005"
    Public Const KILLTAG As String = "5006"
    Public Const CUSTOMTAG As String = "5010"

    'RFID READ AND WRITE Notifications
    Public Const HEARTBEATINTERUPT As String = "9001"
    ''' <summary>
    ''' No method here sends these 90xx codes or HEARTBEATINTERUPT. They appear only as reply types,
    ''' which GetIncomingData decodes whenever IncomingMessage or GetMessage reads one.
    ''' </summary>
    Public Const INVCYCLICINTERUPT As String = "9002"
    Public Const STATECHGINTERUPT As String = "9003"
    Public Const STATUSREGCHGINTERUPT As String = "9004"

#End Region

#Region "Initialize, Open/Close Port"
    ''' <summary>
    ''' Sets up the shared manager and opens the first usable port. If no port answers, the object
    ''' is still built with no port open, so callers should check PortOpen before sending commands.
    ''' </summary>
    Public Sub New(typConnection As clsConnectionVars)
        Try

            ' Only the first instance creates the manager. A later instance constructed with
            ' different connection variables still uses the manager built from the first one's.
            If CommMgr Is Nothing Then
                CommMgr = New clsCommManager(typConnection)
            End If

            _typConnection = typConnection

            cboPorts = New ComboBox
            ' SetPortNameValues fills cboPorts.Items with port names, and the loop below probes
            ' them in that list order.
            CommMgr.SetPortNameValues(cboPorts)

            'Set other port parameters
            CommMgr.Parity = PARITY
            CommMgr.StopBits = STOPBITS
            CommMgr.DataBits = DATABITS
            CommMgr.BaudRate = BAUDRATE

            'Load available port array
            LoadPortsFromFile()

            'Cycle through the list of available ports
            For Each cboItem As Object In cboPorts.Items

                'If a list of available ports is provided, only cycle through those
                If _bAvailablePorts Then

                    'If port is in list and does not open, then try another port
                    If CStr(_hstAvailablePorts(cboItem.ToString)) = "" OrElse (OpenPort(cboItem.ToString) = False) Then
                        ' A port missing from the file list returns Nothing from the Hashtable,
                        ' and CStr(Nothing) is "". Because OrElse stops there, such a port is
                        ' skipped without being opened. A listed port that fails the serial-number
                        ' probe in OpenPort is skipped as well.
                        Continue For
                    Else
                        ' The first listed port that answers ends the search. Later ports are not
                        ' probed, even when several readers are attached.
                        Exit For
                    End If

                Else
                    'No list provided, simply cycle through available ports.
                    If OpenPort(cboItem.ToString) Then
                        ' Without a settings file, every enumerated port is probed in turn until
                        ' one answers. Each probe opens the port and sends a serial-number request
                        ' to whatever device is on it.
                        Exit For
                    End If

                End If
            Next

        Catch ex As Exception
            ' An exception raised here ends the port loop, so any remaining ports are not tried.
            ' OpenPort handles its own exceptions, so a failure inside one probe does not end the
            ' loop.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Probes a single port. It sets the name, opens the port and sends Cmd_GetSerialNo. The port
    ''' is kept only when the decoded reply has a non-empty ResponseData. For a GETSERIALNO reply,
    ''' that happens only when the reply carries exactly four data bytes.
    ''' </summary>
    Private Function OpenPort(ByVal sPortName As String) As Boolean
        ' Boolean Nothing is False, and that is the value returned if an exception occurs before
        ' bResult is assigned.
        Dim bResult As Boolean = Nothing
        Try
            ' CommMgr.OpenPort takes no argument, so the name is stored on the shared manager
            ' before the open is attempted.
            CommMgr.PortName = sPortName

            If CommMgr.OpenPort() Then

                'First check if we get correct result from the Get Serial number; If not close port.
                If (Cmd_GetSerialNo.ResponseData = "") Then 'Get Serial Number                    
                    ' A device that is silent or gives an unusable reply has its port closed
                    ' again, so the constructor can move on to the next candidate. _bPortOpen is
                    ' not changed on this path.
                    CommMgr.ClosePort()
                Else
                    ' Clearing after a successful probe stops leftover incoming data from being
                    ' read as the reply to the next command.
                    CommMgr.ClearIncomingMessage()
                    _bPortOpen = True
                End If
            End If

            ' The returned value is the instance field _bPortOpen, which PortName also reads.
            bResult = _bPortOpen
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Reads 'ComPort Settings.txt' from the process's current directory, if it exists, and records
    ''' each Port entry as an allowed port. The text is split on CR and any LF is removed, so CRLF
    ''' and CR-only files work line by line. A file that uses only LF collapses into a single line.
    ''' </summary>
    Friend Sub LoadPortsFromFile()
        Try
            Dim iArrayCounter As Integer

            'Do I have a file I can read from?
            Dim sBuffer As String = ""
            Dim sSeg() As String
            Dim sRec As String = ""
            Dim sID As String = ""
            Dim sValue As String = ""

            ' When the file is missing, _bAvailablePorts stays False and the constructor tries
            ' every enumerated port.
            If System.IO.File.Exists("ComPort Settings.txt") Then
                'Yes, read file.

                Dim sr As New System.IO.StreamReader(System.IO.File.Open("ComPort Settings.txt", IO.FileMode.Open))
                sBuffer = sr.ReadToEnd()
                sr.Close()
            Else
                'No, so exit function
                Exit Sub
            End If

            'Split the buffer into an array of strings
            sSeg = sBuffer.Split(vbCr)

            'Populate data
            For iArrayCounter = 0 To sSeg.Length - 1
                'Make sure we have data in the buffer 
                sRec = sSeg(iArrayCounter)

                'Remove all the line feeds
                sRec = sRec.Replace(vbLf, "")
                Dim iIndex As Integer
                ' Blank segments are ignored, including the empty one after a final line break and
                ' lines that held only a line feed.
                If sRec <> "" Then
                    'Get the position in the string of the end of the ID is
                    iIndex = InStr(sRec, "]")

                    ' A line has the form '[ID]xvalue'. The ID is the text between the first
                    ' character and the first ']', and the value starts two characters after the
                    ' ']'. For '[Port]=COM3', InStr returns 6, the ID is Substring(1, 4) = 'Port'
                    ' and the value is Substring(7) = 'COM3'.
                    If iIndex > 0 Then
                        'Sub out the ID from the data parameters
                        sID = sRec.Substring(1, iIndex - 2)
                        sValue = sRec.Substring(iIndex + 1)
                    Else
                        ' A line with no ']' gets an empty ID, which no Case matches, so the line
                        ' is ignored.
                        sID = ""
                        sValue = ""
                    End If

                    'What type of ID did we just read?
                    Select Case sID
                        ' Only the Port ID is used, and a repeated port simply overwrites its own
                        ' key. The value is stored untrimmed, and the constructor's Hashtable
                        ' lookup is exact and case-sensitive. So 'COM3 ' or 'com3' does not match
                        ' a port listed as 'COM3'.
                        Case "Port"
                            'Add value and increment array index. 
                            _hstAvailablePorts(sValue) = sValue
                            _bAvailablePorts = True
                    End Select
                End If
            Next iArrayCounter
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "General Functions"
    ''' <summary>
    ''' Reading this property refreshes _bPortOpen from the manager, so it also changes what
    ''' PortName returns afterwards.
    ''' </summary>
    Public ReadOnly Property PortOpen() As Boolean
        Get
            _bPortOpen = CommMgr.IsPortOpen

            Return _bPortOpen
        End Get
    End Property

    Public ReadOnly Property PortName() As String
        Get
            ' PortName relies on the cached flag, which only PortOpen, OpenPort and ClosePort
            ' update. Read PortOpen first to get a current answer.
            If _bPortOpen Then
                Return CommMgr.PortName
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Message and MessageType pass through the manager's fields. Because CommMgr is shared, they
    ''' reflect the latest activity of any instance, not just this one.
    ''' </summary>
    Public ReadOnly Property Message() As String
        Get
            Return CommMgr.Message

        End Get
    End Property

    Public ReadOnly Property MessageType() As String
        Get
            Return CommMgr.Type

        End Get
    End Property

    ''' <summary>
    ''' Stops cyclic inventory, clears pending input and closes the port. Cmd_InvCyclic waits
    ''' through IncomingMessage for the stop reply, which with the defaults takes up to about half a
    ''' second. The input is then cleared so nothing received before closing stays in the manager.
    ''' _bPortOpen ends up False even when the port was already closed.
    ''' </summary>
    Public Sub ClosePort()
        Try
            'Close port if open
            If CommMgr.IsPortOpen Then
                'If we are in RFID cyclical mode then we must first 
                'set the device to stop reading tags and then close the port

                Cmd_InvCyclic(ZERO)

                'Clear receive buffer
                CommMgr.ClearIncomingMessage()

                'Then close to port
                CommMgr.ClosePort()
            End If

            'Set port flag
            _bPortOpen = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Gives callers the same polling that the Cmd_ methods use, for reading frames that no command
    ''' asked for, such as the 90xx notifications. The packet is decoded, but OutgoingMessage is not
    ''' set and there is no type-match step, so Result comes only from decoding. If an exception
    ''' occurs, the empty packet created here is returned.
    ''' </summary>
    Public Function GetMessage(Optional ByVal iCheckCount As Integer = 5, Optional ByVal iSleep As Integer = 100) As cls_AAE_RFIDMessage
        Dim commMsg As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            commMsg = IncomingMessage(iCheckCount, iSleep)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return commMsg
    End Function
#End Region

#Region "Information Commands"
    ''' <summary>
    ''' Sends a GETSERIALNO frame with no data and returns the decoded reply. OpenPort uses this
    ''' call to recognise a reader. The request frame is the 18 characters '414145', '01', '0101',
    ''' '02', '00', '04' joined together.
    ''' </summary>
    Public Function Cmd_GetSerialNo() As cls_AAE_RFIDMessage
        Dim rsPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try

            Dim sData As String = ""

            'Build Message
            sData = SetMessage(GETSERIALNO)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            rsPacket = IncomingMessage()

            ' OutgoingMessage keeps the exact frame that was sent. Result becomes True when the
            ' reply's type echoes the command, even if decoding wrote an 'Invalid ...'
            ' ProcessedMessage. A reply of any other type keeps whatever Result decoding gave it,
            ' and decoding sets True for several notification and setter types.
            With rsPacket
                .OutgoingMessage = sData
                If .MessageType = GETSERIALNO Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rsPacket
    End Function

    ''' <summary>
    ''' Same request and reply cycle as Cmd_GetSerialNo, but with the GETREADERTYPE code. A valid
    ''' reply has four data bytes, shown as dash-separated pairs.
    ''' </summary>
    Public Function Cmd_GetReaderType() As cls_AAE_RFIDMessage
        Dim rsPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try

            Dim sData As String = ""

            'Build Message
            sData = SetMessage(GETREADERTYPE)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            rsPacket = IncomingMessage()

            With rsPacket
                .OutgoingMessage = sData
                If .MessageType = GETREADERTYPE Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rsPacket
    End Function

    ''' <summary>
    ''' Sends GETHARDWAREREV with no data. Of the four bytes in a valid reply, only the last two are
    ''' kept, as a dotted revision in ResponseData.
    ''' </summary>
    Public Function Cmd_GetHardwareRev() As cls_AAE_RFIDMessage
        Dim rsPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try

            Dim sData As String = ""

            'Build Message
            sData = SetMessage(GETHARDWAREREV)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            rsPacket = IncomingMessage()

            With rsPacket
                .OutgoingMessage = sData
                If .MessageType = GETHARDWAREREV Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rsPacket
    End Function

    ''' <summary>
    ''' Sends GETSOFTWAREREV with no data. The four reply bytes are decoded as two dotted revisions,
    ''' each made from two bytes.
    ''' </summary>
    Public Function Cmd_GetSoftwareRev() As cls_AAE_RFIDMessage
        Dim rsPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try

            Dim sData As String = ""

            'Build Message
            sData = SetMessage(GETSOFTWAREREV)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            rsPacket = IncomingMessage()

            With rsPacket
                .OutgoingMessage = sData
                If .MessageType = GETSOFTWAREREV Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rsPacket
    End Function

    Public Function Cmd_GetBootLoaderRev() As cls_AAE_RFIDMessage
        Dim rsPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try

            Dim sData As String = ""

            'Build Message
            sData = SetMessage(GETBOOTLOADERREV)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            rsPacket = IncomingMessage()

            With rsPacket
                .OutgoingMessage = sData
                If .MessageType = GETBOOTLOADERREV Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rsPacket
    End Function

    ''' <summary>
    ''' Sends GETCURRENTSTATE with no data. The one-byte reply goes into Status, so ResponseData
    ''' stays empty even on success.
    ''' </summary>
    Public Function Cmd_GetCurrentState() As cls_AAE_RFIDMessage
        Dim rsPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try

            Dim sData As String = ""

            'Build Message
            sData = SetMessage(GETCURRENTSTATE)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            rsPacket = IncomingMessage()

            With rsPacket
                .OutgoingMessage = sData
                If .MessageType = GETCURRENTSTATE Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rsPacket
    End Function

    Public Function Cmd_GetStatusRegister() As cls_AAE_RFIDMessage
        Dim rsPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try

            Dim sData As String = ""

            'Build Message
            sData = SetMessage(GETSTATUSREG)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            rsPacket = IncomingMessage()

            With rsPacket
                .OutgoingMessage = sData
                If .MessageType = GETSTATUSREG Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rsPacket
    End Function

    ''' <summary>
    ''' Sends GETATTENUATION with no data. The seven-byte reply is shown only in ProcessedMessage,
    ''' and Status and ResponseData stay empty.
    ''' </summary>
    Public Function Cmd_GetAttenuation() As cls_AAE_RFIDMessage
        Dim rsPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try

            Dim sData As String = ""

            'Build Message
            sData = SetMessage(GETATTENUATION)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            rsPacket = IncomingMessage()

            With rsPacket
                .OutgoingMessage = sData
                If .MessageType = GETATTENUATION Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rsPacket
    End Function

    ''' <summary>
    ''' Sends GETFREQUENCY with no data. Decoding accepts replies of 3 to 13 bytes and lists each
    ''' frequency the reply's count byte announces.
    ''' </summary>
    Public Function Cmd_GetFrequency() As cls_AAE_RFIDMessage
        Dim rsPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try

            Dim sData As String = ""

            'Build Message
            sData = SetMessage(GETFREQUENCY)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            rsPacket = IncomingMessage()

            With rsPacket
                .OutgoingMessage = sData
                If .MessageType = GETFREQUENCY Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rsPacket
    End Function

    Public Function Cmd_GetSensitivity() As cls_AAE_RFIDMessage
        Dim rsPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try

            Dim sData As String = ""

            'Build Message
            sData = SetMessage(GETSENSITIVITY)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            rsPacket = IncomingMessage()

            With rsPacket
                .OutgoingMessage = sData
                If .MessageType = GETSENSITIVITY Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rsPacket
    End Function
#End Region

#Region "Setup Commands"
    ''' <summary>
    ''' Sends REBOOT with no data and returns without reading any reply, so it reports nothing about
    ''' success. Any reply the device sends is not consumed here, and ClearMessage can discard it.
    ''' </summary>
    Public Sub Cmd_Reboot()
        Try
            Dim sData As String = ""
            sData = SetMessage(REBOOT)

            'Write Message
            WriteMessage(sData)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sends SETHEARTBEAT with a one-byte setting, which must be exactly '00' or '01'. Any other
    ''' value returns at once with IncomingMessage set to 'Invalid Setting', and nothing is written
    ''' to the port.
    ''' </summary>
    Public Function Cmd_GetHeartbeat(ByVal sSetting As String) As cls_AAE_RFIDMessage
        Dim cls As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            Dim sData As String = ""
            ' The comparison is on exact text, so '1', ' 01' and '0001' are all rejected. A
            ' Nothing setting also fails, because VB treats Nothing as "" when comparing strings.
            If sSetting <> ZERO And sSetting <> PART1 Then
                cls = New cls_AAE_RFIDMessage
                cls.IncomingMessage = "Invalid Setting"
                Return cls
            End If

            'Build Message
            sData = SetMessage(SETHEARTBEAT, sSetting)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            cls = IncomingMessage()

            With cls
                .OutgoingMessage = sData
                If .MessageType = SETHEARTBEAT Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cls
    End Function

    ''' <summary>
    ''' Uses the same '00'/'01' check and frame shape as Cmd_GetHeartbeat, with the SETANTENNA code.
    ''' A setting of '01' produces the frame 4141450103030201030104.
    ''' </summary>
    Public Function Cmd_SetAntenna(ByVal sSetting As String) As cls_AAE_RFIDMessage
        Dim cls As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            Dim sData As String = ""
            If sSetting <> ZERO And sSetting <> PART1 Then
                cls = New cls_AAE_RFIDMessage
                cls.IncomingMessage = "Invalid Setting"
                Return cls
            End If

            'Build Message
            sData = SetMessage(SETANTENNA, sSetting)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            cls = IncomingMessage()

            With cls
                .OutgoingMessage = sData
                If .MessageType = SETANTENNA Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cls
    End Function

    ''' <summary>
    ''' The setting must be four characters after trimming, which is two hex bytes, but the
    ''' untrimmed string is what gets measured and sent. '0010' gives the count '02' and the frame
    ''' 414145 01 0304 02 02 03 0010 04, built without spaces. A Nothing setting throws at Trim, and
    ''' the handler reports it.
    ''' </summary>
    Public Function Cmd_SetAttenuation(ByVal sSetting As String) As cls_AAE_RFIDMessage
        Dim cls As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            Dim sData As String = ""
            If sSetting.Trim.Length <> 4 Then
                cls = New cls_AAE_RFIDMessage
                cls.IncomingMessage = "Invalid Setting"
                Return cls
            End If

            'Build Message
            sData = SetMessage(SETATTENUATION, sSetting)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            cls = IncomingMessage()

            With cls
                .OutgoingMessage = sData
                If .MessageType = SETATTENUATION Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cls
    End Function

    ''' <summary>
    ''' Only blank or whitespace-only settings are rejected. Length and content go to the device
    ''' unchecked. An odd number of characters is rounded down in the count field, so five
    ''' characters give '02'.
    ''' </summary>
    Public Function Cmd_SetFrequency(ByVal sSetting As String) As cls_AAE_RFIDMessage
        Dim cls As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            Dim sData As String = ""
            If sSetting.Trim = "" Then
                cls = New cls_AAE_RFIDMessage
                cls.IncomingMessage = "Invalid Setting"
                Return cls
            End If

            'Build Message
            sData = SetMessage(SETFREQUENCY, sSetting)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            cls = IncomingMessage()

            With cls
                .OutgoingMessage = sData
                If .MessageType = SETFREQUENCY Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cls
    End Function

    ''' <summary>
    ''' Uses the same blank-only check as Cmd_SetFrequency, with the SETSENSITIVITY code. The
    ''' decoded reply's single status byte goes into Status.
    ''' </summary>
    Public Function Cmd_SetSensitivity(ByVal sSetting As String) As cls_AAE_RFIDMessage
        Dim cls As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            Dim sData As String = ""
            If sSetting.Trim = "" Then
                cls = New cls_AAE_RFIDMessage
                cls.IncomingMessage = "Invalid Setting"
                Return cls
            End If

            'Build Message
            sData = SetMessage(SETSENSITIVITY, sSetting)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            cls = IncomingMessage()

            With cls
                .OutgoingMessage = sData
                If .MessageType = SETSENSITIVITY Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cls
    End Function

    ''' <summary>
    ''' Sends FACTORYSETTINGS with no data. The reply's one status byte goes into Status, and any
    ''' other reply length is marked invalid.
    ''' </summary>
    Public Function Cmd_FactorySettings() As cls_AAE_RFIDMessage
        Dim rsPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try

            Dim sData As String = ""

            'Build Message
            sData = SetMessage(FACTORYSETTINGS)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            rsPacket = IncomingMessage()

            With rsPacket
                .OutgoingMessage = sData
                If .MessageType = FACTORYSETTINGS Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rsPacket
    End Function

    ''' <summary>
    ''' Sends SAVESETTINGS with no data and decodes a one-byte status, the same way as
    ''' Cmd_FactorySettings.
    ''' </summary>
    Public Function Cmd_SaveSettings() As cls_AAE_RFIDMessage
        Dim rsPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try

            Dim sData As String = ""

            'Build Message
            sData = SetMessage(SAVESETTINGS)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            rsPacket = IncomingMessage()

            With rsPacket
                .OutgoingMessage = sData
                If .MessageType = SAVESETTINGS Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rsPacket
    End Function

    ''' <summary>
    ''' The caller supplies the whole parameter payload as hex text, and only blank input is
    ''' refused. The reply is expected to be a single status byte.
    ''' </summary>
    Public Function Cmd_SetParam(ByVal sSetting As String) As cls_AAE_RFIDMessage
        Dim cls As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            Dim sData As String = ""
            If sSetting.Trim = "" Then
                cls = New cls_AAE_RFIDMessage
                cls.IncomingMessage = "Invalid Setting"
                Return cls
            End If

            'Build Message
            sData = SetMessage(SETPARAM, sSetting)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            cls = IncomingMessage()

            With cls
                .OutgoingMessage = sData
                If .MessageType = SETPARAM Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cls
    End Function

    ''' <summary>
    ''' sSetting is sent unchanged as the data part. GetIncomingData then extracts the returned
    ''' parameter bytes into ResponseData, using the size byte the device sends back.
    ''' </summary>
    Public Function Cmd_GetParam(ByVal sSetting As String) As cls_AAE_RFIDMessage
        Dim cls As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            Dim sData As String = ""
            If sSetting.Trim = "" Then
                cls = New cls_AAE_RFIDMessage
                cls.IncomingMessage = "Invalid Setting"
                Return cls
            End If

            'Build Message
            sData = SetMessage(GETPARAM, sSetting)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            cls = IncomingMessage()

            With cls
                .OutgoingMessage = sData
                If .MessageType = GETPARAM Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cls
    End Function
#End Region

#Region "RFID Commands"
    ''' <summary>
    ''' Runs one inventory round with no data. A tag ID, if found, comes back dash-separated in
    ''' ResponseData. A three-byte reply is reported as 'No Tag Read'.
    ''' </summary>
    Public Function Cmd_InvSingle() As cls_AAE_RFIDMessage
        Dim rsPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try

            Dim sData As String = ""

            'Build Message
            sData = SetMessage(INVSINGLE)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            rsPacket = IncomingMessage()

            With rsPacket
                .OutgoingMessage = sData
                If .MessageType = INVSINGLE Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rsPacket
    End Function

    ''' <summary>
    ''' Accepts only '00' or '01', checked the same way as Cmd_GetHeartbeat. ClosePort sends '00'
    ''' through this method before closing the port.
    ''' </summary>
    Public Function Cmd_InvCyclic(ByVal sSetting As String) As cls_AAE_RFIDMessage
        Dim cls As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            Dim sData As String = ""
            If sSetting <> ZERO And sSetting <> PART1 Then
                cls = New cls_AAE_RFIDMessage
                cls.IncomingMessage = "Invalid Setting"
                Return cls
            End If

            'Build Message
            sData = SetMessage(INVCYCLIC, sSetting)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            cls = IncomingMessage()

            With cls
                .OutgoingMessage = sData
                If .MessageType = INVCYCLIC Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cls
    End Function

    ''' <summary>
    ''' Any non-empty setting is sent as it is, whitespace included. The reply goes through the
    ''' frame checks, but decoding only labels it, so ResponseData stays empty and the payload is
    ''' available only in IncomingData.
    ''' </summary>
    Public Function Cmd_ReadFromTag(ByVal sSetting As String) As cls_AAE_RFIDMessage
        Dim cls As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            Dim sData As String = ""
            If sSetting = "" Then
                cls = New cls_AAE_RFIDMessage
                cls.IncomingMessage = "Invalid Setting"
                Return cls
            End If

            'Build Message
            sData = SetMessage(READFROMTAG, sSetting)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            cls = IncomingMessage()

            With cls
                .OutgoingMessage = sData
                If .MessageType = READFROMTAG Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cls
    End Function

    ''' <summary>
    ''' Sends WRITETOTAG the same way Cmd_ReadFromTag sends its code. The reply is labelled but not
    ''' decoded.
    ''' </summary>
    Public Function Cmd_WriteToTag(ByVal sSetting As String) As cls_AAE_RFIDMessage
        Dim cls As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            Dim sData As String = ""
            If sSetting = "" Then
                cls = New cls_AAE_RFIDMessage
                cls.IncomingMessage = "Invalid Setting"
                Return cls
            End If

            'Build Message
            sData = SetMessage(WRITETOTAG, sSetting)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            cls = IncomingMessage()

            With cls
                .OutgoingMessage = sData
                If .MessageType = WRITETOTAG Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cls
    End Function

    ''' <summary>
    ''' Sends LOCKTAG the same way as Cmd_ReadFromTag. Any non-empty setting is sent unchecked.
    ''' </summary>
    Public Function Cmd_LockTag(ByVal sSetting As String) As cls_AAE_RFIDMessage
        Dim cls As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            Dim sData As String = ""
            If sSetting = "" Then
                cls = New cls_AAE_RFIDMessage
                cls.IncomingMessage = "Invalid Setting"
                Return cls
            End If

            'Build Message
            sData = SetMessage(LOCKTAG, sSetting)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            cls = IncomingMessage()

            With cls
                .OutgoingMessage = sData
                If .MessageType = LOCKTAG Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cls
    End Function

    ''' <summary>
    ''' Sends KILLTAG the same way as Cmd_ReadFromTag. The reply data is left in IncomingData only.
    ''' </summary>
    Public Function Cmd_KillTag(ByVal sSetting As String) As cls_AAE_RFIDMessage
        Dim cls As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            Dim sData As String = ""
            If sSetting = "" Then
                cls = New cls_AAE_RFIDMessage
                cls.IncomingMessage = "Invalid Setting"
                Return cls
            End If

            'Build Message
            sData = SetMessage(KILLTAG, sSetting)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            cls = IncomingMessage()

            With cls
                .OutgoingMessage = sData
                If .MessageType = KILLTAG Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cls
    End Function

    ''' <summary>
    ''' Sends CUSTOMTAG the same way as Cmd_ReadFromTag. The caller builds the whole data part.
    ''' </summary>
    Public Function Cmd_CustomTag(ByVal sSetting As String) As cls_AAE_RFIDMessage
        Dim cls As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            Dim sData As String = ""
            If sSetting = "" Then
                cls = New cls_AAE_RFIDMessage
                cls.IncomingMessage = "Invalid Setting"
                Return cls
            End If

            'Build Message
            sData = SetMessage(CUSTOMTAG, sSetting)

            'Write Message
            WriteMessage(sData)

            'Listen for reply
            cls = IncomingMessage()

            With cls
                .OutgoingMessage = sData
                If .MessageType = CUSTOMTAG Then
                    .Result = True
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cls
    End Function
#End Region

#Region "Message Functions"
    ''' <summary>
    ''' Builds the outgoing frame as unspaced hex text. It also switches the shared manager to hex
    ''' transmission, so it must run before WriteMessage. For GETSERIALNO with no data the result is
    ''' 414145 01 0101 02 00 04, shown here with spaces. If an exception occurs, the frame built up
    ''' to that point is returned.
    ''' </summary>
    Private Function SetMessage(ByVal sMessageType As String, Optional ByVal sMessage As String = "") As String
        Dim bResult As String = ""
        Try

            Dim sMessageLength As String = ""
            Dim iLength As Integer
            'Get length of message

            iLength = sMessage.Length

            'Write preamble
            bResult = bResult & AAE

            'Write start of datagram
            bResult = bResult & PART1

            'Write message type
            bResult = bResult & sMessageType


            'Write start of data length
            bResult = bResult & PART2

            'Determine length of message
            If iLength = 0 Then
                ' With no data, PART3 is left out as well. The frame is then 18 characters, the
                ' same minimum that GetIncomingData requires of replies.
                bResult = bResult & ZERO
            Else
                ' The length field is the byte count of sMessage, two characters per byte, as hex
                ' padded or cut to two digits. "0010" gives "02".
                sMessageLength = Right("0" & Hex(iLength \ 2), 2)
                ' A count above 255 bytes keeps only its last two hex digits. A 300-byte payload
                ' has hex 12C, so the field reads '2C'.
                bResult = bResult & sMessageLength

                'Write start of message
                bResult = bResult & PART3

                'Write message
                bResult = bResult & sMessage
            End If

            'Write end
            bResult = bResult & PART4


            'Set communiction mode
            CommMgr.CurrentTransmissionType = clsCommManager.TransmissionType.Hex

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    Private Sub WriteMessage(ByVal sMessage As String)
        Try
            ' Each write marks the manager's message type as Normal. The hex transmission mode
            ' comes from the SetMessage call that ran just before.
            CommMgr.Type = clsCommManager.MessageType.Normal
            CommMgr.WriteData(sMessage)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Polls the manager up to iCheckCount + 1 times. It sleeps iSleep ms between reads but not
    ''' before the first, and decodes the first non-empty read. With the defaults that is six reads
    ''' and at most about 500 ms of sleep, during which the calling thread is blocked.
    ''' </summary>
    Private Function IncomingMessage(Optional ByVal iCheckCount As Integer = 5, Optional ByVal iSleep As Integer = 100) As cls_AAE_RFIDMessage
        Dim rsPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            Dim sData As String = ""

            'Loop for as many times as requested
            For lLoop As Integer = 0 To iCheckCount

                If lLoop > 0 Then
                    'Wait before checking again
                    System.Threading.Thread.Sleep(iSleep)
                End If

                'Move data from serial port manager to our buffer
                sData = CommMgr.GetIncomingMessage()

                'Exit loop if we have data
                If sData <> "" Then Exit For
            Next

            'Check that we have a value in the incoming message
            If sData = "" Then
                ' If no data arrives within the window, a new empty packet is returned. Nothing is
                ' assigned to its MessageType, so a caller's type check does not match.
                rsPacket = New cls_AAE_RFIDMessage
            Else
                rsPacket = GetIncomingData(sData)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rsPacket
    End Function

    ''' <summary>
    ''' Reads once, without waiting, through LookIncomingMessage instead of GetIncomingMessage, and
    ''' decodes the result the same way IncomingMessage does.
    ''' </summary>
    Private Function CheckMessage() As cls_AAE_RFIDMessage
        Dim rsPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage
        Try
            Dim sData As String = ""

            'Move data from serial port manager to our buffer
            sData = CommMgr.LookIncomingMessage()

            'Check that we have a value in the incoming message
            If sData = "" Then
                rsPacket = New cls_AAE_RFIDMessage
            Else
                rsPacket = GetIncomingData(sData)

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rsPacket
    End Function

    Public Sub ClearMessage()
        'Clear the incoming buffer
        Try
            ' Useful after Cmd_Reboot, whose reply is never read here, or whenever pending input
            ' should not be taken as the next command's reply.
            CommMgr.ClearIncomingMessage()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the frame step by step and stops at the first failure. It leaves a reason in
    ''' ProcessedMessage along with any fields parsed so far, and only a frame that passes every
    ''' check reaches Decode. It expects space-separated hex pairs, for example '41 41 45 01 01 01
    ''' 02 04 03 12 34 56 78 04' for a serial-number reply.
    ''' </summary>
    Private Function GetIncomingData(ByVal sIncomingMessage As String) As cls_AAE_RFIDMessage
        'This function processes the incoming data and returns a class containing 
        'the processed data from the device
        Dim oPacket As cls_AAE_RFIDMessage = New cls_AAE_RFIDMessage

        Try

            Dim sTemp As String = ""

            With oPacket
                .ProcessedMessage = ""
                ' ResponseData is reset here because the decoders append to it with &=.
                .ResponseData = ""

                'Set incoming raw message
                .IncomingMessage = sIncomingMessage

                'Split message into elements
                Dim values() As String = .IncomingMessage.Split(" ")

                'Check if we have an appropriate amount of data
                If values.Count < 9 Then
                    ' The raw text must split on single spaces into at least nine pieces, which
                    ' means it needs at least eight spaces. A reply without spaces fails here no
                    ' matter how long it is.
                    .ProcessedMessage = "Invalid Message Format"
                    Return oPacket
                End If

                'First we will remove the extra spaces
                sTemp = .IncomingMessage.Replace(" ", "")

                'First test that we have enough data
                .MessageLength = sTemp.Length
                ' 18 characters is the smallest possible frame: 6 for the preamble, 2 for PART1, 4
                ' for the type, 2 for PART2, 2 for the count and 2 for PART4.
                If .MessageLength < 18 Then
                    .ProcessedMessage = "Invalid Message Length"
                    Return oPacket
                End If

                'Check for the preamble
                If sTemp.Substring(0, 6) <> AAE Then
                    .ProcessedMessage = "Message Part Missing"
                    Return oPacket
                End If

                'Check for Part1
                If sTemp.Substring(6, 2) <> PART1 Then
                    ' Fixed positions once the spaces are removed: preamble 0-5, PART1 6-7, type
                    ' 8-11, PART2 12-13, count 14-15, then PART3 or PART4 at 16-17. MessageType is
                    ' stored before the PART2 check, so a frame that fails later still shows its
                    ' type.
                    .ProcessedMessage = "Message Part Missing"
                    Return oPacket
                End If

                'Get message type
                .MessageType = sTemp.Substring(8, 4)

                'Check for Part2
                If sTemp.Substring(12, 2) <> PART2 Then
                    .ProcessedMessage = "Message Part Missing"
                    Return oPacket
                End If

                'Get message data length
                .DataLength = CInt("&H00" & sTemp.Substring(14, 2)) * 2

                ' DataLength is measured in characters. The count byte is read as hex and doubled,
                ' so '04' gives 8 and '0A' gives 20.
                If .DataLength = 0 Then
                    'If data length is 0 then no data is passed
                    .IncomingData = ""

                    'Check if end of message passed
                    If sTemp.Substring(16, 2) <> PART4 Then
                        .ProcessedMessage = "Message Part Missing"
                        Return oPacket
                    End If
                    ' A frame with no data has PART4 right after the count. It skips the PART3 and
                    ' data checks and goes straight to decoding with IncomingData empty.
                    GoTo Decode
                End If

                'Check if we have a proper length message now
                If .MessageLength < .DataLength + 20 Then
                    ' A frame with data needs DataLength plus 20 characters: the 18 fixed ones
                    ' plus 2 for PART3. Extra characters after PART4 are accepted and ignored. The
                    ' 28-character example above has exactly 8 + 20.
                    .ProcessedMessage = "Invalid Message Length"
                    Return oPacket
                End If

                'Check for Part3
                If sTemp.Substring(16, 2) <> PART3 Then
                    .ProcessedMessage = "Message Part Missing"
                    Return oPacket
                End If

                'Check if we have a proper length message now
                If .MessageLength < .DataLength + 20 Then
                    .ProcessedMessage = "Invalid Message Length"
                    Return oPacket
                End If

                'Get the incoming data
                .IncomingData = sTemp.Substring(18, .DataLength)

                'Check for Part4
                If sTemp.Substring(.DataLength + 18, 2) <> PART4 Then
                    ' PART4 must sit immediately after the data, at position DataLength + 18. In
                    ' the 28-character example that is position 26, and IncomingData is
                    ' '12345678'.
                    .ProcessedMessage = "Message Part Missing"
                    Return oPacket
                End If
' MessageType selects the decoder. A type not listed below leaves ProcessedMessage empty, with the
' payload still in IncomingData. Each decoder checks its own expected length, in characters,
' before reading any fields.
Decode:
                'Ok, so far all the checkpoints have passed. 
                'We can now decode the message

                Select Case .MessageType
                    Case GETSERIALNO
                        ' Four data bytes become 'aa-bb-cc-dd' in ResponseData. OpenPort treats a
                        ' non-empty value here as proof that the port holds a reader.
                        If .DataLength <> 8 Then
                            .ProcessedMessage = "Invalid Serial No."
                        Else
                            .ResponseData &= .IncomingData.Substring(0, 2) & "-"
                            .ResponseData &= .IncomingData.Substring(2, 2) & "-"
                            .ResponseData &= .IncomingData.Substring(4, 2) & "-"
                            .ResponseData &= .IncomingData.Substring(6, 2)

                            .ProcessedMessage = "Serial No.: " & .ResponseData
                        End If

                    Case GETREADERTYPE
                        If .DataLength <> 8 Then
                            .ProcessedMessage = "Invalid Reader Type"
                        Else
                            .ResponseData &= .IncomingData.Substring(0, 2) & "-"
                            .ResponseData &= .IncomingData.Substring(2, 2) & "-"
                            .ResponseData &= .IncomingData.Substring(4, 2) & "-"
                            .ResponseData &= .IncomingData.Substring(6, 2)

                            .ProcessedMessage = "Reader Type: " & .ResponseData
                        End If

                    Case GETHARDWAREREV
                        If .DataLength <> 8 Then
                            .ProcessedMessage = "Invalid Hardware Revision"
                        Else
                            ' Only the last two of the four bytes are kept, so data '00000102'
                            ' gives '01.02'.
                            .ResponseData &= .IncomingData.Substring(4, 2) & "."
                            .ResponseData &= .IncomingData.Substring(6, 2)

                            .ProcessedMessage = "Hardware Revision: " & .ResponseData
                        End If

                    Case GETSOFTWAREREV
                        If .DataLength <> 8 Then
                            .ProcessedMessage = "Invalid Software Revision"
                        Else
                            ' Data '01020304' gives ' App:-01.02 Kernal:-03.04', including the
                            ' leading space.
                            .ResponseData &= " App:-" & .IncomingData.Substring(0, 2) & "."
                            .ResponseData &= .IncomingData.Substring(2, 2)
                            .ResponseData &= " Kernal:-" & .IncomingData.Substring(4, 2) & "."
                            .ResponseData &= .IncomingData.Substring(6, 2)

                            .ProcessedMessage = "Software Revision: " & .ResponseData
                        End If

                    Case GETBOOTLOADERREV
                        If .DataLength <> 8 Then
                            .ProcessedMessage = "Invalid Boot Loader Revision"
                        Else
                            ' Decoded like the hardware revision: the first two bytes are dropped
                            ' and the last two become 'xx.yy'.
                            .ResponseData &= .IncomingData.Substring(4, 2) & "."
                            .ResponseData &= .IncomingData.Substring(6, 2)

                            .ProcessedMessage = "Boot Loader Revision: " & .ResponseData
                        End If

                    Case GETCURRENTSTATE
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Current State"
                        Else
                            ' The state byte goes to Status rather than ResponseData.
                            .Status &= .IncomingData.Substring(0, 2)

                            .ProcessedMessage = "Current State: " & .Status
                        End If

                    Case GETSTATUSREG
                        If .DataLength <> 8 Then
                            .ProcessedMessage = "Invalid Status Register"
                        Else
                            ' The four bytes are returned unchanged as eight hex characters.
                            .ResponseData &= .IncomingData.Substring(0, 8)

                            .ProcessedMessage = "Status Register: " & .ResponseData
                        End If

                    Case GETATTENUATION
                        If .DataLength <> 14 Then
                            .ProcessedMessage = "Invalid Attenuation"
                        Else
                            ' The seven bytes are read as a one-byte status followed by two-byte
                            ' max and current values. The last two bytes are not shown, and Status
                            ' and ResponseData stay empty.
                            .ProcessedMessage = "Attenuation: "
                            .ProcessedMessage &= " Status " & .IncomingData.Substring(0, 2)
                            .ProcessedMessage &= " Max " & .IncomingData.Substring(2, 4)
                            .ProcessedMessage &= " Current " & .IncomingData.Substring(6, 4)
                        End If

                    Case GETFREQUENCY
                        ' Between 3 and 13 data bytes are accepted: four one-byte fields followed
                        ' by up to three 3-byte frequencies, since 26 characters is 8 + 3 × 6.
                        If .DataLength < 6 Or .DataLength > 26 Then
                            .ProcessedMessage = "Invalid Frequency"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)

                            .ProcessedMessage = "Frequency: Status "
                            .ProcessedMessage &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage &= " Mode " & .IncomingData.Substring(2, 2)
                            .ProcessedMessage &= " Max Freq. " & .IncomingData.Substring(4, 2)
                            .ProcessedMessage &= " Count " & .IncomingData.Substring(6, 2)

                            ' The count byte at data position 6 sets how many 6-character
                            ' frequencies follow from position 8. A count of 2 reads positions 8
                            ' and 14, so the data part must hold 20 characters.
                            For x As Integer = 1 To CInt("&H00" & .IncomingData.Substring(6, 2))
                                .ProcessedMessage &= " Freq " & x.ToString
                                .ProcessedMessage &= .IncomingData.Substring(8 + ((x - 1) * 6), 6)
                            Next
                        End If

                    Case GETSENSITIVITY
                        If .DataLength <> 14 Then
                            .ProcessedMessage = "Invalid Sensitivity"
                        Else
                            ' Seven bytes: a status byte, then two-byte max, min and current
                            ' values.
                            .Status &= .IncomingData.Substring(0, 2)

                            .ProcessedMessage = "Sensitivity: Status "
                            .ProcessedMessage &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage &= " Max " & .IncomingData.Substring(2, 4)
                            .ProcessedMessage &= " Min " & .IncomingData.Substring(6, 4)
                            .ProcessedMessage &= " Current " & .IncomingData.Substring(10, 4)
                        End If

                    Case SETHEARTBEAT
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Set Heartbeat"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)

                            .ProcessedMessage = "Heartbeat: Status " & .Status
                            ' SETHEARTBEAT replies set Result during decoding, as SETATTENUATION
                            ' and several interrupt types do. Such a reply therefore shows Result
                            ' True even when it arrives in answer to a different command.
                            .Result = True
                        End If

                    Case SETANTENNA
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Set Antenna"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)

                            .ProcessedMessage = "Antenna: Status " & .Status
                        End If

                    Case SETATTENUATION
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Set Atennuation"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)

                            .ProcessedMessage = "Atennuation: Status " & .Status
                            .Result = True
                        End If

                    Case SETFREQUENCY
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Set Frequency"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)

                            .ProcessedMessage = "Frequency: Status " & .Status
                        End If

                    Case SETSENSITIVITY
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Set Sensitivity"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)
                            .ResponseData &= .IncomingData.Substring(2)

                            .ProcessedMessage = "Sensitivity: Status " & .Status
                            .ProcessedMessage &= " Actual " & .ResponseData

                        End If

                    Case FACTORYSETTINGS
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Factory Settings"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)

                            .ProcessedMessage = "Factory Settings: Status " & .Status
                        End If

                    Case SAVESETTINGS
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Save Settings"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)

                            .ProcessedMessage = "Save Settings: Status " & .Status
                        End If

                    Case SETPARAM
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Set Param"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)

                            .ProcessedMessage = "Set Param: Status " & .Status
                        End If
                    Case GETPARAM
                        If .DataLength < 4 Then
                            .ProcessedMessage = "Invalid Get Param"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)

                            ' The size byte counts parameter bytes and is doubled to get
                            ' characters. Size '03' takes six characters starting at data position
                            ' 4.
                            Dim iCount As Integer = CInt("&H00" & .IncomingData.Substring(2, 2)) * 2

                            .ResponseData &= .IncomingData.Substring(4, iCount)

                            .ProcessedMessage = "Get Param: Status " & .Status
                            .ProcessedMessage &= " Size " & .IncomingData.Substring(2, 2)
                            .ProcessedMessage &= " Param " & .ResponseData
                        End If

                    Case INVSINGLE
                        If .DataLength < 12 Then
                            ' Replies shorter than six bytes carry no tag. Exactly three bytes
                            ' means no tag was found, and any other short length is treated as
                            ' malformed.
                            If .DataLength = 6 Then
                                .ProcessedMessage = "No Tag Read"
                            Else
                                .ProcessedMessage = "Invalid Inventory Single"
                            End If

                        Else
                            .Status &= .IncomingData.Substring(0, 2)

                            ' The ID length byte sits at data position 10 and counts bytes. The ID
                            ' starts at position 12 and is split into dash-separated pairs, so
                            ' '3000AB12' becomes '30-00-AB-12'.
                            Dim iCount As Integer = CInt("&H00" & .IncomingData.Substring(10, 2)) * 2

                            .ResponseData &= Separate(.IncomingData.Substring(12, iCount), "-")

                            .ProcessedMessage = "Inventory Single: Status " & .Status
                            .ProcessedMessage &= " ID Count " & .IncomingData.Substring(2, 2)
                            .ProcessedMessage &= " Packet ID Count " & .IncomingData.Substring(4, 2)
                            .ProcessedMessage &= " TagInfo Length " & .IncomingData.Substring(6, 2)
                            .ProcessedMessage &= " Start " & .IncomingData.Substring(8, 2)
                            .ProcessedMessage &= " ID Length " & .IncomingData.Substring(10, 2)
                            .ProcessedMessage &= vbCrLf & vbTab & " Tag ID " & .ResponseData
                        End If

                    Case INVCYCLIC
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Inventory Cyclic"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)

                            .ProcessedMessage = "Inventory Cyclic: Status " & .Status
                        End If

                    Case READFROMTAG
                        ' Replies to the tag read, write, lock, kill and custom commands pass the
                        ' frame checks but are only labelled. Their payload is available only in
                        ' IncomingData.
                        .ProcessedMessage = "READFROMTAG not currently supported"

                    Case WRITETOTAG
                        .ProcessedMessage = "WRITETOTAG not currently supported"

                    Case LOCKTAG
                        .ProcessedMessage = "LOCKTAG not currently supported"

                    Case KILLTAG
                        .ProcessedMessage = "KILLTAG not currently supported"

                    Case CUSTOMTAG
                        .ProcessedMessage = "CUSTOMTAG not currently supported"

                    Case HEARTBEATINTERUPT
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Heartbeat Interupt"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)

                            .ProcessedMessage = "Heartbeat Interupt: Status " & .Status
                            .Result = True
                        End If

                    Case INVCYCLICINTERUPT
                        ' This case has no length check. Byte 0 is the start field and byte 1 is
                        ' the ID length in bytes, and the ID follows from position 4. Result is
                        ' always set True here.
                        Dim iCount As Integer = CInt("&H00" & .IncomingData.Substring(2, 2)) * 2

                        .ResponseData &= Separate(.IncomingData.Substring(4, iCount), "-")

                        .ProcessedMessage = "Inventory Cyclic Interupt: Start " & .IncomingData.Substring(0, 2)
                        .ProcessedMessage &= " ID Length " & .IncomingData.Substring(2, 2)
                        .ProcessedMessage &= " Tag ID " & .ResponseData

                        .Result = True

                    Case STATECHGINTERUPT
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid State Change Interupt"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)

                            .ProcessedMessage = "State Change Interupt: Status " & .Status
                            .Result = True
                        End If


                    Case STATUSREGCHGINTERUPT
                        ' The whole data part is appended to Status, whatever its length.
                        .Status &= .IncomingData.Substring(0, .DataLength)

                        .ProcessedMessage = "Status Register Change Interupt: Status " & .Status
                        .Result = True

                End Select
            End With


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return oPacket
    End Function

    ''' <summary>
    ''' Splits sData into chunks of iChars characters joined by sSeparator, keeping a shorter final
    ''' chunk. 'ABCDE' with '-' becomes 'AB-CD-E'. A chunk size of zero or an empty separator
    ''' returns the input unchanged.
    ''' </summary>
    Private Function Separate(ByVal sData As String, Optional ByVal sSeparator As String = " ", Optional ByVal iChars As Integer = 2) As String
        'This function will separate the hex packet into groups of 2 
        Dim sOutPut As String = ""
        Try


            Dim sLength As Integer = 0
            Dim lCounter As Integer = 0

            If iChars = 0 Or sSeparator.Length = 0 Then Return sData

            'Get the length of the string
            sLength = sData.Length

            'Loop through all the characters
            For lCounter = 0 To sLength - 1 Step iChars
                ' Chunks starting after sLength - iChars - 1 take whatever is left. For five
                ' characters in chunks of two, the threshold is 2, so the chunk at position 4
                ' takes the one remaining character. With an even length, the last chunk is a full
                ' pair.
                If lCounter > (sLength - iChars - 1) Then
                    sOutPut = sOutPut & sData.Substring(lCounter, sLength - lCounter) & sSeparator
                Else
                    sOutPut = sOutPut & sData.Substring(lCounter, iChars) & sSeparator
                End If
            Next

            'Strip the trailing separator
            sOutPut = sOutPut.Substring(0, sOutPut.Length - sSeparator.Length)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sOutPut
    End Function

#End Region
End Class
