''' <summary>
''' Stages of a manufacturing job.
''' </summary>
Public Enum eMFGJobStatus
    Forecast = 1
    Scheduled = 2
    Released = 3
    InProcess = 4
    Complete = 5
End Enum
