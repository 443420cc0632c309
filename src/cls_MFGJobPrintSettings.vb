''' <summary>
''' Holds the print flags for one job, keyed by MFGJobID; every flag starts False.
''' </summary>
Public Class cls_MFGJobPrintSettings

    Public MFGJobID As Long
    Public ShowPartsList As Boolean
    Public PartsListNewPage As Boolean
    Public ShowOperations As Boolean
    Public OperationsNewPage As Boolean
    Public ShowDiagram As Boolean

    Public Sub New()

    End Sub

End Class
