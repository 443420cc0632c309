' Builds SQL text that saves a calendar period's name and short name into FMS_GL_Calendar_ML, one
' row per calendar ID and language. Both builders take the period object and the connection
' variables, check the two name fields, and return a statement string for the caller to run; they
' execute nothing themselves. The language written and matched is always the handler's
' CurrentLanguageID, so one call saves only the text for the language active at that moment.
Option Explicit On
Imports System
Imports System.Data.SqlClient

Public Class clsGL_Calendar_ML

#Region "GetSQL_Insert_FMS_GL_Calendar_ML"
    ''' <summary>
    ''' .ID must already hold the parent calendar row's ID, since it is written as
    ''' [FMS_GL_CalendarID] and, with the current language, keys the row.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_GL_Calendar_ML(ByVal typFMS_GL_Calendar_ML As cls_FMS_GL_Calendar, ByVal typConnection As clsConnectionVars) As String
        Dim sCommand As String = ""
        Try
            ' The return value is set to the empty string before validation, so an Exit Function
            ' on a failed check hands the caller "" rather than a partial statement.
            GetSQL_Insert_FMS_GL_Calendar_ML = sCommand

            With typFMS_GL_Calendar_ML
                If .PeriodName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[PeriodName] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If
                If .PeriodShortName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[PeriodShortName] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If
                sCommand = " INSERT INTO [FMS_GL_Calendar_ML] "
                sCommand = sCommand & " ( "
                sCommand = sCommand & "  [FMS_GL_CalendarID] "
                sCommand = sCommand & ", [PeriodName] "
                sCommand = sCommand & ", [PeriodShortName] "
                sCommand = sCommand & ", [LanguageID] "
                sCommand = sCommand & " ) "

                sCommand = sCommand & " VALUES "
                sCommand = sCommand & " ( "
                sCommand = sCommand & "  " & .ID
                ' Both text fields go through the connector's Str2SQL, while the numeric ID and
                ' language values are concatenated as they are.
                sCommand = sCommand & ", " & typConnection.dbcConnector.Str2SQL(.PeriodName)
                sCommand = sCommand & ", " & typConnection.dbcConnector.Str2SQL(.PeriodShortName)
                sCommand = sCommand & ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sCommand = sCommand & " ) "

            End With
        Catch ex As Exception
            ' On any exception the built text is replaced by a call to the LogCriticalError
            ' procedure carrying this method's name, so the caller still receives something it can
            ' execute.
            sCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_FMS_GL_Calendar_ML = sCommand
    End Function
#End Region

#Region "GetSQL_Update_FMS_GL_Calendar_ML"
    Public Shared Function GetSQL_Update_FMS_GL_Calendar_ML(ByVal typFMS_GL_Calendar_ML As cls_FMS_GL_Calendar, ByVal typConnection As clsConnectionVars) As String
        Dim sCommand As String = ""
        Try
            GetSQL_Update_FMS_GL_Calendar_ML = sCommand
            With typFMS_GL_Calendar_ML
                If .PeriodName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[PeriodName] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If
                If .PeriodShortName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[PeriodShortName] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If
                sCommand = " UPDATE [FMS_GL_Calendar_ML] "
                sCommand = sCommand & " SET "
                ' The key columns are set to the same values the WHERE clause matches on, so in
                ' practice only the two name columns change.
                sCommand = sCommand & " [FMS_GL_CalendarID] = " & .ID & ", "
                sCommand = sCommand & " [PeriodName] = " & typConnection.dbcConnector.Str2SQL(.PeriodName) & ", "
                sCommand = sCommand & " [PeriodShortName] = " & typConnection.dbcConnector.Str2SQL(.PeriodShortName) & ", "
                sCommand = sCommand & " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " "

                sCommand = sCommand & " WHERE "
                sCommand = sCommand & " [FMS_GL_CalendarID] "
                sCommand = sCommand & " = "
                ' Only the current language's row is touched; if no such row exists the UPDATE
                ' affects nothing, and the insert builder is needed for that language instead.
                sCommand = sCommand & .ID & " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End With
        Catch ex As Exception
            sCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_FMS_GL_Calendar_ML = sCommand
    End Function
#End Region
End Class
