''' <summary>
''' The application's central handler: the one place that reports errors and messages to the user,
''' writes the error log, looks up multilingual messages and holds the objects one session shares
''' (database connector, language, user, security and application objects).
''' Every error and message it reports is kept in a message history (GetMessageHistory). While
''' SuppressMessages is set no message box is shown, and a question is answered with its default
''' button.
''' </summary>
Public Class Handler

    Private ReadOnly _sApplicationName As String
    Private ReadOnly _logFile As LogSystem.TextFileLog
    Private ReadOnly _lstMessageHistory As New List(Of String)

    Public _sApplicationVersion As String

    Public Property SuppressMessages As Boolean
    Public Property TestingMode As Boolean

    Public Property UserID As Long
    Public Property UserName As String = ""

    Public Property Language As New clsLanguage
    Public Property DatabaseObject As DBConnector.iDatabaseInterface
    Public Property MultiLingualObject As Object
    Public Property ApplicationObject As Object
    Public Property SecurityObject As Object
    Public Property ServerInterface As Object

    ''' <param name="sApplicationName">Title of the message boxes and the name the log entries carry.</param>
    ''' <param name="bSuppressMessages">Starts with message boxes off (batch and server runs).</param>
    ''' <param name="iMessageTimeout">Kept for callers; the boxes shown wait for the user.</param>
    ''' <param name="bTestingMode">Starts in testing mode.</param>
    ''' <param name="sLogFileName">The error log, relative to the application's folder unless rooted.</param>
    ''' <param name="sApplicationVersion">The version written to audit rows (_sApplicationVersion).</param>
    Public Sub New(ByVal sApplicationName As String, ByVal bSuppressMessages As Boolean, ByVal iMessageTimeout As Integer,
                   ByVal bTestingMode As Boolean, ByVal sLogFileName As String, ByVal sApplicationVersion As String)
        _sApplicationName = sApplicationName
        SuppressMessages = bSuppressMessages
        TestingMode = bTestingMode
        _logFile = New LogSystem.TextFileLog(sLogFileName)
        _sApplicationVersion = sApplicationVersion
    End Sub

#Region " Errors "

    ''' <summary>Reports an exception raised in sFunctionName.</summary>
    Public Sub Err_Handler(ByVal sFunctionName As String, Optional ByVal ref_exException As Exception = Nothing, Optional ByVal ref_enmMessageStyle As MsgBoxStyle = MsgBoxStyle.Critical)
        Dim sMessage As String = ""
        If ref_exException IsNot Nothing Then sMessage = ref_exException.Message
        ReportError(sFunctionName, sMessage, If(ref_exException Is Nothing, "", ref_exException.ToString), ref_enmMessageStyle)
    End Sub

    ''' <summary>Reports an error described by sErrorMessage in sFunctionName.</summary>
    Public Sub Err_Handler(ByVal sFunctionName As String, ByVal sErrorMessage As String, Optional ByVal ref_enmMessageStyle As MsgBoxStyle = MsgBoxStyle.Critical)
        ReportError(sFunctionName, sErrorMessage, sErrorMessage, ref_enmMessageStyle)
    End Sub

    Private Sub ReportError(ByVal sFunctionName As String, ByVal sMessage As String, ByVal sLogDetail As String, ByVal eStyle As MsgBoxStyle)
        Dim sText As String = sFunctionName & ": " & sMessage
        AddToHistory(sText)
        WriteLog("ERROR " & sFunctionName & ": " & sLogDetail)
        ShowMessage(sText, eStyle)
    End Sub

    ''' <summary>Writes an error to the log and keeps it in the history, without a message box.</summary>
    Public Sub LogError(ByVal sFunctionName As String, ByVal sErrorMessage As String)
        AddToHistory(sFunctionName & ": " & sErrorMessage)
        WriteLog("ERROR " & sFunctionName & ": " & sErrorMessage)
    End Sub

    ''' <summary>Every error and message reported so far, oldest first, one a line.</summary>
    Public Function GetMessageHistory() As String
        SyncLock _lstMessageHistory
            Return String.Join(vbCrLf, _lstMessageHistory)
        End SyncLock
    End Function

    Private Sub AddToHistory(ByVal sText As String)
        SyncLock _lstMessageHistory
            _lstMessageHistory.Add(Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & sText)
        End SyncLock
    End Sub

    Private Sub WriteLog(ByVal sText As String)
        Try
            _logFile.WriteLog(_sApplicationName & " " & sText)
        Catch ex As Exception
            ' A log that cannot be written must not hide the error being reported.
            AddToHistory("WriteLog: " & ex.Message)
        End Try
    End Sub

