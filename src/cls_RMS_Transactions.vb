''' <summary>
''' Holds one transaction against a record, with its type, date, users, warehouse and location.
''' </summary>
Public Class cls_RMS_Transactions

    Public ID As Long
    Public RecordID As Long
    Public ReferenceID As Long
    Public TransactionDate As Date
    Public TransactionType As Integer
    Public TransactionUserID As Long
    Public SignoutUserID As Long
    Public WarehouseID As Long
    Public LocationID As Long

End Class
