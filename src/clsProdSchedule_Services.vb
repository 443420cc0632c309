Imports DevExpress.XtraScheduler.Drawing
Imports DevExpress.Schedule
Imports CommonLibrary

Public Class clsProdSchedule_Services
#Region "Custom Header Caption Service"

    ''' <summary>
    ''' Custom service implementation allows customizing
    ''' the header captions.
    ''' </summary>
    Public Class CustomHeaderCaptionService
        Inherits DevExpress.XtraScheduler.Services.HeaderCaptionServiceWrapper

#Region "Constructor & Private Declarations"
        Private _typConnection As clsConnectionVars
        Private _glAllShifts As New SortedDictionary(Of Long, cls_Shift)
        ''' <summary>
        ''' Not set by the constructor; it must be assigned before any caption is requested. Until
        ''' then, holiday lookups and the day-of-week caption fail into the error handler and give
        ''' no holiday text or an empty caption.
        ''' </summary>
        Public _XtraScheduler As DevExpress.XtraScheduler.SchedulerControl


        ''' <summary>
        ''' Initializes a new instance of the CustomHeaderCaptionService class.
        ''' </summary>
        ''' <param name="service">A base service to be wrapped.</param>
        Public Sub New(ByVal service As DevExpress.XtraScheduler.Services.IHeaderCaptionService, typConnection As clsConnectionVars)
            MyBase.New(service)
            Try
                _typConnection = typConnection

                ' If this throws, _glAllShifts keeps the empty dictionary created with the field.
                _glAllShifts = clsShift.GetAllShifts(typConnection)

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' Gets the caption for the specified cell in the days of week view area.
        ''' This caption is used to identify the specified cell in the days of week area.
        ''' </summary>
        ''' <param name="header">DayOfWeekHeader</param>
        ''' <returns>The cell's caption.</returns>
        Public Overrides Function GetDayOfWeekAbbreviatedHeaderCaption(ByVal header As DevExpress.XtraScheduler.Drawing.DayOfWeekHeader) As String
            Dim strCaption As String = String.Empty
            Try
                strCaption = MyBase.GetDayOfWeekAbbreviatedHeaderCaption(header)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return strCaption
        End Function

        ''' <summary>
        ''' Gets the caption for the specified cell in the days of week view area.
        ''' This caption is used to identify the specified cell in the days of week area.
        ''' </summary>
        ''' <param name="header">DayOfWeekHeader</param>
        ''' <returns>The cell's caption.</returns>
        Public Overrides Function GetDayOfWeekHeaderCaption(ByVal header As DevExpress.XtraScheduler.Drawing.DayOfWeekHeader) As String
            Dim strCaption As String = String.Empty
            Try
                Dim datCaptionData As Date = _XtraScheduler.WeekView.GetVisibleIntervals.Interval.Start
                ' The offset is the number of days from the visible interval start's weekday
                ' forward to the header's weekday, so it always falls within the visible week.
                datCaptionData = datCaptionData.AddDays((CInt(header.DayOfWeek) - CInt(datCaptionData.DayOfWeek) + 7) Mod 7)
                Dim katHoliday As Holiday = FindHoliday(datCaptionData)
                If katHoliday Is Nothing = False Then
                    strCaption = String.Concat(katHoliday.DisplayName, " ")
                End If

                ' The day is shown by its enum member name, so this part is not culture-formatted.
                strCaption &= String.Format("{0}", header.DayOfWeek.ToString)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return strCaption
        End Function

        ''' <summary>
        ''' Gets the caption for the specified header cell in the horizontal works events area.
        ''' This caption is used to identify the time of the event in the horizontal alldayevents area.
        ''' </summary>
        ''' <param name="header">SchedulerHeader</param>
        ''' <returns>The cell's caption.</returns>
        Public Overrides Function GetHorizontalWeekCellHeaderCaption(ByVal header As DevExpress.XtraScheduler.Drawing.SchedulerHeader) As String
            Dim strCaption As String = String.Empty
            Try
                Dim katHoliday As Holiday = FindHoliday(header.Interval.Start.Date)
                If katHoliday Is Nothing = False Then
                    strCaption = String.Concat(katHoliday.DisplayName, " ")
                End If

                strCaption &= header.Interval.Start.Date.Day.ToString
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return strCaption
        End Function

        ''' <summary>
        ''' Gets the caption for the vertical event areas cells.
        ''' This caption is used to identify the interval of the event in vertical weekview area.
        ''' </summary>
        ''' <param name="header">SchedulerHeader</param>
        ''' <returns>The cells caption.</returns>
        Public Overrides Function GetVerticalWeekCellHeaderCaption(ByVal header As DevExpress.XtraScheduler.Drawing.SchedulerHeader) As String
            Dim strCaption As String = String.Empty
            Try
                Dim katHoliday As Holiday = FindHoliday(header.Interval.Start.Date)
                If katHoliday Is Nothing = False Then
                    ' With a holiday, the abbreviated day name follows the holiday name. Without
                    ' one, the full day name is used.
                    strCaption = String.Concat(katHoliday.DisplayName, " ", header.Interval.Start.Date.ToString("ddd, MMM d"))
                Else
                    strCaption = header.Interval.Start.Date.ToString("dddd, MMM d")
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return strCaption

        End Function

        ''' <summary>
        ''' Gets the caption for the specified day column header.
        ''' This caption is used to identify the specified column of the container control.
        ''' </summary>
        ''' <param name="header">DayHeader object.</param>
        ''' <returns>The header's caption.</returns>
        Public Overrides Function GetDayColumnHeaderCaption(ByVal header As DevExpress.XtraScheduler.Drawing.DayHeader) As String
            Dim strCaption As String = String.Empty
            Try
                Dim katHoliday As Holiday = FindHoliday(header.Interval.Start.Date)
                If katHoliday Is Nothing = False Then
                    ' CustomHeaderToolTipService returns header.Caption, so writing the caption
                    ' here also makes it the tooltip.
                    header.Caption = String.Format("{0} {1}", katHoliday.DisplayName, katHoliday.Date.ToShortDateString)
                    strCaption = header.Caption
                Else
                    strCaption = MyBase.GetDayColumnHeaderCaption(header)
                End If
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return strCaption

        End Function

        ''' <summary>
        ''' Gets the caption for the time scales timescaleheader cells.
        ''' This caption is used to identify the time of the event in a window.
        ''' </summary>
        ''' <param name="header">TimeScaleHeader</param>
        ''' <returns>The cells caption.</returns>
        Public Overrides Function GetTimeScaleHeaderCaption(ByVal header As DevExpress.XtraScheduler.Drawing.TimeScaleHeader) As String
            Dim strCaption As String
            Try
                Dim katHoliday As Holiday = FindHoliday(header.Interval.Start.Date)

                Dim strHolidayCaptionPart As String = String.Empty
                If katHoliday Is Nothing = False Then
                    strHolidayCaptionPart = String.Concat(katHoliday.DisplayName, " ")
                End If

                ' Exact type comparison: a class derived from one of these scales falls through to
                ' the base caption. MyShiftsTimeScale derives from TimeScaleFixedInterval, so it
                ' also lands there.
                If header.Scale.GetType Is GetType(DevExpress.XtraScheduler.TimeScaleWeek) Then
                    strCaption = String.Concat(strHolidayCaptionPart, header.Interval.Start.Date.ToString("MMMM yyyy"))

                ElseIf header.Scale.GetType Is GetType(DevExpress.XtraScheduler.TimeScaleDay) Then
                    strCaption = String.Concat(strHolidayCaptionPart, header.Interval.Start.Date.ToString("d dddd"))

                ElseIf header.Scale.GetType Is GetType(DevExpress.XtraScheduler.TimeScaleHour) Then
                    Dim sptTimeCaption As New SortedDictionary(Of Long, cls_Shift)
                    Dim strDateTime As String = String.Empty
                    Dim strShift As String = String.Empty
                    sptTimeCaption.Clear()
                    ' The matching shifts come back through sptTimeCaption. If the constructor
                    ' could not load shifts, _glAllShifts is the empty dictionary.
                    clsShift.GetShiftFromDateTime(header.Interval.Start, header.Interval.End, _typConnection, _glAllShifts, sptTimeCaption)

                    ' Codes are ordered by shift end time, not by the dictionary key. Shift A
                    ' ending 14:00 and shift B ending 22:00 give "A/B".
                    For Each typShift As cls_Shift In sptTimeCaption.Values.OrderBy(Function(x) x.EndTime)
                        If strShift <> String.Empty Then strShift &= "/"
                        strShift &= typShift.Code
                    Next

                    ' "tt" uses the current culture's designators, so only cultures whose
                    ' designators are "AM"/"PM" are lower-cased. 14:00 gives "2:00 pm".
                    strDateTime = header.Interval.Start.ToString("h:mm tt").Replace("AM", "am").Replace("PM", "pm")
                    ' With a holiday and two shifts the result looks like "<holiday> 6:00 am A/B".
                    ' When no shift covers the hour, it ends with a trailing space.
                    strCaption = String.Concat(strHolidayCaptionPart, strDateTime, " ", strShift)

                Else
                    strCaption = String.Concat(strHolidayCaptionPart, MyBase.GetTimeScaleHeaderCaption(header))

                End If
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return strCaption
        End Function
        ''' <summary>
        ''' Finds the holiday associated with the specified date.
        ''' </summary>
        ''' <param name="date">The date.</param>
        ''' <returns>The holiday.</returns>
        Private Function FindHoliday(ByVal [date] As DateTime) As Holiday
            Try
                ' Every header call scans all WorkDays. Only Holiday entries count, and the first
                ' one with an equal date wins when dates repeat.
                For Each wkdDay As WorkDay In _XtraScheduler.WorkDays
                    If TypeOf wkdDay Is Holiday Then
                        Dim typHoliday As Holiday = CType(wkdDay, Holiday)
                        ' An exact DateTime comparison, so a holiday whose Date carries a time of
                        ' day never matches the midnight dates that callers pass in.
                        If typHoliday.Date = [date] Then
                            Return typHoliday
                        End If
                    End If
                Next
            Catch ex As Exception
                ' On failure the lookup returns Nothing, and the caption is built without holiday
                ' text.
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return Nothing
        End Function

    End Class
