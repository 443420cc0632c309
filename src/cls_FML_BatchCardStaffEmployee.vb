''' <summary>
''' Plain row record filled by Populate_FML_BatchCardStaffEmployee; its dates keep their default
''' value when the column is DBNull.
''' </summary>
Public Class cls_FML_BatchCardStaffEmployee
	Public ID As Long
	Public BatchCardStaffID As Long
	Public EmployeeID As Long
	Public StartDateTime As Date
	Public EndDateTime As Date
	Public DateCreated As Date
	Public CreatedByID As Long
	Public DateUpdated As Date
	Public UpdatedByID As Long
End Class
