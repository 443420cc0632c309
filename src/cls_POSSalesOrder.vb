' Holds one point-of-sale sales order (header values, lines, payments, layby, credit-note and
' payment-terminal state) as a bindable object that a UI reads through PropertyChanged. The money
' state is kept consistent by one routine, UpdateTenderAmounts, which the total, tender,
' credit-note, refund and RefundLayby setters all call to recompute fully-paid, outstanding,
' change and the layby refund, then announce those names. Setting TotalAmount also works out the
' fast-cash suggestions. IsLayby, IsCash and LaybyWithheldPercentage/Amount do not trigger a
' recompute, so they must be set before the total or tender for the results to reflect them.
Imports System.ComponentModel
Imports DBConnector
Public Class cls_POSSalesOrder
    Implements INotifyPropertyChanged
#Region "Variables"
    Private _lID As Long
    Private _sOrderNo As String = ""
    Private _dteOrderDate As Date
    Private _lCreditReasonID As Long
    ''' <summary>
    ''' Amount already tendered on the order; UpdateTenderAmounts compares it against the total.
    ''' </summary>
    Private _decTenderTotal As Decimal
    ''' <summary>
    ''' Amount currently being entered; it is added to _decTenderTotal only for the recompute in the
    ''' TenderAmount setter and is never folded into it here.
    ''' </summary>
    Private _decTenderAmount As Decimal
    Private _decLaybyRefundAmount As Decimal
    Private _decLaybyMinPaymentAmount As Decimal
    ''' <summary>
    ''' Used as a fraction of the total in LaybyMinPayment, not divided by 100.
    ''' </summary>
    Private _decLaybyMinPaymentPercentage As Decimal
    Private _dblTotalAmount As Double
    Private _dblDiscountAmount As Double
    Private _dblDiscPercentage As Double
    ''' <summary>
    ''' The nine fast-cash values are derived together in the TotalAmount setter and exposed as
    ''' formatted strings further down.
    ''' </summary>
    Private _decFastCashExact As Decimal
    Private _decFastCashNext5 As Decimal
    Private _decFastCashNext10 As Decimal
    Private _decFastCashNext20 As Decimal
    Private _decFastCashNext50 As Decimal
    Private _decFastCashNext5AndCoins As Decimal
    Private _decFastCashNext10AndCoins As Decimal
    Private _decFastCashNext20AndCoins As Decimal
    Private _decFastCashNext50AndCoins As Decimal
    Private _lInvoiceID As Long
    Private _lProFormaInvoiceID As Long
    Private _sInvoiceNo As String
    Private _sNotes As String = ""
    Private _bFullyPaid As Boolean = False
    Private _bIsLayby As Boolean = False
    Private _bIsCreditNote As Boolean = False
    Private _bIsSaved As Boolean = False
    Private _bRefundLayby As Boolean = False
    Private _sTyroError As String = ""
    Private _sTyroMessage As String = ""
    Private _sTyroResult As String = ""
    Private _bTyroOutstandingQuestion As Boolean = False
    ''' <summary>
    ''' Starts True, unlike the other Tyro flags, so the order begins with the terminal shown as
    ''' idle.
    ''' </summary>
    Private _bTyroIdle As Boolean = True
    Private _bCanCancelVoidSale As Boolean = True
    Private _sGivexCardNo As String = ""
    Private _sGivexError As String = ""
    Private _sGivexMessage As String = ""
    Private _sGivexProgress As String = ""
    Private _bGivexIsError As Boolean
    ''' <summary>
    ''' Raised with the names of bound properties, including computed string companions, so bindings
    ''' re-read values that changed without their own setter running.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region
#Region "Properties"
    <Bindable(True)>
    Property OrderDateString As String = ""
    ''' <summary>
    ''' Kept as the inverse of IsLayby by its setter, but both start False, so the pair only become
    ''' opposites once IsLayby has been assigned.
    ''' </summary>
    <Bindable(True)>
    Property IsNotLayby As Boolean = False
    Public Property ValidSalesOrder As Boolean
    Public Property DestinationAreaID As Long
    Public Property WarehouseID As Long
    Public Property PromotionProductID As Long
    Public Property UsePromotionPricing As Boolean
    Public Property IsDespatched As Boolean
    Public Property IsInvoiced As Boolean
    ''' <summary>
    ''' Backing list for the SalesOrderLines array view; edit this list when lines must stay
    ''' attached to the order.
    ''' </summary>
    Public Property SalesOrderLineList As New List(Of cls_SalesOrderLine)
    Public Property Payments As New List(Of cls_POSOrderPayment)
    Public Property DepositDetails As cls_FMS_CashReceiptsHeader
    Public Property PaymentSummary As New List(Of cls_POSOrderPaymentSummary)
    Public Property DailySales As cls_DailySales
    Public Property LaybyWithheldAmount As Decimal
    Public Property LaybyWithheldPercentage As Decimal
    Public Property CustomerID As Long
    Public Property EmployeeID As Long
    Public Property LoyaltyCustomerID As Long
    Public Property OperationalStatusID As Long
    Public Property VoucherID As Long
    Public Property TyroCardNo As String = ""
    Public Property TyroReceipt As String = ""
    Public Property SubTotal As Double
    Public Property Tax As Double
    ''' <summary>
    ''' Plain auto properties; UpdateTenderAmounts sets Change and OutstandingAmount and raises
    ''' their notifications, so a direct assignment raises nothing.
    ''' </summary>
    Public Property Change As Decimal
    Public Property OutstandingAmount As Decimal
    ''' <summary>
    ''' Holds the cash rounding adjustment; UpdateTenderAmounts overwrites it on every recompute
    ''' while IsCash is True.
    ''' </summary>
    Public Property TotalExtraCharges As Double
    Public Property IsCash As Boolean = False
    Public Property Tyro As Object = New Object
    Public Property _OrigOperationalStatusID As Long

#End Region

#Region "Properties DBSturcture"
    ''' <summary>
    ''' Setting True also marks the order valid; setting False leaves ValidSalesOrder as it was.
    ''' </summary>
    Property IsSaved As Boolean
        Get
            Return _bIsSaved
        End Get
        Set(value As Boolean)
            _bIsSaved = value
            If _bIsSaved Then ValidSalesOrder = True
        End Set
    End Property
    ''' <summary>
    ''' The getter returns a fresh array copy, so changes to the array's length do not reach the
    ''' order; the setter replaces the list and throws if given Nothing, since ToList needs a
    ''' source.
    ''' </summary>
    Property SalesOrderLines As cls_SalesOrderLine()
        Get
            Return SalesOrderLineList.ToArray
        End Get
        Set(value As cls_SalesOrderLine())
            SalesOrderLineList = value.ToList
        End Set
    End Property
    ''' <summary>
    ''' Takes the larger of the fixed minimum and percentage times total, e.g. amount 20, percentage
    ''' 0.1, total 300 gives max(20, 30) = 30, then formats it as currency.
    ''' </summary>
    Public ReadOnly Property LaybyMinPayment As String
        Get
            Dim decPayment As Decimal = Math.Max(_decLaybyMinPaymentAmount, _decLaybyMinPaymentPercentage * _dblTotalAmount)
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(decPayment, 2, 2)
        End Get
    End Property
    ''' <summary>
    ''' Write-only inputs to LaybyMinPayment; each change announces the computed value and its
    ''' sentence form so both refresh.
    ''' </summary>
    Public WriteOnly Property LaybyMinPaymentAmount As Decimal
        Set(value As Decimal)
            _decLaybyMinPaymentAmount = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LaybyMinPayment"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LaybyMinPaymentString"))
        End Set
    End Property
    Public WriteOnly Property LaybyMinPaymentPercentage As Decimal
        Set(value As Decimal)
            _decLaybyMinPaymentPercentage = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LaybyMinPayment"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LaybyMinPaymentString"))
        End Set
    End Property
    ''' <summary>
    ''' Maps the Boolean flag to YesNoType; setting it recomputes tender state because a negative
    ''' credit-note total takes a different paid/outstanding branch.
    ''' </summary>
    Public Property IsCreditNote As YesNoType
        Get
            If _bIsCreditNote Then
                Return YesNoType.Yes
            Else
                Return YesNoType.No
            End If
        End Get
        Set(value As YesNoType)
            _bIsCreditNote = (value = YesNoType.Yes)
            UpdateTenderAmounts(_decTenderTotal, _dblTotalAmount, _bIsCreditNote)
        End Set
    End Property
    ''' <summary>
    ''' Setting this goes through IsLayby, which does not recompute tender amounts.
    ''' </summary>
    Public Property IsLaybyOrder As YesNoType
        Get
            If IsLayby Then
                Return YesNoType.Yes
            Else
                Return YesNoType.No
            End If
        End Get
        Set(value As YesNoType)
            ' The first = assigns and the second compares, so IsLayby becomes True only for
            ' YesNoType.Yes.
            IsLayby = value = YesNoType.Yes
        End Set
    End Property

    ''' <summary>
    ''' Stores the raw total, then derives the fast-cash suggestions from a copy snapped to 5 cents
    ''' and recomputes tender state.
    ''' </summary>
    Public Property TotalAmount As Double
        Get
            Return _dblTotalAmount
        End Get
        Set(value As Double)
            _dblTotalAmount = value
            ' Dividing by 5, rounding to two places and multiplying back snaps to the nearest
            ' 0.05; if RoundNumber rounds to two decimals, 23.47 gives 4.69 * 5 = 23.45.
            Dim decimalTotal As Decimal = Mod_GlobalVariables.gcmlFunction.RoundNumber(value / 5, 2) * 5
            _decFastCashExact = Mod_GlobalVariables.gcmlFunction.RoundNumber(decimalTotal, 2)
            ' Int drops the fraction before adding one step, so the suggestion is always above the
            ' total: 23.45 gives 25, 30, 40 and 50 for the 5, 10, 20 and 50 steps, and an exact
            ' 25.00 gives 30, not 25.
            _decFastCashNext5 = Mod_GlobalVariables.gcmlFunction.RoundNumber((Int(decimalTotal / 5) + 1) * 5, 2)
            _decFastCashNext10 = Mod_GlobalVariables.gcmlFunction.RoundNumber((Int(decimalTotal / 10) + 1) * 10, 2)
            _decFastCashNext20 = Mod_GlobalVariables.gcmlFunction.RoundNumber((Int(decimalTotal / 20) + 1) * 20, 2)
            _decFastCashNext50 = Mod_GlobalVariables.gcmlFunction.RoundNumber((Int(decimalTotal / 50) + 1) * 50, 2)
            ' The AndCoins variants add back the cents part of the snapped total (0.45 for 23.45),
            ' giving 25.45, 30.45, 40.45 and 50.45.
            _decFastCashNext5AndCoins = Mod_GlobalVariables.gcmlFunction.RoundNumber(((Int(decimalTotal / 5) + 1) * 5) + (decimalTotal - Int(decimalTotal)), 2)
            _decFastCashNext10AndCoins = Mod_GlobalVariables.gcmlFunction.RoundNumber(((Int(decimalTotal / 10) + 1) * 10) + (decimalTotal - Int(decimalTotal)), 2)
            _decFastCashNext20AndCoins = Mod_GlobalVariables.gcmlFunction.RoundNumber(((Int(decimalTotal / 20) + 1) * 20) + (decimalTotal - Int(decimalTotal)), 2)
            _decFastCashNext50AndCoins = Mod_GlobalVariables.gcmlFunction.RoundNumber(((Int(decimalTotal / 50) + 1) * 50) + (decimalTotal - Int(decimalTotal)), 2)
            UpdateTenderAmounts(_decTenderTotal, _dblTotalAmount, _bIsCreditNote)
        End Set
    End Property
    ''' <summary>
    ''' The recompute sees TenderTotal plus this amount, e.g. total 20, TenderTotal 10, TenderAmount
    ''' 15 gives 25 tendered, fully paid, change 5; any later recompute from another setter uses
    ''' TenderTotal alone.
    ''' </summary>
    Public Property TenderAmount As Decimal
        Get
            Return _decTenderAmount
        End Get
        Set(value As Decimal)
            _decTenderAmount = value
            UpdateTenderAmounts((_decTenderTotal + _decTenderAmount), _dblTotalAmount, _bIsCreditNote)
        End Set
    End Property
    Public Property TenderTotal As Decimal
        Get
            Return _decTenderTotal
        End Get
        Set(value As Decimal)
            _decTenderTotal = value
            UpdateTenderAmounts(_decTenderTotal, _dblTotalAmount, _bIsCreditNote)
        End Set
    End Property
    ''' <summary>
    ''' The stored value is replaced straight away by UpdateTenderAmounts, which recalculates the
    ''' refund from tender and withheld percentage (or 0 when not a layby), so the computed value is
    ''' what reads back.
    ''' </summary>
    Public Property LaybyRefundAmount As Decimal
        Get
            Return _decLaybyRefundAmount
        End Get
        Set(value As Decimal)
            _decLaybyRefundAmount = value
            UpdateTenderAmounts(_decTenderTotal, _dblTotalAmount, _bIsCreditNote)
        End Set
    End Property

    ''' <summary>
    ''' The parameters share the field names and shadow them, so the cash rounding of
    ''' _dblTotalAmount below changes only this call's comparisons, not the stored TotalAmount;
    ''' _decLaybyRefundAmount is not a parameter and is written to the field.
    ''' </summary>
    Private Sub UpdateTenderAmounts(_decTenderTotal As Decimal, _dblTotalAmount As Double, _bIsCreditNote As Boolean)
        If IsLayby Then
            ' LaybyWithheldPercentage is a whole-number percent, e.g. tender 100 with 10 withheld
            ' gives a refund of 100 - 10 = 90.
            _decLaybyRefundAmount = _decTenderTotal - ((LaybyWithheldPercentage / 100) * _decTenderTotal)
            'Cash sales are rounded to nearest 5 cents.
        Else
            _decLaybyRefundAmount = 0
        End If
        If IsCash Then
            ' The adjustment is the 5-cent-snapped total minus the total, e.g. 23.47 gives 23.45 -
            ' 23.47 = -0.02, and the local total becomes 23.45.
            TotalExtraCharges = Mod_GlobalVariables.gcmlFunction.RoundNumber((Mod_GlobalVariables.gcmlFunction.RoundNumber(_dblTotalAmount / 5, 2) * 5) - _dblTotalAmount, 2)
            _dblTotalAmount = Mod_GlobalVariables.gcmlFunction.RoundNumber(_dblTotalAmount + TotalExtraCharges, 2)
        End If
        ' A credit note with a negative total is settled when tender is at or below it: total -50
        ' with tender -50 is paid; tender -30 leaves -50 - (-30) = -20 outstanding. A non-negative
        ' credit-note total falls through to the normal branches.
        If _bIsCreditNote And _dblTotalAmount < 0 Then
            If _decTenderTotal <= _dblTotalAmount Then
                _bFullyPaid = True
            Else
                _bFullyPaid = False
            End If
            OutstandingAmount = _dblTotalAmount - _decTenderTotal
            Change = 0
        ElseIf Mod_GlobalVariables.gcmlFunction.RoundNumber(_decTenderTotal, 2) >= Mod_GlobalVariables.gcmlFunction.RoundNumber(_dblTotalAmount, 2) Then

            _bFullyPaid = True
            OutstandingAmount = 0
            Change = _decTenderTotal - _dblTotalAmount
        ElseIf IsLayby And _decTenderTotal = LaybyWithheldAmount Then
            _bFullyPaid = True
            OutstandingAmount = 0
            Change = _decLaybyRefundAmount
        Else
            _bFullyPaid = False
            OutstandingAmount = _dblTotalAmount - _decTenderTotal
            Change = 0
        End If

        ' Every derived value and string form is announced after each recompute, because the
        ' setters that call this method raise nothing for these names themselves.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TenderAmount"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TenderTotal"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FullyPaid"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OutstandingAmount"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Change"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LaybyRefundAmount"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RoundingAmount"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TenderTotalString"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LaybyRefundAmountString"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LaybyMinPayment"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LaybyMinPaymentString"))
    End Sub

    <Bindable(True)>
    Property ID As Long
        Set(value As Long)
            _lID = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ID"))
        End Set
        Get
            Return _lID
        End Get
    End Property
    <Bindable(True)>
    Property CreditReasonID As Long
        Set(value As Long)
            _lCreditReasonID = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CreditReasonID"))
        End Set
        Get
            Return _lCreditReasonID
        End Get
    End Property
    <Bindable(True)>
    Property InvoiceID As Long
        Set(value As Long)
            _lInvoiceID = value
            ' Only a non-zero ID sets IsInvoiced; assigning 0 afterwards does not clear it.
            If _lInvoiceID <> 0 Then IsInvoiced = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("InvoiceID"))
        End Set
        Get
            Return _lInvoiceID
        End Get
    End Property
    <Bindable(True)>
    Property OrderDate As Date
        Set(value As Date)
            _dteOrderDate = value
            ' Year 1 is the year of an unassigned Date, so an unset order date shows as an empty
            ' string rather than a placeholder date.
            If Year(_dteOrderDate) = 1 Then
                OrderDateString = ""
            Else
                OrderDateString = _dteOrderDate.ToShortDateString
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OrderDate"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OrderDateString"))
        End Set
        Get
            Return _dteOrderDate
        End Get
    End Property
    <Bindable(True)>
    Property InvoiceNo As String
        Set(value As String)
            _sInvoiceNo = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("InvoiceNo"))
        End Set
        Get
            Return _sInvoiceNo
        End Get
    End Property
    <Bindable(True)>
    Property ProFormaInvoiceID As Long
        Set(value As Long)
            _lProFormaInvoiceID = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProFormaInvoiceID"))
        End Set
        Get
            Return _lProFormaInvoiceID
        End Get
    End Property
    <Bindable(True)>
    Property OrderNo As String
        Set(value As String)
            _sOrderNo = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OrderNo"))
        End Set
        Get
            Return _sOrderNo
        End Get
    End Property
    ''' <summary>
    ''' Val stops at the first character it cannot read as a number, so text starting with a
    ''' currency sign parses as 0; unlike TenderAmountString, nothing is stripped first.
    ''' </summary>
    <Bindable(True)>
    Property SubTotalString As String
        Set(value As String)
            SubTotal = Val(value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SubTotalString"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(SubTotal, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    Property TaxString As String
        Set(value As String)
            Tax = Val(value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TaxString"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(Tax, 2, 2)
        End Get
    End Property
    ''' <summary>
    ''' Writes the field directly, skipping the TotalAmount setter, so fast-cash values and tender
    ''' state are not recomputed.
    ''' </summary>
    <Bindable(True)>
    Property TotalAmountString As String
        Set(value As String)
            _dblTotalAmount = Val(value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TotalAmountString"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(_dblTotalAmount, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    Property TenderAmountString As String
        Set(value As String)
            ' Dollar signs and thousands separators are removed so formatted text such as
            ' "$1,250.00" parses as 1250 instead of 0 under Val.
            TenderAmount = Val(value.Replace("$", "").Replace(",", ""))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TenderAmountString"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(_decTenderAmount, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    Property RoundingAmountString As String
        Set(value As String)
            ' Any value set here is overwritten by the next recompute while IsCash is True.
            TotalExtraCharges = Val(value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RoundingAmountString"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(TotalExtraCharges, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    Property TenderTotalString As String
        Set(value As String)
            ' Uses implicit String-to-Decimal conversion rather than Val, so non-numeric text
            ' throws instead of becoming 0; the recompute then raises the notifications.
            _decTenderTotal = value
            UpdateTenderAmounts(_decTenderTotal, _dblTotalAmount, _bIsCreditNote)
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(_decTenderTotal, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    ReadOnly Property LaybyMinPaymentString As String
        Get
            ' Builds the prompt sentence around the formatted minimum payment.
            Return "(The amount shown " & LaybyMinPayment & " is the minimum acceptable)."
        End Get
    End Property

    <Bindable(True)>
    Property LaybyRefundAmountString As String
        Set(value As String)
            ' As with LaybyRefundAmount, the recompute that follows replaces this value.
            _decLaybyRefundAmount = value
            UpdateTenderAmounts(_decTenderTotal, _dblTotalAmount, _bIsCreditNote)
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(_decLaybyRefundAmount, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    Property ChangeString As String
        Set(value As String)
            ' Change is recalculated on the next recompute, so a value set here lasts only until
            ' then.
            Change = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChangeString"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(Change, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    Property FullyPaid As Boolean
        Set(value As Boolean)
            ' A manual value is overwritten whenever UpdateTenderAmounts runs.
            _bFullyPaid = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FullyPaid"))
        End Set
        Get
            Return _bFullyPaid
        End Get
    End Property
    ''' <summary>
    ''' Does not recompute tender amounts; set it before TotalAmount or TenderTotal so the layby
    ''' branches and refund take effect.
    ''' </summary>
    <Bindable(True)>
    Property IsLayby As Boolean
        Set(value As Boolean)
            _bIsLayby = value
            IsNotLayby = Not value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsLayby"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsNotLayby"))
        End Set
        Get
            Return _bIsLayby
        End Get
    End Property
    <Bindable(True)>
    Property RefundLayby As Boolean
        Set(value As Boolean)
            ' The flag is not read by this class's calculations; setting it recomputes and
            ' announces tender state.
            _bRefundLayby = value
            UpdateTenderAmounts(_decTenderTotal, _dblTotalAmount, _bIsCreditNote)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RefundLayby"))
        End Set
        Get
            Return _bRefundLayby
        End Get
    End Property
    <Bindable(True)>
    Property OutstandingAmountString As String
        Set(value As String)
            OutstandingAmount = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OutstandingAmount"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(OutstandingAmount, 2, 2)
        End Get
    End Property

    <Bindable(True)>
    Property Notes As String
        Set(value As String)
            _sNotes = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Notes"))
        End Set
        Get
            Return _sNotes
        End Get
    End Property

    <Bindable(True)>
    Property TyroError As String
        Set(value As String)
            _sTyroError = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TyroError"))
        End Set
        Get
            Return _sTyroError
        End Get
    End Property
    <Bindable(True)>
    Property TyroOutstandingQuestion As Boolean
        Set(value As Boolean)
            ' Also announces the inverse property so controls bound to either refresh together.
            _bTyroOutstandingQuestion = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TyroOutstandingQuestion"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TyroNoOutstandingQuestion"))
        End Set
        Get
            Return _bTyroOutstandingQuestion
        End Get
    End Property
    <Bindable(True)>
    Property TyroIdle As Boolean
        Set(value As Boolean)
            _bTyroIdle = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TyroIdle"))
        End Set
        Get
            Return _bTyroIdle
        End Get
    End Property
    <Bindable(True)>
    ReadOnly Property TyroNoOutstandingQuestion As Boolean
        Get
            Return Not _bTyroOutstandingQuestion
        End Get
    End Property
    <Bindable(True)>
    Property TyroMessage As String
        Set(value As String)
            _sTyroMessage = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TyroMessage"))
        End Set
        Get
            Return _sTyroMessage
        End Get
    End Property
    <Bindable(True)>
    Property TyroResult As String
        Set(value As String)
            _sTyroResult = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TyroResult"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TyroResponseReceived"))
        End Set
        Get
            Return _sTyroResult
        End Get
    End Property
    <Bindable(True)>
    ReadOnly Property TyroResponseReceived As Boolean
        Get
            ' VB string comparison treats Nothing as equal to "", so Nothing also reads as no
            ' response received.
            Return (_sTyroResult <> "")
        End Get
    End Property
    <Bindable(True)>
    Property GivexCardNo As String
        Set(value As String)
            _sGivexCardNo = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GivexCardNo"))
        End Set
        Get
            Return _sGivexCardNo
        End Get
    End Property
    <Bindable(True)>
    Property GivexError As String
        Set(value As String)
            _sGivexError = value
            ' Any non-empty error text turns the error flag on and clearing the text turns it off;
            ' GivexIsError can still be set separately afterwards.
            If _sGivexError = "" Then
                _bGivexIsError = False
            Else
                _bGivexIsError = True
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GivexError"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GivexIsError"))
        End Set
        Get
            Return _sGivexError
        End Get
    End Property
    <Bindable(True)>
    Property GivexMessage As String
        Set(value As String)
            _sGivexMessage = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GivexMessage"))
        End Set
        Get
            Return _sGivexMessage
        End Get
    End Property
    <Bindable(True)>
    Property GivexProgress As String
        Set(value As String)
            _sGivexProgress = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GivexProgress"))
        End Set
        Get
            Return _sGivexProgress
        End Get
    End Property
    <Bindable(True)>
    Property GivexIsError As Boolean
        Set(value As Boolean)
            _bGivexIsError = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GivexIsError"))
        End Set
        Get
            Return _bGivexIsError
        End Get
    End Property
    ''' <summary>
    ''' The fast-cash properties are display strings over the values derived in TotalAmount; their
    ''' setters parse with Val and raise only their own name.
    ''' </summary>
    <Bindable(True)>
    Property FastCashExact As String
        Set(value As String)
            _decFastCashExact = Val(value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FastCashExact"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(_decFastCashExact, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    Property FastCashNext5 As String
        Set(value As String)
            _decFastCashNext5 = Val(value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FastCashNext5"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(_decFastCashNext5, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    Property FastCashNext10 As String
        Set(value As String)
            _decFastCashNext10 = Val(value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FastCashNext10"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(_decFastCashNext10, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    Property FastCashNext20 As String
        Set(value As String)
            _decFastCashNext20 = Val(value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FastCashNext20"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(_decFastCashNext20, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    Property FastCashNext50 As String
        Set(value As String)
            _decFastCashNext50 = Val(value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FastCashNext50"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(_decFastCashNext50, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    Property FastCashNext5AndCoins As String
        Set(value As String)
            _decFastCashNext5AndCoins = Val(value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FastCashNext5AndCoins"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(_decFastCashNext5AndCoins, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    Property FastCashNext10AndCoins As String
        Set(value As String)
            _decFastCashNext10AndCoins = Val(value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FastCashNext10AndCoins"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(_decFastCashNext10AndCoins, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    Property FastCashNext20AndCoins As String
        Set(value As String)
            _decFastCashNext20AndCoins = Val(value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FastCashNext20AndCoins"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(_decFastCashNext20AndCoins, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    Property FastCashNext50AndCoins As String
        Set(value As String)
            ' Unlike the other fast-cash setters this uses implicit conversion, not Val, so
            ' non-numeric text throws rather than giving 0.
            _decFastCashNext50AndCoins = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FastCashNext50AndCoins"))
        End Set
        Get
            Return Mod_GlobalVariables.gcmlFunction.FormatCurrency(_decFastCashNext50AndCoins, 2, 2)
        End Get
    End Property
    <Bindable(True)>
    Property CanCancelVoidSale As Boolean
        Set(value As Boolean)
            _bCanCancelVoidSale = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanCancelVoidSale"))
        End Set
        Get
            Return _bCanCancelVoidSale
        End Get
    End Property
    <Bindable(True)>
    Property DiscPercentage As Double
        Set(value As Double)
            _dblDiscPercentage = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DiscPercentage"))
        End Set
        Get
            Return _dblDiscPercentage
        End Get
    End Property
    <Bindable(True)>
    Property DiscountAmount As Double
        Set(value As Double)
            _dblDiscountAmount = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DiscountAmount"))
        End Set
        Get
            Return _dblDiscountAmount
        End Get
    End Property
#End Region


    ''' <summary>
    ''' All defaults come from field and property initialisers; no other setup runs.
    ''' </summary>
    Public Sub New()

    End Sub


End Class
