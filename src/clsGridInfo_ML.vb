' Builds T-SQL text for the GridInfo_ML table, which holds one header text and column width per
' grid-info ID and language, and runs an insert-or-update for the current language. The GetSQL_
' functions only assemble strings. Update_GridInfo_ML asks IsExist_GridInfo_ML whether a row
' exists, picks the update or insert text, and runs it through ExecTransaction. On an exception,
' each builder reports it and returns an EXEC LogCriticalError call naming the method, so the
' caller executes that instead.
Option Strict On
Option Explicit On

Public Class clsGridInfo_ML

#Region "Create"
    ''' <summary>
    ''' The language is not taken from typGridInfo but from the connection's current language. The
    ''' header text goes through Str2SQL, while the ID and width are concatenated as plain numbers.
    ''' </summary>
    Public Shared Function GetSQL_Insert_GridInfo_ML(typGridInfo As cls_GridInfo, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typGridInfo

                sSQL = " INSERT INTO [GridInfo_ML] "
                sSQL += " ( "

                sSQL += "  [GridInfoID] "
                sSQL += ", [LanguageID] "
                sSQL += ", [HeaderText] "
                sSQL += ", [ColWidth] "

                sSQL += " ) "

                sSQL += " VALUES "

                sSQL += " ( "

                ' For ID 12, language 2 and ColWidth 150, the values become "  12, 2, " followed
                ' by the Str2SQL result and ", 150".
                sSQL += "  " & .ID & ""
                sSQL += ", " & typConnection.chlHandler.Language.CurrentLanguageID & ""
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.HeaderText)
                sSQL += ", " & .ColWidth & ""

                sSQL += " ) "

            End With

        Catch ex As Exception
            ' The fallback text replaces any partly built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Only HeaderText and ColWidth really change: GridInfoID and LanguageID are set to the same
    ''' values the WHERE clause matches on.
    ''' </summary>
    Public Shared Function GetSQL_Update_GridInfo_ML(typGridInfo As cls_GridInfo, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typGridInfo

                sSQL = " UPDATE [GridInfo_ML] "
                sSQL += " SET "

                sSQL += " [GridInfoID] = " & .ID & ", "
                sSQL += " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ", "
                sSQL += " [HeaderText] = " & typConnection.dbcConnector.Str2SQL(.HeaderText) & ", "
                sSQL += " [ColWidth] = " & .ColWidth & " "

                sSQL += " WHERE "
                sSQL += " [GridInfoID] "
                sSQL += " = "
                sSQL += CStr(.ID)
                ' The language filter limits the update to the current language's row, so the
                ' other languages' texts stay as they are.
                sSQL += " AND LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
#End Region

#Region "Delete"
    Public Shared Function GetSQL_Delete_GridInfo_ML(typGridInfo_ML As cls_GridInfo, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [GridInfo_ML] "

            sSQL += " WHERE "

            ' There is no LanguageID filter, so this removes the row for every language of this
            ' grid-info ID.
            sSQL += " [GridInfoID] = " & typGridInfo_ML.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Deletes the language rows of every GridInfo entry whose Name matches, through a subquery on
    ''' GridInfo. Run it before removing those GridInfo rows, or the subquery finds nothing.
    ''' </summary>
    Public Shared Function GetSQL_Delete_GridInfoAll_ML(sGridName As String, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [GridInfo_ML] "

            sSQL += " WHERE [GridInfoID] IN ( "
            sSQL += " SELECT [ID] FROM [GridInfo] "
            sSQL += " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sGridName) & " ) "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
#End Region

#Region "Load"

    ''' <summary>
    ''' With no condition, the query reads every row of the table.
    ''' </summary>
    Public Shared Function GetSQL_GridInfo_ML(typConnection As clsConnectionVars, Optional sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL += "  [ID] "

            sSQL += ", [GridInfoID] "
            sSQL += ", [LanguageID] "
            sSQL += ", [HeaderText] "
            sSQL += ", [ColWidth] "

            sSQL += " FROM [GridInfo_ML] "

            ' The condition is appended verbatim, so it must begin with a space and its own
            ' keyword, as in " WHERE [GridInfoID] = 5".
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
#End Region

#Region "Handle Data"
    ''' <summary>
    ''' Returns True only when the chosen statement runs without failing. A failed run is reported
    ''' with the connector's last exception and returns False.
    ''' </summary>
    Public Shared Function Update_GridInfo_ML(typGridInfo As cls_GridInfo, typConnection As clsConnectionVars) As Boolean

        Dim bolRet As Boolean = False
        Try

            Dim sSQL As String = ""

            ' When the existence check fails, it also returns False, so an error there leads to an
            ' insert attempt.
            If IsExist_GridInfo_ML(typGridInfo.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
                sSQL = GetSQL_Update_GridInfo_ML(typGridInfo, typConnection)
            Else
                sSQL = GetSQL_Insert_GridInfo_ML(typGridInfo, typConnection)
            End If

            If typConnection.dbcConnector.ExecTransaction(sSQL) Then
                bolRet = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolRet

    End Function
#End Region

#Region "Check Data"
    ''' <summary>
    ''' Returns True when a row exists for this grid-info ID and language. Any error or exception
    ''' yields False after it is reported.
    ''' </summary>
    Public Shared Function IsExist_GridInfo_ML(lGridInfoID As Long, iLanguageID As Integer, typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_GridInfo_ML(typConnection, " WHERE [GridInfoID] = " & lGridInfoID & " AND [LanguageID] = " & iLanguageID)

            Dim xdtData As DataSet
            xdtData = typConnection.dbcConnector.GetDataSet(sSQL)

            ' The Error member reports the connector's exception and returns False. The zero case
            ' returns True, so the row counts as present. A True result returns False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(xdtData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case 0
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached after an exception, or when the result matches none of the three cases.
        Return False

    End Function
#End Region

End Class
