' Defines the synchronised record for one FMS_BAS_Calendar row. The cls_Sync attributes mark which
' fields are synchronised and which ID fields are resolved through GUID lookups against their
' related tables; fields marked Sync:=False are left out of synchronisation.
Imports icsSync

<cls_Sync.Table("FMS_BAS_Calendar", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_FMS_BAS_Calendar
    Inherits cls_Sync

    'Populated by Sql
    <cls_Sync.Field(Sync:=False)> Public ID As Long
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_BAS_Year", GUIDLookup:=True, GUIDLookupTable:="FMS_BAS_Year")> Public YearID As Long
    <cls_Sync.Field(Sync:=True)> Public BASPeriod As String = ""
    <cls_Sync.Field(Sync:=True)> Public PeriodStartDate As DateTime
    <cls_Sync.Field(Sync:=True)> Public PeriodEndDate As DateTime
    <cls_Sync.Field(Sync:=True)> Public PeriodName As String = ""
    <cls_Sync.Field(Sync:=True)> Public PeriodShortName As String = ""
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.BAS_PERIOD_STATUS")> Public PeriodStatusID As Long
    <cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public LastUpdateUserID As Long
    <cls_Sync.Field(Sync:=True)> Public LastUpdated As DateTime


    ''' <summary>
    ''' Marked Sync:=False, so it is excluded from synchronisation and kept apart from
    ''' PeriodEndDate.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public _PeriodEndDate_PreviousValue As DateTime

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_BAS_Calendar
        Dim typReturn As New cls_FMS_BAS_Calendar
        Try
            ' MemberwiseClone makes a shallow copy. Every field declared here is a value type or a
            ' string, so changing one of them on the copy leaves the original unchanged. If
            ' cloning throws, the fresh default instance is returned.
            typReturn = CType(MemberwiseClone(), cls_FMS_BAS_Calendar)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return typReturn
    End Function

End Class
