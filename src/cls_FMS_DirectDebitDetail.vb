''' <summary>
''' Links one creditor payment to a direct debit header, along with its payment type.
''' </summary>
Public Class cls_FMS_DirectDebitDetail
	Public ID As Long
       Public DirectDebitHeaderID As Long
       Public CreditorPaymentID As Long
       Public eDDEFTPaymentType As eDDEFTPaymentType
   End Class
