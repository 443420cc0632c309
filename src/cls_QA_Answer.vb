''' <summary>
''' Holds an answer header with its time, vehicle type, question set, signature image and answer
''' lines.
''' </summary>
Public Class cls_QA_Answer
    Public ID As Long

    Public AnswerTime As Date

    Public VehicleTypeID As Long

    Public QuestionSetID As Long

    Public SignatureImage As Image

    Public AnswerLines As New List(Of cls_QA_AnswerLine)
End Class
