' Describes a general ledger year as a sync-enabled record, with a child array holding its
' calendar periods. Clone copies the year and gives the copy its own period array, so the array is
' not shared with the original.
Imports System.Reflection
Imports icsSync
Imports icsSync.cls_Sync

<Table("FMS_GL_Year", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_FMS_GL_Year
    Inherits cls_Sync

    <Field(sync:=False)> Public ID As Long
    <Field(sync:=True)> Public Name As String = ""
    <Field(sync:=True)> Public StartDate As Date
    <Field(sync:=True)> Public EndDate As Date
    <Field(sync:=True)> Public NoOfPeriods As Integer
    <Field(sync:=True)> Public LastUpdated As Date
    ''' <summary>
    ''' The year's status is looked up by GUID against the GL_PERIOD_STATUS parameter rows.
    ''' </summary>
    <Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.GL_PERIOD_STATUS")> Public StatusID As Long
    <Field(sync:=True)> Public UseThaiYear As DBConnector.YesNoType = DBConnector.YesNoType.No


    '--------------------------------------------
    'Child Data / back lookup data
    <Field(sync:=False)> Public _GL_Calendar() As cls_FMS_GL_Calendar


    '------------------------------------------
    <Field(sync:=False)> Public _EndDate_PreviousValue As Date

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Year
        ' If cloning throws, the error is reported and this blank instance is returned.
        Dim typResult As New cls_FMS_GL_Year
        Try
            typResult = DirectCast(MemberwiseClone(), cls_FMS_GL_Year)

            With typResult
                If Not IsNothing(_GL_Calendar) Then
                    ' Array.Clone makes a new array that holds the same calendar objects. Swapping
                    ' an element affects only the copy, but editing a period's fields changes
                    ' both.
                    ._GL_Calendar = DirectCast(_GL_Calendar.Clone, cls_FMS_GL_Calendar())
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult

    End Function

End Class
