''' <summary>The page margins every report is printed with, in the report's units.</summary>
Public Class PrintingMargin
    Public Shared Property Left As Integer
    Public Shared Property Right As Integer
    Public Shared Property Top As Integer
    Public Shared Property Bottom As Integer
    ''' <summary>When set, the preview offers no "e-mail as" button.</summary>
    Public Shared Property HideEmailAsButton As Boolean
End Class
