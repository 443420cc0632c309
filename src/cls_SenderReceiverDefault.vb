' Holds one SenderReceiverDefault row as public fields, which clsSenderReceiverDefault fills from
' a DataRow and turns into SQL. A new instance starts Active Yes with every flag No. Clone makes a
' memberwise copy, and since every field is a value type, changing the copy leaves the original
' untouched.
Imports DBConnector
Imports DBConnector.DBConnector

Public Class cls_SenderReceiverDefault
    Implements ICloneable

    Public ID As Long
    Public SenderID As Long
    Public ReceiverID As Long
    Public DebtorID As Long
    Public Active As YesNoType = YesNoType.Yes
    Public ApplyConMinimumFlag As YesNoType = YesNoType.No
    Public DoNotApplyConMinimumFlag As YesNoType = YesNoType.No
    Public ApplyHandUnloadFlag As YesNoType = YesNoType.No
    Public DoNotApplyHandUnloadFlag As YesNoType = YesNoType.No
    Public MandatoryWeightFlag As YesNoType = YesNoType.No
    Public MandatoryCubicFlag As YesNoType = YesNoType.No
    Public ConsolidateInwardConsignments As YesNoType = YesNoType.No
    Public DateCreated As Date
    Public CreatedByID As Long
    Public LastUpdated As Date
    Public UpdatedByID As Long

    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function

End Class
