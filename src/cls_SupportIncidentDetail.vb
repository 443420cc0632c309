''' <summary>
''' Holds the data for one support incident detail as public fields, with no behaviour. Strings
''' start empty, and numbers and dates start at their defaults. The Comp_ fields repeat the product,
''' batch and date set for a second product.
''' </summary>
Public Class cls_SupportIncidentDetail
	Public ID As Long
	Public SupportNotesID As Long
	Public IssueRelatedToEnum As EnumIncidentIssueRelatedTo
	Public ProductID As Long
	Public ProductCode As String = ""
	Public ProductDesc As String = ""
	Public BatchSerialID As Long
	Public BatchSerial As String = ""
	Public UseByDate As Date
	Public MFGDate As Date
	Public Notes As String = ""
	Public TimeReceived As Date
	Public IncidentNumber As String = ""
	Public ProgressionStatusID As Long
	Public SupplierID As Long
	Public IssueTypeID As Long
	Public DetailHistory As String = ""
	Public Comp_ProductID As Long
	Public Comp_ProductCode As String = ""
	Public Comp_ProductDesc As String = ""
	Public Comp_BatchSerialID As Long
	Public Comp_BatchSerial As String = ""
	Public Comp_UseByDate As Date
	Public Comp_MFGDate As Date
End Class
