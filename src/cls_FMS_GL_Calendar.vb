' Describes one period of a general ledger year as a sync-enabled record. The Table and Field
' attributes give the table name, a per-field sync flag and, for the ID columns, GUID lookup
' settings that name the related table and class. Clone returns a shallow member-by-member copy.
Imports System.Reflection
Imports icsSync
Imports icsSync.cls_Sync

<Table("FMS_GL_Calendar", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_FMS_GL_Calendar
    Inherits cls_Sync

    ''' <summary>
    ''' This is the local row key and is marked as not synced, unlike the data columns.
    ''' </summary>
    <Field(sync:=False)> Public ID As Long
    ''' <summary>
    ''' This is the parent year's ID, looked up by GUID against the FMS_GL_Year table.
    ''' </summary>
    <Field(sync:=True, DependantClass:="DBStructure.cls_FMS_GL_Year", GUIDLookup:=True, GUIDLookupTable:="FMS_GL_Year")> Public YearID As Long
    <Field(sync:=True)> Public GLPeriod As String = ""
    <Field(sync:=True)> Public PeriodStartDate As Date
    <Field(sync:=True)> Public PeriodEndDate As Date
    <Field(sync:=True)> Public PeriodName As String = ""
    <Field(sync:=True)> Public PeriodShortName As String = ""
    ''' <summary>
    ''' This status and each one below it are looked up by GUID against the GL_PERIOD_STATUS
    ''' parameter rows.
    ''' </summary>
    <Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.GL_PERIOD_STATUS")> Public PeriodStatusID As Long
    <Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.GL_PERIOD_STATUS")> Public DebtorsReceiptsStatusID As Long
    <Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.GL_PERIOD_STATUS")> Public DebtorsInvoicingStatusID As Long
    <Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.GL_PERIOD_STATUS")> Public CreditorsInvoicesStatusID As Long
    <Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.GL_PERIOD_STATUS")> Public CreditorsPaymentsStatusID As Long
    <Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.GL_PERIOD_STATUS")> Public CreditorStatusID As Long
    <Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.GL_PERIOD_STATUS")> Public DebtorStatusID As Long

    '------------------------------------------------
    <Field(sync:=False)> Public _PeriodEndDate_PreviousValue As Date

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Calendar
        ' If MemberwiseClone throws, the error is reported and this blank instance is returned.
        Dim typResult As New cls_FMS_GL_Calendar
        Try
            ' All fields here are value types or immutable strings, so the copy shares no mutable
            ' state with the original.
            typResult = DirectCast(MemberwiseClone(), cls_FMS_GL_Calendar)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult

    End Function

End Class
