''' <summary>The suite's plain date picker.</summary>
Public Class StdDatePicker
    Inherits DateTimePicker
End Class
