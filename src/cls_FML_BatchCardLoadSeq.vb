' Holds one load-sequence row as public fields, with no behaviour of its own.
Imports DBConnector

Public Class cls_FML_BatchCardLoadSeq
    Public ID As Long
    Public SplitOriginalID As Long
    Public BatchCardPartsUsedID As Long
    Public Sequence As Integer
    Public Quantity As Decimal
    Public SeqPickedQty As Decimal
    Public SeqUsedQty As Decimal
    Public StartTime As Date
    Public EndTime As Date
    ''' <summary>
    ''' These five YesNoType flags start at No, while the numeric and date fields start at their
    ''' type defaults.
    ''' </summary>
    Public BatchHasBeenSplit As YesNoType = YesNoType.No
    Public ThisLoadComplete As YesNoType = YesNoType.No
    Public DoNotLoad As YesNoType = YesNoType.No
    Public ReadyToLoad As YesNoType = YesNoType.No
    Public LoadFullyUsed As YesNoType = YesNoType.No
    Public UsedForOutputQty As Decimal
    Public OutputQty As Decimal
    Public OutputUOMID As Long
    Public EnteredDate As Date
    Public EnteredByID As Long
    Public LastUpdated As Date
    Public LastUserID As Long
    Public _OrigSeqUsedQty As Decimal

End Class
