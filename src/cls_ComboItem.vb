''' <summary>
''' Pairs a shown text with a hidden value, and ToString returns the shown text, so lists display
''' DisplayValue.
''' </summary>
Public Class cls_ComboItem
    Public DisplayValue As String
    Public HiddenValue As String

    Public Sub New(ByVal sDisplayValue As String, ByVal sHiddenValue As String)
        DisplayValue = sDisplayValue
        HiddenValue = sHiddenValue
    End Sub

    Public Overrides Function ToString() As String
        Return DisplayValue
    End Function
End Class