#End Region

#Region "Custom Header Tooltip Service"


    ''' <summary>
    ''' Custom service implementation allows customizing
    ''' the header tooltip contents.
    ''' </summary>
    Public Class CustomHeaderToolTipService
        Inherits DevExpress.XtraScheduler.Services.HeaderToolTipServiceWrapper

        ''' <summary>
        ''' Initializes a new instance of the CustomHeaderToolTipService class.
        ''' </summary>
        ''' <param name="service">A base service to be wrapped.</param>
        Public Sub New(ByVal service As DevExpress.XtraScheduler.Services.IHeaderToolTipService)
            MyBase.New(service)
        End Sub

        ''' <summary>
        ''' Gets the tooltip text for the column header corresponding to the specified day.
        ''' </summary>
        ''' <param name="header">DayHeader</param>
        ''' <returns>The intervals ToolTipText.</returns>
        Public Overrides Function GetDayColumnHeaderToolTip(ByVal header As DayHeader) As String
            ' Shows whatever header.Caption holds, so the tooltip repeats the header text.
            Return header.Caption
        End Function

        ''' <summary>
        ''' Gets the tooltip text for the column header corresponding to the specified day of week.
        ''' </summary>
        ''' <param name="header">DayOfWeekHeader</param>
        ''' <returns>The intervals ToolTipText.</returns>
        Public Overrides Function GetDayOfWeekHeaderToolTip(ByVal header As DayOfWeekHeader) As String
            Return header.Caption
        End Function

        ''' <summary>
        ''' Gets the tooltiptext for the specified timescaleheader.
        ''' This tooltiptext is used for the time of the event in a window.
        ''' </summary>
        ''' <param name="header">TimescaleHeader</param>
        ''' <returns>The events ToolTipText.</returns>
        Public Overrides Function GetTimeScaleHeaderToolTip(ByVal header As TimeScaleHeader) As String
            Return header.Caption
        End Function

    End Class
