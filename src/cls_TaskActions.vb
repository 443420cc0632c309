' Holds one task action record: its type, status, referenced item, and when it was entered and
' processed.
Imports CentralHandlerLibrary.Handler
Imports DBConnector.DBConnector

Public Class cls_TaskActions
    Public ID As Long
    Public ActionType As eTaskActionType
    Public ReferenceType As ReferenceType
    Public ReferenceID As Long
    Public Status As eTaskActionStatus
    Public EnteredDate As Date
    Public ProcessedDate As Date
    Public Notes As String = ""
End Class
