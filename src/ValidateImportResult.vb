''' <summary>
''' Tallies an import validation's rows, errors, updates, reversals and duplicates, and flags
''' whether it was cancelled.
''' </summary>
Public Class ValidateImportResult
    Public ErrorCount As Integer
    Public RowCount As Integer
    Public UpdateCount As Integer
    Public ReversalCount As Integer
    Public DuplicateCount As Integer
    Public Havecancelled As Boolean
End Class
