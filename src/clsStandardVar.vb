''' <summary>
''' Standard values shared by the manufacturing classes.
''' </summary>
Public Class clsStandardVar
    ' BATCH_CARD_STATUS codes of the states a batch card takes no more work in
    ' (closed and cancelled as eBatchCardStatus numbers them).
    Public Const STATUS_LOCKED As Integer = 10
    Public Const STATUS_CLOSED As Integer = 2
    Public Const STATUS_CANCELLED As Integer = -1
End Class
