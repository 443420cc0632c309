' Stands in for the DevExpress WinForms suite (DevExpress.Utils): formats and appearances, only the members DBStructure calls.
Namespace Utils
    Public Enum FormatType
        None
        Numeric
        DateTime
        Custom
    End Enum

    Public Enum HorzAlignment
        [Default]
        Near
        Center
        Far
    End Enum

    ''' <summary>How a value is turned into text.</summary>
    Public Class FormatInfo
        Public Property FormatType As FormatType
        Public Property FormatString As String = ""
        Public Function GetDisplayText(value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then Return ""
            If FormatString <> "" AndAlso TypeOf value Is IFormattable Then
                Dim fmt = FormatString
                If fmt.Contains("{") Then Return String.Format(fmt, value)
                Return CType(value, IFormattable).ToString(fmt, Nothing)
            End If
            Return value.ToString()
        End Function
    End Class

    Public Class TextOptions
        Public Property HAlignment As HorzAlignment
    End Class

    ''' <summary>Colours and font of a painted element.</summary>
    Public Class AppearanceObject
        Public Property BackColor As Color
        Public Property ForeColor As Color
        Public Property Font As Font
        Public ReadOnly Property TextOptions As New TextOptions
        Public Property Options As New AppearanceOptions
        ''' <summary>The text's horizontal alignment, as set in TextOptions.</summary>
        Public ReadOnly Property HAlignment As HorzAlignment
            Get
                Return TextOptions.HAlignment
            End Get
        End Property
    End Class

    Public Class AppearanceOptions
        Public Property UseBackColor As Boolean
        Public Property UseForeColor As Boolean
    End Class
End Namespace
