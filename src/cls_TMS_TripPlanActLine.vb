''' <summary>
''' Holds one actual trip-plan line. CompliesFlag and CompCompliesFlag start at -1, not 0, and it
''' adds Odometer and PreTripAnswerID beyond the estimated line's fields.
''' </summary>
Public Class cls_TMS_TripPlanActLine
    Public ID As Long
    Public TripPlanID As Long
    Public LineTime As Date
    Public Location As String = ""
    Public BreakTypeID As Long
    Public BreakLength As Double
    Public CompliesFlag As Integer = -1
    Public CompCompliesFlag As Integer = -1
    Public Odometer As Integer
    Public ReasonID As Long
    Public Notes As String = ""
    Public RuleID As Long                       'Tag ActBreachLine to Rule
    Public BreachTime As Date                   'Time to display in alerts grid
    Public PreTripAnswerID As Long

    Public _DispLineDate As Date
    Public _DispLineTime As Date
End Class
