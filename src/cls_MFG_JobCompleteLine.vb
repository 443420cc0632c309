''' <summary>
''' Plain record for one completion entry of a job, linked by JobID; its string fields start empty
''' rather than Nothing.
''' </summary>
Public Class cls_MFG_JobCompleteLine

    Public ID As Long
    Public CompleteDate As Date
    Public WarehouseID As Long
    Public Quantity As Double
    Public SerialBatch As String = ""
    Public UseByDate As Date
    Public BinLocationID As Long
    Public Comment As String = ""
    Public UserID As Long
    Public EmployeeID As Long
    Public EnteredDate As Date
    Public JobID As Long

    Public _NewID As Long

End Class
