''' <summary>
''' Builds and runs SQL for the FML_FormulaHistory table, whose rows record a LogWhen time, an
''' Action, a UserID and a FormulaID. The GetSQL_* builders produce statement text, with LogWhen
''' converted through dbcConnector.Date2SQL. The read path goes from a condition through
''' GetSQL_FML_FormulaHistory and GetDataSet into Populate_FML_FormulaHistory, which maps one row
''' onto a cls_FML_FormulaHistory. Errors go to typConnection.chlHandler and are not rethrown, so
''' each function still returns a value.
''' </summary>
Public Class clsFormulaHistory

    ''' <summary>
    ''' Maps row lRow of the first table. An empty DataSet leaves the new object at its defaults,
    ''' and an Error state is reported through the connector's stored exception.
    ''' </summary>
    Public Shared Function Populate_FML_FormulaHistory(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_FormulaHistory
        Dim typFML_FormulaHistory As New cls_FML_FormulaHistory
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typFML_FormulaHistory.ID = .Item("ID")
                        ' LogWhen is the only column checked for DBNull; when it is NULL the
                        ' object keeps its default LogWhen, while the other columns are assigned
                        ' directly.
                        If Not (IsDBNull(.Item("LogWhen"))) Then
                            typFML_FormulaHistory.LogWhen = .Item("LogWhen")
                        End If
                        typFML_FormulaHistory.Action = .Item("Action")
                        typFML_FormulaHistory.UserID = .Item("UserID")
                        typFML_FormulaHistory.FormulaID = .Item("FormulaID")
                    End With
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_FormulaHistory
    End Function

    ''' <summary>
    ''' Builds the INSERT from LogWhen, Action, UserID and FormulaID; the object's ID is not part of
    ''' the statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_FormulaHistory(ByVal typFML_FormulaHistory As cls_FML_FormulaHistory, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFML_FormulaHistory

                sSQL = " INSERT INTO [FML_FormulaHistory] "
                sSQL &= " ( "
                sSQL &= "  [LogWhen] "
                sSQL &= ", [Action] "
                sSQL &= ", [UserID] "
                sSQL &= ", [FormulaID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Date2SQL produces the SQL form of LogWhen, so the date is not concatenated
                ' directly like the other values.
                sSQL &= "  " & typConnection.dbcConnector.Date2SQL(.LogWhen)
                ' Action, UserID and FormulaID are appended unquoted, so each must render as a
                ' numeric literal for the statement to parse.
                sSQL &= ", " & .Action
                sSQL &= ", " & .UserID
                sSQL &= ", " & .FormulaID
                sSQL &= " ) "

            End With
        Catch ex As Exception
            ' The fallback text is an EXEC LogCriticalError call naming this method, which
            ' replaces any partially built insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Update_FML_FormulaHistory(ByVal typFML_FormulaHistory As cls_FML_FormulaHistory, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFML_FormulaHistory

                sSQL = " UPDATE [FML_FormulaHistory] "
                sSQL &= " SET "
                ' Rewrites every column of the row matched by the object's ID, LogWhen included,
                ' so all fields of the object should be filled before building the update.
                sSQL &= "  [LogWhen] = " & typConnection.dbcConnector.Date2SQL(.LogWhen)
                sSQL &= ", [Action] = " & .Action
                sSQL &= ", [UserID] = " & .UserID
                sSQL &= ", [FormulaID] = " & .FormulaID
                sSQL &= " WHERE "

                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    Public Shared Function GetSQL_Delete_FML_FormulaHistory(ByVal typFML_FormulaHistory As cls_FML_FormulaHistory, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " DELETE [FML_FormulaHistory] "
            sSQL &= " WHERE "
            ' Only the ID is used, so a row is removed whatever the object's other fields hold.
            sSQL &= " [ID] = " & typFML_FormulaHistory.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    Public Shared Function GetSQL_FML_FormulaHistory(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [LogWhen] "
            sSQL &= ", [Action] "
            sSQL &= ", [UserID] "
            sSQL &= ", [FormulaID] "
            sSQL &= " FROM [FML_FormulaHistory] "

            ' sCondition is appended verbatim and must supply its own leading space and keyword,
            ' as in " WHERE [FormulaID] = 12". With a single table, bare column names are
            ' unambiguous.
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetFML_FormulaHistory(ByVal lFML_FormulaHistoryID As Long, ByVal typConnection As clsConnectionVars) As cls_FML_FormulaHistory
        Dim typFML_FormulaHistory As New cls_FML_FormulaHistory
        Try
            ' Builds a " WHERE [ID] = n" clause and delegates to the String overload; VB picks
            ' that overload because the argument is a String.
            typFML_FormulaHistory = GetFML_FormulaHistory(" WHERE [ID] = " & lFML_FormulaHistoryID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_FormulaHistory
    End Function
    Public Shared Function GetFML_FormulaHistory(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FML_FormulaHistory
        Dim typFML_FormulaHistory As New cls_FML_FormulaHistory
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FML_FormulaHistory(typConnection, sSearchClause)
            ' Only the first returned row is mapped, because Populate is called with its default
            ' lRow of 0.
            typFML_FormulaHistory = clsFormulaHistory.Populate_FML_FormulaHistory(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_FormulaHistory
    End Function

End Class
