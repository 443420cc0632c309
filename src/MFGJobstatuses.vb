''' <summary>
''' MFG_JOB_STATUS codes (NumField1) of jobs whose materials are committed: a released job
''' is ICS_Enums.MFG_JOB_STATUS.Issued; a partly completed one takes the code after CLOSED.
''' </summary>
Public Enum MFGJobstatuses
    JOBSTATUS_RELEASED = 1
    JOBSTATUS_PARTIAL_COMPLETION = 6
End Enum
