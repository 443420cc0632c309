''' <summary>
''' Holds the values for one bank reconciliation printout: statement number and date, opening and
''' closing balances, deposit, withdrawal, reconciled and unreconciled totals with the variance, the
''' bank account details, and the company's name, address and ABN. Strings default to empty and
''' numbers to zero.
''' </summary>
Public Class cls_FMS_BankReconciliation_Print
    Public FolioNo As String = ""
    Public StatementNo As String = ""
    Public StatementDate As Date
    Public OpeningBalance As Double
    Public ClosingBalance As Double
    Public TotalDeposit As Double
    Public TotalWithdrawal As Double
    Public TotalReconciled As Double
    Public TotalUnreconciled As Double
    Public Variance As Double
    Public BankParamCode As String = ""
    Public BSBNo As String = ""
    Public AccountNo As String = ""
    Public BankDescription As String = ""
    Public CompanyName As String = ""
    Public CompanyAddress As String = ""
    Public CompanySuburb As String = ""
    Public CompanyState As String = ""
    Public CompanyPostCode As String = ""
    Public CompanyCountry As String = ""
    Public CompanyABN As String = ""

End Class
