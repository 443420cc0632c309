' Plain data holder for one SenderReceiverDepot row; a new instance has ID 0 and IsDefault No.
Imports DBConnector
Public Class cls_SenderReceiverDepot

#Region "Parameters and Constants Declaration"

    Public ID As Long
    Public SenderReceiverID As Long
    Public DepotID As Long
    Public AreaID As Long
    Public Distance As Double
    Public IsDefault As YesNoType = YesNoType.No

#End Region

End Class
