' Holds a gift card's number, amounts, balances, status and expiry as bindable properties for
' display. Most setters raise PropertyChanged with the property's name so bound controls refresh.
' ExpiryDateString converts between the stored ExpiryDate and a dd/MM/yyyy string, using year 1900
' as the no-date marker.
Imports System.ComponentModel
Public Class cls_POSGiftCard
    Implements System.ComponentModel.INotifyPropertyChanged


    Private _sCardNo As String
    Private _sTopupMessage As String
    Private _decAmount As Decimal
    Private _decBalance As Decimal
    Private _decPointBalance As Decimal
    Private _decLoyaltyBalance As Decimal
    Private _bIsInactive As Boolean = False
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    <Bindable(True)> _
    Public Property CardNo() As String
        Get
            Return Me._sCardNo
        End Get
        Set(ByVal Value As String)
            Me._sCardNo = Value
            ' HasGiftCard is derived from CardNo, so its notification is raised here too; without
            ' it, controls bound to HasGiftCard would not update when the number changes.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CardNo"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("HasGiftCard"))
        End Set
    End Property

    <Bindable(True)> _
    Public Property Amount() As Decimal
        Get
            Return Me._decAmount
        End Get
        Set(ByVal Value As Decimal)
            Me._decAmount = Value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Amount"))
        End Set
    End Property

    <Bindable(True)> _
    Public Property Balance() As Decimal
        Get
            Return Me._decBalance
        End Get
        Set(ByVal Value As Decimal)
            Me._decBalance = Value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Balance"))
        End Set
    End Property

    <Bindable(True)> _
    Public Property ExpiryDateString() As String
        Get

            ' Any expiry in or before 1900 shows as an empty string, including the default
            ' DateTime value (year 1).
            If Year(Me.ExpiryDate) <= 1900 Then
                Return ""
            Else
                Return Format(Me.ExpiryDate, "dd/MM/yyyy")
            End If
        End Get
        Set(ByVal Value As String)
            ' An empty string stores 1 January 1900 as the no-date marker, which the getter reads
            ' back as "". Non-empty text is parsed by Convert.ToDateTime using the current
            ' culture, and unparseable text throws.
            If Value = "" Then
                Me.ExpiryDate = New Date(1900, 1, 1)
            Else
                Me.ExpiryDate = Convert.ToDateTime(Value)
            End If
            ' Notifies with the name ExpiryDate, the value this setter changes.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ExpiryDate"))
        End Set
    End Property

    <Bindable(True)> _
          Public Property PointBalance() As Decimal
        Get
            Return Me._decPointBalance
        End Get
        Set(ByVal Value As Decimal)
            Me._decPointBalance = Value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("PointBalance"))
        End Set
    End Property

    <Bindable(True)> _
          Public Property LoyaltyBalance() As Decimal
        Get
            Return Me._decLoyaltyBalance
        End Get
        Set(ByVal Value As Decimal)
            Me._decLoyaltyBalance = Value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("LoyaltyBalance"))
        End Set
    End Property


    <Bindable(True)> _
   Public Property IsInactive() As Boolean
        Get
            Return Me._bIsInactive
        End Get
        Set(ByVal Value As Boolean)
            Me._bIsInactive = Value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsInactive"))
        End Set
    End Property

    <Bindable(True)> _
    Public ReadOnly Property HasGiftCard() As Boolean
        Get
            ' VB string equality treats Nothing as equal to "", so a card number that was never
            ' set also gives False.
            Return Not (Me._sCardNo = "")
        End Get
    End Property

    <Bindable(True)> _
    Public Property TopupMessage() As String
        Get
            Return Me._sTopupMessage
        End Get
        Set(ByVal Value As String)
            Me._sTopupMessage = Value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("TopupMessage"))
        End Set
    End Property

    ''' <summary>
    ''' ID's setter raises no PropertyChanged, so bindings to it are not refreshed automatically.
    ''' </summary>
    Dim _ID As Long
    Public Property ID() As Long
        Get
            Return _ID
        End Get
        Set(ByVal Value As Long)
            _ID = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting ExpiryDate directly raises no notification; only writes through ExpiryDateString
    ''' announce the change.
    ''' </summary>
    Dim _ExpiryDate As DateTime
    Public Property ExpiryDate() As DateTime
        Get
            Return _ExpiryDate
        End Get
        Set(ByVal Value As DateTime)
            _ExpiryDate = Value
        End Set
    End Property


End Class
