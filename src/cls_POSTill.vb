' Till view model that pairs an amount with a balance for each tender (CashBalance/NewCashBalance,
' EFTPOSAmount/EFTPOSBalance, TyroAmount/TyroBalance, AfterpayAmount/AfterpayBalance) and reports
' their combined difference to bound controls. Balances are stored as Decimal but exchanged as
' Double. Each balance setter raises PropertyChanged for itself and for the values computed from
' it: the tender's discrepancy, Discrepancy, its string form and the two registration flags.
' Discrepancy adds the four per-tender differences, and the two flags combine that sum with
' IsRegistered. The remaining properties hold the float, new-float and bank-cash lists, the
' manager override credentials, and device and account IDs, mostly without notification.
Imports System.ComponentModel

Public Class cls_POSTill
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Both quantities start at 1 rather than 0, so a bound entry field shows 1 before the user
    ''' changes it.
    ''' </summary>
    Private _lDenominationQuantity As Long = 1
    Private _lNewFloatQuantity As Long = 1
    ''' <summary>
    ''' Money is kept as Decimal. The bindable properties exchange Double, converting with CDec on
    ''' every set and CDbl on every get.
    ''' </summary>
    Private _decCashBalance As Decimal
    Private _decNewCashBalance As Decimal
    Private _decEFTPOSBalance As Decimal
    Private _decTyroBalance As Decimal
    Private _decAfterpayBalance As Decimal
    Private _decBankCashValue As Decimal
    Private _decNewFloatValue As Decimal
    Private _bIsRegistered As Boolean
    ''' <summary>
    ''' The override credentials start as empty strings rather than Nothing, so a bound text box
    ''' reads an empty string at first.
    ''' </summary>
    Private _sManagerOverrideUsername As String = ""
    Private _sManagerOverridePassword As String = ""

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    <Bindable(True)>
    Public Property CashBalance() As Double
        Get
            Return CDbl(_decCashBalance)
        End Get
        Set(ByVal Value As Double)
            _decCashBalance = CDec(Value)
            ' This list names each property that is computed from this balance. A new property
            ' computed from CashBalance must be added here too, or its binding will show a stale
            ' value.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CashBalance"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("NewCashBalance"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("NewCashBalanceString"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Discrepancy"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("DiscrepancyString"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsRegisteredAndDiscrepancy"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsNotRegisteredOrNoDiscrepancy"))
        End Set
    End Property
    <Bindable(True)>
    Public Property EFTPOSBalance() As Double
        Get
            Return CDbl(_decEFTPOSBalance)
        End Get
        Set(ByVal Value As Double)
            _decEFTPOSBalance = CDec(Value)
            ' EFTPOSDiscrepancy reads this field, and Discrepancy and both flags read
            ' EFTPOSDiscrepancy, so all of them are announced together.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("EFTPOSBalance"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("EFTPOSAmount"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("EFTPOSDiscrepancy"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Discrepancy"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("DiscrepancyString"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsRegisteredAndDiscrepancy"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsNotRegisteredOrNoDiscrepancy"))
        End Set
    End Property

    <Bindable(True)>
    Public Property TyroBalance() As Double
        Get
            Return CDbl(_decTyroBalance)
        End Get
        Set(ByVal Value As Double)
            _decTyroBalance = CDec(Value)
            ' TyroAmount is announced here even though this setter leaves it unchanged;
            ' TyroDiscrepancy reads the field just set.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("TyroBalance"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("TyroAmount"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("TyroDiscrepancy"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Discrepancy"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("DiscrepancyString"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsRegisteredAndDiscrepancy"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsNotRegisteredOrNoDiscrepancy"))
        End Set
    End Property

    <Bindable(True)>
    Public Property AfterpayBalance() As Double
        Get
            Return CDbl(_decAfterpayBalance)
        End Get
        Set(ByVal value As Double)
            _decAfterpayBalance = CDec(value)
            ' Another tender would need the same pattern: a field, a setter that raises its
            ' discrepancy and the shared summary names, and a term in Discrepancy.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("AfterpayBalance"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("AfterpayAmount"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("AfterpayDiscrepancy"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Discrepancy"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("DiscrepancyString"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsRegisteredAndDiscrepancy"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsNotRegisteredOrNoDiscrepancy"))
        End Set
    End Property

    <Bindable(True)> _
    Public Property NewFloatQuantity() As Long
        Get
            Return _lNewFloatQuantity
        End Get
        Set(ByVal Value As Long)
            _lNewFloatQuantity = Value
            ' Only the quantity itself is announced, since nothing in this class is computed from
            ' it.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("NewFloatQuantity"))
        End Set
    End Property
    <Bindable(True)>
    Public Property BankCashValue() As Double
        Get
            Return CDbl(_decBankCashValue)
        End Get
        Set(ByVal value As Double)
            _decBankCashValue = CDec(value)
            ' BankCashValueString formats this field, so it is announced alongside.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("BankCashValue"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("BankCashValueString"))
        End Set
    End Property
    <Bindable(True)> _
    Public Property DenominationQuantity() As Long
        Get
            Return _lDenominationQuantity
        End Get
        Set(ByVal Value As Long)
            _lDenominationQuantity = Value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("DenominationQuantity"))
        End Set
    End Property

    <Bindable(True)>
    Public Property NewCashBalance() As Double
        Get
            Return CDbl(_decNewCashBalance)
        End Get
        Set(ByVal Value As Double)
            _decNewCashBalance = CDec(Value)
            ' CashDiscrepancy subtracts CashBalance from this value, so the discrepancy members
            ' are announced here just as they are from CashBalance.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("NewCashBalance"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("NewCashBalanceString"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Discrepancy"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("DiscrepancyString"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsRegisteredAndDiscrepancy"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsNotRegisteredOrNoDiscrepancy"))
        End Set
    End Property
    <Bindable(True)>
    Public Property NewFloatValue() As Double
        Get
            Return CDbl(_decNewFloatValue)
        End Get
        Set(ByVal Value As Double)
            _decNewFloatValue = CDec(Value)
            ' Nothing else here reads this value, so only it and its string form are announced.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("NewFloatValue"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("NewFloatValueString"))
        End Set
    End Property


    ''' <summary>
    ''' The amount auto-properties raise no PropertyChanged when assigned. Bindings to Discrepancy
    ''' and the flags refresh only when a balance setter, NewCashBalance or IsRegistered fires.
    ''' </summary>
    <Bindable(True)> _
    Public Property AfterpayAmount() As Decimal


    <Bindable(True)> _
    Public Property EFTPOSAmount() As Decimal

    <Bindable(True)> _
    Public Property TyroAmount() As Decimal

    <Bindable(True)> _
    Public Property TyroPaymentNo() As String

    <Bindable(True)>
    Public ReadOnly Property DiscrepancyString() As String
        Get
            ' Formats the summed Discrepancy after converting it from Double back to Decimal for
            ' the formatter.
            Return CStr(gcmlFunction.FormatCurrency(CDec(Discrepancy), 2, 2))
        End Get
    End Property

    <Bindable(True)>
    Public ReadOnly Property NewCashBalanceString() As String
        Get
            ' Formats the Decimal field directly, so no Double round trip is involved.
            Return CStr(gcmlFunction.FormatCurrency(CDec(_decNewCashBalance), 2, 2))
        End Get
    End Property
    <Bindable(True)>
    Public ReadOnly Property BankCashValueString() As String
        Get
            Return CStr(gcmlFunction.FormatCurrency(CDec(_decBankCashValue), 2, 2))
        End Get
    End Property
    <Bindable(True)>
    Public ReadOnly Property NewFloatValueString() As String
        Get
            Return CStr(gcmlFunction.FormatCurrency(CDec(_decNewFloatValue), 2, 2))
        End Get
    End Property
    <Bindable(True)>
    Public ReadOnly Property IsNotRegistered() As Boolean
        Get
            ' It has no setter and no event of its own; it refreshes because the IsRegistered
            ' setter raises its name.
            Return Not (_bIsRegistered)
        End Get
    End Property
    <Bindable(True)>
    Public Property IsRegistered() As Boolean
        Get
            Return _bIsRegistered
        End Get
        Set(ByVal Value As Boolean)
            ' Raises IsNotRegistered and both combined flags, since all three read _bIsRegistered.
            _bIsRegistered = Value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsRegistered"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsRegisteredAndDiscrepancy"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsNotRegistered"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsNotRegisteredOrNoDiscrepancy"))
        End Set
    End Property
    <Bindable(True)>
    Public ReadOnly Property Discrepancy() As Double
        Get
            ' Sums the four per-tender differences. For example, CashBalance 500 with
            ' NewCashBalance 495 gives -5, and EFTPOSAmount 200 against EFTPOSBalance 180 gives
            ' 20. With TyroDiscrepancy and AfterpayDiscrepancy at 0, Discrepancy is 15.
            ' Differences of opposite sign can cancel out to 0.
            Return CashDiscrepancy + EFTPOSDiscrepancy + TyroDiscrepancy + AfterpayDiscrepancy
        End Get
    End Property
    <Bindable(True)>
    Public ReadOnly Property AfterpayDiscrepancy() As Double
        Get
            ' Each card-type tender is Amount minus Balance, which is positive when the amount is
            ' higher. The Decimal subtraction happens first, and the result is widened to Double.
            Return AfterpayAmount - _decAfterpayBalance
        End Get
    End Property
    <Bindable(True)>
    Public ReadOnly Property CashDiscrepancy() As Double
        Get
            ' Cash is NewCashBalance minus CashBalance, so counting 495 against 500 gives -5.
            Return _decNewCashBalance - _decCashBalance
        End Get
    End Property
    <Bindable(True)>
    Public ReadOnly Property EFTPOSDiscrepancy() As Double
        Get
            Return EFTPOSAmount - _decEFTPOSBalance
        End Get
    End Property
    <Bindable(True)>
    Public ReadOnly Property TyroDiscrepancy() As Double
        Get
            ' TyroAmount 100 against TyroBalance 120 gives -20.
            Return TyroAmount - _decTyroBalance
        End Get
    End Property
    <Bindable(True)>
    Public ReadOnly Property IsRegisteredAndDiscrepancy() As Boolean
        Get
            ' VB's And does not short-circuit, so Discrepancy is summed even when the till is not
            ' registered. With cash at -5 and Afterpay at +5 the sum is 0, so this is False even
            ' though both tenders differ.
            Return _bIsRegistered And Discrepancy <> 0
        End Get
    End Property
    <Bindable(True)>
    Public ReadOnly Property IsNotRegisteredOrNoDiscrepancy() As Boolean
        Get
            ' Not binds tighter than Or, and = binds tighter than both, so this reads as (Not
            ' registered) Or (Discrepancy = 0). That is the exact negation of
            ' IsRegisteredAndDiscrepancy, so the two flags are always opposite.
            Return Not (_bIsRegistered) Or Discrepancy = 0
        End Get
    End Property


    <Bindable(True)>
    Public Property ManagerOverridePassword() As String
        Get
            Return _sManagerOverridePassword
        End Get
        Set(ByVal Value As String)
            ' The value is stored as given and announced; this class does not check the
            ' credentials.
            _sManagerOverridePassword = Value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ManagerOverridePassword"))
        End Set
    End Property
    <Bindable(True)>
    Public Property ManagerOverrideUsername() As String
        Get
            Return _sManagerOverrideUsername
        End Get
        Set(ByVal Value As String)
            _sManagerOverrideUsername = Value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ManagerOverrideUsername"))
        End Set
    End Property
    Private _Float As List(Of cls_POSFloat)
    ''' <summary>
    ''' The three list properties raise no PropertyChanged when replaced; the constructor fills each
    ''' one with an empty list.
    ''' </summary>
    Public Property Float As List(Of cls_POSFloat)
        Get
            Return _Float
        End Get
        Set
            _Float = Value
        End Set
    End Property

    Private _NewFloat As List(Of cls_POSNewFloat)
    Public Property NewFloat As List(Of cls_POSNewFloat)
        Get
            Return _NewFloat
        End Get
        Set
            _NewFloat = Value
        End Set
    End Property

    Private _BankCash As List(Of cls_POSBankCash)
    Public Property BankCash As List(Of cls_POSBankCash)
        Get
            Return _BankCash
        End Get
        Set
            _BankCash = Value
        End Set
    End Property

    Private _SelectedDenominationID As Long
    ''' <summary>
    ''' SelectedDenominationID and the ID properties below are plain storage with no notification,
    ''' and each starts at 0 until assigned.
    ''' </summary>
    Public Property SelectedDenominationID As Long
        Get
            Return _SelectedDenominationID
        End Get
        Set
            _SelectedDenominationID = Value
        End Set
    End Property

    Private _ID As Long
    Public Property ID As Long
        Get
            Return _ID
        End Get
        Set
            _ID = Value
        End Set
    End Property

    Private _BankAccountID As Long
    Public Property BankAccountID As Long
        Get
            Return _BankAccountID
        End Get
        Set
            _BankAccountID = Value
        End Set
    End Property

    Private _RegisterID As Long
    Public Property RegisterID As Long
        Get
            Return _RegisterID
        End Get
        Set
            _RegisterID = Value
        End Set
    End Property

    ''' <summary>
    ''' The constructor sets this to an empty string rather than leaving it as Nothing.
    ''' </summary>
    Private _PrinterName As String
    Public Property PrinterName As String
        Get
            Return _PrinterName
        End Get
        Set
            _PrinterName = Value
        End Set
    End Property

    Private _CashDrawerID As Long
    Public Property CashDrawerID As Long
        Get
            Return _CashDrawerID
        End Get
        Set
            _CashDrawerID = Value
        End Set
    End Property

    Private _CutPaperID As Long
    Public Property CutPaperID As Long
        Get
            Return _CutPaperID
        End Get
        Set
            _CutPaperID = Value
        End Set
    End Property

    Private _ManagerOverrideID As Long
    Public Property ManagerOverrideID As Long
        Get
            Return _ManagerOverrideID
        End Get
        Set
            _ManagerOverrideID = Value
        End Set
    End Property

    Private _PettyCashBankAccountID As Long
    Public Property PettyCashBankAccountID As Long
        Get
            Return _PettyCashBankAccountID
        End Get
        Set
            _PettyCashBankAccountID = Value
        End Set
    End Property

    ''' <summary>
    ''' Creates empty Float, NewFloat and BankCash lists and an empty PrinterName so callers can use
    ''' them without null checks; TyroPaymentNo stays Nothing.
    ''' </summary>
    Public Sub New()
        Float = New List(Of cls_POSFloat)()
        NewFloat = New List(Of cls_POSNewFloat)()
        BankCash = New List(Of cls_POSBankCash)()
        PrinterName = ""
    End Sub

End Class
