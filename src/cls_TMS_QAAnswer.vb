' Holds one TMS QA answer header as public fields, including latitude and longitude, driver, fleet
' and trip plan references, and a captured signature image.
Option Strict Off
Option Explicit On

Imports DBConnector

Public Class cls_TMS_QAAnswer
	Public ID As Long
	Public ManifestID As Long
	Public Latitude As Decimal
	Public Longitude As Decimal
	Public DriverID As Long
	Public UserID As Long
	Public FleetID As Long
	Public TripPlanID As Long
	Public AnswerTime As Date
	Public ReferenceType As Long
	Public QuestionSetID As Long
	Public VehicleTypeID As Long
	Public SignatureImage As System.Drawing.Image

End Class
