''' <summary>
''' Task outcome. Success is 0, the default value, and Failed is 1.
''' </summary>
Public Enum TaskResult
    Success = 0
    Failed = 1
End Enum
