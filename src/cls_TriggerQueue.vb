''' <summary>
''' Plain holder of one trigger queue entry's values as public fields; it has no methods and does no
''' checking.
''' </summary>
Public Class cls_TriggerQueue
    Public ID As Long
    Public ReferenceTypeEnum As Integer
    Public ReferenceID As Long
    Public FieldName As String
    Public OldValue As String
    Public NewValue As String
    Public NumField1 As Long
    Public NumField2 As Long
    Public NumField3 As Long
    Public LogDateTime As Date
    Public UserID As Long
End Class
