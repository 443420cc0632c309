' Holds one DocumentFile row as public fields for clsDocumentFile. An ID of 0 makes
' SaveDocumentFile insert rather than update.
Imports DBConnector

Public Class cls_DocumentFile

    Public ID As Long
    Public ReferenceID As Long = 0
    Public LocalName As String = ""
    Public NameOnServer As String = ""
    Public DocumentFileType As String = ""
    Public Description As String = ""
    Public SavedDate As Date
    Public Version As Integer = 0
    Public Active As YesNoType = YesNoType.No
    Public LastUpdated As Date

End Class
