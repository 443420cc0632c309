' Holds one reconciliation template's values as public fields, with strings starting empty and
' Active starting as Yes, and lets callers copy a template with Clone.
Imports DBConnector

''' <summary>
''' Clone uses MemberwiseClone, which copies each field once and clones nothing deeper.
''' </summary>
Public Class cls_FMS_ReconciliationExtraTemplate
	Public ID As Long
	Public BankAccountID As Long
	Public TypeID As Long
	Public GLAccountID As Long
	Public GLLocationID As Long
	Public Amount As Decimal
	Public TaxAmount As Decimal
	Public TaxRate As Decimal
	Public Description As String = ""
	Public GLPeriodID As Long
	Public DocNumber As String = ""
	Public RefCode As String = ""
	Public RefName As String = ""
	Public ABN As String = ""
	Public BAS_CategoryID As Long
	Public BasGSTFreeAmount As Decimal
	''' <summary>
	''' A new template counts as active until a caller sets this field otherwise.
	''' </summary>
	Public Active As YesNoType = YesNoType.Yes
	Public TemplateCode As String = ""
	Public TemplateDescription As String = ""
	Public TemplateNotes As String = ""

	Public Function Clone() As cls_FMS_ReconciliationExtraTemplate
		' Reassigning any field on the returned copy leaves the original's field unchanged.
		Return DirectCast(Me.MemberwiseClone, cls_FMS_ReconciliationExtraTemplate)
	End Function
End Class
