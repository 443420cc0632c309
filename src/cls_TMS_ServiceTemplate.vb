' Holds a reusable service template, optionally tied to a make and model, with the same interval
' and alert fields a schedule uses, plus its lines and processes. Template lines have the same
' fields as schedule lines. Processes carry underscore flags for new, deleted and added-template
' state beside the other fields.
Imports DBConnector
Imports ICS_Enums.ICSEnums

Public Class cls_TMS_ServiceTemplate
    Public ID As Long
    Public Name As String = ""
    Public TypeID As Long
    Public MakeID As Long
    Public ModelID As Long
    Public Scheduled As YesNoType = YesNoType.Yes
    Public FirstDays As Integer
    Public FirstActKms As Integer
    Public IntervalDays As Integer
    Public IntervalKms As Integer
    Public AlertDays As Integer
    Public AlertKms As Integer
    Public Notes As String = ""
    Public LastUpdated As Date
    Public Active As YesNoType = YesNoType.Yes
    ''' <summary>
    ''' Both the lines array and the Processes SortedList are Nothing until assigned.
    ''' </summary>
    Public ServiceTemplateLines() As cls_TMS_ServiceTemplateLine
    Public Processes As SortedList
End Class

Public Class cls_TMS_ServiceTemplateLine
    Public ID As Long
    Public TypeID As Long
    Public ProcessID As Long
    Public ReferenceID As Long
    Public ReferenceCode As String = ""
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

Public Class cls_TMS_ServiceTemplateProcess
    Public ID As Long
    Public TemplateID As Long
    Public OtherTemplateID As Long
    Public ParentID As Long
    Public Description As String = ""
    Public StatusID As Long
    Public TopLevel As YesNoType = YesNoType.No
    Public SortingPosition As Long
    Public ServiceTypID As Long
    Public ScheduleID As Long
    ''' <summary>
    ''' _IsNew and _IsDeleted are plain Booleans, while _IsAddedTemplate uses YesNoType and defaults
    ''' to No.
    ''' </summary>
    Public _IsNew As Boolean
    Public _IsAddedTemplate As YesNoType = YesNoType.No
    Public _IsDeleted As Boolean
    Public _OtherTemplateNodeID As Long
End Class
