''' <summary>
''' Data holder for one pre-invoice subline. PreInvoiceLineID links it to its line.
''' </summary>
Public Class cls_FMS_PreInvoiceSublines
	Public ID As Long
	Public PreInvoiceLineID As Long
	Public LineID As Long
	Public TextField1 As String = ""
	Public TextField2 As String = ""
	Public TextField3 As String = ""
	Public TextField4 As String = ""
	Public TextField5 As String = ""
	Public NumField1 As Double
	Public NumField2 As Double
	Public NumField3 As Double
	Public NumField4 As Double
	Public NumField5 As Double
	Public NumField6 As Double
	Public NumField7 As Double
	Public DocumentLineID As Long
End Class
