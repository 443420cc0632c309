''' <summary>The suite's plain combo box.</summary>
Public Class StdComboBox
    Inherits ComboBox
End Class
