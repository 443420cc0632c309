' Defines a row for the bulk creditor payment summary grid and the bulk payment record. The record
' carries a separate account ID for each payment method and an array of payment headers. Clone
' copies the record and gives it its own header array, and any error is passed to the connection's
' error handler.
Imports DBConnector
''' <summary>
''' Holds a creditor's total payment, reference and payment type for display. Visible starts as
''' False.
''' </summary>
Public Class cls_CreditorPayment_Bulk_SummaryGrid
    Public CreditorID As Long = 0
    Public CreditorCode As String = ""
    Public CreditorDesc As String = ""
    Public TotalPayment As Decimal = 0
    Public Reference As String = ""
    Public PaymentType As String = ""
    Public PaymentTypeID As Long = 0
    Public Visible As Boolean = False
End Class
Public Class cls_FMS_CreditorPayment_Bulk
    Public ID As Long
    Public FolioNo As String = ""
    Public PaymentNo As String = ""
    Public PaymentDate As Date
    Public PaymentsDueUptoDate As Date
    Public CreditorGroupID As Long
    Public CreditorID As Long
    Public PaymentReference As String = ""
    Public TotalAmount As Double
    Public DirectDebit_EFT_AccountID As Long
    Public DirectDebit_Manual_AccountID As Long
    Public Cheque_Auto_AccountID As Long
    Public Cheque_Manual_AccountID As Long
    Public CreditCard_AccountID As Long
    Public Cash_AccountID As Long
    Public StatusID As Long
    Public CreatedBy As Long
    Public LastUpdatedBy As Long
    Public ApprovedBy As Long
    Public CreatedDate As Date
    Public LastUpdated As Date
    Public ApprovedDate As Date
    Public InvoiceDate As Date

    Public CreditorPaymentHeader() As cls_FMS_CreditorPaymentsHeader
#Region "Clone"
    Public Function Clone(typConnection As clsConnectionVars) As cls_FMS_CreditorPayment_Bulk
        Dim clon As New cls_FMS_CreditorPayment_Bulk
        Try
            clon = Me.MemberwiseClone
            With clon
                If Not IsNothing(CreditorPaymentHeader) Then
                    ' Array.Clone gives the copy its own array, but the header objects in it are
                    ' the same instances as the original's. Changing a header through either
                    ' record therefore affects both.
                    .CreditorPaymentHeader = CType(CreditorPaymentHeader.Clone(), cls_FMS_CreditorPaymentsHeader())
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return clon
    End Function
#End Region
End Class
