''' <summary>
''' Holds stock figures for a product in two units. The SOH* values are in the base unit, and the
''' unprefixed values are in the selling unit. Setting an SOH* property also stores that value
''' divided by UOMConvQty in its unprefixed counterpart, so UOMConvQty must be set, and be non-zero,
''' before any SOH* value. Decimal division by zero throws. Changing UOMConvQty later does not
''' recompute values already derived. The unprefixed properties can also be set directly, without
''' touching the SOH* side.
''' </summary>
Public Class cls_POSAvailableProduct


#Region "Prop-Private"


    Private _sDefaultBin As String
    ''' <summary>
    ''' The divisor for every SOH*-to-unit conversion below.
    ''' </summary>
    Private _decUOMConvQty As Decimal

    Private _decSOHCommittedQty As Decimal
    Private _decSOHQty As Decimal
    Private _decSOHOnOrderQty As Decimal
    Private _decSOHStocktakeQty As Decimal
    Private _decSOHAvailable As Decimal

    Private _decCommittedQty As Decimal
    Private _decQty As Decimal
    Private _decOnOrderQty As Decimal
    Private _decStocktakeQty As Decimal
    Private _decAvailable As Decimal


#End Region

#Region "Prop-Public"


    Public Property DefaultBin() As String
        Get
            Return _sDefaultBin
        End Get
        Set(ByVal Value As String)
            _sDefaultBin = Value
        End Set
    End Property

    Public Property UOMConvQty() As Decimal
        Get
            Return _decUOMConvQty
        End Get
        Set(ByVal Value As Decimal)
            _decUOMConvQty = Value
        End Set
    End Property


    Public Property SOHCommittedQty() As Decimal
        Get
            Return _decSOHCommittedQty
        End Get
        Set(ByVal Value As Decimal)
            _decSOHCommittedQty = Value
            ' Example: with UOMConvQty 12, setting SOHCommittedQty to 36 makes CommittedQty 3.
            _decCommittedQty = Value / _decUOMConvQty
        End Set
    End Property

    Public Property SOHQty() As Decimal
        Get
            Return _decSOHQty
        End Get
        Set(ByVal Value As Decimal)
            _decSOHQty = Value
            ' For instance, SOHQty 30 with UOMConvQty 4 gives Qty 7.5. Decimal keeps the fraction.
            _decQty = Value / _decUOMConvQty
        End Set
    End Property

    Public Property SOHOnOrderQty() As Decimal
        Get
            Return _decSOHOnOrderQty
        End Get
        Set(ByVal Value As Decimal)
            _decSOHOnOrderQty = Value
            _decOnOrderQty = Value / _decUOMConvQty
        End Set
    End Property

    Public Property SOHStocktakeQty() As Decimal
        Get
            Return _decSOHStocktakeQty
        End Get
        Set(ByVal Value As Decimal)
            _decSOHStocktakeQty = Value
            _decStocktakeQty = Value / _decUOMConvQty
        End Set
    End Property

    Public Property SOHAvailable() As Decimal
        Get
            Return _decSOHAvailable
        End Get
        Set(ByVal Value As Decimal)
            _decSOHAvailable = Value
            _decAvailable = Value / _decUOMConvQty
        End Set
    End Property


    Public Property CommittedQty() As Decimal
        Get
            Return _decCommittedQty
        End Get
        Set(ByVal Value As Decimal)
            _decCommittedQty = Value
        End Set
    End Property

    Public Property Qty() As Decimal
        Get
            Return _decQty
        End Get
        Set(ByVal Value As Decimal)
            _decQty = Value
        End Set
    End Property

    Public Property OnOrderQty() As Decimal
        Get
            Return _decOnOrderQty
        End Get
        Set(ByVal Value As Decimal)
            _decOnOrderQty = Value
        End Set
    End Property

    Public Property StocktakeQty() As Decimal
        Get
            Return _decStocktakeQty
        End Get
        Set(ByVal Value As Decimal)
            _decStocktakeQty = Value
        End Set
    End Property

    Public Property Available() As Decimal
        Get
            Return _decAvailable
        End Get
        Set(ByVal Value As Decimal)
            _decAvailable = Value
        End Set
    End Property

#End Region

End Class
