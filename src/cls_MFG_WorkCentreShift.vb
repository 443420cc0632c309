' Loads and saves the shift rows of a manufacturing work centre, and holds plain data classes for
' work-centre shifts, bins and user links. PopulateWorkCentreShifts reads MFG_WorkCentreShift
' joined to Shift, ordered by a computed report start time. It rebuilds the work centre's
' PreferredShifts list row by row through Populate_MFG_WorkCentreShift. SaveWorkCentreShifts goes
' the other way: it deletes every shift row of the work centre and re-inserts the list. It calls
' ExecTransaction without beginning, committing or rolling back a transaction itself, so those
' steps are left to the caller. The GetSQL_ methods only build SQL text; execution goes through
' the connector in clsConnectionVars.
Option Explicit On

Imports System.Data.OleDb
Imports ICS_Enums
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsWorkCentreShift
    ''' <summary>
    ''' Replace-all save: one DELETE for the work centre, then one INSERT per PreferredShifts entry.
    ''' It stops at the first failed insert and returns False, and earlier statements are not undone
    ''' here. An empty list leaves only the delete, whose result is returned. An exception is
    ''' reported and gives False.
    ''' </summary>
    Public Shared Function SaveWorkCentreShifts(ByVal typWorkCentre As cls_MFG_WorkCentre, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            'Delete all rows for this WorkCentre
            Dim sSQL As String = ""
            sSQL = GetSQL_Delete_MFG_WorkCentreShift(typWorkCentre.ID, typConnection)
            Dim bDoneOK As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bDoneOK = False Then
                Return False
            End If

            For lCount As Integer = 0 To typWorkCentre.PreferredShifts.Count - 1
                ' Copying the ID before the INSERT is built makes each row's WorkCentreID match
                ' typWorkCentre.ID whatever the shift held before. This changes the caller's
                ' objects.
                typWorkCentre.PreferredShifts(lCount).WorkCentreID = typWorkCentre.ID
                sSQL = GetSQL_Insert_MFG_WorkCentreShift(typWorkCentre.PreferredShifts(lCount), typConnection)
                bDoneOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bDoneOK = False Then
                    Exit For
                End If

            Next
            ' True here only if the delete and every insert succeeded.
            Return bDoneOK

        Catch except As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Public Shared Function PopulateWorkCentreShifts(ByVal typWorkCentre As cls_MFG_WorkCentre, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            'Populate the MFG_WorkCentreShift records
            Dim dbcConnector As iDatabaseInterface = typConnection.dbcConnector
            Dim err As Handler = typConnection.chlHandler
            Dim sSQL As String = ""
            Dim dsData As DataSet
            Dim sCondition As String = ""
            ' ORDER BY uses the ShiftReportStartTime alias from the SELECT list, which SQL Server
            ' accepts in ORDER BY.
            sCondition = " WHERE [WorkCentreID] = " & typWorkCentre.ID
            sCondition += " ORDER BY ShiftReportStartTime"
            sSQL = GetSQL_MFG_WorkCentreShift(typConnection, sCondition)
            dsData = dbcConnector.GetDataSet(sSQL)
            ' The list is cleared before the result is checked. A connector error therefore leaves
            ' the work centre with an empty list and returns False, while an empty result leaves
            ' it empty and returns True.
            typWorkCentre.PreferredShifts.Clear()
            Select Case dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.True
                    'Ok
                Case TrueFalseErrorType.Error
                    err.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select
            ' Each row index is handed to Populate_MFG_WorkCentreShift, which re-checks the whole
            ' dataset for emptiness on every call before reading that row.
            For lCount As Integer = 0 To dsData.Tables(0).Rows.Count - 1
                Dim typWorkCentreShift As cls_MFG_WorkCentreShift = Populate_MFG_WorkCentreShift(typConnection, dsData, lCount)
                typWorkCentre.PreferredShifts.Add(typWorkCentreShift)

            Next

            Return True

        Catch except As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the single row at index lRow, which defaults to the first row. An empty or error
    ''' dataset returns a default object with every field zero. A row index past the end or a DBNull
    ''' in a cast throws, is caught, and the partly filled object is returned. ShiftReportStartTime
    ''' is selected but not read here.
    ''' </summary>
    Public Shared Function Populate_MFG_WorkCentreShift(ByVal typConnection As clsConnectionVars, ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_MFG_WorkCentreShift
        Dim typMFG_WorkCentreShift As New cls_MFG_WorkCentreShift
        Try
            Dim dbcConnector As iDatabaseInterface = typConnection.dbcConnector
            Dim err As Handler = typConnection.chlHandler

            Select Case dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    Exit Try
                Case TrueFalseErrorType.Error
                    err.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select

            With dtsDataset.Tables(0).Rows(lRow)
                typMFG_WorkCentreShift.ID = CLng(.Item("ID"))
                typMFG_WorkCentreShift.WorkCentreID = CLng(.Item("WorkCentreID"))
                typMFG_WorkCentreShift.ShiftID = CLng(.Item("ShiftID"))
                typMFG_WorkCentreShift.Preference = CInt(.Item("Preference"))
                typMFG_WorkCentreShift.SupervisorID = CLng(.Item("SupervisorID"))
                typMFG_WorkCentreShift.QualityCheckUser = CLng(.Item("QualityCheckUser"))
            End With

        Catch except As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return typMFG_WorkCentreShift
    End Function

    ''' <summary>
    ''' Executes the UPDATE directly with ExecSQL, outside any transaction, and reports the
    ''' connector's exception on failure without clearing it.
    ''' </summary>
    Public Shared Function UpdateMFG_WorkCentreShift(ByVal typMFG_WorkCentreShift As cls_MFG_WorkCentreShift, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_MFG_WorkCentreShift(typMFG_WorkCentreShift, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch except As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Same pattern as the update: ExecSQL, no transaction, report on failure.
    ''' </summary>
    Public Shared Function InsertMFG_WorkCentreShift(ByVal typMFG_WorkCentreShift As cls_MFG_WorkCentreShift, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_MFG_WorkCentreShift(typMFG_WorkCentreShift, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch except As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the stored ID never comes from the object. For
    ''' example, WorkCentreID 7, ShiftID 2, Preference 1, SupervisorID 15 and QualityCheckUser 0
    ''' give "VALUES  (  7, 2, 1, 15, 0 )".
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_WorkCentreShift(ByVal typMFG_WorkCentreShift As cls_MFG_WorkCentreShift, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typMFG_WorkCentreShift
                sSQL = " INSERT INTO [MFG_WorkCentreShift] "
                sSQL += " ( "
                sSQL += "  [WorkCentreID] "
                sSQL += ", [ShiftID] "
                sSQL += ", [Preference] "
                sSQL += ", [SupervisorID] "
                sSQL += ", [QualityCheckUser] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .WorkCentreID
                sSQL += ", " & .ShiftID
                sSQL += ", " & .Preference
                sSQL += ", " & .SupervisorID
                sSQL += ", " & .QualityCheckUser
                sSQL += " ) "
            End With

        Catch except As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites all five data columns of the row whose ID matches the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_WorkCentreShift(ByVal typMFG_WorkCentreShift As cls_MFG_WorkCentreShift, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typMFG_WorkCentreShift
                sSQL = " UPDATE [MFG_WorkCentreShift] "
                sSQL += " SET "
                sSQL += "  [WorkCentreID] = " & .WorkCentreID
                sSQL += ", [ShiftID] = " & .ShiftID
                sSQL += ", [Preference] = " & .Preference
                sSQL += ", [SupervisorID] = " & .SupervisorID
                sSQL += ", [QualityCheckUser] = " & .QualityCheckUser
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With

        Catch except As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Takes a work centre ID, not a shift ID, so it removes every shift row of that work centre at
    ''' once; SaveWorkCentreShifts depends on this before re-inserting.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_WorkCentreShift(ByVal lWorkCentreID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [MFG_WorkCentreShift] "
            sSQL += " WHERE "
            sSQL += " [WorkCentreID] = " & lWorkCentreID

        Catch except As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' ID is qualified with the table name because Shift also has an ID column, as the join
    ''' condition shows.
    ''' </summary>
    Public Shared Function GetSQL_MFG_WorkCentreShift(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  MFG_WorkCentreShift.[ID] "
            sSQL += ", [WorkCentreID] "
            sSQL += ", [ShiftID] "
            sSQL += ", [Preference] "
            sSQL += ", [SupervisorID] "
            sSQL += ", [QualityCheckUser] "
            ' StartTime is cast to DATETIME and converted with style 8 to an hh:mi:ss string.
            ' Casting that back gives the same clock time on the base date, and DATEADD then adds
            ' 1 - ReportingDateAdjust days. For example, a 22:00 start with adjust 1 stays on the
            ' base date, while adjust 0 moves it one day later. Shifts with adjust 0 therefore
            ' sort after all shifts with adjust 1, whatever their clock times.
            sSQL += ", DATEADD(d,1-Shift.ReportingDateAdjust,CAST(CONVERT(VARCHAR(13),CAST([StartTime] AS DATETIME),8) AS DATETIME)) AS ShiftReportStartTime"
            sSQL += " FROM [MFG_WorkCentreShift] "
            ' LEFT JOIN keeps shift rows whose ShiftID has no Shift match; their computed start
            ' time is NULL, which SQL Server sorts first in ascending order.
            sSQL += " LEFT JOIN Shift ON Shift.ID = ShiftID "
            sSQL += sCondition

        Catch except As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns only the first row matching the clause, or a default object when none match or an
    ''' error occurs.
    ''' </summary>
    Public Shared Function GetMFG_WorkCentreShift(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_MFG_WorkCentreShift
        Dim typReturn As New cls_MFG_WorkCentreShift
        Try
            Dim sSQL As String = ""
            Dim dsData As DataSet
            sSQL = GetSQL_MFG_WorkCentreShift(typConnection, sSearchClause)
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)
            typReturn = Populate_MFG_WorkCentreShift(typConnection, dsData)

        Catch except As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

End Class

Public Class cls_MFG_WorkCentreBins
    Public ID As Long
    Public WorkCentreID As Long
    Public WarehouseID As Long
    Public Ranking As Integer
    Public BinLocationFromID As Long
    Public BinLocationToID As Long

    Public _WorkCentreCode As String
    Public _WarehouseCode As String
    Public _BinLocationFromCode As String
    Public _BinLocationToCode As String

    Public Sub New()
    End Sub
End Class
''' <summary>
''' Mirrors the stored columns of MFG_WorkCentreShift; the computed ShiftReportStartTime has no
''' field, so it affects only load order.
''' </summary>
Public Class cls_MFG_WorkCentreShift
    Public ID As Long
    Public WorkCentreID As Long
    Public ShiftID As Long
    Public Preference As Integer
    Public SupervisorID As Long
    Public QualityCheckUser As Long

    Public Sub New()
    End Sub
End Class

''' <summary>
''' The flags are Short, and Active starts at 1 while AllowViewJobs and AllowCompleteJobs start at
''' 0.
''' </summary>
Public Class cls_UserWorkCentre
    Public ID As Long
    Public UserID As Long
    Public WorkCentreID As Long
    Public AllowViewJobs As Short
    Public AllowCompleteJobs As Short
    Public Active As Short = 1
    Public Sub New()

    End Sub
End Class
