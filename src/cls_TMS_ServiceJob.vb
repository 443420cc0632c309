' Holds a service job for one fleet unit as plain fields: a header, its lines and its processes.
' The underscore-prefixed fields carry lookup text and working values alongside the other fields.
' Lines point back through ServiceJobID and ProcessID, and processes point back through JobID and
' ParentID. The class has no methods, so keeping these IDs consistent is up to the code that fills
' them.
Imports DBConnector
Imports ICS_Enums.ICSEnums

Public Class cls_TMS_ServiceJob
    Public ID As Long
    Public JobNumber As String = ""
    Public Reference As String = ""
    Public TypeID As Long
    Public StatusID As Long
    Public PriorityID As Long
    Public FleetID As Long
    Public JobDate As Date
    Public StartDate As Date
    Public EndDate As Date
    Public ActOdometerIn As Long
    Public ActOdometerOut As Long
    Public IndOdomoterIn As Long
    Public IndOdometerOut As Long
    Public Warranty As Long
    Public LocationID As Long
    Public Contact As String = ""
    Public LoginID As Long
    Public Notes As String = ""
    Public LastUpdated As Date
    Public JobDescription As String = ""
    Public NHVRLabelVerifiedFlag As YesNoType = YesNoType.No
    ''' <summary>
    ''' An untyped SortedList that is Nothing until assigned, so its keys and values get no type
    ''' checking.
    ''' </summary>
    Public ServiceJobProcesses As SortedList
    Public ServiceJobLines() As cls_TMS_ServiceJobLine
    Public _LocationCode As String = ""
    Public _LocationDescription As String = ""
    Public _WarehouseID As Long
    Public _PreviousStatusNumeric As Double
    ''' <summary>
    ''' _StatusCode and _StatusDescription have no initializer and start as Nothing, unlike most of
    ''' the string fields here.
    ''' </summary>
    Public _StatusCode As String
    Public _StatusDescription As String
    Public _StatusNumeric As Double
    Public _NewFleetStatus As Integer
    ''' <summary>
    ''' Nothing until assigned. Entries are keyed by a Long.
    ''' </summary>
    Public _ItemsForAttention As Dictionary(Of Long, cls_ItemForAttentionSelection)
End Class

Public Class cls_TMS_ServiceJobLine
    Public ID As Long
    Public TypeID As Long
    Public ProcessID As Long
    Public ReferenceID As Long
    Public ReferenceCode As String = ""
    Public ReferenceDesc As String = ""
    Public Rate As Double
    Public Quantity As Double
    Public TotalCost As Double
    Public SOHQuantity As Double
    Public UOMID As Long
    Public Completed As Long
    Public Comment As String = ""
    Public ServiceJobID As Long
    Public ProdWHBatchBinID As Long
    Public ItemsForAttentionID As Long
    Public EmployeeID As Long
    Public _BinLocationID As Long
    Public _BinLocationCode As String = ""
    Public _NonInv As YesNoType
    Public _StockAvail As Double
End Class

Public Class cls_TMS_ServiceJobProcess
    Public ID As Long
    Public JobID As Long
    Public TemplateID As Long
    Public ParentID As Long
    Public Description As String = ""
    Public StatusID As Long
End Class
