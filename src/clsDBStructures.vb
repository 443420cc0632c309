' Plain data holders for exchange-rate rows: the two classes have identical fields, and every new
' instance starts with Active set to Yes, so callers must set it explicitly to store an inactive
' rate.
Option Explicit On
Option Strict On

Public Class cls_FMS_ExchangeRate

	Public ID As Long
	Public CurrencyID As Long
	Public ExchangeRate As Double
	Public EffectiveDateTime As Date
	Public EnteredByID As Long
	Public DateEntered As Date
	Public LastUserID As Long
	Public LastUpdated As Date
	Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
End Class

Public Class cls_FMS_ForecastExchangeRate

	Public ID As Long
	Public CurrencyID As Long
	Public ExchangeRate As Double
	Public EffectiveDateTime As Date
	Public EnteredByID As Long
	Public DateEntered As Date
	Public LastUserID As Long
	Public LastUpdated As Date
	Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
End Class
