' Field-only record filled by Populate_TMS_CommodityDebtor. New instances default to allowed, not
' blocked and active, with empty code strings, and inserts keep these values unless they are
' changed.
Imports DBConnector
Imports CentralHandlerLibrary

Public Class cls_TMS_CommodityDebtor

    Public ID As Long
    Public CommodityID As Long
    Public DebtorID As Long
    Public AllowUse As YesNoType = YesNoType.Yes
    Public BlockUse As YesNoType = YesNoType.No
    Public Active As YesNoType = YesNoType.Yes
    Public LastUpdated As DateTime
    Public LastUserID As Long

    Public _CommodityCode As String = ""
    Public _DebtorCode As String = ""

End Class
