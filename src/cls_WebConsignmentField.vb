''' <summary>
''' Plain record holding three Long identifier fields and one string field, with no methods.
''' </summary>
Public Class cls_WebConsignmentField
    Public ID As Long
    Public WebUserID As Long
    Public ConsignmentFieldID As Long

    Public _SQL_WebUserID As String = ""
End Class
