' Turns loosely typed time and date entries into the fixed form "HH:mm dd/MM/yyyy dddd" and reads
' that form back as a DateTime. Entering the box selects its text. Leaving it sends the same
' string to GetTime for the first word and to GetDate for the rest, then writes both results back
' joined by a space. GetValue and the two helpers built on it parse only that normalized form.
' Every exception goes to the error handler of the connection object, which has to be assigned
' first.
Imports System.Globalization
Imports System.Reflection

Public Class DateTimeTextBox
    Inherits AdvancedTextBox.StdTextBox

    ''' <summary>
    ''' Used only for error reporting; each catch block calls through it, so it must be set before
    ''' any method here can report a failure.
    ''' </summary>
    Private _typConnection As clsConnectionVars

    Public Property ConnectionObject As clsConnectionVars
        Get
            Return _typConnection
        End Get
        Set(value As clsConnectionVars)
            _typConnection = value
        End Set
    End Property

    ''' <summary>
    ''' When True, a box left blank stays blank on LostFocus and GetValue then returns Nothing; when
    ''' False, blank text becomes the current time and today's date.
    ''' </summary>
    Public Property AllowNullValue As Boolean = False

    Private _ttpText As New ToolTip

#Region "Focus"
    Public Overridable Sub DateTimeTextBox_GotFocus(sender As Object, e As System.EventArgs)
        Try
            SelectText()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Selecting everything on entry lets a new entry replace the old value rather than be typed
    ''' into it.
    ''' </summary>
    Private Sub DateTimeTextBox_Enter(sender As Object, e As EventArgs) Handles MyBase.Enter
        Try
            SelectText()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Normalized text comes back unchanged: for "14:30 01/02/2024 Thursday", GetTime reads "14:30"
    ''' and GetDate reads "01/02/2024" through the slash branch.
    ''' </summary>
    Private Sub DateTimeTextBox_LostFocus(sender As Object, e As EventArgs) Handles MyBase.LostFocus
        Try
            If Text.Trim = "" AndAlso AllowNullValue Then Exit Sub
            SetTextFromString(Text)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Text Formating"

    Private Sub SelectText()
        Try
            SelectAll()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Case-insensitive substring test over the whole text; the invariant English day names GetDate
    ''' writes contain neither pair, so normalized text tests False.
    ''' </summary>
    Private Function TimeEntryContainsAMPM(ByVal sText As String) As Boolean
        Return sText.ToUpper.Contains("AM") OrElse sText.ToUpper.Contains("PM")
    End Function

    Private Function GetDateFromString(ByVal sText As String) As String
        Dim sReturn As String = ""
        Return sReturn
    End Function

    ''' <summary>
    ''' Any entry that yields no valid day, month and year returns today's date, the value sReturn
    ''' starts with, rather than an error.
    ''' </summary>
    Private Function GetDate(ByVal sText As String) As String
        Dim sReturn As String = Now.ToString("dd/MM/yyyy ddddd", CultureInfo.InvariantCulture)
        Try
            Dim lDay As Integer
            Dim lMonth As Integer
            Dim lYear As Integer
            Dim sDatePart As String = ""
            Dim sDay As String = ""
            Dim sMonth As String = ""
            Dim sYear As String = ""
            ' Collapsing runs of spaces keeps Split(" ")(1) on the second word; "0930  010224"
            ' would otherwise give an empty date part.
            While sText.Contains("  ")
                sText = sText.Replace("  ", " ")
            End While
            ' Without a space, the date is read from the fifth character on, or after an am/pm
            ' suffix. For example, "0930010224" and "1130pm010224" give "010224".
            If sText.Contains(" ") Then sDatePart = sText.Split(" ")(1) Else sDatePart = If(TimeEntryContainsAMPM(sText), Mid(sText, sText.ToUpper.IndexOf("M") + 2), Mid(sText, 5))

            sDatePart = sDatePart.Trim

            ' Needs at least two slashes: "01/02/24" gives day 01, month 02 and year 24, widened
            ' below; a single slash falls through to the digit rules.
            If sDatePart.Contains("/") Then
                If sDatePart.Count(Function(character As Char) character = "/") > 1 Then
                    sDay = sDatePart.Split("/")(0)
                    sMonth = sDatePart.Split("/")(1)
                    sYear = sDatePart.Split("/")(2)
                    GoTo y
                End If
            End If
            ' Digit rules: more than 7 digits means ddmmyyyy; otherwise a leading "0" or 5 to 7
            ' digits mean ddmmyy; 4 means ddmm in the current year; 2 or 3 means dd in the current
            ' month. So "0103" has no year and gives today's date.
            If sDatePart.StartsWith("0") AndAlso sDatePart.Length <= 7 Then
                sDay = Strings.Left(sDatePart, 2)
                sMonth = Mid(sDatePart, 3, 2)
                sYear = Mid(sDatePart, 5, 2)
            ElseIf sDatePart.Length > 7 Then
                sDay = Strings.Left(sDatePart, 2)
                sMonth = Mid(sDatePart, 3, 2)
                sYear = Mid(sDatePart, 5, 4)
            ElseIf sDatePart.Length > 4 Then
                sDay = Strings.Left(sDatePart, 2)
                sMonth = Mid(sDatePart, 3, 2)
                sYear = Mid(sDatePart, 5, 2)
            ElseIf sDatePart.Length > 3 Then
                sDay = Strings.Left(sDatePart, 2)
                sMonth = Mid(sDatePart, 3, 2)
                sYear = Now.Year.ToString
            ElseIf sDatePart.Length > 1 Then
                sDay = Strings.Left(sDatePart, 2)
                sMonth = Now.Month.ToString
                sYear = Now.Year.ToString
            End If

