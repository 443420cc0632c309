' Plain holder for one debtor transaction, with public fields for its columns and no behaviour of
' its own. Notes starts empty, AutoAllocation starts at Yes, and HideOnStatement, ShownOnStatement
' and IsReversed start at No.
Imports DBConnector

Public Class cls_DebtorTransaction
	' Table fields
       Public ID As Long
       Public TransactionTypeID As Long
       Public DocumentTypeID As Long
       Public DocumentReferenceID As Long
       Public DebtorID As Long
       Public OriginalDate As Date
       Public RecordDate As Date
       Public TransactionDate As Date
       Public TransactionAmount As Double
       Public DueDate As Date
       Public GLPeriodID As Long


       ' New Fields for New Server
       Public OriginalAmount As Double
       Public OpeningBalanceAmount As Double
       Public ClosingBalanceAmount As Double
       Public PaymentTypeID As Long
       Public PaymentReferenceID As Long
       Public GLPeriodID_FullyPaid_Allocated As Long
       Public Notes As String = ""
       ''' <summary>
       ''' A new transaction is set for automatic allocation unless a caller changes this to No.
       ''' </summary>
       Public AutoAllocation As YesNoType = YesNoType.Yes
       Public HideOnStatement As YesNoType = YesNoType.No
       Public ShownOnStatement As YesNoType = YesNoType.No
       Public IsReversed As YesNoType = YesNoType.No
       Public CurrencyID As Long
End Class
