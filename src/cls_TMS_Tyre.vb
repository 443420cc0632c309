' Holds a tyre, a tyre movement and a tyre type as plain fields with no behaviour. A tyre keeps
' its current and previous fleet unit and position. A movement record repeats these together with
' start and latest odometer and tread readings. The type holds proposed kilometre and retread
' figures that sit beside the tyre's own proposed fields.
Imports DBConnector
Imports ICS_Enums.ICSEnums

Public Class cls_TMS_Tyre
    Public ID As Long
    Public TyreNumber As String = ""
    Public SerialNumber As String = ""
    Public BatchNumber As String = ""
    Public BarCode As String = ""
    ''' <summary>
    ''' TypeID pairs with the _TypeCode and _TypeDescription text fields below, and nothing in the
    ''' class keeps them in step.
    ''' </summary>
    Public TypeID As Long
    Public CaseExpectedRetreads As Integer
    Public CaseActualRetreads As Integer
    Public CaseProposedKms As Integer
    Public CaseAccumulatedKms As Integer
    Public RetreadProposedKms As Integer
    Public RetreadActualKms As Integer
    Public CurrentTreadDepth As Integer
    Public PurchaseDate As Date
    Public PurchaseCost As Double
    Public TotalCost As Double
    ''' <summary>
    ''' The current and previous fleet and position fields exist on both the tyre and the movement
    ''' record as separate copies, with no link between them.
    ''' </summary>
    Public CurrentFleetID As Long
    Public CurrentLocationID As Long
    Public CurrentPosition As Integer
    Public LastInspectionDate As Date
    Public InspectionFreqDays As Integer
    Public RetireDate As Date
    Public RetireReasonID As Long
    Public Branded As Integer
    Public LastUpdated As Date
    Public EnteredDate As Date
    Public CurrentMovement As Integer
    Public PreviousFleetID As Long
    Public PreviousPosition As Integer
    Public MiscNotesID As Long
    Public Notes As String = ""
    ''' <summary>
    ''' Starts as Nothing until assigned.
    ''' </summary>
    Public StockTransaction As cls_WMS_StockTransaction
    Public _TypeCode As String = ""
    Public _TypeDescription As String = ""
    Public _TyreManufacturer As String = ""
    Public _CurrentFleetCode As String = ""
    Public _CurrentFleetDescription As String = ""
    Public _CurrentLocationCode As String = ""
    Public _CurrentLocationDescription As String = ""
    Public _RetireReasonCode As String = ""
    Public _RetireReasonDescription As String = ""
    Public _MiscNotesCode As String = ""
    Public _MiscNotesDescription As String = ""
End Class

Public Class cls_TMS_TyreMovement
    Public ID As Long
    ''' <summary>
    ''' DateIn and DateOut default to Date.MinValue until assigned, because Date is a value type.
    ''' </summary>
    Public DateIn As Date
    Public DateOut As Date
    Public TyreID As Long
    Public FleetID As Long
    Public LocationID As Long
    Public ActualOdomStart As Integer
    Public IndicatedOdomStart As Integer
    Public TreadDepthStart As Integer
    Public ActualOdomLast As Integer
    Public IndicatedOdomLast As Integer
    Public TreadDepthCurrent As Integer
    ''' <summary>
    ''' This is a Long here but an Integer on cls_TMS_Tyre. Copying it back into the tyre narrows
    ''' the value and fails above Integer.MaxValue.
    ''' </summary>
    Public CurrentPosition As Long
    Public Completed As YesNoType = YesNoType.No
    Public PreviousFleetID As Long
    Public PreviousPosition As Integer
    Public ReasonID As Long
    Public Comments As String = ""
    Public _ReadingTypeID As Long
End Class

Public Class cls_TMS_TyreType
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public ManufacturerID As Long
    Public TyreSize As String = ""
    ''' <summary>
    ''' Size, width, rim size and max load are held as text, so any comparison on them is a string
    ''' comparison.
    ''' </summary>
    Public Width As String = ""
    Public RimSize As String = ""
    Public Ply As Integer
    Public Specifications As String = ""
    Public MaxLoad As String = ""
    Public TreadDepthNew As Integer
    Public TreadDepthRenew As Integer
    Public TreadPattern As String = ""
    Public Cost As Double
    Public RecPressure As Integer
    Public RecNumRetreads As Integer
    Public RotationInterval As Integer
    Public ProposedCaseKMs As Integer
    Public ProposedNewKMs As Integer
    Public ProposedRetreadKMs As Integer
    Public Active As YesNoType = YesNoType.Yes
    Public LastUpdated As Date
    Public _ManufacturerCode As String = ""
    Public _ManufacturerDescription As String = ""
End Class