#End Region

#Region "Custom Date Time Navigation Service"
    Public Class CustomDateTimeNavigationService
        Implements DevExpress.XtraScheduler.Services.IDateTimeNavigationService

#Region "Constructor & Private Declarations"
        Private _XtraScheduler As DevExpress.XtraScheduler.SchedulerControl
        Private _innercontrol As DevExpress.XtraScheduler.Native.InnerSchedulerControl
        Private _typConnection As clsConnectionVars

        Public Sub New(XtraScheduler As DevExpress.XtraScheduler.SchedulerControl, typConnection As clsConnectionVars)
            Try
                Me._XtraScheduler = XtraScheduler
                Me._typConnection = typConnection

                ' -- INNER Control is not directly accessible, so we use Reflection to get to it.
                Me._innercontrol = CType(Me._XtraScheduler.GetType.GetProperty("InnerControl", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Me._XtraScheduler, Nothing), DevExpress.XtraScheduler.Native.InnerSchedulerControl)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Navigates to a specified date preserving the current view type.
        ''' </summary>
        ''' <param name="date">A date to navigate to.</param>
        Public Sub GoToDate([date] As Date) Implements DevExpress.XtraScheduler.Services.IDateTimeNavigationService.GoToDate
            Try
                ' Passing the active view type means the view type never changes on this path.
                GoToDate([date], Me._XtraScheduler.ActiveViewType)
            Catch ex As Exception
                Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Sub

        ''' <summary>
        ''' Changes the active view type of the scheduler control and
        ''' navigates to the specified date.
        ''' </summary>
        ''' <param name="date">The date to navigate to.</param>
        ''' <param name="viewType">The view type to activate.</param>
        Public Sub GoToDate([date] As Date, ByVal viewType As DevExpress.XtraScheduler.SchedulerViewType) Implements DevExpress.XtraScheduler.Services.IDateTimeNavigationService.GoToDate
            ' EndUpdate sits in Finally, so every BeginUpdate is paired even when switching view
            ' fails.
            Me._XtraScheduler.BeginUpdate()     ' This allows the setting of the Dayview.daycount to work
            Try
                ' DayCount is forced to 1 only when switching into Day view. An already active Day
                ' view keeps its current DayCount.
                If Me._XtraScheduler.ActiveViewType <> viewType Then
                    If viewType = DevExpress.XtraScheduler.SchedulerViewType.Day Then
                        ' Set before ActiveViewType so the Day view opens showing one day.
                        Me._XtraScheduler.DayView.DayCount = 1
                    End If
                    Me._XtraScheduler.ActiveViewType = viewType
                End If
                ' Start is applied whether or not the view changed.
                Me._XtraScheduler.Start = [date]
            Catch ex As Exception
                Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Finally
                Me._XtraScheduler.EndUpdate()
            End Try

        End Sub

        ''' <summary>
        ''' Navigates to the current date, keeping the active view.
        ''' </summary>
        Public Sub GoToToday() Implements DevExpress.XtraScheduler.Services.IDateTimeNavigationService.GoToToday
            Try
                ' Date.Now keeps the time of day and is passed to Start as it is.
                Dim today As Date = Date.Now
                GoToDate(today)
            Catch ex As Exception
                Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Navigates to the previous resource page.
        ''' </summary>
        Public Sub NavigateBackward() Implements DevExpress.XtraScheduler.Services.IDateTimeNavigationService.NavigateBackward
            Try
                ' Pages through resources, not dates.
                Dim cmd As New DevExpress.XtraScheduler.Commands.NavigateResourcePageBackwardCommand(Me._XtraScheduler)
                cmd.Execute()
            Catch ex As Exception
                Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
        ''' <summary>
        ''' Navigates to the next resource page.
        ''' </summary>
        Public Sub NavigateForward() Implements DevExpress.XtraScheduler.Services.IDateTimeNavigationService.NavigateForward
            Try
                Dim cmd As New DevExpress.XtraScheduler.Commands.NavigateResourcePageForwardCommand(Me._XtraScheduler)
                cmd.Execute()
            Catch ex As Exception
                Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub


    End Class
#End Region

End Class

Public Class clsProdSchedule_TimeScale
#Region "MyShiftsTimeScale"
    ''' <summary>
    ''' One time scale per shift. Its fixed interval is the shift's TimeSpan, so each column covers
    ''' one shift.
    ''' </summary>
    Public Class MyShiftsTimeScale
        Inherits DevExpress.XtraScheduler.TimeScaleFixedInterval

        Private _tspShiftStart As TimeSpan
        Private _tspShiftEnd As TimeSpan
        Private _typShift As cls_Shift
        Private _typConnection As clsConnectionVars

        ''' <summary>
        ''' FormatCaption uses this as its default ActualDisplayFormat, giving the full day name.
        ''' </summary>
        Protected Overrides ReadOnly Property DefaultDisplayFormat() As String
            Get
                Return "dddd"
            End Get
        End Property
        Protected Overrides ReadOnly Property DefaultMenuCaption() As String
            Get
                Return "Custom Shift"
            End Get
        End Property

        Public Overrides Property MenuCaption() As String
            Get

                ' While a shift is set, the shift name always wins, and a value assigned through
                ' the setter is not shown.
                If _typShift Is Nothing Then Return MyBase.MenuCaption
                Return _typShift.Name
            End Get
            Set(ByVal value As String)

                MyBase.MenuCaption = value
            End Set
        End Property

