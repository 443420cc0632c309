''' <summary>
''' Holds one content line belonging to a record through RecordID, with its product, description,
''' quantity and Active flag.
''' </summary>
Public Class cls_RMS_Contents

    Public ID As Long
    Public RecordID As Long
    Public ContentTypeID As Long
    Public ProductID As Long
    Public Description As String = ""
    Public Quantity As Decimal
    Public CreatedDate As Date
    Public LastUpdated As Date
    Public UserID As Long
    Public Active As Integer

End Class
