' Payout record whose tax, total and notes raise PropertyChanged when set, so bound controls
' refresh. Its amounts read back rounded to two places while the fields keep full precision. It
' also carries a list of till transactions, which the constructor creates empty.
Imports System.ComponentModel
Public Class cls_POSPayout
    Implements INotifyPropertyChanged

    Public _lID As Long
    Private _decTaxValue As Decimal
    Private _decTotalValue As Decimal
    Private _sNotes As String

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    <Bindable(True)> _
    Public Property TaxValue() As Decimal
        Get
            ' Reading rounds the value to two decimal places, so it comes back
            ' with at most two decimal places. The field keeps its full precision.
            Return Math.Round(_decTaxValue, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal Value As Decimal)
            _decTaxValue = Value
            ' The name passed must match the property name exactly, or bound controls listening
            ' for it won't refresh.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("TaxValue"))
        End Set
    End Property
    <Bindable(True)> _
    Public Property TotalValue() As Decimal
        Get
            ' Same rounding as TaxValue: 12.345 reads as 12.35 and -12.345 as -12.35.
            Return Math.Round(_decTotalValue, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal Value As Decimal)
            _decTotalValue = Value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("TotalValue"))
        End Set
    End Property

    <Bindable(True)> _
    Public Property Notes() As String
        Get
            Return _sNotes
        End Get
        Set(ByVal Value As String)
            _sNotes = Value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Notes"))
        End Set
    End Property
    Private _Transactions As List(Of cls_POSTillTransaction)
    Public Property Transactions As List(Of cls_POSTillTransaction)
        Get
            Return _Transactions
        End Get
        Set
            ' Assigning a new list raises no PropertyChanged, unlike the members above.
            _Transactions = Value
        End Set
    End Property

    Public Sub New()
        ' Starts with an empty list so callers can add to Transactions without a null check.
        Transactions = New List(Of cls_POSTillTransaction)()
    End Sub

End Class
