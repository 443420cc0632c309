' Holds one shift's definition: its start and end times, weekday flags, break, meal, RDO and
' forfeit settings, and audit fields. CompareTo sorts shifts by start. Duration and
' RunsOnDayOfWeek use SpanMidnightFlag to treat a shift as ending on the next day.
' PopulateReportingDays moves each flagged working day by ReportingDateAdjust days and records the
' result in the _Rep flags through SetReportingDayFlag. Methods that catch an exception pass it to
' the connection's error handler and return whatever value they had built so far.
Imports DBConnector

Public Class cls_Shift
  Implements IComparable(Of cls_Shift)

  Public ID As Long
  Public Code As String = ""
  Public Name As String = ""
  Public StartTime As DateTime
  Public EndTime As DateTime

  Public BreakMinutes As Integer
  Public OverallHours As Double
  ''' <summary>
  ''' The number of days each flagged weekday moves when the reporting flags are filled in, and it
  ''' can be negative; for example, 1 makes a Friday shift report on Saturday.
  ''' </summary>
  Public ReportingDateAdjust As Integer = 0
  ''' <summary>
  ''' Duration and RunsOnDayOfWeek decide whether a shift crosses midnight from this flag alone,
  ''' never by comparing StartTime with EndTime.
  ''' </summary>
  Public SpanMidnightFlag As YesNoType = YesNoType.No

  Public MondayFlag As YesNoType
  Public TuesdayFlag As YesNoType
  Public WednesdayFlag As YesNoType
  Public ThursdayFlag As YesNoType
  Public FridayFlag As YesNoType
  Public SaturdayFlag As YesNoType
  Public SundayFlag As YesNoType
  Public Active As YesNoType = YesNoType.Yes
  Public EnteredByID As Long
  Public EnteredDate As DateTime
  Public LastUserID As Long
  Public LastUpdated As DateTime

  Public AutoScheduleMinutes As Integer
  Public DailyOverheadPerc As Decimal
  Public MealBreakDuration As Decimal
  Public MealBreakAppliesAfter As Decimal
  Public MealBreakIsAdded As YesNoType = YesNoType.No

  Public RDOBankDuration As Decimal
  Public RDOBankAppliesAfter As Decimal
  Public RDOBankIsAdded As YesNoType = YesNoType.No

  Public BreakForfeitDuration As Decimal
  Public BreakForfeitAppliesAfter As Decimal
  Public BreakForfeitIsAdded As YesNoType = YesNoType.Yes

  ''' <summary>
  ''' PopulateReportingDays only sets these flags to Yes and never clears them, so a flag set by an
  ''' earlier call stays Yes.
  ''' </summary>
  Public _RepMondayFlag As YesNoType = YesNoType.No
  Public _RepTuesdayFlag As YesNoType = YesNoType.No
  Public _RepWednesdayFlag As YesNoType = YesNoType.No
  Public _RepThursdayFlag As YesNoType = YesNoType.No
  Public _RepFridayFlag As YesNoType = YesNoType.No
  Public _RepSaturdayFlag As YesNoType = YesNoType.No
  Public _RepSundayFlag As YesNoType = YesNoType.No

  Public Function CompareTo(ByVal other As cls_Shift) As Integer Implements IComparable(Of cls_Shift).CompareTo
    'just a normal start comparison
    If Me.StartTime.Year = 1900 Then
      Return Me.StartTime.TimeOfDay.CompareTo(other.StartTime.TimeOfDay)
    End If
    Return Me.StartTime.CompareTo(other.StartTime)
  End Function

  Public ReadOnly Property Duration() As TimeSpan
    Get
      ' Both times are placed on today's date so that only their times of day count. For example,
      ' with start 22:00, end 06:00 and the midnight flag set, the end lands on tomorrow and the
      ' result is 8 hours; without the flag the same times give minus 16 hours.
      Dim sDayRef As DateTime = Now.Date
      Dim sDayRef2 As DateTime = sDayRef.Date 'make sure its midnight! that's our ref point

      sDayRef = sDayRef.AddTicks(StartTime.TimeOfDay.Ticks)
      If RunsOverMidnight() Then
        'add a day, add finish time to get actual finish date
        sDayRef2 = sDayRef2.AddDays(1)
        sDayRef2 = sDayRef2.AddTicks(EndTime.TimeOfDay.Ticks)
        Return sDayRef2.Subtract(sDayRef)
      End If
      'add finish time
      sDayRef2 = sDayRef2.AddTicks(EndTime.TimeOfDay.Ticks)
      Return sDayRef2.Subtract(sDayRef)
    End Get
  End Property
  Public ReadOnly Property RunsOverMidnight() As Boolean
    Get
      Return (SpanMidnightFlag = YesNoType.Yes)
    End Get
  End Property
  Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_Shift
    Dim sm As New cls_Shift
    Try
      ' MemberwiseClone makes a shallow copy of every field; if it fails, the fresh default
      ' instance created above is returned instead.
      sm = CType(Me.MemberwiseClone, cls_Shift)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sm
  End Function

  Public Sub PopulateReportingDays(ByVal typConnection As clsConnectionVars)

    Try
      ' 2 January 2000 is a Sunday, the day the loop starts on, so before the adjustment sDayRef
      ' moves in step with iDay. For example, with an adjustment of -1, the Monday pass has
      ' sDayRef on Sunday, so a Monday shift sets _RepSundayFlag.
      Dim sDayRef As DateTime = New DateTime(2000, 1, 2) 'Sunday
      sDayRef = sDayRef.AddDays(ReportingDateAdjust)

      For iDay As DayOfWeek = DayOfWeek.Sunday To DayOfWeek.Saturday 'sunday -> saturday
        Select Case iDay
          Case DayOfWeek.Monday
            If MondayFlag = YesNoType.Yes Then
              SetReportingDayFlag(sDayRef.DayOfWeek, typConnection)
            End If
          Case DayOfWeek.Tuesday
            If TuesdayFlag = YesNoType.Yes Then
              SetReportingDayFlag(sDayRef.DayOfWeek, typConnection)
            End If
          Case DayOfWeek.Wednesday
            If WednesdayFlag = YesNoType.Yes Then
              SetReportingDayFlag(sDayRef.DayOfWeek, typConnection)
            End If
          Case DayOfWeek.Thursday
            If ThursdayFlag = YesNoType.Yes Then
              SetReportingDayFlag(sDayRef.DayOfWeek, typConnection)
            End If
          Case DayOfWeek.Friday
            If FridayFlag = YesNoType.Yes Then
              SetReportingDayFlag(sDayRef.DayOfWeek, typConnection)
            End If
          Case DayOfWeek.Saturday
            If SaturdayFlag = YesNoType.Yes Then
              SetReportingDayFlag(sDayRef.DayOfWeek, typConnection)
            End If
          Case DayOfWeek.Sunday
            If SundayFlag = YesNoType.Yes Then
              SetReportingDayFlag(sDayRef.DayOfWeek, typConnection)
            End If

        End Select
        ' Moves sDayRef forward with the loop so that it stays exactly ReportingDateAdjust days
        ' away from iDay.
        sDayRef = sDayRef.AddDays(1)

      Next

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

  ''' <summary>
  ''' Sets the _Rep flag for the given weekday; callers ignore the return value.
  ''' </summary>
  Private Function SetReportingDayFlag(ByVal iDay As DayOfWeek, ByVal typConnection As clsConnectionVars)
    Try
      Select Case iDay
        Case DayOfWeek.Monday
          _RepMondayFlag = YesNoType.Yes
        Case DayOfWeek.Tuesday
          _RepTuesdayFlag = YesNoType.Yes
        Case DayOfWeek.Wednesday
          _RepWednesdayFlag = YesNoType.Yes
        Case DayOfWeek.Thursday
          _RepThursdayFlag = YesNoType.Yes
        Case DayOfWeek.Friday
          _RepFridayFlag = YesNoType.Yes
        Case DayOfWeek.Saturday
          _RepSaturdayFlag = YesNoType.Yes
        Case DayOfWeek.Sunday
          _RepSundayFlag = YesNoType.Yes

      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Unlike Duration, this includes the date parts of both values and is negative when EndTime is
  ''' earlier than StartTime.
  ''' </summary>
  Public ReadOnly Property TimeSpan As TimeSpan
    Get
      Return EndTime.Subtract(StartTime)

    End Get
  End Property
  ''' <summary>
  ''' Returns whether the shift starts on dowToCheck, and when bStartOrFinish is True also whether
  ''' it finishes there. Both ByRef outputs are reset first and report whether the shift finishes on
  ''' that day and whether it only finishes there.
  ''' </summary>
  Public Function RunsOnDayOfWeek(ByVal dowToCheck As DayOfWeek, ByVal bStartOrFinish As Boolean, ByRef bFinishesOnthisDOW As Boolean, ByRef bFinishesOnlyOnThisDOW As Boolean, typConnection As clsConnectionVars) As Boolean
    Dim bRODOW As Boolean = False
    Try
      Dim bFinishestDOW As Boolean = False
      bFinishesOnlyOnThisDOW = False
      bFinishesOnthisDOW = False
      Select Case dowToCheck

        Case DayOfWeek.Monday
          bRODOW = (MondayFlag = YesNoType.Yes)
          ' A shift that crosses midnight finishes on the day after each flagged day, so Monday
          ' looks at the Sunday flag.
          bFinishestDOW = (RunsOverMidnight() And (SundayFlag = YesNoType.Yes))
        Case DayOfWeek.Tuesday
          bRODOW = (TuesdayFlag = YesNoType.Yes)
          bFinishestDOW = (RunsOverMidnight() And (MondayFlag = YesNoType.Yes))
        Case DayOfWeek.Wednesday
          bRODOW = (WednesdayFlag = YesNoType.Yes)
          bFinishestDOW = (RunsOverMidnight() And (TuesdayFlag = YesNoType.Yes))
        Case DayOfWeek.Thursday
          bRODOW = (ThursdayFlag = YesNoType.Yes)
          bFinishestDOW = (RunsOverMidnight() And (WednesdayFlag = YesNoType.Yes))
        Case DayOfWeek.Friday
          bRODOW = (FridayFlag = YesNoType.Yes)
          bFinishestDOW = (RunsOverMidnight() And (ThursdayFlag = YesNoType.Yes))
        Case DayOfWeek.Saturday
          bRODOW = (SaturdayFlag = YesNoType.Yes)
          bFinishestDOW = (RunsOverMidnight() And (FridayFlag = YesNoType.Yes))
        Case DayOfWeek.Sunday
          bRODOW = (SundayFlag = YesNoType.Yes)
          bFinishestDOW = (RunsOverMidnight() And (SaturdayFlag = YesNoType.Yes))

      End Select
      bFinishesOnthisDOW = bFinishestDOW
      ' Not binds tighter than And, so this reads (Not bRODOW) And bFinishestDOW. For example,
      ' take a shift that crosses midnight and is flagged only for Friday, checked against
      ' Saturday: it does not start there but does finish there, so the only-finishes flag is set.
      If Not (bRODOW) And (bFinishestDOW) Then
        'this shift can complete on this day of the week, but does not run here at all
        bFinishesOnlyOnThisDOW = True
      End If
      If bStartOrFinish Then
        bRODOW = bRODOW Or bFinishestDOW
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

    End Try

    ' After an exception this holds whatever was computed before the failure, which is False if
    ' the Select had not yet run.
    Return bRODOW
  End Function

End Class
