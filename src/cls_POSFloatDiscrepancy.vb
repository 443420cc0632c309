''' <summary>
''' Records the declared and actual amounts for one tender type and resets Variance to Declared
''' minus Actual each time either one is set. Variance can also be assigned directly, which lasts
''' until the next such set.
''' </summary>
Public Class cls_POSFloatDiscrepancy

    Private _decActual As Decimal
    Private _decDeclared As Decimal
    Private _TenderType As String

    Private _Variance As Decimal
    Public Property Variance As Decimal
        Get
            Return _Variance
        End Get
        Set(ByVal Value As Decimal)
            _Variance = Value
        End Set
    End Property

    Public Property Actual() As Decimal
        Get
            Return _decActual
        End Get
        Set(ByVal Value As Decimal)
            _decActual = Value
            ' Declared 100 and actual 95 give 5; an actual amount above the declared one gives a
            ' negative variance.
            Variance = _decDeclared - _decActual
        End Set
    End Property

    Public Property Declared() As Decimal
        Get
            Return _decDeclared
        End Get
        Set(ByVal Value As Decimal)
            _decDeclared = Value
            Variance = _decDeclared - _decActual
        End Set
    End Property

    Public Property TenderType() As String
        Get
            Return _TenderType
        End Get
        Set(ByVal Value As String)
            _TenderType = Value
        End Set
    End Property


End Class
