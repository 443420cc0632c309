' Holds one cash receipt header as a cls_Sync subclass. The Table attribute names
' FMS_CashReceiptsHeader, and each Field attribute flags whether that field is synced and, for
' foreign keys, which table and class the GUID lookup uses. The fields after the NON-DATABASE
' marker are all Sync:=False: line arrays, sub-line lists, withholding tax and adjustment objects,
' display codes and hashtables of totals. Clone gives a copy whose line, sub-line, withholding tax
' and adjustment collections are new and filled with per-item clones. The copy's other reference
' fields still point at the original's objects.
Imports CentralHandlerLibrary
Imports DBConnector
Imports icsSync

<cls_Sync.Table("FMS_CashReceiptsHeader", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_FMS_CashReceiptsHeader
    Inherits cls_Sync
    ''' <summary>
    ''' ID is flagged Sync:=False while most stored columns are Sync:=True. Foreign keys such as
    ''' CustomerID carry the lookup table and dependent class used for GUID resolution.
    ''' </summary>
    <Field(Sync:=False)> Public ID As Int64
    <Field(Sync:=True)> Public ReceiptNo As String = ""
    <Field(Sync:=True)> Public FolioNo As String = ""
    <Field(Sync:=True)> Public ReceiptDate As Date
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Debtor", GUIDLookup:=True, GUIDLookupTable:="Debtor")> Public CustomerID As Int64
    <Field(Sync:=True)> Public ParentFlag As YesNoType = YesNoType.No 'OLD TABLE NOT USED
    <Field(Sync:=True)> Public PaymentReference As String = ""
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PAYMENT_TYPE")> Public PaymentMethodID As Int64 'ADDED 18092020
    <Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_BankAccount", GUIDLookup:=True, GUIDLookupTable:="FMS_BankAccount")> Public BankAccountID As Int64
    <Field(Sync:=True)> Public TotalAmount As Decimal 'ADDED 06012021
    <Field(Sync:=True)> Public SettlementDiscount As Double
    ''' <summary>
    ''' Sync:=False and initialised to 0, separate from the synced SettlementDiscount value.
    ''' </summary>
    <Field(Sync:=False)> Public _SettlementDiscountAmount As Double = 0 'OLD TABLE NOT USED ADDED 06012021
    <Field(Sync:=True)> Public IsPercentageDiscount As YesNoType = YesNoType.No
    <Field(Sync:=True)> Public CreatedDate As Date
    <Field(Sync:=True)> Public DDChequeReferenceNo As String = ""
    <Field(Sync:=True)> Public DDChequeBank As String = ""
    <Field(Sync:=True)> Public DDChequeBSB_Branch As String = ""
    <Field(Sync:=True)> Public DDPayeeName As String = ""
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.CREDIT_CARD_TYPES")> Public CreditCardTypeID As Int64
    <Field(Sync:=True)> Public CreditCardNo As String = ""
    <Field(Sync:=True)> Public CreditCardNameOnCard As String = ""
    <Field(Sync:=True)> Public CreditCardExpiryDate As Date
    <Field(Sync:=True)> Public IsDistributed As YesNoType = YesNoType.No
    <Field(Sync:=True)> Public UnAllocatedCash As Decimal
    <Field(Sync:=True)> Public UnAllocatedDiscount As Decimal
    <Field(Sync:=True)> Public UnAllocatedAdjustment As Decimal
    ''' <summary>
    ''' Has no initialiser, so it starts as Nothing, unlike the other string fields here, which
    ''' start as "".
    ''' </summary>
    <Field(Sync:=True)> Public BatchReferenceNo As String
    <Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_GL_Calendar", GUIDLookup:=True, GUIDLookupTable:="FMS_GL_Calendar")> Public GLPeriodID As Int64
    <Field(Sync:=True)> Public ReconciliatedFlag As YesNoType = YesNoType.No
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PAYMENT_STATUS")> Public StatusID As Int64 'ADDED 20200420
    <Field(Sync:=True)> Public AutoCalculateFlag As YesNoType = YesNoType.No 'Added 30January2015
    ''' <summary>
    ''' Carries GUID lookup settings but is flagged Sync:=False, unlike the other lookup keys.
    ''' </summary>
    <Field(Sync:=False, GUIDLookup:=True, GUIDLookupTable:="Vouchers", DependantClass:="DBStructure.cls_Vouchers")> Public VoucherID As Int64 ' ADDED 02022021
    ''' <summary>
    ''' Declared as Long, which is the same type as the Int64 used for the other keys.
    ''' </summary>
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="FMS_InvoiceHeader", DependantClass:="DBStructure.cls_FMS_InvoiceHeader")> Public ProFormaInvoiceID As Long 'added 11 Dec 2017

    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.CURRENCY_TYPE")> Public CurrencyID As Int64 'Added 23 Nov 2018
    <Field(Sync:=True)> Public ExchangeRate As Decimal 'Added 23 Nov 2018
    <Field(Sync:=True)> Public ChangeGiven As Decimal

    'added 20220111
    <Field(Sync:=True)> Public AfterpayOrderNo As String = ""

    'Added 2022-02-07
    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse")> Public WarehouseID As Int64

    '===============================NON-DATABASE FIELDS=============================='

    <Field(Sync:=False)> Public Details() As cls_FMS_CashReceiptsLines
    <Field(Sync:=False)> Public SubLines As New List(Of cls_FMS_CashReceiptSubLine) 'ADDED 20142607
    <Field(Sync:=False)> Public WithholdingTaxForm As New cls_FMS_WithholdingTaxForm
    <Field(Sync:=False)> Public WithholdingTax As New List(Of cls_FMS_WithholdingTax) 'ADDED 20200610
    <Field(Sync:=False)> Public Adjustments As New List(Of cls_PaymentAdjustments) 'ADDED 20200619
    <Field(Sync:=False)> Public _IsWithholdingTax As YesNoType = YesNoType.No 'ADDED 20200605 Imported receipts WithholdingTaxAmount IsNotNull
    <Field(Sync:=False)> Public _WasWithholdingTax As YesNoType = YesNoType.No 'ADDED 20200611
    <Field(Sync:=False)> Public _CustomerCode As String = ""
    <Field(Sync:=False)> Public _CustomerName As String = ""
    <Field(Sync:=False)> Public _PaymentMethodCode As String = ""
    <Field(Sync:=False)> Public _PaymentMethodName As String = ""
    <Field(Sync:=False)> Public _BankAccountCode As String = ""
    <Field(Sync:=False)> Public _BankAccountName As String = ""
    <Field(Sync:=False)> Public _EmployeeID As Int64
    ''' <summary>
    ''' These Hashtables are untyped, so keys and values are Object and need casting when read. Each
    ''' new header gets its own four tables, but Clone leaves them shared between the original and
    ''' the copy.
    ''' </summary>
    <Field(Sync:=False)> Public _DebtorReceiptAmount As New Hashtable 'ADDED 20200618
    <Field(Sync:=False)> Public _DebtorDiscountAmount As New Hashtable 'ADDED 20200618 in 2020 discount is equivalent to invoice total not invoice line items
    <Field(Sync:=False)> Public _TotalWithholdingTax As New Hashtable 'ADDED 20200618
    <Field(Sync:=False)> Public _TotalAdjustments As New Hashtable 'ADDED 20200618

    '===============================NON-DATABASE FIELDS=============================='
    'ADDED 05122019
    <Field(Sync:=False)> Public _ServiceInvoice As New Dictionary(Of Integer, Long)

    ''' <summary>
    ''' MemberwiseClone copies every field shallowly. The method then replaces Details, SubLines,
    ''' WithholdingTax and Adjustments with independent copies. WithholdingTaxForm, the four
    ''' hashtables and _ServiceInvoice are not reassigned, so the copy references the same objects.
    ''' If an exception is raised, it is reported and whatever typReturn holds at that point is
    ''' returned.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_CashReceiptsHeader
        ' This instance is returned only if MemberwiseClone itself throws, because a successful
        ' clone replaces it.
        Dim typReturn As New cls_FMS_CashReceiptsHeader
        Try
            typReturn = MemberwiseClone()
            ' Fresh lists are needed before the loops below. Otherwise the copy's lists would be
            ' the original's, and Add would append to the very lists being enumerated, which
            ' throws.
            typReturn.SubLines = New List(Of cls_FMS_CashReceiptSubLine)
            typReturn.WithholdingTax = New List(Of cls_FMS_WithholdingTax)
            typReturn.Adjustments = New List(Of cls_PaymentAdjustments)
            With typReturn
                If Not IsNothing(Details) Then
                    ' Array Clone copies only the references. The loop then replaces each
                    ' non-Nothing element with its own Clone, so the copy's lines are separate
                    ' objects, and empty slots stay Nothing.
                    .Details = Details.Clone
                    For intLine As Integer = 0 To .Details.Length - 1
                        If Not IsNothing(.Details(intLine)) Then .Details(intLine) = .Details(intLine).Clone(typConnection)
                    Next
                End If
                ' Inside the With block, the unqualified SubLines, WithholdingTax and Adjustments
                ' are this instance's originals. The dotted names are the copy's new lists.
                For Each typSubLine As cls_FMS_CashReceiptSubLine In SubLines
                    .SubLines.Add(typSubLine.Clone(typConnection))
                Next
                For Each typWithholdingTax As cls_FMS_WithholdingTax In WithholdingTax
                    .WithholdingTax.Add(typWithholdingTax.Clone(typConnection))
                Next
                For Each typAdjustment As cls_PaymentAdjustments In Adjustments
                    .Adjustments.Add(typAdjustment.Clone(typConnection))
                Next
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

End Class
