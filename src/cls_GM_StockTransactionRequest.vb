' Holds one stock-transaction request line as plain public fields. It covers the batch and line
' number, the customer order, the product and quantity, and four ship-to fields that double as
' instruction lines. It also holds cash-on-delivery details and processing state, and it is linked
' to an order and a consignment by their IDs.
Option Explicit On

Imports DBConnector

Public Class cls_GM_StockTransactionRequest
    Public ID As Long
    Public BatchNo As String = ""
    Public LineNumber As Integer
    Public MessageType As String = ""
    Public CustomerOrderNo As String = ""
    Public CustomerOrderType As String = ""
    Public ProductCode As String = ""
    Public DocumentDate As Date
    Public TransactionQty As Double
    Public ShipName_Instructions1 As String = ""
    Public ShipAdd1_Instructions2 As String = ""
    Public ShipAdd2_Instructions3 As String = ""
    Public ShipAdd3_Instructions4 As String = ""
    Public Comment As String = ""
    ''' <summary>
    ''' CancelType is a plain Integer here, while DocumentType below takes the eGMCancelType enum.
    ''' </summary>
    Public CancelType As Integer
    Public COD_AmountToCollect As Double
    Public NameOfPersonPaying As String = ""
    Public DocumentType As eGMCancelType
    Public DownloadDate As Date
    Public Processed As YesNoType
    Public ProcessedDate As Date
    Public OrderID As Long
    Public ConsignmentID As Long
End Class
