''' <summary>
''' MASTER_BATCH_STATUS values.
''' </summary>
Public Enum eMasterBatchStatus
    ProposedForecast = 1
    Forecast = 2
    Scheduled = 3
    InProgress = 4
    Completed = 5
    Cancelled = 6
    ChildWIP = 7
    ''' <summary>
    ''' Values run 1 to 8 without gaps; Entered takes 8, the highest.
    ''' </summary>
    Entered = 8
End Enum
