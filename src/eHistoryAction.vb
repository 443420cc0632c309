''' <summary>
''' What a procedure history row records (cls_FML_ProcedureHistory.Action), numbered as
''' eFormulaHistoryAction: an entered procedure, then an update.
''' </summary>
Public Enum eHistoryAction
    InsertedManual = 1
    Updated = 2
End Enum
