' Holds one purchase order instruction as public fields, with the string fields starting empty
' rather than Nothing.
Imports DBConnector

Public Class cls_PurchaseOrderInstruction
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public Sorting As Integer
    Public IsDefault As Integer
    ''' <summary>
    ''' New instances start active (1), while IsDefault and Sorting start at 0.
    ''' </summary>
    Public Active As Integer = 1
    Public CreatedBy As Long
    Public CreateDate As Date
    Public Instruction As String = ""
    Public UpdatedBy As Long
    Public LastUpdated As Date
    Public IsAutoPrint As YesNoType = YesNoType.No
    Public WarehouseID As Long = 0
    Public PrintPosition As Integer = 0
End Class
