''' <summary>
''' Holds IDs, table name, attribute and value; the constructor starts strings empty, not Nothing.
''' </summary>
Public Class cls_DataMapDesignLayout
	Public ID As Long
	Public DataMapSelectID As Long
	Public TableTypeEnum As Integer
	Public TableName As String
	Public Attribute As String
	Public Value As String

	Sub New()
		TableName = ""
		Attribute = ""
		Value = ""
	End Sub

End Class
