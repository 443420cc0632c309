' Holds one vehicle type's values as public fields, and the per-language SQL builders read its
' Code, Description and ID. Active defaults to Yes and CasualFlag to No, and the text fields start
' empty rather than Nothing.
Imports CentralHandlerLibrary

Public Class cls_TMS_VehicleType

  Public ID As Long
  Public Code As String = ""
  Public Description As String = ""
  Public Tyres As Integer
  Public Spares As Integer
  Public KGCapacity As Double
  Public CubicCapacity As Double
  Public ContainerCapacity As Double
  Public PreTripQuestionSetID As Long
  Public PrimeMoverFlag As Integer
  Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
  Public EnteredByID As Long
  Public EnteredDate As DateTime
  Public LastUserID As Long
  Public LastUpdated As DateTime
  Public AverageDistance As Double
  Public CasualFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
  Public CategoryID As Long

  Public ManifestStartQuSetID As Long
  Public ManifestCompleteQuSetID As Long

End Class
