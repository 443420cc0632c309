' Reads, saves and deletes manifest activity rows and works out a manifest's total duration. The
' SQL text for each query and statement is built by string concatenation and run through the
' shared connector in typConnection. Saving a new activity inserts the activity row and then a
' linked manifest line, both inside one transaction. The insert and update helpers can either run
' their own transaction or join the caller's, depending on bWithinTxn. Errors are passed to
' typConnection.chlHandler.Err_Handler, and the method then returns its default value instead of
' throwing.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICSGrid
Imports System.Math
Public Class clsManifestActivity

    Public Shared Function DeleteManifestActivity(lManifestActivity As Long, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' An ID below 1 means nothing was ever stored, so the method counts the delete as done
            ' without touching the database.
            If lManifestActivity < 1 Then
                bReturn = True
                Exit Try
            End If
            Dim _strSQL As String = ""
            ' Both statements go out as one batch: the activity row first, then every manifest
            ' line that points at it. The combined result of CompleteTransaction becomes the
            ' return value.
            _strSQL = "DELETE FROM TMS_ManifestActivity WHERE ID = " & lManifestActivity & vbNewLine
            _strSQL &= "DELETE FROM TMS_ManifestLine WHERE ManifestActivityID = " & lManifestActivity & vbNewLine
            bReturn = clsCommonFunctions.CompleteTransaction(typConnection, _strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    Public Shared Function SaveManifestActivity(ByVal typManifestActivity As cls_TMS_ManifestActivity, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' Keep the incoming ID so it can be put back on rollback. The insert below writes the
            ' new identity onto this same object even when the transaction is later undone.
            Dim lOriginalID As Long = typManifestActivity.ID
            Dim bNoErrors As Boolean = typConnection.dbcConnector.BeginTransaction
            If bNoErrors = False Then Exit Try
            ' A positive ID means the row already exists, so only its columns are updated and its
            ' manifest line is left alone. An ID of zero or less means a new activity, which also
            ' needs a manifest line.
            If typManifestActivity.ID > 0 Then
                ' Passing True makes the helper join this transaction instead of beginning and
                ' committing its own.
                bNoErrors = clsManifestActivity.UpdateTMS_ManifestActivity(typManifestActivity, typConnection, True)
            Else
                bNoErrors = clsManifestActivity.InsertTMS_ManifestActivity(typManifestActivity, typConnection, True)
                ' This must follow the insert, because the new manifest line takes its
                ' ManifestActivityID from the identity the insert has just set.
                If bNoErrors Then bNoErrors = InsertManifestActivityIntoManifestTracking(typManifestActivity, typConnection)
            End If
            If bNoErrors Then bNoErrors = typConnection.dbcConnector.CommitTransaction()
            ' A failure at any step, including the commit, undoes the whole batch, so no activity
            ' is ever left without its line.
            If bNoErrors = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typManifestActivity.ID = lOriginalID
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
            bReturn = bNoErrors
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds an unsaved manifest line for the activity. Its manifest and order position come from
    ''' _ManifestID and _OrderPosition, which Populate_TMS_ManifestActivity never fills, so the
    ''' caller must set them before saving a new activity.
    ''' </summary>
    Private Shared Function GetManifestLineFromManifestActivity(typManifestActivity As cls_TMS_ManifestActivity, typConnection As clsConnectionVars) As cls_TMS_ManifestLine
        Dim typManifestLine As New cls_TMS_ManifestLine
        Try
            typManifestLine.ManifestID = typManifestActivity._ManifestID
            typManifestLine.LineStatusID = 0
            ' Lines created here always get the fixed type value 4 and status 0.
            typManifestLine.ManifestType = 4
            typManifestLine.OrderPosition = typManifestActivity._OrderPosition
            typManifestLine.ManifestActivityID = typManifestActivity.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typManifestLine
    End Function

    Private Shared Function InsertManifestActivityIntoManifestTracking(typManifestActivity As cls_TMS_ManifestActivity, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim _SQL As String = ""
            Dim typManifestLine As cls_TMS_ManifestLine = GetManifestLineFromManifestActivity(typManifestActivity, typConnection)
            _SQL = clsManifestLine.GetSQL_Insert_TMS_ManifestLine(typManifestLine, typConnection)
            ' Runs inside the transaction that SaveManifestActivity opened, so a failure here is
            ' rolled back together with the activity insert.
            bReturn = typConnection.dbcConnector.ExecTransaction(_SQL)
            If bReturn Then
                ' The identity is read straight after the insert, before any other statement can
                ' replace it. CheckOrderPosition then needs this new line ID, but its result is
                ' ignored, so the return value reflects only the insert.
                typManifestLine.ID = typConnection.dbcConnector.Identity
                Call clsTMS_Manifest.CheckOrderPosition(typManifestLine.OrderPosition, typManifestLine.ID, typManifestLine.ManifestID, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn

    End Function

    ''' <summary>
    ''' Maps row lRow of the first table onto a new activity object. The result is a blank object
    ''' (ID 0) when the dataset is empty or the check reports an error.
    ''' </summary>
    Public Shared Function Populate_TMS_ManifestActivity(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_ManifestActivity
        Dim typTMS_ManifestActivity As New cls_TMS_ManifestActivity
        Try

            ' DatasetIsEmpty returns True, False or Error. The True case (empty) falls through
            ' with no matching branch, leaving the default object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTMS_ManifestActivity.ID = CLng(.Item("ID"))
                        typTMS_ManifestActivity.TypeID = CLng(.Item("TypeID"))
                        typTMS_ManifestActivity.Description = .Item("Description").ToString
                        typTMS_ManifestActivity.Notes = .Item("Notes").ToString
                        ' LastUpdated is the only column checked for DBNull. A null in any other
                        ' column that goes through CLng or CDec throws, and the exception handler
                        ' below returns the object partly filled.
                        If Not IsDBNull(.Item("LastUpdated")) Then typTMS_ManifestActivity.LastUpdated = .Item("LastUpdated")
                        typTMS_ManifestActivity.LastUpdatedBy = CLng(.Item("LastUpdatedBy"))
                        typTMS_ManifestActivity.DurationDay = CDec(.Item("DurationDay"))
                        typTMS_ManifestActivity.DurationHour = CDec(.Item("DurationHour"))
                        typTMS_ManifestActivity.DurationMinute = CDec(.Item("DurationMinute"))
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_ManifestActivity
    End Function


    ''' <summary>
    ''' Returns False if the transaction cannot begin or an exception is caught, because the
    ''' function's name variable is set to False first.
    ''' </summary>
    Public Shared Function UpdateTMS_ManifestActivity(ByVal typTMS_ManifestActivity As cls_TMS_ManifestActivity, typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        UpdateTMS_ManifestActivity = False
        Dim bNoErrors As Boolean
        Dim strSQLCommand As String = ""
        Try
            ' With bWithinTxn True, the caller owns the transaction. No begin, commit, rollback or
            ' error report happens here; the caller must act on a False result.
            If Not bWithinTxn Then
                bNoErrors = typConnection.dbcConnector.BeginTransaction
                If bNoErrors = False Then Exit Function
            End If
            strSQLCommand = clsManifestActivity.GetSQL_Update_TMS_ManifestActivity(typTMS_ManifestActivity, typConnection)
            bNoErrors = typConnection.dbcConnector.ExecTransaction(strSQLCommand)
            If Not bWithinTxn Then
                If bNoErrors Then bNoErrors = typConnection.dbcConnector.CommitTransaction()
                If Not bNoErrors Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If
            Return bNoErrors
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' ByRef, so the generated identity is written back to the caller's object.
    ''' </summary>
    Public Shared Function InsertTMS_ManifestActivity(ByRef typTMS_ManifestActivity As cls_TMS_ManifestActivity, typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        InsertTMS_ManifestActivity = False
        Dim bNoErrors As Boolean
        Dim strSQLCommand As String = ""
        Try
            If Not bWithinTxn Then
                bNoErrors = typConnection.dbcConnector.BeginTransaction
                If bNoErrors = False Then Exit Function
            End If
            strSQLCommand = clsManifestActivity.GetSQL_Insert_TMS_ManifestActivity(typTMS_ManifestActivity, typConnection)
            bNoErrors = typConnection.dbcConnector.ExecTransaction(strSQLCommand)
            ' The ID is set as soon as the statement succeeds. Inside a caller's transaction it
            ' therefore stays set even if that transaction is later rolled back, which is why
            ' SaveManifestActivity restores the original ID.
            If bNoErrors Then typTMS_ManifestActivity.ID = typConnection.dbcConnector.Identity
            If Not bWithinTxn Then
                If bNoErrors Then bNoErrors = typConnection.dbcConnector.CommitTransaction()
                If Not bNoErrors Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' Only the self-managed path clears the ID after a rollback.
                    typTMS_ManifestActivity.ID = 0
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If
            Return bNoErrors
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' LastUpdated comes from the server's getdate() and LastUpdatedBy from the handler's UserID,
    ''' never from the object's own fields. Only the two text fields pass through Str2SQL; the
    ''' numbers are concatenated as they are.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ManifestActivity(ByVal typTMS_ManifestActivity As cls_TMS_ManifestActivity, typConnection As clsConnectionVars) As String
        GetSQL_Insert_TMS_ManifestActivity = ""
        Try
            With typTMS_ManifestActivity
                GetSQL_Insert_TMS_ManifestActivity = " INSERT INTO [TMS_ManifestActivity] "
                GetSQL_Insert_TMS_ManifestActivity &= " ( "
                GetSQL_Insert_TMS_ManifestActivity &= "  [TypeID] "
                GetSQL_Insert_TMS_ManifestActivity &= ", [Description] "
                GetSQL_Insert_TMS_ManifestActivity &= ", [Notes] "
                GetSQL_Insert_TMS_ManifestActivity &= ", [LastUpdated] "
                GetSQL_Insert_TMS_ManifestActivity &= ", [LastUpdatedBy] "
                GetSQL_Insert_TMS_ManifestActivity &= ", [DurationDay] "
                GetSQL_Insert_TMS_ManifestActivity &= ", [DurationHour] "
                GetSQL_Insert_TMS_ManifestActivity &= ", [DurationMinute] "
                GetSQL_Insert_TMS_ManifestActivity &= " ) "
                GetSQL_Insert_TMS_ManifestActivity &= " VALUES "
                GetSQL_Insert_TMS_ManifestActivity &= " ( "
                GetSQL_Insert_TMS_ManifestActivity &= "  " & .TypeID
                GetSQL_Insert_TMS_ManifestActivity &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_TMS_ManifestActivity &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_TMS_ManifestActivity &= ", getdate() "
                GetSQL_Insert_TMS_ManifestActivity &= ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_TMS_ManifestActivity &= ", " & .DurationDay
                GetSQL_Insert_TMS_ManifestActivity &= ", " & .DurationHour
                GetSQL_Insert_TMS_ManifestActivity &= ", " & .DurationMinute
                GetSQL_Insert_TMS_ManifestActivity &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a call to the LogCriticalError procedure, named after
            ' this method, instead of a half-built statement. Running the returned text then does
            ' not apply a partial insert.
            GetSQL_Insert_TMS_ManifestActivity = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sets the same columns as the insert, and likewise sets the audit columns itself. For
    ''' example, an ID of 42 ends the text with " WHERE [ID] = 42"; an ID that matches no row simply
    ''' updates nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ManifestActivity(ByVal typTMS_ManifestActivity As cls_TMS_ManifestActivity, typConnection As clsConnectionVars) As String
        GetSQL_Update_TMS_ManifestActivity = ""
        Try
            With typTMS_ManifestActivity
                GetSQL_Update_TMS_ManifestActivity = " UPDATE [TMS_ManifestActivity] "
                GetSQL_Update_TMS_ManifestActivity &= " SET "
                GetSQL_Update_TMS_ManifestActivity &= "  [TypeID] = " & .TypeID
                GetSQL_Update_TMS_ManifestActivity &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_TMS_ManifestActivity &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_TMS_ManifestActivity &= ", [LastUpdated] = getdate() "
                GetSQL_Update_TMS_ManifestActivity &= ", [LastUpdatedBy] = " & typConnection.chlHandler.UserID
                GetSQL_Update_TMS_ManifestActivity &= ", [DurationDay] = " & .DurationDay
                GetSQL_Update_TMS_ManifestActivity &= ", [DurationHour] = " & .DurationHour
                GetSQL_Update_TMS_ManifestActivity &= ", [DurationMinute] = " & .DurationMinute
                GetSQL_Update_TMS_ManifestActivity &= " WHERE "
                GetSQL_Update_TMS_ManifestActivity &= " [ID] "
                GetSQL_Update_TMS_ManifestActivity &= " = "
                GetSQL_Update_TMS_ManifestActivity &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_TMS_ManifestActivity = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds the single-row delete by ID. Unlike DeleteManifestActivity, it leaves the linked
    ''' manifest lines untouched.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ManifestActivity(ByVal typTMS_ManifestActivity As cls_TMS_ManifestActivity, typConnection As clsConnectionVars) As String
        GetSQL_Delete_TMS_ManifestActivity = ""
        Try
            GetSQL_Delete_TMS_ManifestActivity = " DELETE [TMS_ManifestActivity] "
            GetSQL_Delete_TMS_ManifestActivity &= " WHERE "
            GetSQL_Delete_TMS_ManifestActivity &= " [ID] = " & typTMS_ManifestActivity.ID
        Catch ex As Exception
            GetSQL_Delete_TMS_ManifestActivity = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim right after the FROM clause, so it must start with a space
    ''' and its own keyword, such as " WHERE ...". An empty string selects every row. The column
    ''' list must keep matching the names Populate_TMS_ManifestActivity reads.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestActivity(sCondition As String, typConnection As clsConnectionVars) As String
        GetSQL_TMS_ManifestActivity = ""
        Try
            GetSQL_TMS_ManifestActivity = " SELECT "
            GetSQL_TMS_ManifestActivity &= "  [ID] "
            GetSQL_TMS_ManifestActivity &= ", [TypeID] "
            GetSQL_TMS_ManifestActivity &= ", [Description] "
            GetSQL_TMS_ManifestActivity &= ", [Notes] "
            GetSQL_TMS_ManifestActivity &= ", [LastUpdated] "
            GetSQL_TMS_ManifestActivity &= ", [LastUpdatedBy] "
            GetSQL_TMS_ManifestActivity &= ", [DurationDay] "
            GetSQL_TMS_ManifestActivity &= ", [DurationHour] "
            GetSQL_TMS_ManifestActivity &= ", [DurationMinute] "
            GetSQL_TMS_ManifestActivity &= " FROM [TMS_ManifestActivity] "
            GetSQL_TMS_ManifestActivity &= sCondition
        Catch ex As Exception
            GetSQL_TMS_ManifestActivity = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetTMS_ManifestActivity(lTMS_ManifestActivityID As Long, typConnection As clsConnectionVars) As cls_TMS_ManifestActivity
        GetTMS_ManifestActivity = New cls_TMS_ManifestActivity
        Try
            ' Wraps the ID in a WHERE clause and passes it to the String overload. Overload
            ' resolution on the argument type picks the other method, so this is not recursion.
            GetTMS_ManifestActivity = clsManifestActivity.GetTMS_ManifestActivity(" WHERE [ID] = " & lTMS_ManifestActivityID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Shared Function GetTMS_ManifestActivity(ByVal sSearchClause As String, typConnection As clsConnectionVars) As cls_TMS_ManifestActivity
        GetTMS_ManifestActivity = New cls_TMS_ManifestActivity
        Try
            Dim strSQLCommand As String = ""
            strSQLCommand = clsManifestActivity.GetSQL_TMS_ManifestActivity(sSearchClause, typConnection)
            ' Only the first row of the result is mapped. An ID that matches nothing yields the
            ' blank object with ID 0.
            GetTMS_ManifestActivity = clsManifestActivity.Populate_TMS_ManifestActivity(typConnection.dbcConnector.GetDataSet(strSQLCommand), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Shared Function GetConsignmentManifestTotalDurationInMinutes(lManifestID As Long, typConnection As clsConnectionVars) As Integer
        GetConsignmentManifestTotalDurationInMinutes = 0
        Try
            ' The total is computed by the database function GetConsignmentManifestTotalDuration.
            ' Its scalar result is read from row 0, column 0 and implicitly converted to Integer.
            ' A null or a failed query ends in the handler and leaves 0.
            Dim strSQLCommand As String = "SELECT dbo.GetConsignmentManifestTotalDuration(" & lManifestID & ")"
            GetConsignmentManifestTotalDurationInMinutes = typConnection.dbcConnector.GetDataView(strSQLCommand)(0).Item(0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function FunctionGetConsignmentManifestTotalDurationInHoursAndMinutes(lManifestID As Long, typConnection As clsConnectionVars) As String
        FunctionGetConsignmentManifestTotalDurationInHoursAndMinutes = "0:00"
        Try
            ' Manifest 0 returns "0:00" without querying the database.
            If lManifestID = 0 Then Exit Try
            Dim iMinutes As Integer = GetConsignmentManifestTotalDurationInMinutes(lManifestID, typConnection)
            ' Worked example: 135 minutes gives 135 Mod 60 = 15 and Floor(135 / 60) = 2, so the
            ' result is "2:15". The "/" is floating-point division, which is why Math.Floor is
            ' needed before the implicit Integer conversion.
            Dim minutes As Integer = Convert.ToInt32(Math.Floor(iMinutes Mod 60))
            Dim hours As Integer = Math.Floor(iMinutes / 60)
            Dim sMinutes As String = minutes.ToString
            Dim sHours As String = hours.ToString
            ' Only minutes are padded, so 65 gives "1:05". Hours are not padded and can grow past
            ' two digits: 605 gives "10:05".
            If sMinutes.Length < 2 Then sMinutes = "0" & sMinutes
            FunctionGetConsignmentManifestTotalDurationInHoursAndMinutes = sHours & ":" & sMinutes
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
