' Holds one stock-transaction advice line as plain public fields. A line is identified by batch
' and line number, and it carries the order, product, quantity and document references. The cancel
' and download states use the eGMCancelType and YesNoType enums.
Option Explicit On

Imports DBConnector

Public Class cls_GM_StockTransactionAdvice
    Public ID As Long
    Public BatchNo As String = ""
    Public LineNumber As Integer
    Public MessageType As String = ""
    Public CustOrderNo As String = ""
    Public CustOrderType As String = ""
    Public ProductCode As String = ""
    Public OrderDate As Date
    Public TransactionQty As Double
    Public Reference As String = ""
    Public POrderNumber As String = ""
    Public DeliveryDocketNo As String = ""
    Public InvoiceNumber As String = ""
    Public Comments As String = ""
    Public CancelType As eGMCancelType
    Public CancelSuccessFlag As YesNoType
    Public DownloadDate As Date
    Public DownloadFlag As YesNoType
End Class
