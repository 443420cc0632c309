' Holds one tracking record for a consignment as plain public fields. These cover proposed and
' actual in and out figures for items, pallets, pallet spaces, weight and cubic volume, alongside
' status, location, manifest and timing values.
Imports ICS_Enums
Public Class cls_TMS_Tracking
	Public ID As Long
	Public ConsignmentID As Long
	Public ConsignmentLineID As Long
	Public PrevTrackingID As Long
	Public NextTrackingID As Long
	Public LocationReferenceTypeID As Long
	Public LocationReferenceID As Long
	Public PrimaryTrackingUM As String = ""
	Public ItemsInProposed As Double
	Public ItemsOutProposed As Double
	Public PalletsInProposed As Double
	Public PalletsOutProposed As Double
	Public PalletSpacesInProposed As Double
	Public PalletSpacesOutProposed As Double
	Public WeightInProposed As Double
	Public WeightOutProposed As Double
	Public CubicInProposed As Double
	Public CubicOutProposed As Double
	Public ItemsInActual As Double
	Public ItemsOutActual As Double
	Public PalletsInActual As Double
	Public PalletsOutActual As Double
	Public PalletSpacesInActual As Double
	Public PalletSpacesOutActual As Double
	Public WeightInActual As Double
	Public WeightOutActual As Double
	Public CubicInActual As Double
	Public CubicOutActual As Double
	Public StatusID As Long
	Public LastMovementDate As System.DateTime
	Public ConFromDepotID As Long
	Public ConToDepotID As Long
	''' <summary>
	''' Typed by the e_ManifestType enum, so a new instance starts at that enum's zero value.
	''' </summary>
	Public ManifestType As e_ManifestType
	Public ManifestFleetID As Long
	Public OrderPosition As Integer
	Public ManifestActivityID As Long
    Public CNItemLineID As Long
    Public LocalManifestCalculationMethodID As Long
    Public GPSStatusID As Long
    Public ActualArrivalTime As System.DateTime

    ''' <summary>
    ''' String forms of the consignment and line keys. They start empty rather than Nothing, so
    ''' string operations on a new instance do not meet a null.
    ''' </summary>
    Public _SQL_ConsignmentID As String = ""
    Public _SQL_ConsignmentLineID As String = ""
End Class
