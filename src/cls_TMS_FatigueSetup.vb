''' <summary>
''' Holds the fatigue setup values that clsFatigueSetup reads and writes.
''' </summary>
Public Class cls_TMS_FatigueSetup
    Public ID As Long
    ''' <summary>
    ''' Defaults are today's date at 12:00, 06:00, 20:00 and 08:00; Populate_TMS_FatigueSetup
    ''' replaces each only when its column is not NULL.
    ''' </summary>
    Public StartNightWorkHour As Date = New Date(Now.Year, Now.Month, Now.Day, 12, 0, 0)
    Public FinishNightWorkHour As Date = New Date(Now.Year, Now.Month, Now.Day, 6, 0, 0)
    Public StartNightRestHour As Date = New Date(Now.Year, Now.Month, Now.Day, 20, 0, 0)
    Public FinishNightRestHour As Date = New Date(Now.Year, Now.Month, Now.Day, 8, 0, 0)
    Public LongHoursBaseFigure As Integer
    Public LastUpdated As Date
    Public LastUserID As Long
    Public TimeBeforeRest As Decimal
End Class
