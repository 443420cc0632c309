''' <summary>
''' Holds the outgoing and incoming text, lengths, type, data, status and result of one message
''' exchange as public fields.
''' </summary>
Public Class cls_AAE_RFIDMessage
    Public OutgoingMessage As String
    Public IncomingMessage As String
    Public MessageLength As Integer
    Public MessageType As String
    Public IncomingData As String
    Public DataLength As Integer
    Public ProcessedMessage As String
    Public ResponseData As String
    Public Status As String

    Public Result As Boolean
End Class
