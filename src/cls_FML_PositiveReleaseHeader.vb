''' <summary>
''' Holds one positive release record as plain public fields. The batch and order strings start
''' empty, Printed and Released start at No, and Notes starts as Nothing.
''' </summary>
Public Class cls_FML_PositiveReleaseHeader
	Public ID As Long
	Public ProductID As Long
	Public SerialBatch As String = ""
	Public MfgDate As Date
	Public UseByDate As Date
	Public CustomerID As Long
	Public CustomerOrderNo As String = ""
	Public Printed As DBConnector.YesNoType = DBConnector.YesNoType.No
	Public Released As DBConnector.YesNoType = DBConnector.YesNoType.No
	Public EnteredDate As Date
	Public EnteredByID As Long
	Public LastUpdatedDate As Date
	Public LastUpdatedByID As Long
	Public Notes As String
End Class
