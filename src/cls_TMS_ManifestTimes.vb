''' <summary>
''' Holds one TMS_ManifestTimes row as public fields; clsTMS_ManifestTimes fills, saves and deletes
''' it, and unset fields keep their type defaults.
''' </summary>
Public Class cls_TMS_ManifestTimes
    Public ID As Long
    Public ManifestID As Long
    Public TypeID As Long
    Public ConsignmentID As Long
    Public EstStartTime As Date
    Public EstEndTime As Date
    Public ActStartTime As Date
    Public ActEndTime As Date
    Public ActStartOdo As Integer
    Public ActEndOdo As Integer
    Public RowOrder As Integer

    Public Sub New()

    End Sub

End Class
