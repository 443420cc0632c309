' Holds a credit's header fields, amounts and customer details, with its lines in an array and its
' debtor object. String fields start as empty text, and each instance creates its own Debtor.
Option Explicit On
Option Strict On
Public Class cls_TMS_CNCredit
	Public ID As Long
	Public ConsignCreditNo As String = ""
	Public DebtorID As Long
	Public CreditDate As DateTime
	Public CustomerReference As String = ""
	Public CreditScopeID As Long
	Public CreditInvoiceID As Long
	Public ConsignmentID As Long
	Public CreditReasonID As Long
	Public SubTotal As Decimal
	Public Tax As Decimal
	Public Total As Decimal
	Public Notes As String = ""
	Public StatusID As Long
	Public LastUpdated As DateTime
	Public LastUserID As Long
	Public EnteredByUserID As Long
	Public WhenCreated As DateTime
	Public InvoiceID As Long
	Public Reference As String = ""
	Public CustomerName As String = ""
    Public CustomerAddress As String = ""
    Public CustomerContactName As String = ""
    Public CustomerManAddress As Integer = 0

    ''' <summary>
    ''' The array is Nothing until assigned, so callers must check it before looping.
    ''' </summary>
    Public CreditLines() As cls_TMS_CNCreditLine
	Public Debtor As New cls_Debtor

End Class
