''' <summary>
''' What clsTMS_SubcontractorZoneUpload.ValidateImport found: the number of rows with an error.
''' </summary>
Public Class ValidateZoneImportResult
    Public ErrorCount As Integer
End Class
