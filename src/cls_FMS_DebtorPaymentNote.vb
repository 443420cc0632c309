' Holds one debtor payment note as plain public fields, including the note text, a paid flag and
' the last update.
#Region "Imports"
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
#End Region

Public Class cls_FMS_DebtorPaymentNote

#Region "Data Declaration"
    Public ID As Long
    Public DocumentType As Integer
    Public DocumentRefID As Long
    Public InvoiceID As Long
    Public Notes As String = ""
    Public PaidFlag As Integer
    Public LastUpdated As Date
    Public LastUserID As Long
#End Region

End Class
