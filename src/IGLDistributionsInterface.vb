''' <summary>
''' Implementers build GL distributions from a DataTable, fill the preview journal IDs ByRef and
''' show progress on the given controls.
''' </summary>
Public Interface IGLDistributionsInterface
    Function GenerateDistributions(ByVal dtlTable As DataTable, ByRef lstPreviewJournalIDs As List(Of Long), ByVal prgProgress As System.Windows.Forms.ProgressBar, ByVal lblProgress As System.Windows.Forms.Label, ByVal typConnection As clsConnectionVars) As Boolean
End Interface
