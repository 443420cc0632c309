' Maps rows of the TMS_ItemForAttention table to cls_TMS_ItemForAttention objects and back by
' building SQL text and handing it to the connector carried in clsConnectionVars. A lookup by ID
' wraps the ID in a WHERE clause and calls the search-clause overload, which builds the SELECT
' with GetSQL_TMS_ItemForAttention, fetches a DataSet and passes it to
' Populate_TMS_ItemForAttention. Inserts and updates take their statement from the matching
' GetSQL_ builder and run it with ExecSQL. UpdateServiceJob links an item to a job and, depending
' on the job's status parameter, also moves the item's status and completed date. Every method
' passes caught exceptions to the connection's error handler.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters

Public Class clsTMS_ItemForAttention

    ''' <summary>
    ''' Copies one row of the first table, chosen by lRow (default 0, the first row), into a new
    ''' object. If the connector reports the dataset as empty, the new object comes back unfilled.
    ''' An Error result or any exception is reported to the handler, and the new object is still
    ''' returned, so the caller always gets an object.
    ''' </summary>
    Public Shared Function Populate_TMS_ItemForAttention(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_ItemForAttention

        Dim typTMS_ItemForAttention As New cls_TMS_ItemForAttention

        Try
            Dim eDatasetEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' DatasetIsEmpty has three outcomes: Error is reported with the connector's stored
            ' exception, True skips the mapping, and only False maps the row.
            If eDatasetEmpty <> TrueFalseErrorType.Error Then
                If eDatasetEmpty = TrueFalseErrorType.False Then
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' The ID and FleetID columns and the other ID columns are converted with
                        ' CLng without a null check, so these columns must hold values. Only the
                        ' date columns are tested with IsDBNull; a null date leaves the object's
                        ' default in place.
                        typTMS_ItemForAttention.ID = CLng(.Item("ID"))
                        typTMS_ItemForAttention.FleetID = CLng(.Item("FleetID"))
                        If Not IsDBNull(.Item("EnteredDate")) Then typTMS_ItemForAttention.EnteredDate = CDate(.Item("EnteredDate"))
                        If Not IsDBNull(.Item("RequiredDate")) Then typTMS_ItemForAttention.RequiredDate = CDate(.Item("RequiredDate"))
                        If Not IsDBNull(.Item("CompletedDate")) Then typTMS_ItemForAttention.CompletedDate = CDate(.Item("CompletedDate"))
                        ' ToString on a DBNull text column gives an empty string, so null
                        ' descriptions load as empty text instead of raising.
                        typTMS_ItemForAttention.ItemDesc = .Item("ItemDesc").ToString
                        typTMS_ItemForAttention.ItemDetail = .Item("ItemDetail").ToString
                        typTMS_ItemForAttention.PriorityID = CLng(.Item("PriorityID"))
                        typTMS_ItemForAttention.JobID = CLng(.Item("JobID"))
                        typTMS_ItemForAttention.UserID = CLng(.Item("UserID"))
                        typTMS_ItemForAttention.StatusID = CLng(.Item("StatusID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then typTMS_ItemForAttention.LastUpdated = CDate(.Item("LastUpdated"))
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Populate_TMS_ItemForAttention = typTMS_ItemForAttention

    End Function

    ''' <summary>
    ''' Returns True only when ExecSQL reports success for the UPDATE built from the object.
    ''' Otherwise the connector's last exception goes to the handler and the result stays False.
    ''' </summary>
    Public Shared Function UpdateTMS_ItemForAttention(ByVal typTMS_ItemForAttention As cls_TMS_ItemForAttention, ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String
        UpdateTMS_ItemForAttention = False

        Try
            sSQL = ""
            ' The builder catches its own errors and then returns an EXEC LogCriticalError
            ' statement, so in that case ExecSQL runs that statement here instead of an update.
            sSQL = GetSQL_Update_TMS_ItemForAttention(typTMS_ItemForAttention, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                UpdateTMS_ItemForAttention = True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same flow as the update. ID is not in the INSERT column list, and the object's ID is not
    ''' changed by this call.
    ''' </summary>
    Public Shared Function InsertTMS_ItemForAttention(ByVal typTMS_ItemForAttention As cls_TMS_ItemForAttention, ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String
        InsertTMS_ItemForAttention = False

        Try
            sSQL = ""
            sSQL = GetSQL_Insert_TMS_ItemForAttention(typTMS_ItemForAttention, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                InsertTMS_ItemForAttention = True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds one INSERT whose eleven column names must stay in the same order as the eleven
    ''' values. Numeric IDs are concatenated as plain numbers. Dates and text go through the
    ''' connector's Date2SQL and Str2SQL, which decide their SQL literal form. Adding a column means
    ''' adding it to both lists at the same position.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ItemForAttention(ByVal typTMS_ItemForAttention As cls_TMS_ItemForAttention, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_TMS_ItemForAttention = ""

        Try
            With typTMS_ItemForAttention
                GetSQL_Insert_TMS_ItemForAttention = " INSERT INTO [TMS_ItemForAttention] "
                GetSQL_Insert_TMS_ItemForAttention &= " ( "
                GetSQL_Insert_TMS_ItemForAttention &= "  [FleetID] "
                GetSQL_Insert_TMS_ItemForAttention &= ", [EnteredDate] "
                GetSQL_Insert_TMS_ItemForAttention &= ", [RequiredDate] "
                GetSQL_Insert_TMS_ItemForAttention &= ", [CompletedDate] "
                GetSQL_Insert_TMS_ItemForAttention &= ", [ItemDesc] "
                GetSQL_Insert_TMS_ItemForAttention &= ", [ItemDetail] "
                GetSQL_Insert_TMS_ItemForAttention &= ", [PriorityID] "
                GetSQL_Insert_TMS_ItemForAttention &= ", [JobID] "
                GetSQL_Insert_TMS_ItemForAttention &= ", [UserID] "
                GetSQL_Insert_TMS_ItemForAttention &= ", [StatusID] "
                GetSQL_Insert_TMS_ItemForAttention &= ", [LastUpdated] "
                GetSQL_Insert_TMS_ItemForAttention &= " ) "
                GetSQL_Insert_TMS_ItemForAttention &= " VALUES "
                GetSQL_Insert_TMS_ItemForAttention &= " ( "
                ' The first value has no leading comma; a FleetID of 12 appends "  12", and every
                ' later value is prefixed with ", ".
                GetSQL_Insert_TMS_ItemForAttention &= "  " & .FleetID
                GetSQL_Insert_TMS_ItemForAttention &= ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                GetSQL_Insert_TMS_ItemForAttention &= ", " & typConnection.dbcConnector.Date2SQL(.RequiredDate)
                GetSQL_Insert_TMS_ItemForAttention &= ", " & typConnection.dbcConnector.Date2SQL(.CompletedDate)
                GetSQL_Insert_TMS_ItemForAttention &= ", " & typConnection.dbcConnector.Str2SQL(.ItemDesc)
                GetSQL_Insert_TMS_ItemForAttention &= ", " & typConnection.dbcConnector.Str2SQL(.ItemDetail)
                GetSQL_Insert_TMS_ItemForAttention &= ", " & .PriorityID
                GetSQL_Insert_TMS_ItemForAttention &= ", " & .JobID
                GetSQL_Insert_TMS_ItemForAttention &= ", " & .UserID
                GetSQL_Insert_TMS_ItemForAttention &= ", " & .StatusID
                GetSQL_Insert_TMS_ItemForAttention &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                GetSQL_Insert_TMS_ItemForAttention &= " ) "
            End With

        Catch ex As Exception
            ' On error the partial text is replaced by a complete EXEC LogCriticalError statement
            ' naming this method, so callers never receive a half-built INSERT.
            GetSQL_Insert_TMS_ItemForAttention = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Writes every data column of the row whose ID equals the object's ID, so any field the caller
    ''' left at its default is written back as that default. With ID 42 the text ends " WHERE  [ID]
    ''' = 42". An ID that matches no row produces an UPDATE that changes nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ItemForAttention(ByVal typTMS_ItemForAttention As cls_TMS_ItemForAttention, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_TMS_ItemForAttention = ""

        Try
            With typTMS_ItemForAttention
                GetSQL_Update_TMS_ItemForAttention = " UPDATE [TMS_ItemForAttention] "
                GetSQL_Update_TMS_ItemForAttention &= " SET "
                GetSQL_Update_TMS_ItemForAttention &= " [FleetID] = " & .FleetID & ", "
                GetSQL_Update_TMS_ItemForAttention &= " [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate) & ", "
                GetSQL_Update_TMS_ItemForAttention &= " [RequiredDate] = " & typConnection.dbcConnector.Date2SQL(.RequiredDate) & ", "
                GetSQL_Update_TMS_ItemForAttention &= " [CompletedDate] = " & typConnection.dbcConnector.Date2SQL(.CompletedDate) & ", "
                GetSQL_Update_TMS_ItemForAttention &= " [ItemDesc] = " & typConnection.dbcConnector.Str2SQL(.ItemDesc) & ", "
                GetSQL_Update_TMS_ItemForAttention &= " [ItemDetail] = " & typConnection.dbcConnector.Str2SQL(.ItemDetail) & ", "
                GetSQL_Update_TMS_ItemForAttention &= " [PriorityID] = " & .PriorityID & ", "
                GetSQL_Update_TMS_ItemForAttention &= " [JobID] = " & .JobID & ", "
                GetSQL_Update_TMS_ItemForAttention &= " [UserID] = " & .UserID & ", "
                GetSQL_Update_TMS_ItemForAttention &= " [StatusID] = " & .StatusID & ", "
                ' The last SET entry has no trailing comma, so the WHERE clause can follow
                ' directly.
                GetSQL_Update_TMS_ItemForAttention &= " [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated) & " "
                GetSQL_Update_TMS_ItemForAttention &= " WHERE "
                GetSQL_Update_TMS_ItemForAttention &= " [ID] "
                GetSQL_Update_TMS_ItemForAttention &= " = "
                GetSQL_Update_TMS_ItemForAttention &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_TMS_ItemForAttention = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns a SELECT of the twelve columns that Populate_TMS_ItemForAttention reads. sCondition
    ''' is appended verbatim after the FROM clause, so the caller supplies its own WHERE or ORDER BY
    ''' keyword; an empty condition selects the whole table.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ItemForAttention(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_TMS_ItemForAttention = ""

        Try
            GetSQL_TMS_ItemForAttention = " SELECT "
            GetSQL_TMS_ItemForAttention &= "  [ID] "
            GetSQL_TMS_ItemForAttention &= ", [FleetID] "
            GetSQL_TMS_ItemForAttention &= ", [EnteredDate] "
            GetSQL_TMS_ItemForAttention &= ", [RequiredDate] "
            GetSQL_TMS_ItemForAttention &= ", [CompletedDate] "
            GetSQL_TMS_ItemForAttention &= ", [ItemDesc] "
            GetSQL_TMS_ItemForAttention &= ", [ItemDetail] "
            GetSQL_TMS_ItemForAttention &= ", [PriorityID] "
            GetSQL_TMS_ItemForAttention &= ", [JobID] "
            GetSQL_TMS_ItemForAttention &= ", [UserID] "
            GetSQL_TMS_ItemForAttention &= ", [StatusID] "
            GetSQL_TMS_ItemForAttention &= ", [LastUpdated] "
            GetSQL_TMS_ItemForAttention &= " FROM [TMS_ItemForAttention] "
            GetSQL_TMS_ItemForAttention &= sCondition

        Catch ex As Exception
            GetSQL_TMS_ItemForAttention = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the grid query for one fleet. It joins Param twice, as Priority and as Status, and
    ''' joins User once. All three are LEFT JOINs, so items whose lookup IDs match nothing are still
    ''' listed, with null lookup columns.
    ''' </summary>
    Public Shared Function GetSQL_ItemForAttentionGrid(ByVal lFleetID As Long, ByVal lJobID As Long, ByVal bJobOnly As Boolean, ByVal typConnection As clsConnectionVars) As String

        GetSQL_ItemForAttentionGrid = ""

        Try
            GetSQL_ItemForAttentionGrid = " SELECT "
            GetSQL_ItemForAttentionGrid &= "  IFA.[ID] "
            GetSQL_ItemForAttentionGrid &= ", IFA.[FleetID] "
            GetSQL_ItemForAttentionGrid &= ", IFA.[EnteredDate] "
            GetSQL_ItemForAttentionGrid &= ", IFA.[RequiredDate] "
            GetSQL_ItemForAttentionGrid &= ", IFA.[CompletedDate] "
            GetSQL_ItemForAttentionGrid &= ", IFA.[ItemDesc] "
            GetSQL_ItemForAttentionGrid &= ", IFA.[ItemDetail] "
            GetSQL_ItemForAttentionGrid &= ", IFA.[PriorityID] "
            GetSQL_ItemForAttentionGrid &= ", IFA.[JobID] "
            GetSQL_ItemForAttentionGrid &= ", IFA.[UserID] "
            GetSQL_ItemForAttentionGrid &= ", IFA.[StatusID] "
            GetSQL_ItemForAttentionGrid &= ", IFA.[LastUpdated] "
            ' The Select column is 1 for items already tied to a job (JobID above 0) and 0
            ' otherwise.
            GetSQL_ItemForAttentionGrid &= ", CASE WHEN IFA.JobID > 0 THEN 1 ELSE 0 END AS [Select] "
            GetSQL_ItemForAttentionGrid &= ", Priority.Code AS PriorityCode "
            GetSQL_ItemForAttentionGrid &= ", Priority.Desc AS PriorityDesc "
            GetSQL_ItemForAttentionGrid &= ", Priority.Numfield1 AS Priority "
            GetSQL_ItemForAttentionGrid &= ", Status.Code AS StatusCode "
            GetSQL_ItemForAttentionGrid &= ", Status.Desc AS StatusDesc "
            GetSQL_ItemForAttentionGrid &= ", Status.Numfield1 AS Status "
            GetSQL_ItemForAttentionGrid &= ", [User].Username "
            GetSQL_ItemForAttentionGrid &= ", [User].Name "
            GetSQL_ItemForAttentionGrid &= " FROM [TMS_ItemForAttention] AS IFA "
            GetSQL_ItemForAttentionGrid &= " LEFT JOIN Param AS Priority ON Priority.ID = IFA.PriorityID "
            GetSQL_ItemForAttentionGrid &= " LEFT JOIN Param AS Status ON Status.ID = IFA.StatusID "
            GetSQL_ItemForAttentionGrid &= " LEFT JOIN [User] ON [User].ID = IFA.UserID "
            GetSQL_ItemForAttentionGrid &= " WHERE FleetID = " & lFleetID
            ' With bJobOnly, only items of lJobID are returned; otherwise unassigned items are
            ' included too. Example: lFleetID 5, lJobID 9 and bJobOnly False give " WHERE FleetID
            ' = 5 AND ( JobID = 9 OR JobID = 0 ) ". With lJobID 0, both branches return only
            ' unassigned items.
            If bJobOnly Then
                GetSQL_ItemForAttentionGrid &= " AND   JobID = " & lJobID
            Else
                GetSQL_ItemForAttentionGrid &= " AND ( JobID = " & lJobID & " OR JobID = 0 ) "
            End If

        Catch ex As Exception
            GetSQL_ItemForAttentionGrid = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Primary-key lookup that builds " WHERE [ID] = n" and delegates to the search-clause
    ''' overload. An ID with no row gives back a new, unfilled object.
    ''' </summary>
    Public Shared Function GetTMS_ItemForAttention(ByVal lTMS_ItemForAttentionID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_ItemForAttention

        ' The result is preset to a new object, so an exception still leaves a non-Nothing return
        ' value.
        GetTMS_ItemForAttention = New cls_TMS_ItemForAttention

        Try
            GetTMS_ItemForAttention = GetTMS_ItemForAttention(" WHERE [ID] = " & lTMS_ItemForAttentionID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Only the first matching row is mapped, because Populate_TMS_ItemForAttention is called with
    ''' its default row index 0. When the clause matches several rows, the others are ignored.
    ''' </summary>
    Public Shared Function GetTMS_ItemForAttention(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_ItemForAttention

        GetTMS_ItemForAttention = New cls_TMS_ItemForAttention

        Try
            Dim sSQL As String
            sSQL = ""
            sSQL = GetSQL_TMS_ItemForAttention(typConnection, sSearchClause)
            GetTMS_ItemForAttention = Populate_TMS_ItemForAttention(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a single UPDATE for one item and runs it through ExecTransaction, returning that
    ''' result. The job status row is fetched from the REPAIRS_JOB_STATUS parameters by
    ''' lJobStatusID, and its NumField1 decides whether a status change is added. If an exception is
    ''' caught, the function reaches its end without a Return and yields the Boolean default, False.
    ''' </summary>
    Public Shared Function UpdateServiceJob(ByVal lItemForAttentionID As Long, ByVal lJobID As Long, ByVal lJobStatusID As Long,
                                            ByVal dteCompletedDate As Date, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""

            ' Check the completed status flag and if job completed then update the
            ' Item for Attention status too
            Dim prmParam As cls_Param = typConnection.prmParameters.GetParamClass("REPAIRS_JOB_STATUS", lJobStatusID)

            ' Update the status of the Tyre Repair Item.
            sSQL &= " UPDATE [TMS_ItemForAttention] "
            ' LastUpdated is always stamped with the current local time, not with
            ' dteCompletedDate.
            sSQL &= " SET [JobID] = " & lJobID
            sSQL &= "   , [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(Now)
            ' A JobID of 0 or less skips the status switch, so unlinking an item only clears JobID
            ' and stamps LastUpdated. Any NumField1 other than 5 or 7 has the same effect.
            If lJobID > 0 Then
                Select Case prmParam.NumField1
                    Case 5
                        ' When completed, set status on Tyre Repair to 'Completed' (1)
                        Dim lRepairCompleted As Long = typConnection.prmParameters.GetParamID("REPAIRS_ITEM_STATUS", SearchParam_Types.NumField1, 1, SearchParam_SortByTypes.ID)
                        sSQL &= "   , [StatusID] = " & lRepairCompleted
                        ' CompletedDate takes the caller's date, which can differ from the
                        ' LastUpdated stamp.
                        sSQL &= "   , [CompletedDate] = " & typConnection.dbcConnector.Date2SQL(dteCompletedDate)

                    Case 7
                        ' When Cancelled,  TYREREPAIR should be reset back to 'Entered' status so it can be used for another job.
                        Dim lTyreRepairStatusID As Long = typConnection.prmParameters.GetParamID("REPAIRS_ITEM_STATUS", SearchParam_Types.NumField1, 0, SearchParam_SortByTypes.ID)
                        sSQL &= "   , [StatusID] = " & lTyreRepairStatusID
                        sSQL &= "   , [CompletedDate] = NULL "
                        ' The SET clause built above is rewritten so JobID becomes 0 instead of
                        ' lJobID; for example, lJobID 17 turns " SET [JobID] = 17" into " SET
                        ' [JobID] = 0". The search text must match that fragment exactly, so
                        ' changing its spacing would stop the reset.
                        sSQL = sSQL.Replace(" SET [JobID] = " & lJobID, " SET [JobID] = 0")
                End Select
            End If
            sSQL &= " WHERE [ID] = " & lItemForAttentionID
            Return typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
