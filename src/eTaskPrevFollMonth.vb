''' <summary>
''' What a rescheduled task does across months.
''' </summary>
Public Enum eTaskPrevFollMonth
    RunAsRescheduled = 1
End Enum
