''' <summary>
''' Maps rows of the FML_Downtime table to cls_FML_Downtime objects and back by building SQL text
''' and handing it to the connection's dbcConnector. Reads go from GetFML_Downtime(ID) to
''' GetFML_Downtime(clause), then GetSQL_FML_Downtime builds the SELECT, dbcConnector.GetDataSet
''' runs it, and Populate_FML_Downtime converts one row. Writes go from
''' Insert/Update/DeleteFML_Downtime to the matching GetSQL_ builder and then to
''' dbcConnector.ExecSQL, returning True only when ExecSQL does. Each method wraps its work in
''' Try/Catch and reports through typConnection.chlHandler.Err_Handler under its own name, so
''' callers get a default value rather than an exception. The SELECT column list and the column
''' names Populate_FML_Downtime reads must stay in step.
''' </summary>
Public Class clsDowntime
    ''' <summary>
    ''' Fills a new object from row lRow (default 0, the first) of the first table. Despite the
    ''' initial Nothing, the final assignment always returns an object. Its fields are filled when
    ''' the dataset has rows, or left at their defaults when it is empty or DatasetIsEmpty reports
    ''' Error. If a read throws part way through, fields set before the throw are kept. Columns are
    ''' read by name, so a missing column throws into the Catch.
    ''' </summary>
    Public Shared Function Populate_FML_Downtime(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_Downtime

        'Assume failure.
        Populate_FML_Downtime = Nothing

        'Create a new DownTime object that we will poulate from the record in the dataset.
        Dim typFML_Downtime As New cls_FML_Downtime

        Try

            'Check if dataset is empty (False = not empty).
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                ' Only the False (not empty) result reads data; a True result matches no Case and
                ' leaves the object at its defaults.
                Case DBConnector.TrueFalseErrorType.False

                    'Set to first row in first table in dataset.
                    Dim drwData As DataRow = dtsDataset.Tables(0).Rows(lRow)

                    'Get table column data from row.
                    typFML_Downtime.ID = Val(drwData("ID").ToString)
                    ' DBNull date columns are skipped, so the field keeps the Date default
                    ' (MinValue) rather than failing the cast from DBNull to Date.
                    If Not IsDBNull(drwData("ShiftStartTime")) Then typFML_Downtime.ShiftStartTime = drwData("ShiftStartTime")
                    ' Numeric columns go through ToString and Val, so a DBNull becomes "" and then
                    ' 0, and text such as "12" becomes 12; Val returns a Double, which is
                    ' converted into the Long field.
                    typFML_Downtime.WorkCentreID = Val(drwData("WorkCentreID").ToString)
                    typFML_Downtime.ShiftID = Val(drwData("ShiftID").ToString)
                    If Not IsDBNull(drwData("StartTime")) Then typFML_Downtime.StartTime = drwData("StartTime")
                    If Not IsDBNull(drwData("EndTime")) Then typFML_Downtime.EndTime = drwData("EndTime")
                    ' No null check is needed here because DBNull.ToString gives an empty string.
                    typFML_Downtime.Reason = drwData("Reason").ToString
                    typFML_Downtime.DurationMinutes = Val(drwData("DurationMinutes").ToString)
                    typFML_Downtime.ReasonCodePID = Val(drwData("ReasonCodePID").ToString)
                    If Not IsDBNull(drwData("DateCreated")) Then typFML_Downtime.DateCreated = drwData("DateCreated")
                    typFML_Downtime.CreatedByID = Val(drwData("CreatedByID").ToString)
                    If Not IsDBNull(drwData("LastUpdated")) Then typFML_Downtime.LastUpdated = drwData("LastUpdated")
                    typFML_Downtime.UpdatedByID = Val(drwData("UpdatedByID").ToString)
                    typFML_Downtime.QuestionSetID = Val(drwData("QuestionSetID").ToString)
                    typFML_Downtime.FML_QAAnswerID = Val(drwData("FML_QAAnswerID").ToString)


                ' An Error result reports the connector's stored exception; the object is still
                ' returned with default fields.
                Case DBConnector.TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        'Return the record in the form of the object.
        Populate_FML_Downtime = typFML_Downtime

    End Function


    ''' <summary>
    ''' Writes every column of the object over the row whose ID equals typFML_Downtime.ID. Returns
    ''' True only when ExecSQL reports success; a False from ExecSQL is reported with the
    ''' connector's stored exception, and the function returns False, as it does for any caught
    ''' exception.
    ''' </summary>
    Public Shared Function UpdateFML_Downtime(ByVal typFML_Downtime As cls_FML_Downtime, ByVal typConnection As clsConnectionVars) As Boolean

        'Assume failure.
        UpdateFML_Downtime = False

        Try

            Dim sSQL As String = ""

            'Build Update SQL.
            sSQL = GetSQL_Update_FML_Downtime(typFML_Downtime, typConnection)

            'Update data base from passed record.
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                UpdateFML_Downtime = True
            Else

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Exit Function 'Update failed.

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Adds the object as a new row, with the same True/False contract as UpdateFML_Downtime. The
    ''' object's ID is not sent, and this method does not set it on the object after the insert.
    ''' </summary>
    Public Shared Function InsertFML_Downtime(ByVal typFML_Downtime As cls_FML_Downtime, ByVal typConnection As clsConnectionVars) As Boolean

        'Assume failure.
        InsertFML_Downtime = False

        Try

            Dim sSQL As String = ""

            'Build Insert SQL.
            sSQL = GetSQL_Insert_FML_Downtime(typFML_Downtime, typConnection)

            'Insert passed record into database.
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                InsertFML_Downtime = True
            Else

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Exit Function 'Insert failed.

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function


    ''' <summary>
    ''' Removes the row whose ID equals the object's ID; no other field of the object is used. Same
    ''' True/False contract as UpdateFML_Downtime.
    ''' </summary>
    Public Shared Function DeleteFML_Downtime(ByVal typFML_Downtime As cls_FML_Downtime, ByVal typConnection As clsConnectionVars) As Boolean

        'Assume failure.
        DeleteFML_Downtime = False

        Try

            Dim sSQL As String = ""

            'Build Delete SQL.
            sSQL = GetSQL_Delete_FML_Downtime(typFML_Downtime, typConnection)

            'Delete record (based on filters in Delete SQL).
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                DeleteFML_Downtime = True
            Else

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Exit Function 'Delete failed.

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function


    ''' <summary>
    ''' Builds an INSERT naming every column except ID. DateCreated and LastUpdated come from the
    ''' server's getdate(), so the object's values for those two fields are ignored. Numeric fields
    ''' are concatenated as text, e.g. WorkCentreID 7 becomes ", 7".
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_Downtime(ByVal typFML_Downtime As cls_FML_Downtime, ByVal typConnection As clsConnectionVars) As String

        'Assume failure.
        GetSQL_Insert_FML_Downtime = ""

        Try

            With typFML_Downtime

                Dim sSQL As String = ""

                sSQL = " INSERT INTO [FML_Downtime] "

                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [ShiftStartTime] "
                sSQL = sSQL & ", [WorkCentreID] "
                sSQL = sSQL & ", [ShiftID] "
                sSQL = sSQL & ", [StartTime] "
                sSQL = sSQL & ", [EndTime] "
                sSQL = sSQL & ", [Reason] "
                sSQL = sSQL & ", [DurationMinutes] "
                sSQL = sSQL & ", [ReasonCodePID] "
                sSQL = sSQL & ", [DateCreated] "
                sSQL = sSQL & ", [CreatedByID] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [UpdatedByID] "
                sSQL = sSQL & ", [QuestionSetID] "
                sSQL = sSQL & ", [FML_QAAnswerID] "
                sSQL = sSQL & " ) "

                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' The VALUES must match the column list above one for one; a new column has to be
                ' added in both places and in the UPDATE and SELECT builders.
                sSQL = sSQL & "  " & typConnection.dbcConnector.Date2SQL(.ShiftStartTime)
                sSQL = sSQL & ", " & .WorkCentreID
                sSQL = sSQL & ", " & .ShiftID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.StartTime)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.EndTime)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Reason)
                sSQL = sSQL & ", " & .DurationMinutes
                sSQL = sSQL & ", " & .ReasonCodePID
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & .CreatedByID
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & .UpdatedByID
                sSQL = sSQL & ", " & .QuestionSetID
                sSQL = sSQL & ", " & .FML_QAAnswerID
                sSQL = sSQL & " ) "

                'Build SQL and return.
                GetSQL_Insert_FML_Downtime = sSQL

            End With

        Catch ex As Exception

            'Return SQL which will log error and will not get past Update Stored Procedure Code. (i.e. don't let it insert/update/delete record).
            GetSQL_Insert_FML_Downtime = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function


    ''' <summary>
    ''' Builds an UPDATE that sets all fourteen data columns from the object and filters on [ID] =
    ''' .ID. Unlike the INSERT, DateCreated and LastUpdated are taken from the object, so
    ''' LastUpdated only changes if the caller sets it.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_Downtime(ByVal typFML_Downtime As cls_FML_Downtime, ByVal typConnection As clsConnectionVars) As String


        'Assume failure.
        GetSQL_Update_FML_Downtime = ""

        Try

            With typFML_Downtime

                Dim sSQL As String = ""

                sSQL = " UPDATE [FML_Downtime] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [ShiftStartTime] = " & typConnection.dbcConnector.Date2SQL(.ShiftStartTime)
                sSQL = sSQL & ", [WorkCentreID] = " & .WorkCentreID
                sSQL = sSQL & ", [ShiftID] = " & .ShiftID
                sSQL = sSQL & ", [StartTime] = " & typConnection.dbcConnector.Date2SQL(.StartTime)
                sSQL = sSQL & ", [EndTime] = " & typConnection.dbcConnector.Date2SQL(.EndTime)
                sSQL = sSQL & ", [Reason] = " & typConnection.dbcConnector.Str2SQL(.Reason)
                sSQL = sSQL & ", [DurationMinutes] = " & .DurationMinutes
                sSQL = sSQL & ", [ReasonCodePID] = " & .ReasonCodePID
                sSQL = sSQL & ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL = sSQL & ", [CreatedByID] = " & .CreatedByID
                sSQL = sSQL & ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL = sSQL & ", [UpdatedByID] = " & .UpdatedByID
                sSQL = sSQL & ", [QuestionSetID] = " & .QuestionSetID
                sSQL = sSQL & ", [FML_QAAnswerID] = " & .FML_QAAnswerID
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                ' An object with ID 0 matches only a row whose ID is 0.
                sSQL = sSQL & .ID

                'Build Update SQL and return.
                GetSQL_Update_FML_Downtime = sSQL

            End With

        Catch ex As Exception

            'Return SQL which will log error and will not get past Update Stored Procedure Code. (i.e. don't let it insert/update/delete record).
            GetSQL_Update_FML_Downtime = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function


    ''' <summary>
    ''' Builds a DELETE filtered only on ID, e.g. ID 42 gives " DELETE [FML_Downtime]  WHERE  [ID] =
    ''' 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_Downtime(ByVal typFML_Downtime As cls_FML_Downtime, ByVal typConnection As clsConnectionVars) As String

        'Assume failure.
        GetSQL_Delete_FML_Downtime = ""

        Try

            'Build delete SQL.
            Dim sSQL As String = ""
            sSQL = " DELETE [FML_Downtime] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typFML_Downtime.ID

            'Build Delete SQL and return.
            GetSQL_Delete_FML_Downtime = sSQL

        Catch ex As Exception

            'Return SQL which will log error and will not get past Update Stored Procedure Code. (i.e. don't let it insert/update/delete record).
            GetSQL_Delete_FML_Downtime = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function


    ''' <summary>
    ''' sCondition is appended directly after FROM, so it must carry its own keyword and leading
    ''' space, e.g. " WHERE [ShiftID] = 3". The default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FML_Downtime(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        'Assume failure.
        GetSQL_FML_Downtime = ""

        Try

            Dim sSQL As String = ""

            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ShiftStartTime] "
            sSQL = sSQL & ", [WorkCentreID] "
            sSQL = sSQL & ", [ShiftID] "
            sSQL = sSQL & ", [StartTime] "
            sSQL = sSQL & ", [EndTime] "
            sSQL = sSQL & ", [Reason] "
            sSQL = sSQL & ", [DurationMinutes] "
            sSQL = sSQL & ", [ReasonCodePID] "
            sSQL = sSQL & ", [DateCreated] "
            sSQL = sSQL & ", [CreatedByID] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [UpdatedByID] "
            sSQL = sSQL & ", [QuestionSetID] "
            sSQL = sSQL & ", [FML_QAAnswerID] "
            sSQL = sSQL & " FROM [FML_Downtime] "
            sSQL = sSQL & sCondition

            GetSQL_FML_Downtime = sSQL

        Catch ex As Exception

            'Return SQL which will log error and will not get past Update Stored Procedure Code. (i.e. don't let it insert/update/delete record).
            GetSQL_FML_Downtime = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Passes " WHERE [ID] = n" as a String, so overload resolution calls the clause version rather
    ''' than this one. An ID with no row yields an object with default fields, not Nothing.
    ''' </summary>
    Public Shared Function GetFML_Downtime(ByVal lFML_DowntimeID As Long, ByVal typConnection As clsConnectionVars) As cls_FML_Downtime

        'Assume failure.
        GetFML_Downtime = New cls_FML_Downtime

        Try

            GetFML_Downtime = GetFML_Downtime(" WHERE [ID] = " & lFML_DowntimeID, typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Only the first row of the result is converted, because Populate_FML_Downtime is called
    ''' without lRow. If the clause matches several rows the rest are ignored, and without an ORDER
    ''' BY the database decides which row comes first.
    ''' </summary>
    Public Shared Function GetFML_Downtime(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FML_Downtime

        'Assume failure.
        GetFML_Downtime = New cls_FML_Downtime

        Try

            Dim sSQL As String = ""

            'Build SQL.
            sSQL = GetSQL_FML_Downtime(typConnection, sSearchClause)

            'Get Dataset.
            GetFML_Downtime = Populate_FML_Downtime(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

End Class
