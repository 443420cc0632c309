''' <summary>
''' Holds one trip plan record as public fields, with YesNoType flags defaulting to No and strings
''' defaulting to empty. PlanLines and ActualLines start as empty lists on every instance.
''' SaveTripPlanEstLines stamps this plan's ID onto each PlanLines entry before inserting it. It
''' also uses _DriverTimeZoneID to convert each line's times to UTC.
''' </summary>
Public Class cls_TMS_TripPlan
    Public ID As Long
    Public TripPlanNo As String = ""
    Public FromManifestID As Long
    Public ToManifestID As Long
    Public FromDepotID As Long
    Public ToDepotID As Long
    Public FleetID As Long
    Public DriverID As Long
    Public CasualName As String = ""
    Public CasualApprovedFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public RouteCodeID As Long
    Public TotalKM As Long
    Public EstDrivingTime As Double
    Public EstOtherTime As Double
    Public EstTotalTripTime As Double
    Public UseBFMFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public StatusID As Long
    Public TimeZoneID As Long
    Public EstStartDateTime As Date
    Public EstFinishDateTime As Date
    Public Notes As String = ""
    Public PrintedFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public CreatedByID As Long
    Public DateCreated As Date
    Public LastUserID As Long
    Public LastUpdated As Date
    Public QuestionSetID As Long

    Public PlanBreachFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public PlanCompBreachFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public ActualBreachFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public ActualCompBreachFlag As DBConnector.YesNoType = DBConnector.YesNoType.No

    Public FleetRego As String = ""
    Public FleetSleeperFlag As DBConnector.YesNoType = DBConnector.YesNoType.No

    Public MedLicenceOverrideFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public OverrideUserID As Long
    Public PlanLines As New List(Of cls_TMS_TripPlanEstLine)
    Public ActualLines As New List(Of cls_TMS_TripPlanActLine)

    ' the following are not part of the database but are added as they 
    ' are of use when adding/editing a trip plan
    Public _CasualDriver As Boolean
    Public _PreviousStatusID As Long
    Public _DriverTimeZoneID As Long
    Public _DestTimeZoneID As Long
End Class
