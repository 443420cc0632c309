''' <summary>
''' Holds a web batch header with its list of lines. Each line links a batch ID to a consignment ID
''' and is read and written by clsCNWebBatchLine.
''' </summary>
Public Class cls_TMS_CNWebBatch
    Public ID As Long
    Public Sequence As Integer
    Public WebBatchNumber As String = ""
    Public DateCreated As DateTime
    Public CreatedByWebUserID As Long
    Public Lines As New List(Of cls_TMS_CNWebBatchLine)

End Class

Public Class cls_TMS_CNWebBatchLine
    Public ID As Long
    Public TMS_CNWebBatchID As Long
    Public ConsignmentID As Long

End Class