#End Region

#Region " Messages "

    ''' <summary>Shows sMessage as it is and returns the button chosen.</summary>
    Public Function Msg_Handler(ByVal sMessage As String, Optional ByVal eStyle As MsgBoxStyle = MsgBoxStyle.OkOnly) As MsgBoxResult
        AddToHistory(sMessage)
        Return ShowMessage(sMessage, eStyle)
    End Function

    ''' <summary>Shows the message sMessageCode in the current language, its placeholders {0}, {1}, ... filled from oArguments.</summary>
    Public Function MLMsg_Handler(ByVal sMessageCode As String) As MsgBoxResult
        Return MLMsg_Handler(sMessageCode, MsgBoxStyle.OkOnly)
    End Function

    Public Function MLMsg_Handler(ByVal sMessageCode As String, ByVal eStyle As MsgBoxStyle, ByVal ParamArray oArguments() As Object) As MsgBoxResult
        Dim sMessage As String = GetMLMessage(sMessageCode, oArguments)
        AddToHistory(sMessage)
        Return ShowMessage(sMessage, eStyle)
    End Function

    ''' <summary>
    ''' The text of the message sMessageCode in the current language (see LookupMessage), its placeholders
    ''' {0}, {1}, ... filled from oArguments. A code with no text for the language gives the code
    ''' followed by the arguments, so nothing said is lost.
    ''' </summary>
    Public Function GetMLMessage(ByVal sMessageCode As String, ByVal ParamArray oArguments() As Object) As String
        Dim sText As String = LookupMessage(sMessageCode)
        If oArguments Is Nothing Then oArguments = New Object() {}
        If sText Is Nothing Then
            If oArguments.Length = 0 Then Return sMessageCode
            Return sMessageCode & ": " & String.Join(", ", oArguments.Select(Function(o) Convert.ToString(o)))
        End If
        Try
            Return String.Format(sText, oArguments)
        Catch ex As FormatException
            Return sText
        End Try
    End Function

    ''' <summary>The text of a message code in the current language, from ML_Messages (Code, LanguageID, Message); Nothing when it has none.</summary>
    Private Function LookupMessage(ByVal sMessageCode As String) As String
        If DatabaseObject Is Nothing Then Return Nothing
        Dim dtaMessages As DataTable = DatabaseObject.GetDataTable("SELECT [Code], [LanguageID], [Message] FROM [ML_Messages]")
        If dtaMessages Is Nothing Then Return Nothing
        For Each drwMessage As DataRow In dtaMessages.Rows
            If Val(drwMessage("LanguageID").ToString) = Language.CurrentLanguageID AndAlso
               String.Equals(drwMessage("Code").ToString, sMessageCode, StringComparison.OrdinalIgnoreCase) Then
                Return drwMessage("Message").ToString
            End If
        Next
        Return Nothing
    End Function

    Private Function ShowMessage(ByVal sMessage As String, ByVal eStyle As MsgBoxStyle) As MsgBoxResult
        If SuppressMessages Then Return DefaultAnswer(eStyle)
        Try
            Return MsgBox(sMessage, eStyle, _sApplicationName)
        Catch ex As Exception
            ' No desktop to show a box on (a service or a console run): the message is already kept.
            AddToHistory("ShowMessage: " & ex.Message)
            Return DefaultAnswer(eStyle)
        End Try
    End Function

    ''' <summary>The button a box of this style would have as its default.</summary>
    Private Shared Function DefaultAnswer(ByVal eStyle As MsgBoxStyle) As MsgBoxResult
        Dim arrButtons() As MsgBoxResult
        Select Case eStyle And &H7
            Case MsgBoxStyle.OkCancel : arrButtons = {MsgBoxResult.Ok, MsgBoxResult.Cancel}
            Case MsgBoxStyle.AbortRetryIgnore : arrButtons = {MsgBoxResult.Abort, MsgBoxResult.Retry, MsgBoxResult.Ignore}
            Case MsgBoxStyle.YesNoCancel : arrButtons = {MsgBoxResult.Yes, MsgBoxResult.No, MsgBoxResult.Cancel}
            Case MsgBoxStyle.YesNo : arrButtons = {MsgBoxResult.Yes, MsgBoxResult.No}
            Case MsgBoxStyle.RetryCancel : arrButtons = {MsgBoxResult.Retry, MsgBoxResult.Cancel}
            Case Else : arrButtons = {MsgBoxResult.Ok}
        End Select
        Dim iDefault As Integer = (eStyle And &H300) \ &H100
        Return arrButtons(Math.Min(iDefault, arrButtons.Length - 1))
    End Function

#End Region

#Region " Multilingual SQL "

    ''' <summary>
    ''' One column of a SELECT list for a field that has translations, ending with its own comma
    ''' (" ," and a line break, four characters that callers cut from the last one).
    ''' With the SYS_PREFERENCES flag LANGCOMBO on, the translated value from sMLTable is taken when
    ''' the caller's LEFT JOIN found a row for it, else the value from sTable; with it off, the value
    ''' from sTable. The column is named sAlias, or sFieldName when no alias is given.
    ''' </summary>
    Public Function GenerateMLFieldStatement(ByVal sFieldName As String, ByVal sTable As String, ByVal sMLTable As String, Optional ByVal sAlias As String = "") As String
        If String.IsNullOrEmpty(sAlias) Then sAlias = sFieldName
        Dim sColumn As String
        If IsMultiLingual() Then
            sColumn = " CASE WHEN [" & sMLTable & "].[ID] IS NULL THEN [" & sTable & "].[" & sFieldName & "] ELSE [" & sMLTable & "].[" & sFieldName & "] END"
        Else
            sColumn = " [" & sTable & "].[" & sFieldName & "]"
        End If
        Return sColumn & " AS [" & sAlias & "] ," & vbCrLf
    End Function

    ''' <summary>The SYS_PREFERENCES parameter LANGCOMBO: FlagField1 = 1 turns the translations on.</summary>
    Private Function IsMultiLingual() As Boolean
        If DatabaseObject Is Nothing Then Return False
        Dim dtaFlag As DataTable = DatabaseObject.GetDataTable("SELECT [FlagField1] FROM [Param] WHERE [Param] = 'SYS_PREFERENCES' AND [Code] = 'LANGCOMBO'")
        If dtaFlag Is Nothing OrElse dtaFlag.Rows.Count = 0 Then Return False
        Return Val(dtaFlag.Rows(0)(0).ToString) = 1
    End Function

#End Region

    ''' <summary>The multilingual messages of one handler, for code that holds them apart from it.</summary>
    Public Class ML_Messages

        Private ReadOnly _chlHandler As Handler

        Public Sub New(ByVal chlHandler As Handler)
            _chlHandler = chlHandler
        End Sub

        Public Function GetMLMessage(ByVal sMessageCode As String, ByVal ParamArray oArguments() As Object) As String
            Return _chlHandler.GetMLMessage(sMessageCode, oArguments)
        End Function

    End Class

End Class
