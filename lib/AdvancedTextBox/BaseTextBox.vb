''' <summary>The suite's text boxes' common base: a text box that also carries a minimum length for validation.</summary>
Public Class BaseTextBox
    Inherits TextBox
    ''' <summary>The fewest characters the field's validation accepts (0: no minimum).</summary>
    Public Property MinLength As Integer
End Class
