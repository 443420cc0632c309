''' <summary>
''' Parameter codes of the manufacturing cost update.
''' </summary>
Public Module mdlParameter
    ''' <summary>MFG_JOB_STATUS codes (NumField1), continuing ICS_Enums.MFG_JOB_STATUS.</summary>
    Public Enum paramMFG_JOB_STATUS
        UPDATED = 8
    End Enum
End Module
