''' <summary>
''' The session's language: the language the user works in (CurrentLanguageID), the one the base
''' tables hold (DefaultLanguageID), and the named display formats (Name to format string) loaded
''' from the database at start. Formats is one table for the process, so the multilingual processor
''' and every handler that shares it see the formats loaded last.
''' </summary>
Public Class clsLanguage

    Public Property CurrentLanguageID As Integer = 1
    Public Property DefaultLanguageID As Long = 1

    Private Shared _hstFormats As Hashtable

    Public Property Formats As Hashtable
        Get
            Return _hstFormats
        End Get
        Set(value As Hashtable)
            _hstFormats = value
        End Set
    End Property

    ''' <summary>The process's format table, for readers that hold no clsLanguage.</summary>
    Public Shared ReadOnly Property SharedFormats As Hashtable
        Get
            Return _hstFormats
        End Get
    End Property

End Class
