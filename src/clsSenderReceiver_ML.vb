' Builds and runs SQL for the per-language rows of SenderReceiver_ML, each keyed by a
' sender/receiver ID plus the connection's current language ID. Update_SenderReceiver_ML is the
' entry point. It calls IsExist_SenderReceiver_ML, which runs the SELECT from
' GetSQL_SenderReceiver_ML, then picks the UPDATE or INSERT text and executes it as a transaction.
' The SQL builders return text instead of running it. On an exception they report through
' Err_Handler and return a LogCriticalError call in place of the statement. The language ID is
' read from typConnection at build time, so the existence check and the write must run under the
' same current language.
Option Strict Off
Option Explicit On

Imports CentralHandlerLibrary
Imports DBConnector

'-----------------------------------------------------------------------------------------------------------------------------------------------------------
Public Class clsSenderReceiver_ML

    ''' <summary>
    ''' Builds the INSERT for one language row. The eight text fields go through
    ''' dbcConnector.Str2SQL, while the sender/receiver's ID and the current language ID are
    ''' appended as bare numbers. The table's own [ID] column is not listed, so it is not supplied
    ''' here. Example: ID 42 under language 1 ends the VALUES list with ', 42, 1 )'.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SenderReceiver_ML(ByVal typSenderReceiver As cls_SenderReceiver, _
                                ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim typSenderReceiver_loc As cls_SenderReceiver
        Try
            typSenderReceiver_loc = typSenderReceiver
            With typSenderReceiver_loc
                sSQL = " INSERT INTO [SenderReceiver_ML] "

                sSQL += " ( "
                sSQL += "  [Code] "
                sSQL += ", [Name] "
                sSQL += ", [ContactPerson] "
                sSQL += ", [Notes] "
                sSQL += ", [UserDef1] "
                sSQL += ", [UserDef2] "
                sSQL += ", [UserDef3] "
                sSQL += ", [UserDef4] "
                sSQL += ", [SenderReceiverID] "
                sSQL += ", [LanguageID] "
                sSQL += " ) "

                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL += ", " & .ID
                sSQL += ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sSQL += " ) "

            End With
        Catch ex As Exception
            ' On failure the caller still gets text it can run: EXEC LogCriticalError with this
            ' method's name, instead of a partial INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            ' Clears only the local reference; the object passed in by the caller is untouched.
            typSenderReceiver_loc = Nothing
        End Try

        Return sSQL

    End Function
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_SenderReceiver_ML(ByVal typSenderReceiver As cls_SenderReceiver, _
                                ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim typSenderReceiver_loc As cls_SenderReceiver

        Try
            typSenderReceiver_loc = typSenderReceiver
            With typSenderReceiver_loc
                ' Rewrites the same eight text columns for the row matching this ID and the
                ' current language; the two key columns themselves are never changed.
                sSQL = " UPDATE [SenderReceiver_ML] "
                sSQL += " SET "
                sSQL += " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
                sSQL += " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & ", "
                sSQL += " [ContactPerson] = " & typConnection.dbcConnector.Str2SQL(.ContactPerson) & ", "
                sSQL += " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
                sSQL += " [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1) & ", "
                sSQL += " [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2) & ", "
                sSQL += " [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3) & ", "
                ' This is the last SET item, so it ends with a space rather than a comma; a column
                ' added after it needs the comma added here.
                sSQL += " [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4) & " "

                sSQL += " WHERE "
                ' Both key parts must match, so only the row for the current language is changed
                ' and rows for other languages are left as they are.
                sSQL += " [SenderReceiverID] = " & .ID
                sSQL += " AND "
                sSQL += " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            typSenderReceiver_loc = Nothing
        End Try

        Return sSQL

    End Function
    '------------------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_SenderReceiver_ML(ByVal sCondition As String, _
                                     ByVal typConnection As clsConnectionVars) _
                                     As String
        Dim sSQL As String = ""
        Try
            ' The column list has a fixed order, and sCondition is appended verbatim. The caller
            ' must therefore supply the leading WHERE, and an empty condition selects every row.
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [Code] "
            sSQL += ", [Name] "
            sSQL += ", [ContactPerson] "
            sSQL += ", [Notes] "
            sSQL += ", [UserDef1] "
            sSQL += ", [UserDef2] "
            sSQL += ", [UserDef3] "
            sSQL += ", [UserDef4] "
            sSQL += ", [SenderReceiverID] "
            sSQL += ", [LanguageID] "
            sSQL += " FROM [SenderReceiver_ML] "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function Update_SenderReceiver_ML(ByVal typSenderReceiver As cls_SenderReceiver, _
                                     ByVal typConnection As clsConnectionVars) _
                                     As Boolean
        ' Returns False unless the chosen statement executes; both failure paths report through
        ' Err_Handler.
        Dim bReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""

            ' If the existence check hits an error it returns False, so control falls through to
            ' the INSERT path.
            If (clsSenderReceiver_ML.IsExist_SenderReceiver_ML(typSenderReceiver.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection)) Then

                sSQL = clsSenderReceiver_ML.GetSQL_Update_SenderReceiver_ML(typSenderReceiver, typConnection)

            Else
                sSQL = clsSenderReceiver_ML.GetSQL_Insert_SenderReceiver_ML(typSenderReceiver, typConnection)
            End If

            ' If a builder hit an exception, sSQL holds the LogCriticalError call, and that is
            ' what gets executed here.
            If (typConnection.dbcConnector.ExecTransaction(sSQL)) Then
                bReturnValue = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function IsExist_SenderReceiver_ML(lSenderReceiverID As Long, _
                                    iLanguageID As Integer, _
                                    ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dtsDataSet As DataSet

            ' Example: ID 42 and language 1 give the condition ' WHERE [SenderReceiverID] = 42 AND
            ' [LanguageID] = 1'.
            sSQL = GetSQL_SenderReceiver_ML(" WHERE [SenderReceiverID] = " & lSenderReceiverID & " AND [LanguageID] = " & iLanguageID, typConnection)
            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty answers with three states, so the mapping is inverted. Not empty
            ' (False) means a row exists and returns True, and empty (True) returns False. Error
            ' is reported and treated as not existing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception or a result value not matched above; both count as not
        ' existing.
        Return False

    End Function
End Class
