' Header of a direct debit register. It holds the payment date, bank account, total, ABA file text
' and file name, status and reconciliation flag, plus its detail lines and an ABA object.
Imports DBConnector

Public Class cls_FMS_DirectDebitHeader
       Public ID As Long
       Public RegisterNo As String = ""
       Public PaymentDate As DateTime
       Public BankAccountID As Long
       Public TotalAmount As Double
       Public Notes As String = ""
       Public ABA_File As String = ""
       Public ABA_Filename As String = ""
       Public CreatedBy As Long
       Public CreatedDate As DateTime
       Public StatusID As Long
       Public ReconciliatedFlag As YesNoType = YesNoType.No
       Public Detail() As cls_FMS_DirectDebitDetail
       Public ABA As New cls_ABA

       Public Sub New()
           ' Detail starts as an empty array rather than Nothing, so Length and For Each work on a
           ' new header without a null check.
           ReDim Detail(-1)
       End Sub
   End Class
