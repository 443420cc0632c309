''' <summary>
''' Holds one estimated trip-plan line as filled by Populate_TMS_TripPlanEstLine. Its underscore
''' date fields are read from the query but never written by the insert or update SQL.
''' </summary>
Public Class cls_TMS_TripPlanEstLine
    Public ID As Long
    Public LineTime As Date
    Public Location As String = ""
    Public BreakTypeID As Long
    Public BreakLength As Double
    Public CompliesFlag As Integer
    Public CompCompliesFlag As Integer
    Public ReasonID As Long
    Public Notes As String = ""
    Public TripPlanID As Long
    Public RuleID As Long                       'Tag ActBreachLine to Rule
    Public BreachTime As Date                   'Time to display in alerts grid

    Public _DispLineDate As Date
    Public _DispLineTime As Date
    Public _EndRestTime As Date
End Class
