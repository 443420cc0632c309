''' <summary>
''' GL period status columns, implicitly numbered from PeriodStatus at 1 to DebtorStatus at 7.
''' </summary>
Public Enum eGLPeriodStatusField
    PeriodStatus = 1
    DebtorsReceiptsStatus
    DebtorsInvoicingStatus
    CreditorsInvoicesStatus
    CreditorsPaymentsStatus
    CreditorStatus
    DebtorStatus
End Enum
