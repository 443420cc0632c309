' Holds one extra-cost line on a manifest, with Override defaulting to No and underscore-prefixed
' fields for charge, pricing, unit and fuel-levy values.
Imports DBConnector

Public Class cls_TMS_ManifestExtraCost
	Public ID As Long
	Public ManifestID As Long
	Public ChargeID As Long
	Public UOMID As Long
	Public Description As String = ""
	Public Quantity As Double
	Public Rate As Double
	Public Total As Double
	Public [Override] As YesNoType = YesNoType.No
	Public _ChargeCode As String = ""
	Public _PricingCodeID As Long
	Public _UOMCode As String = ""
  Public _ApplyFuelLevy As YesNoType = YesNoType.No
End Class
