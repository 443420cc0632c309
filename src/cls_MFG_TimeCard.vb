''' <summary>
''' Holds one time card: hours an employee booked against a job and work centre on a date, with
''' created/updated stamps, plus underscore-prefixed fields that carry matching codes and in-memory
''' flags.
''' </summary>
Public Class cls_MFG_TimeCard


    Public ID As Long
    Public JobID As Long
    Public EmployeeID As Long
    Public WorkCentreID As Long
    Public TimeCardDate As Date
    Public NormalHours As Double
    Public TimeHalfHours As Double
    Public DoubleHours As Double
    Public UpdatedFlag As Integer = 0
    Public BatchCardID As Long
    Public ShiftID As Long
    Public WorkedFullShiftFlag As Integer = 0
    Public DateCreated As Date
    Public CreatedByID As Long
    Public DateUpdated As Date
    Public UpdatedByID As Long

    ''' <summary>
    ''' These code fields start as empty strings, so they read blank rather than Nothing until
    ''' filled.
    ''' </summary>
    Public _EmployeeNo As String = ""
    Public _WorkCentreCode As String = ""
    Public _JobNumber As String = ""
    Public _BatchNumber As String = ""
    Public _IsDeleted As Boolean = False
    Public _IsAutoManaged As Boolean = False


End Class
