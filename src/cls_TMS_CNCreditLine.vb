''' <summary>
''' Holds one credit line's values as public fields, filled from query rows and written by the
''' insert and update builders.
''' </summary>
Public Class cls_TMS_CNCreditLine
    Public ID As Long
    Public CNCreditID As Long
    Public DebitLine As DBConnector.YesNoType
    Public ConsignmentID As Long
    Public ChargeTypeID As Long
    Public Notes As String = ""
    Public DepotID As Long
    Public ChargeQuantity As Double
    Public ChargeRate As Double
    Public LineTotal As Double
    Public Tax As Double
    Public _GLAccountID As Long

End Class
