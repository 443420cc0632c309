' Holds one failed customer order import line: the raw text, its error message, source file, time,
' exception type, and a cleared flag starting at 0.
Imports DBConnector
Public Class cls_CustomerOrderImportExceptions
    Public ID As Int64
    Public CustomerOrderID As Int64
    Public RawDataLine As String = ""
    Public ErrorMessage As String = ""
    Public FileName As String = ""
    Public LogWhen As Date
    Public CustomerOrderImportExceptionTypeID As Int64
    Public IsExceptionCleared As YesNoType = 0
End Class
