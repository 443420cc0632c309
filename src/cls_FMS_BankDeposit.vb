' Holds one bank deposit's field values, with _CashReceiptIDs carrying an array of cash receipt
' IDs.
Imports DBConnector

Public Class cls_FMS_BankDeposit
    Public ID As Int64
    Public DepositNo As String = ""
    Public BankAccountID As Int64
    Public WhenCreated As Date
    Public UserID As Int64
    Public PaymentTypeID As Int64
    Public WarehouseID As Int64
    Public ReceiptDate As Date
    Public IsReconciled As YesNoType = 0
    Public _CashReceiptIDs() As Int64
End Class
