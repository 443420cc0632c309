''' <summary>
''' One accounting month of a GL year, with its date range and label.
''' </summary>
Public Class cls_FMS_GL_AcctMonths
	' Primary key
	Public ID As Long

	' Table Fields
	Public GL_AcctYearID As Long
	Public StartDate As Date
	Public EndDate As Date
       Public AcctMonth As String = ""

End Class
