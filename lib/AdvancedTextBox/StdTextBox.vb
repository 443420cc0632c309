''' <summary>The suite's plain text box.</summary>
Public Class StdTextBox
    Inherits BaseTextBox
End Class
