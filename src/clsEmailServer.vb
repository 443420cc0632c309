' Caches three mail settings in shared fields for the whole process: the SMTP server name, an
' email time limit and an email send limit. Initialise reads each one from the SYS_PREFERENCES
' parameters. When a value comes back empty or zero, it falls back to the application's
' appSettings through GetConfig. The getters call Initialise first, so any of them can be the
' first call; the constructor does the same and gives instances no state of their own. Failures go
' to the connection's error handler instead of being thrown.
Imports ManageParameters
Imports ICS_Security
Imports System.Configuration

Public Class clsEmailServer
    Implements IDisposable
    ''' <summary>
    ''' Set only after all three settings are read without an exception, so a failed load is retried
    ''' on the next call.
    ''' </summary>
    Shared _bInitialised As Boolean
    Shared _dteLastInitialised As Date
    Shared _sSMTPServer As String
    Shared _iTimeLimit As Integer
    Shared _iSendLimit As Integer


    Public Sub New(typConnection As clsConnectionVars)
        Try

            Initialise(typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub Initialise(ByVal typConnection As clsConnectionVars, Optional ByVal bOverride As Boolean = False)
        Try
            ' Once loaded, the cached values are kept for the rest of the process, and only
            ' bOverride = True forces a fresh read from parameters and config.
            If Not bOverride And _bInitialised Then Return
            If Not bOverride And Not Date.Compare(_dteLastInitialised, Now.AddHours(-1)) < 0 And _bInitialised Then Return
            With typConnection
                _sSMTPServer = .prmParameters.GetParamClass("SYS_PREFERENCES", SearchParam_SortByTypes.Code, "SMTP_SERVER").TextField1
                If _sSMTPServer = "" Then
                    _sSMTPServer = GetConfig("SMTPSERVER", typConnection).Trim
                End If
                _iTimeLimit = .prmParameters.GetParamClass("SYS_PREFERENCES", SearchParam_SortByTypes.Code, "EMAIL_TIMELIMIT").NumField1
                If _iTimeLimit = 0 Then
                    ' Val parses the leading number and ignores the rest, so a config value of "30
                    ' sec" gives 30 and a non-numeric one gives 0.
                    _iTimeLimit = Val(GetConfig("EMAIL_TIMELIMIT", typConnection).Trim)
                End If
                _iSendLimit = .prmParameters.GetParamClass("SYS_PREFERENCES", SearchParam_SortByTypes.Code, "EMAIL_SENDLIMIT").NumField1
                If _iSendLimit = 0 Then
                    _iSendLimit = Val(GetConfig("EMAIL_SENDLIMIT", typConnection).Trim)
                End If
                _bInitialised = True
                _dteLastInitialised = Now
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the named appSettings value, or an empty string when the key is absent or reading
    ''' the config fails.
    ''' </summary>
    Public Shared Function GetConfig(sName As String, typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            If Not IsNothing(ConfigurationManager.AppSettings.Get(sName)) Then
                sReturn = ConfigurationManager.AppSettings.Get(sName).ToString
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function


    Public Shared Function GetSMTPServer(ByVal typConnection As clsConnectionVars) As String
        Try
            Initialise(typConnection)
            ' An empty server is reported through the error handler with the MailServer_1 message,
            ' but the empty string is still returned to the caller.
            If _sSMTPServer = "" Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("MailServer_1")), MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return _sSMTPServer
    End Function

    Public Shared Function GetEmailTimeLimit(ByVal typConnection As clsConnectionVars) As Integer
        Try
            Initialise(typConnection)
            Return _iTimeLimit
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' A zero result can mean either a failure here or a limit that is zero or missing in both
        ' parameters and config.
        Return 0
    End Function
    Public Shared Function GetEmailSendLimit(ByVal typConnection As clsConnectionVars) As Integer
        Try
            Initialise(typConnection)
            Return _iSendLimit
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
