''' <summary>
''' Plain data holder for one extra charge on a purchase credit, keyed to it by PurchaseCreditID; it
''' has no methods, and both String fields default to empty text rather than Nothing.
''' </summary>
Public Class cls_PurchaseCreditExtraCharges
    Public ID As Long
    Public PurchaseCreditID As Long
    Public ChargeID As Long
    Public ChargePriority As Integer
    Public ChargeQuantity As Integer
    Public ChargeTaxID As Long
    Public TaxRate As Double
    Public Tax As Double
    Public ChargeTotal As Double
    Public Comment As String = ""
    Public ManualOverride As Integer
    Public ChargeUOMID As Long
    Public ChargeRate As Double
    Public ProductGroupID As Long

    Public _ChargeCode As String = ""
    Public _ChargeDesc As String = ""
End Class
