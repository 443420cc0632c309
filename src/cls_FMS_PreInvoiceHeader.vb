' Holds a pre-invoice header and its lines as plain public-field records with no behaviour. The
' header holds its lines in the InvoiceLines array, each line refers back through
' PreInvoiceHeaderID, and each line holds its sublines in InvoiceSublines. The numbered TextField,
' NumField, FlagField and DateField slots carry no fixed meaning within these classes.
Imports AdvancedTextBox
Imports CentralHandlerLibrary

''' <summary>
''' Every string field starts as an empty string, so a new instance has no Nothing strings, while
''' both arrays start as Nothing.
''' </summary>
Public Class cls_FMS_PreInvoiceHeader
	Public ID As Long
	Public InvoiceRunID As Long
	Public InvoiceNo As String = ""
	Public Type_InvCred As Long
	Public CreditNotesInvoiceID As Long
	Public CustID As Long
	Public CustCode As String = ""
	Public CustName As String = ""
	Public CustContact As String = ""
	Public CustAddrID As Long
	Public SenderID As Long
	Public SenderAddrID As Long
	Public SenderCode As String = ""
	Public ReceiverID As Long
	Public ReceiverAddrID As Long
	Public ReceiverCode As String = ""
	Public TotalAmount As Double
	Public TotalTax As Double
	Public SubTotal As Double
	Public TotalExtras As Double
	''' <summary>
	''' Starts as Yes, unlike the numeric fields, which start at zero.
	''' </summary>
	Public ConsolidateInv As DBConnector.YesNoType = DBConnector.YesNoType.Yes
	Public PrintingLayoutID As Long
	Public Notes As String = ""
	Public LanguageID As Long
	Public TextField1 As String = ""
	Public TextField2 As String = ""
	Public TextField3 As String = ""
	Public TextField4 As String = ""
	Public TextField5 As String = ""
	Public TextField6 As String = ""
	Public TextField7 As String = ""
	Public TextField8 As String = ""
	Public TextField9 As String = ""
	Public TextField10 As String = ""
	Public TextField11 As String = ""
	Public TextField12 As String = ""
	Public TextField13 As String = ""
	Public TextField14 As String = ""
	Public TextField15 As String = ""
	Public NumField1 As Double
	Public NumField2 As Double
	Public NumField3 As Double
	Public NumField4 As Double
	Public NumField5 As Double
	Public NumField6 As Double
	Public NumField7 As Double
	Public NumField8 As Double
	Public NumField9 As Double
	Public NumField10 As Double
	Public FlagField1 As Integer
	Public FlagField2 As Integer
	Public FlagField3 As Integer
	Public DateField1 As Date
	Public DateField2 As Date
	''' <summary>
	''' Not allocated on construction, so code must assign or ReDim it before looping over it.
	''' </summary>
	Public InvoiceLines() As cls_FMS_PreInvoiceLines
	Public _DocumentID() As Long
End Class

Public Class cls_FMS_PreInvoiceLines
	Public ID As Long
	''' <summary>
	''' Back-reference to the owning header's ID; nothing in the class keeps it in step with that
	''' header.
	''' </summary>
	Public PreInvoiceHeaderID As Long
	Public Qty As Double
	Public Amount As Double
	Public LineID As Long
	Public Notes As String = ""
	Public TextField1 As String = ""
	Public TextField2 As String = ""
	Public TextField3 As String = ""
	Public TextField4 As String = ""
	Public TextField5 As String = ""
	Public TextField6 As String = ""
	Public TextField7 As String = ""
	Public TextField8 As String = ""
	Public TextField9 As String = ""
	Public TextField10 As String = ""
	Public TextField11 As String = ""
	Public TextField12 As String = ""
	Public TextField13 As String = ""
	Public TextField14 As String = ""
	Public TextField15 As String = ""
	Public NumField1 As Double
	Public NumField2 As Double
	Public NumField3 As Double
	Public NumField4 As Double
	Public NumField5 As Double
	Public NumField6 As Double
	Public NumField7 As Double
	Public NumField8 As Double
	Public NumField9 As Double
	Public NumField10 As Double
	Public FlagField1 As Integer
	Public FlagField2 As Integer
	Public FlagField3 As Integer
	Public DateField1 As Date
	Public DateField2 As Date
	''' <summary>
	''' Also Nothing until assigned, like the header's InvoiceLines.
	''' </summary>
	Public InvoiceSublines() As cls_FMS_PreInvoiceSublines
End Class
