Imports DBConnector

''' <summary>
''' One row of MFG_WorkCentre, with its preferred shifts and bin locations (saved by
''' clsWorkCentre) and the values as loaded (fields starting with "_").
''' </summary>
Public Class cls_MFG_WorkCentre
    Implements ICloneable
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public NoShifts As Integer
    Public HoursDay As Double
    Public DirectHour As Double
    Public OverheadPerc As Double
    Public OverheadHour As Double
    Public Offsite As Integer
    Public CreditorID As Long
    Public Notes As String = ""
    Public Active As YesNoType = YesNoType.Yes
    Public LastUpdated As Date
    Public UpdatedByID As Long
    Public PurchaseCategoryID As Long
    Public MaxKGCapacity As Double
    Public MaxLitreCapacity As Double
    Public ShiftStartQuSetID As Long
    Public ShiftFinishQuSetID As Long
    Public IntervalQuSetID As Long
    Public TypeID As Long
    Public FinGoodsWhsID As Long
    Public ComponentsWhsID As Long
    Public OffsetDays As Decimal
    Public FinGoodsBinID As Long
    Public GroupJobComplete As Long
    Public ReportSequence As Integer
    Public OffsetIsStartDate As Integer
    Public OffsetStages As Decimal
    Public EfficiencyPercent As Decimal
    Public IsAutoComplete As YesNoType = YesNoType.No

    Public PreferredShifts As New List(Of cls_MFG_WorkCentreShift)
    Public BinLocations As New List(Of cls_MFG_WorkCentreBins)
    Public UpdateProducts As New cls_UpdateProductCost

    Public _OrigDirectHour As Double
    Public _OrigOverheadHour As Double
    Public _OrigOverheadPerc As Double
    Public _NonSpecificLabour As YesNoType = YesNoType.No
    Public _ReWorkArea As YesNoType = YesNoType.No

    ''' <summary>
    ''' A shallow copy: the shift and bin lists are shared with this work centre.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Class
