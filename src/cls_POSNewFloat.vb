' Binding row for one new-float denomination that stores its unit value and line value as Decimal
' but takes and returns them as strings. Setting the unit value or the quantity recomputes the
' line value.
Imports System.ComponentModel

Public Class cls_POSNewFloat

    Public _lID As Long
    Private _decUnitValue As Decimal
    Private _decNewFloatValue As Decimal
    Private _lQuantity As Long

    <Bindable(True)> _
    Public Property UnitValue() As String
        Get
            Return CStr(gcmlFunction.FormatCurrency(_decUnitValue, 2, 2))
        End Get
        Set(ByVal Value As String)
            ' CDec throws on text that is not numeric, so the bound input must convert to a
            ' number.
            _decUnitValue = CDec(Value)
            ' The product goes through CStr and is parsed back by the NewFloatValue setter, so
            ' quantity 4 at 20 stores 80.
            NewFloatValue = CStr(_lQuantity * _decUnitValue)
        End Set
    End Property

    <Bindable(True)> _
    Public Property NewFloatQty() As Long
        Get
            Return _lQuantity
        End Get
        Set(ByVal Value As Long)
            _lQuantity = Value
            NewFloatValue = CStr(_lQuantity * _decUnitValue)
        End Set
    End Property
    <Bindable(True)> _
    Public Property NewFloatValue() As String
        Get
            Return CStr(gcmlFunction.FormatCurrency(_decNewFloatValue, 2, 2))
        End Get
        Set(ByVal Value As String)
            _decNewFloatValue = CDec(Value)
        End Set
    End Property

End Class
