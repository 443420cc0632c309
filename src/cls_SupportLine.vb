''' <summary>
''' Holds one line of a support note, linked by SupportNoteID; LineDetail has no initial value, so
''' it is Nothing until set.
''' </summary>
Public Class cls_SupportLine
    Public ID As Long
    Public SupportNoteID As Long
    Public LineType As Integer
    Public TypeID As Long
    Public TransactionDate As Date
    Public LineDetail As String
    Public Hours As Double
    Public Rate As Double
    Public Extension As Double
    Public EnteredByID As Long
    Public LastUpdated As Date
End Class
