' Holds one till transaction's amount, category, tax and tender details for data binding, raising
' PropertyChanged from the bindable setters. Tax is derived rather than stored: Amount and TaxRate
' feed the TaxAmount getter, which treats Amount as tax-inclusive.
Imports System.ComponentModel
Public Class cls_POSTillTransaction
    Implements INotifyPropertyChanged
    Public _typPOSValueVar As clsDefaultValueVar
    Private _dblAmount As Double
    Private _lCategoryID As Long
    Private _lTaxID As Long
    Private _dblTaxRate As Double

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    <Bindable(True)> Public Property Amount() As Double
        Set(ByVal Value As Double)
            Me._dblAmount = Value
            ' Assigning TaxAmount stores nothing; its setter only raises the TaxAmount
            ' notification so bound controls re-read the derived value.
            Me.TaxAmount = Me._dblAmount * Me._dblTaxRate

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Amount"))
        End Set
        Get
            Amount = Me._dblAmount
        End Get
    End Property
    <Bindable(True)> Public Property CategoryID() As Long
        Set(ByVal Value As Long)
            Me._lCategoryID = Value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CategoryID"))
        End Set
        Get
            CategoryID = Me._lCategoryID
        End Get
    End Property
    <Bindable(True)> Public Property TaxAmount() As Double
        Set(ByVal Value As Double)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TaxAmount"))
        End Set
        Get
            ' Extracts the tax contained in a tax-inclusive Amount with TaxRate as a percentage:
            ' Amount 115 at rate 15 gives 115 - 115 / 1.15 = 15.00, rounded to two places.
            TaxAmount = Math.Round((Me._dblAmount - (Me._dblAmount / (1 + (Me._dblTaxRate / 100)))), 2)
        End Get
    End Property
    <Bindable(True)> Public Property TaxID() As Long
        Set(ByVal Value As Long)
            Me._lTaxID = Value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TaxID"))
        End Set
        Get
            TaxID = Me._lTaxID
        End Get
    End Property
    Public Property EmployeeID As Long
    Public Property TenderType As EnumPOSPaymentType
    Public Property TillID As Long
    Public Property TransactionType As eTillTransactionType
    Public Property UserID As Long
    Public Property Category As String
    Public Property TaxRate As Double
        Set(ByVal Value As Double)
            Me._dblTaxRate = Value
            ' Again only triggers the TaxAmount notification; TaxRate itself raises no
            ' PropertyChanged.
            Me.TaxAmount = Me._dblAmount * Me._dblTaxRate
        End Set
        Get
            TaxRate = Me._dblTaxRate
        End Get
    End Property
    ''' <summary>
    ''' Not stored: each read returns the current local time, so two reads of the same object can
    ''' differ.
    ''' </summary>
    ReadOnly Property TxnDateTime As Date
        Get
            TxnDateTime = Now
        End Get
    End Property
End Class
