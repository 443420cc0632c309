''' <summary>The suite's plain check box.</summary>
Public Class StdCheckBox
    Inherits CheckBox
End Class
