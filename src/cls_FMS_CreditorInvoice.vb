' Holds one creditor invoice or adjustment note record as public fields, together with its
' distribution lines, its linked creditor and sender/receiver objects, and its container and
' purchase-order links. Clone makes a copy whose distributions, creditor, sender/receiver and
' containers are separate objects, so the copy can be edited without changing those parts of the
' original. Errors during cloning go to the connection's error handler, and whatever copy was
' built up to that point is still returned.
Imports DBConnector, ICS_Enums, System.Globalization
Public Class cls_FMS_CreditorInvoice
    Public ID As Long
    Public InvoiceNo As String = ""
    Public InvoiceRef As String = ""
    Public AdjustNoteFlag As eCreditorInvoiceRecType = eCreditorInvoiceRecType.Invoice
    Public AdjustNoteInvoiceID As Long
    Public CreditorID As Long
    Public BasCategoryID As Long
    Public GrossAmount As Double
    Public TaxAmount As Double
    Public Discount As Double
    Public NettAmount As Double
    Public BasGSTFreeAmount As Double
    Public Notes As String = ""
    Public Reference As String = ""
    Public InvoiceDate As Date
    Public DueDate As Date
    Public NumField1 As Double
    Public NumField2 As Double
    Public TextField1 As String = ""
    Public TextField2 As String = ""
    Public FlagField1 As YesNoType = YesNoType.No
    Public FlagField2 As YesNoType = YesNoType.No
    Public FlagField3 As YesNoType = YesNoType.No
    Public InvoiceUpdated As YesNoType = YesNoType.No
    Public IsDistributed As YesNoType = YesNoType.No

    Public StatusID As Long
    Public GLPeriodID As Long
    Public RecipientCreated As Integer
    Public ReconciliatedFlag As YesNoType = YesNoType.No
    Public DocReferenceTypeID As Long
    Public DocReferenceID As Long
    Public PurchaseOrderID As Long
    Public PurchaseOrderNo_FreeText As String
    Public EnteredDate As Date
    Public EnteredByID As Long
    Public LastUpdated As Date
    Public LastUpdatedByID As Long
    Public SenderReceiverID As Long
    Public InvoiceDoc As String = ""
    Public PurchaseCreditID As Long
    Public DoNotBackCalcTax As YesNoType
    Public InvoicePrinted As Long
    Public WasExported As YesNoType = YesNoType.No
    Public DoNotApplyTax As YesNoType = YesNoType.No
    Public PaymentApprovedFlag As YesNoType = YesNoType.No
    Public ApprovedbyID As Long
    Public WhenApproved As Date
    Public IsNegativeGSTFree As YesNoType = YesNoType.No
    Public PaymentHoldID As Long
    Public CurrencyID As Long
    Public ExchangeRate As Double
    ''' <summary>
    ''' Array of distribution lines; it may be Nothing, which Clone checks before copying it.
    ''' </summary>
    Public InvoiceDistributions() As cls_FMS_CreditorInvoiceDist

    'OLD Implementation
    Public InvoiceContainers As New List(Of cls_FMS_CreditorInvoiceContainer)   'List of containers
    'NEW Implementation
    Public InvoicePurchaseOrder As New List(Of cls_FMS_CreditorInvoicePurchaseOrder)
#Region "FMS_Creditor"
    Public _Creditor As New cls_Creditor
    Public _SenderReceiver As New cls_SenderReceiver
    Public _bInvoicePurchaseOrderChanged As Boolean = False
    Public _AutoInvoiceNo As Boolean = False
#End Region

#Region "Clone"
    Public Function Clone(typConnection As clsConnectionVars) As cls_FMS_CreditorInvoice
        Dim clon As New cls_FMS_CreditorInvoice
        Try
            ' MemberwiseClone copies every field shallowly, so the arrays, lists and linked
            ' objects are shared with the original until the steps below replace them.
            clon = Me.MemberwiseClone()
            'Clone those arrays and objects that must be

            clon.InvoiceContainers = New List(Of cls_FMS_CreditorInvoiceContainer)

            With clon
                ' Inside the With block, unqualified names such as InvoiceDistributions still read
                ' the original's fields. Array.Clone only yields a new array holding the same
                ' element references, and the loop below replaces them.
                If Not IsNothing(InvoiceDistributions) Then .InvoiceDistributions = DirectCast(InvoiceDistributions.Clone, cls_FMS_CreditorInvoiceDist())
                If Not IsNothing(_Creditor) Then ._Creditor = _Creditor.Clone(typConnection)
                If Not IsNothing(_SenderReceiver) Then ._SenderReceiver = _SenderReceiver.Clone(typConnection)
                If .InvoiceDistributions IsNot Nothing Then
                    ' Each element is cloned in its own right. An element that is Nothing raises
                    ' an exception here, which is caught below and leaves the remaining elements
                    ' shared.
                    For i As Integer = 0 To .InvoiceDistributions.Count - 1
                        .InvoiceDistributions(i) = .InvoiceDistributions(i).Clone(typConnection)
                    Next
                End If
                If InvoiceContainers IsNot Nothing Then
                    For Each objItem In InvoiceContainers
                        .InvoiceContainers.Add(objItem.Clone(typConnection))
                    Next
                End If
            End With
        Catch ex As Exception
            ' Failures are reported rather than rethrown. The caller receives whatever clon held
            ' at the time, which is a default object if MemberwiseClone itself failed.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return clon
    End Function
#End Region

End Class


Public Class cls_FMS_CreditorInvoiceContainer
    Public ID As Long
    Public CreditorInvoiceID As Long
    Public ManifestID As Long
    Public ContainerNo As String = ""

#Region "Clone"
    Public Function Clone(typConnection As clsConnectionVars) As cls_FMS_CreditorInvoiceContainer
        ' This fresh instance is only returned if MemberwiseClone throws.
        Dim clon As New cls_FMS_CreditorInvoiceContainer
        Try
            ' Every field is a value type or an immutable string, so the shallow copy is already
            ' independent of the original.
            clon = Me.MemberwiseClone
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return clon
    End Function
#End Region
End Class
