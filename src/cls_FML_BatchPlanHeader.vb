' Holds one FML_BatchPlanHeader row: the master batch and batch card it plans, the start and due
' dates used, two Integer options, who scheduled and last updated it and when, and a master batch
' number.
Imports DBConnector.DBCommon

Public Class cls_FML_BatchPlanHeader

#Region " Declarations "
    Public ID As Long
    Public TopMostMasterBatchID As Long
    Public MasterBatchID As Long
    Public BatchCardID As Long
    Public UsingStartDate As Date
    Public UsingDueDate As Date
    Public UsingStartASAP As Integer
    Public UsingHaveReadyBy As Integer
    Public DateScheduleRun As Date
    Public ScheduledByUserID As Long
    Public DateScheduleUpdated As Date
    Public UpdatedByUserID As Long
    Public _TopMostMasterBatchNumber As String
#End Region
#Region " Constructor "
#End Region


End Class