#Region "Constructor"

        Public Sub New(ByVal typShift As cls_Shift, typConnection As clsConnectionVars)
            ' The base constructor runs before the Try, so a failure here is not routed to the
            ' error handler.
            MyBase.New(typShift.TimeSpan)
            Try
                _typConnection = typConnection

                _typShift = typShift.Clone(typConnection)

                ' Only the time of day is kept. 22:30 becomes 22.5 hours, then back to 22:30.
                _tspShiftStart = TimeSpan.FromHours(typShift.StartTime.TimeOfDay.TotalHours)
                _tspShiftEnd = TimeSpan.FromHours(typShift.EndTime.TimeOfDay.TotalHours)

                If typShift.RunsOverMidnight = True Then
                    ' Overnight shifts end on the next day: 22:00 to 06:00 becomes 22:00 to 30:00,
                    ' an 8-hour span with the end after the start.
                    _tspShiftEnd = _tspShiftEnd.Add(TimeSpan.FromDays(1))
                End If

                MyBase.Width = 500
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
#End Region

        Public Overrides Function Floor(ByVal [date] As Date) As Date
            Dim intValue As Integer = DateTime.Compare([date], MyBase.Floor([date]))
            Dim datAnchor As Date = [date].Date.Add(_tspShiftStart)
            If datAnchor > [date] Then datAnchor = datAnchor.AddDays(-1)
            Dim lngSteps As Long = ([date] - datAnchor).Ticks \ MyBase.Value.Ticks
            Return datAnchor.AddTicks(lngSteps * MyBase.Value.Ticks)
        End Function

        Protected Overrides ReadOnly Property SortingWeight() As TimeSpan
            Get
                Return MyBase.SortingWeight
            End Get
        End Property

        Public Overrides Function FormatCaption(ByVal start As Date, ByVal [end] As Date) As String
            Dim strReturn As String = String.Empty
            Try
                If MyBase.Value = TimeSpan.FromDays(1) Then
                    strReturn = start.ToShortDateString
                Else
                    ' With the default format this gives "◄ Monday <shift name> ►".
                    strReturn = String.Concat("◄ ", start.ToString(ActualDisplayFormat), " ", _typShift.Name, " ►")
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return strReturn
        End Function
  End Class
#End Region
End Class
