''' <summary>
''' Batch card states run from Entered at 1 to Confirmed at 9, with Cancelled at -1.
''' </summary>
Public Enum eBatchCardStatus
    Cancelled = -1
    Entered = 1
    Completed = 2
    InProgress = 3
    Forecast = 4
    Updated = 5
    Proposed = 6
    ForecastProposed = 7
    Setup = 8
    Confirmed = 9
End Enum
