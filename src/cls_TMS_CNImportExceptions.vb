' Holds one logged import exception: the raw line, its error message, source file and log time;
' IsExceptionCleared starts at No.
Option Explicit On
Option Strict On
Imports DBConnector
Public Class cls_TMS_CNImportExceptions
	Public ID As Long
	Public ConsignmentID As Long
	Public RawDataLine As String = ""
	Public ErrorMessage As String = ""
	Public FileName As String = ""
	Public LogWhen As DateTime
	Public ConsignmentImportExceptionTypeID As Long
	Public IsExceptionCleared As YesNoType = YesNoType.No

End Class
