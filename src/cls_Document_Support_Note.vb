' Holds one Document_Support_Note row as public fields, read and written by
' clsDocument_Support_Note.
Option Strict On

Public Class cls_Document_Support_Note

#Region "Public Variables"
	Public ID As Long
  Public SupportNoteID As Long
  Public CreateByID As Long
  Public CreateDate As Date

  Public DocumentPath As String = ""

  Public DocumentName As String = ""


#End Region

End Class
