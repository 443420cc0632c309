' Holds one link between a formula and a work centre, with its quantity range, flags, audit fields
' and its own work centre object, which cloning copies separately.
Imports DBConnector

Public Class cls_FML_FMWorkCentre
    Implements ICloneable
    Public ID As Long
    Public FormulaID As Long
    Public WorkCentreID As Long
    Public MinQuantity As Double
    Public MaxQuantity As Double
    Public DefaultQuantity As Double
    Public Active As YesNoType = YesNoType.Yes
    Public Lastupdated As System.DateTime
    Public LastUserID As Long
    Public IsDefault As DBConnector.YesNoType = YesNoType.No
    Public CapacityUOMID As Long
    Public _WorkCentre As cls_MFG_WorkCentre
    Public Sub New()
        _WorkCentre = New cls_MFG_WorkCentre
    End Sub
    Public Shadows Function Clone() As Object Implements System.ICloneable.Clone
        Dim d As cls_FML_FMWorkCentre = CType(MemberwiseClone(), cls_FML_FMWorkCentre)
        ' MemberwiseClone copies only the reference, so the work centre is replaced with its own
        ' Clone result to keep the copy from sharing the original's instance.
        d._WorkCentre = CType(_WorkCentre.Clone(), cls_MFG_WorkCentre)
        Return d
    End Function
End Class
