' Holds a recurring service plan for one fleet unit: the first service point, day and kilometre
' intervals with alert thresholds, the last and next service points, and its lines and processes.
' The class only stores these values, and nothing here works out NextServiceDate or the next
' odometer values from the intervals.
Imports DBConnector
Imports ICS_Enums.ICSEnums

Public Class cls_TMS_ServiceSchedule
    Public ID As Long
    Public TypeID As Long
    Public Active As YesNoType = YesNoType.Yes
    Public FleetID As Long
    Public FirstDate As Date
    Public FirstIndOdometer As Integer
    Public FirstActKms As Integer
    Public IntervalDays As Integer
    Public IntervalKms As Integer
    Public AlertDays As Integer
    Public AlertKms As Integer
    Public LastServiceDate As Date
    Public LastServiceIndOdometer As Integer
    Public LastServiceActOdometer As Integer
    Public NextServiceDate As Date
    Public NextServiceIndOdometer As Integer
    Public NextServiceActOdometer As Integer
    Public Notes As String = ""
    Public LastUpdated As Date
    Public ServiceDateFlag As YesNoType = YesNoType.No
    Public OdometerFlag As YesNoType = YesNoType.No
    ''' <summary>
    ''' An untyped SortedList that is Nothing until assigned.
    ''' </summary>
    Public Processes As SortedList
    Public ServiceScheduleLines() As cls_TMS_ServiceScheduleLine
End Class

Public Class cls_TMS_ServiceScheduleLine
    Public ID As Long
    Public TypeID As Long
    Public ProcessID As Long
    ''' <summary>
    ''' ReferenceCode has no initializer, so it starts as Nothing, unlike the same field on template
    ''' lines and job lines.
    ''' </summary>
    Public ReferenceCode As String
    Public ReferenceID As Long
    Public ReferenceDesc As String = ""
    Public Rate As Double
    Public Quantity As Double
    Public TotalCost As Double
    Public UOMID As Long
    Public Comment As String = ""
    Public HeaderID As Long
    Public _IsAddedTemplate As YesNoType = YesNoType.No
    Public _UOMCode As String = ""
End Class

Public Class cls_TMS_ServiceScheduleProcess
    Public ID As Long
    Public ScheduleID As Long
    Public TemplateID As Long
    Public ParentProcessID As Long
    Public Description As String = ""
    Public StatusID As Long
End Class