y:
            ' Val reads leading digits and stops at the first other character, so "1a" gives 1 and
            ' an empty part gives 0.
            lDay = Val(sDay)
            lMonth = Val(sMonth)
            lYear = Val(sYear)
            If lDay < 1 Then Return sReturn
            If lMonth > 12 Or lMonth < 1 Then Return sReturn
            ' A zero year continues only if the current year's last three digits read as 0; in
            ' 2024 they read 24, so today's date is returned.
            If lYear < 1 Then If Val(Mid(Now.Year.ToString, 2, 3)) Then Return sReturn
            ' Adds the current millennium to a two-digit year: in 2024, "24" becomes 2024 and "99"
            ' becomes 2099.
            If lYear >= 0 AndAlso lYear < 100 Then lYear += Val(Now.Year.ToString.Substring(0, 1)) * 1000
            If lYear < 1 Then Return sReturn
            ' Rejects days past the month's end, such as 31/02; a year above 9999 makes
            ' DaysInMonth throw, and the catch returns today's date.
            If lDay > DateTime.DaysInMonth(lYear, lMonth) Then Return sReturn
            Return New DateTime(lYear, lMonth, lDay).ToString("dd/MM/yyyy dddd", CultureInfo.InvariantCulture)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    Private Function GetTime(ByVal sText As String) As String
        Dim sReturn As String = Now.ToString("HH:mm", CultureInfo.InvariantCulture)
        Try
            Dim lHours As Integer
            Dim lMinutes As Integer
            Dim sTimePart As String = ""
            Dim sHours As String = ""
            Dim sMinutes As String = ""

            sText = sText.Trim

            If sText = "" Then Return sReturn

            ' With no space only five characters are read, so "1130pm010224" gives "1130p"; the
            ' cut below leaves "1130", and PM makes it 23:30.
            If sText.Contains(" ") Then sTimePart = sText.Split(" ")(0) Else sTimePart = Strings.Left(sText, 5)

            ' Cuts the text at an A or P found after the first character; the hour is shifted
            ' for am/pm below, so "2pm" gives 14:00.
            If sTimePart.ToUpper.IndexOf("A") > 0 OrElse sTimePart.ToUpper.IndexOf("P") > 0 Then
                ' The first three branches take only a letter after at least three characters,
                ' preferring the earlier letter; the later ones accept any letter past the first
                ' character.
                If sTimePart.ToUpper.Contains("A") AndAlso sTimePart.ToUpper.IndexOf("A") > 2 AndAlso sTimePart.ToUpper.Contains("P") AndAlso sTimePart.ToUpper.IndexOf("P") > 2 Then
                    If sTimePart.ToUpper.IndexOf("A") < sTimePart.ToUpper.IndexOf("P") Then sTimePart = Strings.Left(sTimePart, sTimePart.ToUpper.IndexOf("A")) Else sTimePart = Strings.Left(sTimePart, sTimePart.ToUpper.IndexOf("P"))
                ElseIf sTimePart.ToUpper.Contains("A") AndAlso sTimePart.ToUpper.IndexOf("A") > 2 Then
                    sTimePart = Strings.Left(sTimePart, sTimePart.ToUpper.IndexOf("A"))
                ElseIf sTimePart.ToUpper.Contains("P") AndAlso sTimePart.ToUpper.IndexOf("P") > 2 Then
                    sTimePart = Strings.Left(sTimePart, sTimePart.ToUpper.IndexOf("P"))
                ElseIf sTimePart.ToUpper.IndexOf("A") > 0 AndAlso sTimePart.ToUpper.IndexOf("P") > 0 Then
                    If sTimePart.ToUpper.IndexOf("A") < sTimePart.ToUpper.IndexOf("P") Then sTimePart = Strings.Left(sTimePart, sTimePart.ToUpper.IndexOf("A")) Else sTimePart = Strings.Left(sTimePart, sTimePart.ToUpper.IndexOf("P"))
                ElseIf sTimePart.ToUpper.IndexOf("A") > 0 Then
                    sTimePart = Strings.Left(sTimePart, sTimePart.ToUpper.IndexOf("A"))
                ElseIf sTimePart.ToUpper.IndexOf("P") > 0 Then
                    sTimePart = Strings.Left(sTimePart, sTimePart.ToUpper.IndexOf("P"))
                End If
            End If
            ' "9:5" gives 09:05, and "9:" gives 09:00 because an empty minute part reads as 0.
            If sTimePart.Contains(":") Then
                sHours = sTimePart.Split(":")(0)
                sMinutes = sTimePart.Split(":")(1)
            ElseIf sTimePart.StartsWith("0") Then
                sHours = Strings.Left(sTimePart, 2)
                sMinutes = Mid(sTimePart, 3, 2)
            ElseIf sTimePart.Length > 3 Then
                sHours = Strings.Left(sTimePart, 2)
                sMinutes = Mid(sTimePart, 3, 2)
            ElseIf sTimePart.Length = 3 Then
                sHours = Strings.Left(sTimePart, 1)
                sMinutes = Mid(sTimePart, 2, 2)
            ElseIf sTimePart.Length > 1 Then
                sHours = Strings.Left(sTimePart, 2)
                sMinutes = 0
            Else
                sHours = Strings.Left(sTimePart, 1)
                sMinutes = Mid(sTimePart, 2, 2)
            End If

            lHours = Val(sHours)
            lMinutes = Val(sMinutes)
            ' A pm time is 12 hours later; 12pm is noon and 12am hour 0.
            If TimeEntryContainsAMPM(sText) AndAlso lHours = 12 Then lHours = 0
            ' PM is searched in the whole text, so "2 pm" gives 14:00 although the time word is
            ' just "2".
            If sText.ToUpper.Contains("PM") AndAlso lHours < 12 Then lHours += 12

            ' "2575" reads as 25 and 75; both reset, giving 00:00.
            If lHours < 0 OrElse lHours > 23 Then lHours = 0
            If lMinutes < 0 OrElse lMinutes > 59 Then lMinutes = 0

            Return lHours.ToString("00") & ":" & lMinutes.ToString("00")
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' A time-only entry such as "1430" gets today's date, because GetDate finds nothing after the
    ''' fourth character.
    ''' </summary>
    Private Sub SetTextFromString(Optional ByVal sDateTimeString As String = "")
        Try
            Dim sDate As String = ""
            Dim sTime As String = ""

            sDateTimeString = sDateTimeString.Trim
            sTime = GetTime(sDateTimeString)
            sDate = GetDate(sDateTimeString)

            Text = sTime & " " & sDate

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' With no text, GetTime and GetDate fall back to the current time and today's date.
    ''' </summary>
    Public Sub SetCurrentTimeToText()
        Try
            SetTextFromString()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Blank text or text not yet normalized fails to parse and returns Nothing
    ''' (DateTime.MinValue); an exception also ends in that default, since the catch has no Return.
    ''' </summary>
    Public Function GetValue() As DateTime
        Try
            Dim dtmValue As DateTime = Nothing
            If Not DateTime.TryParseExact(Text, "HH:mm dd/MM/yyyy dddd",
                                          CultureInfo.InvariantCulture,
                                          DateTimeStyles.AssumeLocal,
                                          dtmValue) Then
                dtmValue = Nothing
            End If
            Return dtmValue
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Function GetDateOnly() As DateTime
        Try
            Return GetValue().Date
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the time onto 1 January 0001, so "14:30 …" gives 0001-01-01 14:30:00; seconds stay 0
    ''' because the text holds none.
    ''' </summary>
    Public Function GetTimeOnly() As DateTime
        Try
            Dim dtmDate As DateTime = Nothing
            Dim dtmResult As DateTime = Nothing
            dtmDate = GetValue()
            dtmResult = dtmResult.AddHours(dtmDate.Hour)
            dtmResult = dtmResult.AddMinutes(dtmDate.Minute)
            dtmResult = dtmResult.AddSeconds(dtmDate.Second)
            Return dtmResult
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

#End Region

#Region "The Usual"

    Public Sub New()
        With _ttpText
            .InitialDelay = 10
            .AutoPopDelay = 5000
            .SetToolTip(Me, "HH:mm DD/MM/YYYY")
        End With
    End Sub


    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        _ttpText.RemoveAll()
        _ttpText.Dispose()
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
