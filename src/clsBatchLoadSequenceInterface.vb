''' <summary>
''' Contract of eleven parameterless Subs for row actions on a batch load sequence. None of them
''' returns a value, even the Can-prefixed members.
''' </summary>
Public Interface clsBatchLoadSequenceInterface

#Region "Methods"
    Sub SplitRow()

    Sub UndoIssuedRow()

    Sub CanSplitRow()
    Sub CanMoveRow()
    Sub CanSkipRow()
    Sub CanChangeReadyStatus()

    Sub MasterGridView_DblClick()
    Sub CanMakeChanges()
    Sub CanUndoIssue()

    Sub RowIsAllUsed()
    Sub CanMarkAsAllUsed()
#End Region

End Interface
