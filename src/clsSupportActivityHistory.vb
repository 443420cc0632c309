Option Strict On
''' <summary>
''' Shared helpers that map SupportActivityHistory rows to cls_SupportActivityHistory objects and
''' build the SQL text to read, insert, update and delete them. Every method catches its own
''' exceptions and reports them through typConnection.chlHandler.
''' </summary>
Public Class clsSupportActivityHistory
    ''' <summary>
    ''' Fills one object from row iRow of the first table. On an empty dataset, an error from the
    ''' emptiness check or a failed conversion, the caller still gets an object, holding its
    ''' defaults plus any fields set before the failure. iRow defaults to 0, so callers expecting a
    ''' single row get the first.
    ''' </summary>
    Public Shared Function Populate_SupportActivityHistory(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_SupportActivityHistory
        Dim typSupportActivityHistory As New cls_SupportActivityHistory
        Try
            ' DatasetIsEmpty gives a three-way result; True (no rows) falls through and sets
            ' nothing on the object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    Dim drData As DataRow
                    ' An iRow past the last row throws here, and the Catch below reports it.
                    drData = dtsDataset.Tables(0).Rows(iRow)
                    With typSupportActivityHistory
                        ' ID, SupportNoteID and StatusChangedByID are converted without a DBNull
                        ' check. A NULL in any of them raises an exception, and the fields after
                        ' it stay unset.
                        .ID = CLng(drData.Item("ID"))
                        .SupportNoteID = CLng(drData.Item("SupportNoteID"))
                        ' NULL dates are skipped rather than converted, so the property keeps
                        ' whatever default cls_SupportActivityHistory gives it.
                        If Not IsDBNull(drData.Item("StartDate")) Then .StartDate = CDate(drData.Item("StartDate"))
                        If Not IsDBNull(drData.Item("EndDate")) Then .EndDate = CDate(drData.Item("EndDate"))
                        .StatusChangedByID = CLng(drData.Item("StatusChangedByID"))
                    End With
                    drData = Nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSupportActivityHistory
    End Function
    ''' <summary>
    ''' Runs the generated UPDATE inside its own transaction and returns True only when both the
    ''' execute and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateSupportActivityHistory(ByVal typSupportActivityHistory As cls_SupportActivityHistory, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_SupportActivityHistory(typSupportActivityHistory, typConnection)
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Commit is tried only after a successful execute. A failed commit also turns bOK
            ' False, so the rollback below still runs.
            If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()

            If Not (bOK) Then
                typConnection.dbcConnector.RollbackTransaction()
                ' When the result is only False, no exception reached this method, so the
                ' connector's stored exception is what gets reported.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception thrown after BeginTransaction is rolled back before it is reported, and
            ' the method then returns the last value of bOK.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Same transaction pattern as the update, applied to the generated INSERT.
    ''' </summary>
    Public Shared Function InsertSupportActivityHistory(ByVal typSupportActivityHistory As cls_SupportActivityHistory, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_SupportActivityHistory(typSupportActivityHistory, typConnection)
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()

            If Not (bOK) Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' The connector's stored error is cleared once it has been reported, so the next
                ' operation on this connector starts without it.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' The ID column is left out of the column list, so its value does not come from this object.
    ''' With SupportNoteID 12 and StatusChangedByID 3, the text ends VALUES ( 12, &lt;start&gt;,
    ''' &lt;end&gt;, 3 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_SupportActivityHistory(ByVal typSupportActivityHistory As cls_SupportActivityHistory, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typSupportActivityHistory
                sSQL = " INSERT INTO [SupportActivityHistory] "
                sSQL += " ( "
                sSQL += "  [SupportNoteID] "
                sSQL += ", [StartDate] "
                sSQL += ", [EndDate] "
                sSQL += ", [StatusChangedByID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .SupportNoteID
                ' Date values go through Date2SQL for their SQL form, while the numeric IDs are
                ' concatenated directly.
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL += ", " & .StatusChangedByID
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text becomes a call to LogCriticalError with this method's
            ' name. A caller that executes it runs that procedure instead of a partial statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Rewrites all four data columns of the row whose ID matches .ID; for example, ID 7 ends the
    ''' statement with WHERE [ID] = 7.
    ''' </summary>
    Public Shared Function GetSQL_Update_SupportActivityHistory(ByVal typSupportActivityHistory As cls_SupportActivityHistory, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typSupportActivityHistory
                sSQL = " UPDATE [SupportActivityHistory] "
                sSQL += " SET "
                sSQL += "  [SupportNoteID] = " & .SupportNoteID
                sSQL += ", [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL += ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL += ", [StatusChangedByID] = " & .StatusChangedByID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Only the ID is used, and the statement is returned rather than executed here.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SupportActivityHistory(ByVal typSupportActivityHistory As cls_SupportActivityHistory, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [SupportActivityHistory] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typSupportActivityHistory.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended exactly as given after the FROM clause. It must supply its own
    ''' leading space and keyword, as in " WHERE [ID] = 7", and an empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_SupportActivityHistory(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [SupportNoteID] "
            sSQL += ", [StartDate] "
            sSQL += ", [EndDate] "
            sSQL += ", [StatusChangedByID] "
            sSQL += " FROM [SupportActivityHistory] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Turns the ID into a WHERE clause and hands it to the string overload, so both lookups share
    ''' one query and mapping path.
    ''' </summary>
    Public Shared Function GetSupportActivityHistory(ByVal lSupportActivityHistoryID As Long, ByVal typConnection As clsConnectionVars) As cls_SupportActivityHistory
        Dim typSupportActivityHistory As New cls_SupportActivityHistory
        Try
            typSupportActivityHistory = clsSupportActivityHistory.GetSupportActivityHistory(" WHERE [ID] = " & lSupportActivityHistoryID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSupportActivityHistory
    End Function
    ''' <summary>
    ''' Runs the query and maps only one row of the result. A clause that matches several rows
    ''' yields the first one in the order the database returns them.
    ''' </summary>
    Public Shared Function GetSupportActivityHistory(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SupportActivityHistory
        Dim typSupportActivityHistory As New cls_SupportActivityHistory
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_SupportActivityHistory(typConnection, sSearchClause)
            ' Populate_SupportActivityHistory is called without iRow, so it reads row 0.
            typSupportActivityHistory = clsSupportActivityHistory.Populate_SupportActivityHistory(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSupportActivityHistory
    End Function
End Class
