''' <summary>
''' BAS_PERIOD_STATUS codes (NumField1): an open period is 1; a locked one takes no changes.
''' </summary>
Public Enum BasPeriodStatus
    Locked = 2
End Enum
