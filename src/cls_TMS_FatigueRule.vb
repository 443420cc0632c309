''' <summary>
''' Holds one fatigue rule's limits, scheme link and audit fields as public fields, with no
''' behaviour beyond its constructor.
''' </summary>
Public Class cls_TMS_FatigueRule
    Public ID As Long
    Public RuleNo As String
    Public TimePeriod As Double
    Public MaxWork As Double
    Public MaxLongHours As Double
    Public MinTotalRest As Double
    Public MinRestBlockLength As Double
    Public NightRestFlag As Integer
    Public MinConsecutiveDays As Integer
    Public EnteredByID As Long
    Public DateCreated As Date
    Public LastUpdated As Date
    Public LastUserID As Long
    Public FatigueSchemeID As Long
    Public HoursBeforeFirst As Decimal

    ''' <summary>
    ''' Gives RuleNo an empty string instead of Nothing; every other field keeps its type's default.
    ''' </summary>
    Public Sub New()
        RuleNo = ""
    End Sub
End Class
