' Holds one FML_BatchCardPlan row together with the batch card's status, completed quantity, work
' centre, formula and product values.
Imports DBConnector.DBCommon

Public Class cls_FML_BatchCardPlan
    Implements ICloneable

#Region " Declarations "
    Public ID As Long
    Public BatchPlanHeaderID As Long
    Public WarehouseID As Long
    Public TopMostMasterBatchID As Long
    Public DependencyDepth As Integer
    Public BatchCardID As Long
    Public WorkCentreID As Long
    Public ShiftID As Long
    Public ShiftStartDate As Date
    Public BatchDateTime As Date
    Public DurationHours As Double
    Public Quantity As Double
    Public UOMID As Long
    Public _StatusID As Long
    Public _CompletedQty As Decimal
    Public _FMWorkCentreID As Long
    Public _FormulaID As Long
    Public _ProductID As Long
#End Region
#Region " Constructor "
#End Region
    ''' <summary>
    ''' MemberwiseClone is shallow, but every field here is a value type, so the copy shares nothing
    ''' with the original.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
