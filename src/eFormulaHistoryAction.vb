''' <summary>
''' Formula history actions: Create is 1 and Update is 2.
''' </summary>
Public Enum eFormulaHistoryAction
    Create = 1
    Update
End Enum
