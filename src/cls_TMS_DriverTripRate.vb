''' <summary>
''' Plain field holder for driver trip rate values and their identifiers, with no methods.
''' </summary>
Public Class cls_TMS_DriverTripRate

	Public ID As Long
	Public VehicleTypeID As Long
	Public ProductID As Long
	Public LoadRate As Double
	Public UnloadRate As Double
	Public KMrate As Double
	Public KMOverRate As Double
	Public UserID As Long
	Public LastUpdated As Date
	Public ContractID As Long
End Class
