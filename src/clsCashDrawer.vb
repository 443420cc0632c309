' Opens a cash drawer by sending a command over a serial port, by one of two routes chosen in the
' constructor. If the till settings name a cash drawer record, the port settings and message come
' from a database lookup and are pushed into a shared clsCommManager. Otherwise they are read from
' a text file of bracketed keys and sent through a shared Rs232 object. _iCommunicationsType
' records which route loaded and stays None if neither did. OpenCashDrawer dispatches on it, and
' each route opens the port, writes and closes it within one call.
Imports System.Text
Imports DBConnector
Imports ICS_Enums
Imports ICS_Security

Public Class clsCashDrawer

    Private Enum CommunicationsType
        None
        RS232
        CommManager
    End Enum
    Private _iCommunicationsType As CommunicationsType
    Private _typCashDrawer As cls_CashDrawerSettings
    Private _typComPortCommands As cls_ComPortCommands

    ''' <summary>
    ''' Both are Shared, so every cash drawer object uses the same port object and the same manager,
    ''' and settings loaded by the latest table-route instance replace earlier ones.
    ''' </summary>
    Private Shared m_CommPort As New Winsock.Rs232
    Private Shared _CommMgr As clsCommManager

    Private _typConnection As clsConnectionVars

    Public Sub New(ByVal typTillSettings As cls_Till, ByVal typConnection As clsConnectionVars)
        Try
            _iCommunicationsType = CommunicationsType.None
            _typConnection = typConnection
            ' The manager is created once for the process, even when the file route ends up being
            ' used.
            If _CommMgr Is Nothing Then
                _CommMgr = New clsCommManager(_typConnection)
            End If

            ' A missing till or a CashDrawerID of zero falls back to the settings file; any other
            ' ID is looked up in the table.
            If typTillSettings Is Nothing Then
                LoadSettingsFromFile()
            ElseIf typTillSettings.CashDrawerID = 0 Then
                LoadSettingsFromFile()
            Else
                LoadSettingsFromTable(typTillSettings)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Friend Sub LoadSettingsFromFile()
        Try

            Dim iCount As Integer
            Dim sContents As String = ""
            Dim sLines() As String
            Dim sLine As String = ""
            Dim sLineKey As String = ""
            Dim sLineValue As String = ""
            Dim iTagIndex As Integer

            _typCashDrawer = New cls_CashDrawerSettings
            ' A missing file exits early, leaving the type None so Exists returns False, though an
            ' empty settings object is already in place.
            If System.IO.File.Exists("CashDrawer Settings.txt") Then
                Dim objTxtStream As New System.IO.StreamReader(System.IO.File.Open("CashDrawer Settings.txt", IO.FileMode.Open))
                sContents = objTxtStream.ReadToEnd
                objTxtStream.Close()
            Else
                Exit Sub
            End If

            ' A piece may keep a line feed from the CRLF pair, which the loop removes before the
            ' empty check and key matching.
            sLines = sContents.Split(vbCrLf)

            For iCount = 0 To sLines.Length - 1
                sLine = sLines(iCount)
                sLine = sLine.Replace(vbLf, "")
                If sLine <> "" Then
                    ' InStr is one-based, so for "[Port] 3" it returns 6; Substring(1, 4) gives
                    ' the key "Port" and Substring(7) gives "3", which skips the one character
                    ' right after the bracket.
                    iTagIndex = InStr(sLine, "]")
                    If iTagIndex > 0 Then
                        sLineKey = sLine.Substring(1, iTagIndex - 2)
                        sLineValue = sLine.Substring(iTagIndex + 1)
                    Else
                        ' A line with no closing bracket gets an empty key and so falls to Case
                        ' Else below.
                        sLineKey = ""
                        sLineValue = ""
                    End If
                    With _typCashDrawer
                        Select Case sLineKey
                            Case "Port"
                                ' Val reads only a leading number and yields 0 for text that does
                                ' not start with one, so a malformed value becomes 0 rather than
                                ' an error.
                                .Port = CInt(Val(sLineValue))
                            Case "BaudRate"
                                .BaudRate = CInt(Val(sLineValue))
                            Case "DataBits"
                                .DataBits = CInt(Val(sLineValue))
                            Case "Parity"
                                .Parity = CInt(Val(sLineValue))
                            Case "StopBits"
                                .StopBits = CInt(Val(sLineValue))
                            Case "BufferSize"
                                .BufferSize = CInt(Val(sLineValue))
                            Case "Characters"
                                .Characters = (sLineValue)
                            ' Any other line, including one with no brackets or an unknown key, is
                            ' appended whole after a CRLF, so the command text can run over
                            ' several lines of the file.
                            Case Else
                                .Characters &= vbCrLf & sLine
                        End Select
                    End With
                End If
            Next

            ' Set only after the whole file parsed, so an exception during parsing leaves the type
            ' None.
            _iCommunicationsType = CommunicationsType.RS232

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Friend Sub LoadSettingsFromTable(ByVal typTillSettings As cls_Till)
        Try

            ' An ID of zero means no command record was found; the manager is then left unchanged
            ' and the type stays None.
            _typComPortCommands = clsComPortCommands.GetComPortCommands(typTillSettings.CashDrawerID, _typConnection)
            With _typComPortCommands
                If .ID = 0 Then
                    Exit Sub
                End If

                ' The manager stores these as strings and parses them only when OpenPort runs.
                _CommMgr.PortName = .ComPort
                _CommMgr.BaudRate = .BaudRate
                _CommMgr.DataBits = .Databits
                _CommMgr.Parity = .Parity
                _CommMgr.StopBits = .StopBits
                ' Text transmission makes WriteData send ComMessage as a string rather than
                ' decoding it as hex digits.
                _CommMgr.CurrentTransmissionType = clsCommManager.TransmissionType.Text
                _CommMgr.Type = clsCommManager.MessageType.Normal

            End With
            _iCommunicationsType = CommunicationsType.CommManager

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' True for either route; it only says that settings loaded, not that the port will open.
    ''' </summary>
    Public Function Exists() As Boolean
        Try
            If _iCommunicationsType = CommunicationsType.None Then
                Return False
            End If
            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' With type None neither branch runs and False is returned without touching any port.
    ''' </summary>
    Public Function OpenCashDrawer() As Boolean
        Dim bOpen As Boolean = False
        Try

            Select Case _iCommunicationsType
                Case CommunicationsType.RS232
                    bOpen = OpenCashDrawer_RS232()

                Case CommunicationsType.CommManager
                    bOpen = OpenCashDrawer_CommManager()

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOpen
    End Function
    Public Function OpenCashDrawer_RS232() As Boolean
        Dim bOpen As Boolean = False
        Try

            With _typCashDrawer
                m_CommPort.Open(.Port, .BaudRate, .DataBits, .Parity, .StopBits, .BufferSize)

                Dim iCount As Integer
                Dim sLines() As String
                Dim sLine As String = ""
                Dim sStream As String = ""

                ' Each non-empty line of Characters is one token: a numeric line such as "7"
                ' becomes the single character with that code, and any other line is sent as
                ' literal text.
                sLines = .Characters.Split(vbCrLf)
                For iCount = 0 To sLines.Length - 1
                    sLine = sLines(iCount)
                    sLine = sLine.Replace(vbLf, "")
                    If sLine <> "" Then
                        If IsNumeric(sLine) Then
                            sStream &= ChrW(CInt(Val(sLine)))
                        Else
                            sStream &= sLine
                        End If
                    End If
                Next
                ' Latin-1 encoding sends each character as the byte of its code, so codes 0 to
                ' 255 arrive unchanged.
                m_CommPort.Write(Encoding.GetEncoding(28591).GetBytes(sStream))
            End With

            ' True is returned only once the open, the write and the close have all completed
            ' without an exception.
            m_CommPort.Close()
            bOpen = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOpen
    End Function
    ''' <summary>
    ''' True means OpenPort succeeded; WriteData and ClosePort handle their own errors internally,
    ''' so a failed write still returns True.
    ''' </summary>
    Public Function OpenCashDrawer_CommManager() As Boolean
        Dim bOpen As Boolean = False
        Try

            If _CommMgr.OpenPort Then
                _CommMgr.WriteData(_typComPortCommands.ComMessage)
                _CommMgr.ClosePort()
                bOpen = True
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOpen
    End Function
End Class
