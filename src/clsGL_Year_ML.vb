' Builds SQL text for the per-language name of a financial year in FMS_GL_Year_ML, keyed on the
' year's ID and the handler's current language. Both builders reject an empty name and return
' statement text for the caller to execute; they run nothing themselves.
Option Explicit On
Imports System
Imports System.Data.SqlClient


Public Class clsGL_Year_ML

#Region "GetSQL_Insert_FMS_GL_Year_ML"
    ''' <summary>
    ''' .ID must already be the parent FMS_GL_Year row's ID, so this runs after that row exists.
    ''' Nothing here checks for an existing row with the same year and language.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_GL_Year_ML(ByVal typFMS_GL_Year_ML As cls_FMS_GL_Year, ByVal typConnection As clsConnectionVars) As String
        Dim sCommand As String = ""
        Try
            ' With the return pre-set to "", the Exit Function on a blank Name gives the caller an
            ' empty command.
            GetSQL_Insert_FMS_GL_Year_ML = sCommand

            With typFMS_GL_Year_ML
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If
                sCommand = " INSERT INTO [FMS_GL_Year_ML] "
                sCommand = sCommand & " ( "
                sCommand = sCommand & "  [FMS_GL_YearID] "
                sCommand = sCommand & ", [Name] "
                sCommand = sCommand & ", [LanguageID] "
                sCommand = sCommand & " ) "

                sCommand = sCommand & " VALUES "
                sCommand = sCommand & " ( "
                sCommand = sCommand & "  " & .ID
                sCommand = sCommand & ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sCommand = sCommand & ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sCommand = sCommand & " ) "

            End With
        Catch ex As Exception
            ' An exception swaps the text for a LogCriticalError call naming this method, so the
            ' caller still gets an executable statement.
            sCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_FMS_GL_Year_ML = sCommand
    End Function
#End Region

#Region "GetSQL_Update_FMS_GL_Year_ML"
    Public Shared Function GetSQL_Update_FMS_GL_Year_ML(ByVal typFMS_GL_Year_ML As cls_FMS_GL_Year, ByVal typConnection As clsConnectionVars) As String
        Dim sCommand As String = ""
        Try
            GetSQL_Update_FMS_GL_Year_ML = sCommand
            With typFMS_GL_Year_ML
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If
                sCommand = " UPDATE [FMS_GL_Year_ML] "
                sCommand = sCommand & " SET "
                ' The year ID and language are set to the same values the WHERE matches, so in
                ' practice only [Name] changes.
                sCommand = sCommand & " [FMS_GL_YearID] = " & .ID & ", "
                sCommand = sCommand & " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & ", "
                sCommand = sCommand & " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " "

                sCommand = sCommand & " WHERE "
                sCommand = sCommand & " [FMS_GL_YearID] "
                sCommand = sCommand & " = "
                sCommand = sCommand & .ID
                ' Only the current language's row is updated; if none exists the statement affects
                ' no rows, and the insert builder is needed instead.
                sCommand = sCommand & " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End With
        Catch ex As Exception
            sCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_FMS_GL_Year_ML = sCommand
    End Function
#End Region
End Class
