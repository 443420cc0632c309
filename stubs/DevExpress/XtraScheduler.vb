' Stands in for the DevExpress WinForms suite (XtraScheduler): a plain scheduler control, its time scales,
' header services and navigation commands, only the members DBStructure calls.
Namespace XtraScheduler
    Public Enum SchedulerViewType
        Day
        Week
        Month
        Timeline
        WorkWeek
        Gantt
    End Enum

    ''' <summary>A span of time.</summary>
    Public Class TimeInterval
        Public Property Start As Date
        Public Property [End] As Date
        Public Sub New(start As Date, [end] As Date)
            Me.Start = start
            Me.End = [end]
        End Sub
    End Class

    Public Class TimeIntervalCollection
        Inherits System.Collections.ObjectModel.Collection(Of TimeInterval)
        ''' <summary>From the first interval's start to the last one's end.</summary>
        Public ReadOnly Property Interval As TimeInterval
            Get
                If Count = 0 Then Return New TimeInterval(Date.Today, Date.Today)
                Return New TimeInterval(Item(0).Start, Item(Count - 1).End)
            End Get
        End Property
    End Class

    Public Class WorkDaysCollection
        Inherits System.Collections.ObjectModel.Collection(Of Schedule.WorkDay)
    End Class

    Public Class SchedulerViewBase
        Friend ReadOnly Owner As SchedulerControl
        Friend ReadOnly Days As Integer
        Friend Sub New(owner As SchedulerControl, days As Integer)
            Me.Owner = owner
            Me.Days = days
        End Sub
        Public Function GetVisibleIntervals() As TimeIntervalCollection
            Dim col As New TimeIntervalCollection
            For i = 0 To Math.Max(1, Days) - 1
                col.Add(New TimeInterval(Owner.Start.Date.AddDays(i), Owner.Start.Date.AddDays(i + 1)))
            Next
            Return col
        End Function
    End Class

    Public Class DayView
        Inherits SchedulerViewBase
        Public Property DayCount As Integer = 1
        Friend Sub New(owner As SchedulerControl)
            MyBase.New(owner, 1)
        End Sub
    End Class

    Public Class WeekView
        Inherits SchedulerViewBase
        Friend Sub New(owner As SchedulerControl)
            MyBase.New(owner, 7)
        End Sub
    End Class

    ''' <summary>A calendar control showing a range of days from Start in its active view.</summary>
    Public Class SchedulerControl
        Inherits UserControl
        Private _updateLevel As Integer
        Public Property Start As Date = Date.Today
        Public Property ActiveViewType As SchedulerViewType = SchedulerViewType.Day
        ''' <summary>
        ''' The collection starts empty here; in DevExpress it starts with the Monday-to-Friday work
        ''' days.
        ''' </summary>
        Public ReadOnly Property WorkDays As New WorkDaysCollection
        Public ReadOnly Property DayView As DayView
        Public ReadOnly Property WeekView As WeekView
        Friend ReadOnly Property InnerControl As Native.InnerSchedulerControl
        Public Sub New()
            DayView = New DayView(Me)
            WeekView = New WeekView(Me)
            InnerControl = New Native.InnerSchedulerControl(Me)
        End Sub
        Public Sub BeginUpdate()
            _updateLevel += 1
        End Sub
        Public Sub EndUpdate()
            If _updateLevel > 0 Then _updateLevel -= 1
            If _updateLevel = 0 Then Invalidate()
        End Sub
        ''' <summary>Days one page of the active view covers.</summary>
        Friend ReadOnly Property PageDays As Integer
            Get
                ' Month, timeline and Gantt views move by a single day in this stub, whereas
                ' DevExpress pages those views by their visible range.
                Select Case ActiveViewType
                    Case SchedulerViewType.Day : Return Math.Max(1, DayView.DayCount)
                    Case SchedulerViewType.WorkWeek, SchedulerViewType.Week : Return 7
                    Case Else : Return 1
                End Select
            End Get
        End Property
    End Class

    ''' <summary>A time scale of a timeline view: fixed steps of Value.</summary>
    Public Class TimeScaleFixedInterval
        Private _menuCaption As String
        Public Property Width As Integer = 100
        Public ReadOnly Property Value As TimeSpan
        Public Sub New(value As TimeSpan)
            Me.Value = value
        End Sub
        Protected Overridable ReadOnly Property DefaultDisplayFormat As String
            Get
                ' Every scale, including the day and week scales, captions its headers with the
                ' short time pattern here; DevExpress's day and week scales show dates.
                Return "t"
            End Get
        End Property
        Protected Overridable ReadOnly Property DefaultMenuCaption As String
            Get
                ' Menu captions come out as a TimeSpan string such as 01:00:00 or 7.00:00:00, not
                ' as the scale's name as in DevExpress.
                Return Value.ToString()
            End Get
        End Property
        Public Property DisplayFormat As String
        Protected ReadOnly Property ActualDisplayFormat As String
            Get
                Return If(String.IsNullOrEmpty(DisplayFormat), DefaultDisplayFormat, DisplayFormat)
            End Get
        End Property
        Public Overridable Property MenuCaption As String
            Get
                Return If(_menuCaption, DefaultMenuCaption)
            End Get
            Set(value As String)
                _menuCaption = value
            End Set
        End Property
        Protected Overridable ReadOnly Property SortingWeight As TimeSpan
            Get
                Return Value
            End Get
        End Property
        ''' <summary>The start of the step holding [date].</summary>
        Public Overridable Function Floor([date] As Date) As Date
            If Value.Ticks <= 0 Then Return [date]
            ' Steps are counted from 1 January 0001, which was a Monday, so a week step here
            ' always starts on a Monday: a Thursday floors back to the Monday before. DevExpress's
            ' week scale starts on the scheduler's first day of week instead.
            Return New Date([date].Ticks - ([date].Ticks Mod Value.Ticks), [date].Kind)
        End Function
        Public Overridable Function FormatCaption(start As Date, [end] As Date) As String
            Return start.ToString(ActualDisplayFormat)
        End Function
    End Class

    Public Class TimeScaleHour
        Inherits TimeScaleFixedInterval
        Public Sub New()
            MyBase.New(TimeSpan.FromHours(1))
        End Sub
    End Class

    Public Class TimeScaleDay
        Inherits TimeScaleFixedInterval
        Public Sub New()
            MyBase.New(TimeSpan.FromDays(1))
        End Sub
    End Class

    Public Class TimeScaleWeek
        Inherits TimeScaleFixedInterval
        Public Sub New()
            MyBase.New(TimeSpan.FromDays(7))
        End Sub
    End Class
