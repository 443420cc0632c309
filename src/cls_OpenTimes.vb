''' <summary>
''' Holds one open-times record tied to a SenderReceiverID, with start and end days each given as an
''' enum value, an ID and a time. It also carries a description and two day-code strings that are
''' not stored.
''' </summary>
Public Class cls_OpenTimes

#Region "Parameters and Constants Declaration"

    Public ID As Long
    Public Type As Integer
    Public SenderReceiverID As Long
    Public StartDayEnum As Integer
    Public StartTime As Date
    Public StartDayID As Long
    Public EndDayEnum As Integer
    Public EndTime As Date
    Public EndDayID As Long

    Public Description As String = ""

    'Not DB fields
    Public _StartDayCode As String = ""
    Public _EndDayCode As String = ""

#End Region

End Class
