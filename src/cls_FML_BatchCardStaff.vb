''' <summary>
''' Plain field holder for one batch card staff row, keyed by ID.
''' </summary>
Public Class cls_FML_BatchCardStaff
    Public ID As Long
    Public WarehouseID As Long
    Public WorkCentreID As Long
        Public ShiftID As Long
        Public BatchCardID As Long
    Public ShiftStartDate As Date
End Class