End Namespace

Namespace XtraScheduler.Native
    Public Class InnerSchedulerControl
        Public ReadOnly Property Owner As SchedulerControl
        Friend Sub New(owner As SchedulerControl)
            Me.Owner = owner
        End Sub
    End Class
End Namespace

Namespace XtraScheduler.Drawing
    Public Class SchedulerHeader
        Public Property Interval As TimeInterval
        Public Property Caption As String = ""
    End Class

    Public Class DayHeader
        Inherits SchedulerHeader
    End Class

    Public Class DayOfWeekHeader
        Inherits SchedulerHeader
        Public Property DayOfWeek As DayOfWeek
    End Class

    Public Class TimeScaleHeader
        Inherits SchedulerHeader
        Public Property Scale As TimeScaleFixedInterval
    End Class
End Namespace

Namespace XtraScheduler.Services
    Public Interface IHeaderCaptionService
        Function GetDayOfWeekAbbreviatedHeaderCaption(header As Drawing.DayOfWeekHeader) As String
        Function GetDayOfWeekHeaderCaption(header As Drawing.DayOfWeekHeader) As String
        Function GetHorizontalWeekCellHeaderCaption(header As Drawing.SchedulerHeader) As String
        Function GetVerticalWeekCellHeaderCaption(header As Drawing.SchedulerHeader) As String
        Function GetDayColumnHeaderCaption(header As Drawing.DayHeader) As String
        Function GetTimeScaleHeaderCaption(header As Drawing.TimeScaleHeader) As String
    End Interface

    ''' <summary>Passes every caption request to the wrapped service; subclasses override some.</summary>
    Public Class HeaderCaptionServiceWrapper
        Implements IHeaderCaptionService
        Private ReadOnly _service As IHeaderCaptionService
        Public Sub New(service As IHeaderCaptionService)
            _service = service
        End Sub
        Public Overridable Function GetDayOfWeekAbbreviatedHeaderCaption(header As Drawing.DayOfWeekHeader) As String Implements IHeaderCaptionService.GetDayOfWeekAbbreviatedHeaderCaption
            Return If(_service Is Nothing, header.DayOfWeek.ToString().Substring(0, 3), _service.GetDayOfWeekAbbreviatedHeaderCaption(header))
        End Function
        Public Overridable Function GetDayOfWeekHeaderCaption(header As Drawing.DayOfWeekHeader) As String Implements IHeaderCaptionService.GetDayOfWeekHeaderCaption
            Return If(_service Is Nothing, header.DayOfWeek.ToString(), _service.GetDayOfWeekHeaderCaption(header))
        End Function
        Public Overridable Function GetHorizontalWeekCellHeaderCaption(header As Drawing.SchedulerHeader) As String Implements IHeaderCaptionService.GetHorizontalWeekCellHeaderCaption
            Return If(_service Is Nothing, header.Interval.Start.ToString("d MMM"), _service.GetHorizontalWeekCellHeaderCaption(header))
        End Function
        Public Overridable Function GetVerticalWeekCellHeaderCaption(header As Drawing.SchedulerHeader) As String Implements IHeaderCaptionService.GetVerticalWeekCellHeaderCaption
            Return If(_service Is Nothing, header.Interval.Start.ToString("dddd, d MMMM"), _service.GetVerticalWeekCellHeaderCaption(header))
        End Function
        Public Overridable Function GetDayColumnHeaderCaption(header As Drawing.DayHeader) As String Implements IHeaderCaptionService.GetDayColumnHeaderCaption
            Return If(_service Is Nothing, header.Interval.Start.ToString("D"), _service.GetDayColumnHeaderCaption(header))
        End Function
        Public Overridable Function GetTimeScaleHeaderCaption(header As Drawing.TimeScaleHeader) As String Implements IHeaderCaptionService.GetTimeScaleHeaderCaption
            If _service IsNot Nothing Then Return _service.GetTimeScaleHeaderCaption(header)
            Return header.Scale.FormatCaption(header.Interval.Start, header.Interval.End)
        End Function
    End Class

    Public Interface IHeaderToolTipService
        Function GetDayColumnHeaderToolTip(header As Drawing.DayHeader) As String
        Function GetDayOfWeekHeaderToolTip(header As Drawing.DayOfWeekHeader) As String
        Function GetTimeScaleHeaderToolTip(header As Drawing.TimeScaleHeader) As String
    End Interface

    Public Class HeaderToolTipServiceWrapper
        Implements IHeaderToolTipService
        Private ReadOnly _service As IHeaderToolTipService
        Public Sub New(service As IHeaderToolTipService)
            _service = service
        End Sub
        Public Overridable Function GetDayColumnHeaderToolTip(header As Drawing.DayHeader) As String Implements IHeaderToolTipService.GetDayColumnHeaderToolTip
            Return If(_service Is Nothing, "", _service.GetDayColumnHeaderToolTip(header))
        End Function
        Public Overridable Function GetDayOfWeekHeaderToolTip(header As Drawing.DayOfWeekHeader) As String Implements IHeaderToolTipService.GetDayOfWeekHeaderToolTip
            Return If(_service Is Nothing, "", _service.GetDayOfWeekHeaderToolTip(header))
        End Function
        Public Overridable Function GetTimeScaleHeaderToolTip(header As Drawing.TimeScaleHeader) As String Implements IHeaderToolTipService.GetTimeScaleHeaderToolTip
            Return If(_service Is Nothing, "", _service.GetTimeScaleHeaderToolTip(header))
        End Function
    End Class

    Public Interface IDateTimeNavigationService
        Sub GoToDate([date] As Date)
        Sub GoToDate([date] As Date, viewType As SchedulerViewType)
        Sub GoToToday()
        Sub NavigateBackward()
        Sub NavigateForward()
    End Interface
End Namespace

Namespace XtraScheduler.Commands
    ''' <summary>Moves the scheduler back one page of its active view.</summary>
    Public Class NavigateResourcePageBackwardCommand
        Private ReadOnly _control As SchedulerControl
        Public Sub New(control As SchedulerControl)
            _control = control
        End Sub
        ''' <summary>
        ''' In DevExpress these commands page through resources; here they move the dates instead,
        ''' shifting Start by PageDays, e.g. back 7 days in week view.
        ''' </summary>
        Public Sub Execute()
            _control.Start = _control.Start.AddDays(-_control.PageDays)
        End Sub
    End Class

    ''' <summary>Moves the scheduler on one page of its active view.</summary>
    Public Class NavigateResourcePageForwardCommand
        Private ReadOnly _control As SchedulerControl
        Public Sub New(control As SchedulerControl)
            _control = control
        End Sub
        ''' <summary>
        ''' This also moves the dates rather than a page of resources; in day view with DayCount 3,
        ''' Start moves on 3 days.
        ''' </summary>
        Public Sub Execute()
            _control.Start = _control.Start.AddDays(_control.PageDays)
        End Sub
    End Class
End Namespace

Namespace Schedule
    Public Class WorkDay
    End Class

    ''' <summary>A non-working day with a name.</summary>
    Public Class Holiday
        Inherits WorkDay
        Public Property [Date] As Date
        Public Property DisplayName As String = ""
        Public Sub New([date] As Date, displayName As String)
            Me.Date = [date]
            Me.DisplayName = displayName
        End Sub
    End Class
End Namespace
