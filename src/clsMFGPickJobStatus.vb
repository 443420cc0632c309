''' <summary>
''' Status codes of manufacturing pick jobs.
''' </summary>
Public Class clsMFGPickJobStatus
    ''' <summary>MFG_PICK_JOB_STATUS codes (its Value column).</summary>
    Public Enum eMFGPickJobStatus
        Active = 1
    End Enum
End Class
