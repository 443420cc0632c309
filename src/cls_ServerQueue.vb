' Field-only holder for one queued item: what it references, who logged it and when, and its
' processing state and attempt count. Both flags start from False.
Imports System
Imports CentralHandlerLibrary


Public Class cls_ServerQueue
    Public ID As Long
    Public ReferenceTypeEnum As eServerQueueReferenceType
    Public ReferenceID As Long
    Public UserID As Long
    Public LogWhen As DateTime
    Public ActionEnum As Integer
    Public CurrentlyProcessing As DBConnector.YesNoType = False
    Public NumberAttempts As Integer
    Public SuspendedFlag As DBConnector.YesNoType = False
    Public PrinterAreaID As Long
End Class
