''' <summary>
''' Holds a field name, an integer counter and a current string value.
''' </summary>
Public Class clsSimpleCounter

    Public FieldName As String
    Public CounterValue As Integer
    Public CurrentValue As String

End Class
