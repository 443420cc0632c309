''' <summary>
''' Records one scrap entry: product, quantity, reason, who entered it and when, and the job;
''' ReasonDesc starts empty.
''' </summary>
Public Class cls_MFG_JobScrap
    Public ID As Long
    Public ScrapDate As Date
    Public ProductID As Long
    Public Quantity As Double
    Public ReasonID As Long
    Public ReasonDesc As String = ""
    Public UserID As Long
    Public EmployeeID As Long
    Public DateEntered As Date
    Public JobID As Long
    Public _UOMID As Long
    Public _NonInventoryItem As Integer
End Class
