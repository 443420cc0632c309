''' <summary>
''' Holds one cheque register entry as public fields: number, bank account, creditor, date, amount,
''' status, cheque run, type and the users who wrote, created or changed it.
''' </summary>
Public Class cls_ChequeRegister

    Public ID As Long
    Public ChequeNo As String = ""
    Public BankAccountID As Long
    Public CreditorID As Long
    Public ChequeDate As System.DateTime
    Public StatusID As Long
    Public Amount As Decimal
    Public StatusChangedBy As Long
    Public WrittenBy As Long
    Public WrittenTxnDate As System.DateTime
    Public CreatedDate As System.DateTime
    Public CreatedBy As Long
    Public ChequeRunID As Long
    Public ChequeTypeID As Long
    Public PromptPaymentID As Long
    Public RemittanceNotPrint As Integer
    Public _NewStatusID As Long
End Class
