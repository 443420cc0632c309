''' <summary>
''' Plain data record for one extra charge on a customer order, holding quantity, rate, tax rate,
''' tax, total, a comment, and the manual-override and auto-populated flags. The underscore fields
''' carry the related charge code, description, pricing code, service code type and fuel levy
''' details alongside it.
''' </summary>
Public Class cls_CustomerOrderExtraCharges

    Public ID As Long
    Public CustomerOrderID As Long
    Public ChargeID As Long
    Public ChargePriority As Integer
    Public ChargeQuantity As Decimal
    Public ChargeRate As Decimal
    Public ChargeUOMID As Long
    Public ChargeTaxID As Long
    Public TaxRate As Decimal
    Public Tax As Decimal
    Public ChargeTotal As Decimal
    Public Comment As String = ""
    Public ManualOverride As DBConnector.YesNoType = 0
    Public ProductGroupID As Long
    Public Description As String
    Public AutoPopulated As DBConnector.YesNoType = 0
    Public AutoPopulatedByContext As Integer = 0 'ENUM AutoChargeContext
    Public AutoPopulatedLinkID As Long

    Public _ChargeCode As String = ""
    Public _ChargeDesc As String = ""
    Public _PricingCodeID As Long
    Public _PricingCodeEnumValue As Integer
    Public _ServiceCodeTypeID As Long
    Public _ServiceCodeTypeEnum As Integer
    Public _ApplyFuelLevy As Boolean

End Class
