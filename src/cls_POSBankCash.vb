' Holds one cash denomination line as bindable properties: unit value, bank quantity and bank
' value. The money values are stored as Decimal but are read back as currency strings with two
' decimals.
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.ComponentModel
Public Class cls_POSBankCash
    Public _lID As Long

    Private _decUnitValue As Decimal
    Private _lBankQuantity As Long
    Private _decBankValue As Decimal

    <Bindable(True)>
    Public Property UnitValue() As String
        Get
            Return gcmlFunction.FormatCurrency(Me._decUnitValue, 2, 2)
        End Get
        Set(ByVal Value As String)
            ' Converts implicitly from String to Decimal, so a non-numeric value throws. BankValue
            ' is never calculated from UnitValue and BankQty, so it must be set separately.
            Me._decUnitValue = Value
        End Set
    End Property

    <Bindable(True)>
    Public Property BankQty() As Long
        Get
            Return Me._lBankQuantity
        End Get
        Set(ByVal Value As Long)
            Me._lBankQuantity = Value
        End Set
    End Property

    <Bindable(True)>
    Public Property BankValue() As String
        Get
            Return gcmlFunction.FormatCurrency(Me._decBankValue, 2, 2)
        End Get
        Set(ByVal Value As String)
            Me._decBankValue = Value
        End Set
    End Property

End Class
