''' <summary>
''' One UserUpdateLog row. ID 0 means no row was loaded.
''' </summary>
Public Class cls_UserUpdateLog
	Public ID As Long
	Public ReferenceTypeID As Long
	Public ReferenceID As Long
	Public ReferenceSubID As Long
	Public UserUpdateTypeID As Long
	Public UpdateDate As DateTime
	Public UpdateUserID As Long

	'The following values only populate on select call
	Public _Username As String = String.Empty
	Public _Name As String = String.Empty
End Class
