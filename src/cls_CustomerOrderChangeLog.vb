''' <summary>
''' Records one change to a customer order field, with before and after values kept as text, plus
''' the reason, user and dates. The underscore fields hold related codes and names for display.
''' </summary>
Public Class cls_CustomerOrderChangeLog
    Public ID As Int64
    Public CustomerOrderID As Int64
    Public ChangedFieldID As Int64
    Public ValueBefore As String = ""
    Public ValueAfter As String = ""
    Public ReasonID As Int64
    Public UserID As Int64
    Public DateUpdated As Date
    Public DateSent As Date
    '(CONNECTION) Display only
    Public _PrincipalID As Int64
    Public _ChangedFieldName As String
    Public _ReasonCode As String
    Public _EventCode As String
End Class
