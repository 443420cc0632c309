' Holds one numeric or text answer to a question for a purchase order batch line; Clone returns a
' shallow field copy.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class cls_PurchaseOrderAnswer

    Public ID As Long
    Public PurchaseOrderID As Long
    Public PurchaseOrderBatchDetailID As Long
    Public QuestionID As Long
    Public NumericAnswer As Double
    Public TextAnswer As String = ""


    Public Function Clone() As cls_PurchaseOrderAnswer

        Return CType(Me.MemberwiseClone, cls_PurchaseOrderAnswer)

    End Function

End Class
