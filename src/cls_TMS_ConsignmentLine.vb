' Holds one consignment line: product, charging and DG fields, plus two sets of size fields,
' normal (Items to Density) and quote (Qt prefix). The Metrics property exposes one set as a
' LineMetrics object, chosen by _IsQuote. It keeps that object in step with the public fields
' through SaveMetricFieldsToClass and LoadMetricFieldsFromClass. Clone copies the item lists and
' both metric objects.
Imports DBConnector

Public Class cls_TMS_ConsignmentLine
	Implements ICloneable

	Public ID As Long
	Public ConsignmentID As Long
	Public LineNumber As String = ""
	Public Reference As String = ""
	Public ProductID As Long
	Public [Description] As String = ""
	Public CommodityID As Long
	Public Items As Decimal = 0
	Public Pallets As Decimal
	Public PalletTypeID As Long
	Public PalletSpaces As Decimal
	Public [Weight] As Double = 0
	Public Width As Decimal
	Public Length As Decimal
	Public Height As Decimal
	Public Cubic As Double
	Public Density As Double
	Public CubicWeight As Decimal
	Public QtItems As Decimal = 0
	Public QtPallets As Decimal
	Public QtPalletTypeID As Long
	Public QtPalletSpaces As Decimal
	Public QtWeight As Double = 0
	Public QtWidth As Double
	Public QtLength As Double
	Public QtHeight As Double
	Public QtCubic As Double
	Public QtDensity As Double
	Public StartAmount As Double
	Public EndAmount As Double
	Public NetAmount As Double
	Public ChargeQuantity As Decimal
	Public ChargingMethodID As Long
	Public ChargeRate As Decimal
	Public ChargeFixedAmt As Decimal = 0
	Public MinChargeAmt As Decimal = 0
	Public TaxID As Long
	Public LineTax As Double
	Public LineTotal As Double = 0
	Public Comment As String = ""
	Public DGWeightValue As Decimal
	Public DGWeightType As String = "K"
	Public DGClassID As Long
	Public DGSubClassID As Long
	Public DGUNIDNumber As String
	Public DGShippingDesc As String
	Public DGPackGroupID As Long
	Public DGPackTypeDesc As String
	Public DGNumberOfPacks As Integer
	Public DGQty As Double
	Public DG_UOMID As Long
	Public FreightTypeID As Long
	Public DGFreightFlag As YesNoType
	Public CommodityDetailDesc As New System.Text.StringBuilder
	'This holds detailed line charges and sub total of those charges that result in charging minimum rate.
	Public CalcDescription As New System.Text.StringBuilder
	Public PricedOK As YesNoType = YesNoType.No
	Public ConsignmentChildID As Long
	Public ProdAltUOMID As Long
	Public UOMID As Long
	Public CustomerOrderLineID As Long
	Public StockOrderLineID As Long
	Public UnitQty As Decimal
	Public PackageTypeID As Long
	Public CostWeight As Decimal
	Public CNItemLines As New List(Of cls_TMS_CNItemLine)
	Public CNItemDetail As New List(Of cls_TMS_CNItemDetail)
	Public _CommodityCode As String = ""
	Public _CommodityDescription As String = ""
	Public _OnforwardingLineTotal As Double = 0
	Public _IsQuote As Boolean = False
	Public _bSearchForCubicConv As Boolean = False
	Public _decCubicConversion As Decimal = 0.0
	Public _OrigCommodityID As Double = 0
	Public ManualPrice As Decimal = 0
	Public UseManualPrice As Integer = 0
	''' <summary>
	''' MemberwiseClone alone would leave both lines sharing the two lists and the metric objects,
	''' so these are replaced by copies built with each item's Clone. The CommodityDetailDesc and
	''' CalcDescription StringBuilders stay shared between the original and the clone.
	''' </summary>
	Public Function Clone() As Object Implements ICloneable.Clone

		Dim retClass As New cls_TMS_ConsignmentLine()
		Dim clonedObj As cls_TMS_ConsignmentLine = CType(MemberwiseClone(), cls_TMS_ConsignmentLine)
		' Copy the lists with a clone of each item
		clonedObj.CNItemLines = Me.CNItemLines.ConvertAll(Function(x) CType(x.Clone, cls_TMS_CNItemLine)).ToList()
		clonedObj.CNItemDetail = Me.CNItemDetail.ConvertAll(Function(x) CType(x.Clone, cls_TMS_CNItemDetail)).ToList()
		'Copy out the quote and normal metrics
		clonedObj._quoteMetrics = CType(_quoteMetrics.Clone, LineMetrics)
		clonedObj._normalMetrics = CType(_normalMetrics.Clone, LineMetrics)
		Return clonedObj

	End Function

	''' <summary>
	''' Backing objects for Metrics. The public fields are what gets edited, and these objects are
	''' refreshed from them on every Get or Set.
	''' </summary>
	Private _normalMetrics As New LineMetrics
	Private _quoteMetrics As New LineMetrics
	Public Class LineMetrics
		Implements ICloneable
		Public Items As Decimal = 0
		Public Pallets As Decimal = 0
		Public PalletTypeID As Long = 0
		Public PalletSpaces As Decimal = 0
		Public [Weight] As Double = 0
		Public Width As Decimal = 0
		Public Length As Decimal = 0
		Public Height As Decimal = 0
		Public Cubic As Double = 0
		Public Density As Double = 0

		''' <summary>
		''' Every LineMetrics field is a value type, so MemberwiseClone gives a fully independent
		''' copy.
		''' </summary>
		Public Function Clone() As Object Implements ICloneable.Clone
			Return MyBase.MemberwiseClone()

		End Function
	End Class

	''' <summary>
	''' The getter copies the current fields into both objects and returns the live object for the
	''' chosen set. A change made directly to that object is overwritten by the fields on the next
	''' Get or Set unless it is passed back through the setter.
	''' </summary>
	Public Property Metrics As LineMetrics
		Set(ByVal value As LineMetrics)
			' The clone is taken before SaveMetricFieldsToClass. If a caller passes back the
			' object it got from the getter, saving first would overwrite the incoming values with
			' the old field values.
			Dim incoming As LineMetrics = CType(value.Clone, LineMetrics)
			SaveMetricFieldsToClass()
			If (_IsQuote = True) Then
				'Quote metrics are stored on the separate class
				_quoteMetrics = incoming
			Else
				_normalMetrics = incoming
			End If
			' Both field sets are reloaded, not just the one being replaced. The current fields
			' are saved first, so edits to the other set made since Metrics was last read are
			' kept.
			LoadMetricFieldsFromClass()
		End Set
		Get
			SaveMetricFieldsToClass()
			If (_IsQuote = True) Then
				'Quote metrics are stored on the separate class
				Return _quoteMetrics
			Else
				Return _normalMetrics
			End If
		End Get
	End Property

	''' <summary>
	''' Copies both field sets into their objects whatever _IsQuote says. QtWidth, QtLength and
	''' QtHeight are Double while LineMetrics uses Decimal, so a NaN or out-of-range value throws
	''' OverflowException here.
	''' </summary>
	Private Sub SaveMetricFieldsToClass()
		'Save current property values to metric classes
		With _normalMetrics
			.Items = Items
			.Pallets = Pallets
			.PalletTypeID = PalletTypeID
			.PalletSpaces = PalletSpaces
			.Weight = Weight
			.Width = Width
			.Length = Length
			.Height = Height
			.Cubic = Cubic
			.Density = Density
		End With
		With _quoteMetrics
			.Items = QtItems
			.Pallets = QtPallets
			.PalletTypeID = QtPalletTypeID
			.PalletSpaces = QtPalletSpaces
			.Weight = QtWeight
			.Width = CType(QtWidth, Decimal)
			.Length = CType(QtLength, Decimal)
			.Height = CType(QtHeight, Decimal)
			.Cubic = QtCubic
			.Density = QtDensity
		End With
	End Sub

	''' <summary>
	''' Reverses SaveMetricFieldsToClass for both objects. The Decimal-to-Double step for the quote
	''' dimensions cannot overflow.
	''' </summary>
	Private Sub LoadMetricFieldsFromClass()
		With _normalMetrics
			Items = .Items
			Pallets = .Pallets
			PalletTypeID = .PalletTypeID
			PalletSpaces = .PalletSpaces
			Weight = .Weight
			Width = .Width
			Length = .Length
			Height = .Height
			Cubic = .Cubic
			Density = .Density
		End With
		With _quoteMetrics
			QtItems = .Items
			QtPallets = .Pallets
			QtPalletTypeID = .PalletTypeID
			QtPalletSpaces = .PalletSpaces
			QtWeight = .Weight
			QtWidth = CType(.Width, Double)
			QtLength = CType(.Length, Double)
			QtHeight = CType(.Height, Double)
			QtCubic = .Cubic
			QtDensity = .Density
		End With
	End Sub


End Class
