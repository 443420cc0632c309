''' <summary>
''' Parameter codes of the manufacturing formulas.
''' </summary>
Public Class clsMFG_Formula
    ''' <summary>MFG_COST_UPDATE_GROUPS codes: the group that runs the cost update.</summary>
    Public Enum MFG_COST_UPDATE_GROUPS_Enum
        RUN_COST_UPDATE = 1
    End Enum
End Class
