''' <summary>
''' JOURNAL_TYPE values.
''' </summary>
Public Enum eJournalType
    ''' <summary>
    ''' Each reversing type comes right after the type it reverses: GeneralJournal 1 and
    ''' GeneralJournalReverse 2, CashReceipt 7 and 8, CreditorInvoices 9 and 10, CreditorPayments 11
    ''' and 12.
    ''' </summary>
    GeneralJournal = 1
    GeneralJournalReverse = 2
    ReverseJournal = 3
    DebtorsInvoices = 4
    CreditNotes = 5
    DebtorsJournal = 6
    CashReceipt = 7
    CashReceiptReverse = 8
    CreditorInvoices = 9
    CreditorsInvoiceReverse = 10
    CreditorPayments = 11
    CreditorsPaymentReverse = 12
    CreditorsJournal = 13
    PromptPayment = 14
    ReconciliationExtra = 15
    TaxJournal = 16
    PayrollJournal = 17
    AssetDepreciation = 18
    Mass_Transactions_Journal = 19
    YearEnd = 20
End Enum
