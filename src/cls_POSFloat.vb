''' <summary>
''' Holds one float line as a count and a per-unit value; setting either recomputes TotalValue as
''' their product. TotalValue may also be assigned directly, and that value lasts until the next
''' Quantity or UnitValue assignment.
''' </summary>
Public Class cls_POSFloat

    Public _lID As Long
    Private _lQuantity As Long
    Private _decTotalValue As Decimal
    Private _decUnitValue As Decimal


    Private _TotalValue As Decimal
    Public Property TotalValue As Decimal
        Get
            Return _TotalValue
        End Get
        Set(ByVal Value As Decimal)
            _TotalValue = Value
        End Set
    End Property

    Public Property UnitValue() As Decimal
        Get
            Return _decUnitValue
        End Get
        Set(ByVal Value As Decimal)
            _decUnitValue = Value
            TotalValue = _lQuantity * _decUnitValue
        End Set
    End Property
    Public Property Quantity() As Long
        Get
            Return _lQuantity
        End Get
        Set(ByVal Value As Long)
            _lQuantity = Value
            ' Recomputed after the field is updated, so the setters can run in either order:
            ' quantity 4 and unit 0.50 end at 2.00 both ways.
            TotalValue = _lQuantity * _decUnitValue
        End Set
    End Property


    Public ReadOnly Property UnitValueString() As String
        Get
            Return CStr(gcmlFunction.FormatCurrency(Me._decUnitValue, 2, 2))
        End Get
    End Property
    Public ReadOnly Property TotalValueString() As String
        Get
            ' Formats quantity times unit value from the fields rather than TotalValue, so a
            ' directly assigned TotalValue does not show here.
            Return CStr(gcmlFunction.FormatCurrency(CDec(Me._lQuantity * _decUnitValue), 2, 2))
        End Get
    End Property
End Class
