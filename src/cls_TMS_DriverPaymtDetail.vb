''' <summary>
''' Holds one detail row in public fields; both text fields start empty, not Nothing.
''' </summary>
Public Class cls_TMS_DriverPaymtDetail
	Public ID As Long
	Public DriverPaymtHeaderID As Long
	Public WorkingDate As Date
	Public WorkingHours As Double
	Public HourlyRate As Double
	Public TypeID As Long
	Public LineNotes As String = ""
	Public LineTotalCost As String = ""
	Public [Override] As DBConnector.YesNoType
End Class
