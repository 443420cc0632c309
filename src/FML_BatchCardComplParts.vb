''' <summary>
''' Two plain data records: one completed part of a batch card, with its batch, dates, quantity and
''' issue number, and one log entry for an over-completion, holding the completed, issued, required
''' and available quantities beside the over-completion percentages. Neither class reads or writes
''' the database itself.
''' </summary>
Public Class cls_FML_BatchCardCompletePart
    Public ID As Long
    Public BatchCardID As Long
    Public BatchCompletionID As Long
    Public BatchCardPartsUsedID As Long
    Public ProductID As Long
    Public SerialBatch As String = ""
    Public GradeID As Long
    Public UseByDate As Date
    Public MfgDate As Date
    Public Quantity As Double
    Public MixName As String = ""
    Public IssueNo As Integer
    Public _AutoIssue As Boolean

    ''' <summary>
    ''' Shallow copy made by MemberwiseClone. Every field is a value type or a String, so changing
    ''' the copy never changes the original.
    ''' </summary>
    Public Function Clone() As cls_FML_BatchCardCompletePart
        Return MyBase.MemberwiseClone
    End Function

End Class

Public Class cls_FML_BatchCardOverCompLog
    Public ID As Long
    Public BatchCardID As Long
    Public DateLogged As Date
    Public UserID As Long
    Public BatchCardPartsUsedID As Long
    Public SerialBatch As String = ""
    Public UseByDate As Date
    Public MfgDate As Date
    Public TotalCompletionQty As Double
    Public TotalIssued As Double
    Public CompletionQty As Double
    Public RequiredQty As Double
    Public AvailableQty As Double
    Public BatchOverCompPerc As Double    ' % the over completion is being set to 
    Public OverallPercOver As Double ' The over completion perc if the current OverComp value is used.             
    Public UOMID As Long
    Public ProductID As Long

End Class
