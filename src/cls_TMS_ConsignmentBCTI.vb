''' <summary>
''' Payment record tied to a consignment, debtor and consignment credit, holding proposed and paid
''' amounts, invoice and file dates, and two yes/no flags.
''' </summary>
Public Class cls_TMS_ConsignmentBCTI
    Public ID As Long
    Public DebtorID As Long
    Public BCTI_Reference As String = ""
    Public BCTI_ProposedAmt As Double
    Public BCTI_PaymentAmt As Double
    Public BCTI_InvoiceNo As String = ""
    Public BCTI_InvoiceDate As Date
    Public BCTI_FileDate As Date
    Public ConsignmentID As Long
    Public ConsignCreditID As Long
    Public Reconciled As DBConnector.YesNoType
    Public _RemittanceFound As DBConnector.YesNoType

End Class
