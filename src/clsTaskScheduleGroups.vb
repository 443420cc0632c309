' Loads, checks and saves the links between a task schedule and its reporting groups, held as rows
' of the TaskScheduleGroups table and joined to Param for each group's code and description. Reads
' run from GetTaskScheduleGroups through GetSQL_TaskScheduleGroups and the connector's GetDataSet
' into Populate_TaskScheduleGroups, which turns one row into a cls_TaskScheduleGroups. Edits flow
' the other way: SaveTaskScheduleGroupsToClass rebuilds the schedule's ReportingGroups array from
' the grid, then SaveTaskScheduleGroups replaces the stored rows by deleting them all and
' inserting one per array element. Every method shares the caller's clsConnectionVars, whose
' connector runs SQL and holds transaction and error state and whose handler reports failures.
Imports CentralHandlerLibrary.Handler
Imports ICSGrid.StdGrid

Public Class clsTaskScheduleGroups
    ''' <summary>
    ''' Builds one cls_TaskScheduleGroups from row iRow of the first table. On an empty dataset or
    ''' any exception, the failure is reported and the object is returned with whatever fields were
    ''' set so far, zero for the rest.
    ''' </summary>
    Public Shared Function Populate_TaskScheduleGroups(ByVal dtsDataset As DataSet, _
                                ByVal typConnection As clsConnectionVars, _
                                Optional ByVal iRow As Integer = 0) As cls_TaskScheduleGroups
        Populate_TaskScheduleGroups = New cls_TaskScheduleGroups
        Try
            ' DatasetIsEmpty answers with a three-way value, so an Error result matches neither
            ' case and the object comes back unfilled without any message.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException(), _
                    Microsoft.VisualBasic.MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' CLng on a DBNull column throws, which lands in the Catch below and
                        ' leaves later fields at zero.
                        Populate_TaskScheduleGroups.ID = CLng(.Item("ID"))
                        Populate_TaskScheduleGroups.TaskScheduleID = CLng(.Item("TaskScheduleID"))
                        Populate_TaskScheduleGroups.ScheduledTaskGroupID = CLng(.Item("ScheduledTaskGroupID"))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds typTaskSchedule.ReportingGroups from the rows bound to the grid. Returns True only
    ''' when every row passed validation. On False, the array keeps whatever was collected before
    ''' the stop.
    ''' </summary>
    Public Shared Function SaveTaskScheduleGroupsToClass(ByVal grdReportGroup As ICSGrid.StdGrid, _
                                    ByVal typTaskSchedule As cls_TaskSchedule, _
                                    ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim iRow As Integer
            Dim iNewArrayUbound As Integer
            Dim sGridHeader As String = ""
            With grdReportGroup
                ' The visible caption of the GroupCode column is read so the validation message
                ' names the column as the user sees it.
                sGridHeader = .TableStyles(0).GridColumnStyles(.ColIndex("GroupCode")).HeaderText
            End With
            ' ReDim to -1 gives an empty array rather than Nothing, so appending starts at index 0
            ' and a grid with no valid groups ends with Length 0.
            ReDim typTaskSchedule.ReportingGroups(-1)
            ' Works on the whole DataSet behind the view, so rows hidden by the view's filter are
            ' still checked and saved.
            Dim dtsDataset As DataSet = CType(grdReportGroup.DataSource, DataView).Table.DataSet
            gcmlFunction.MakeDefault(dtsDataset, "")
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.True Then
                Return False
            End If
            For iRow = 0 To dtsDataset.Tables(0).Rows.Count - 1
                With dtsDataset.Tables(0).Rows(iRow)
                    ' A row with a typed group code but a group ID of 0 means the code did not
                    ' resolve to a group, so the whole save is refused and focus returns to the
                    ' grid.
                    If .Item("GroupCode").ToString <> "" And .Item("ScheduledTaskGroupID") = 0 Then
                        typConnection.chlHandler.MLMsg_Handler("stdInvalid", _
                                                   Microsoft.VisualBasic.MsgBoxStyle.Exclamation, _
                                                   {sGridHeader})
                        grdReportGroup.Focus()
                        Return False
                    End If
                    ' Only rows with a positive group ID are kept; a fully blank row, with no code
                    ' and ID 0, is skipped without a message.
                    If .Item("ScheduledTaskGroupID") > 0 Then
                        ' Length is the next free index: holding 2 groups, Length is 2, ReDim
                        ' Preserve (2) grows the array to 3 elements and slot 2 takes the new
                        ' group.
                        iNewArrayUbound = typTaskSchedule.ReportingGroups.Length
                        ReDim Preserve typTaskSchedule.ReportingGroups(iNewArrayUbound)
                        ' Reuses the single-row reader on the same dataset; the row's
                        ' TaskScheduleID is overwritten later by SaveTaskScheduleGroups, so rows
                        ' for a new schedule need not carry it yet.
                        typTaskSchedule.ReportingGroups(iNewArrayUbound) = Populate_TaskScheduleGroups(dtsDataset, _
                                                           typConnection, _
                                                          iRow)
                    End If
                End With
            Next iRow
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs one UPDATE inside a transaction it opens itself, commits only when the statement
    ''' succeeded, and otherwise rolls back and reports the connector's error.
    ''' </summary>
    Public Shared Function UpdateTaskScheduleGroups(ByVal typTaskScheduleGroups As cls_TaskScheduleGroups, _
                    ByVal typConnection As clsConnectionVars) As Boolean
        ' Starting at False means an exception leaves False as the result.
        UpdateTaskScheduleGroups = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_TaskScheduleGroups(typTaskScheduleGroups:=typTaskScheduleGroups, typConnection:=typConnection)
            UpdateTaskScheduleGroups = typConnection.dbcConnector.ExecTransaction(sSQL)
            If UpdateTaskScheduleGroups = True Then
                UpdateTaskScheduleGroups = typConnection.dbcConnector.CommitTransaction()
            End If
            If UpdateTaskScheduleGroups = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException(), _
                    Microsoft.VisualBasic.MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Replaces all stored links for the schedule: one DELETE by TaskScheduleID, then one INSERT
    ''' per ReportingGroups element. It calls ExecTransaction without beginning, committing or
    ''' rolling back, so transaction control rests with the caller, which must act on the returned
    ''' flag.
    ''' </summary>
    Public Shared Function SaveTaskScheduleGroups(ByVal typTaskSchedule As cls_TaskSchedule, _
                    ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim bOK As Boolean
            Dim sSQL As String = ""
            Dim iRow As Integer
            'delete all entry for the taskschedulegroups
            sSQL = GetSQL_Delete_TaskScheduleGroups(lTaskScheduleID:=typTaskSchedule.ID, _
                                                    typConnection:=typConnection)

            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bOK = False Then
                Return False
            End If
            ' With Nothing or an empty array the schedule ends with no group rows, because the
            ' delete has already run.
            If typTaskSchedule.ReportingGroups Is Nothing Then
                Return True
            End If


            If typTaskSchedule.ReportingGroups.Length = 0 Then ' no group details, just return true
                Return True
            End If


            For iRow = 0 To typTaskSchedule.ReportingGroups.Length - 1
                ' Each group is stamped with the parent schedule's ID before its INSERT is built,
                ' so the links point to that schedule even when it was just created.
                typTaskSchedule.ReportingGroups(iRow).TaskScheduleID = typTaskSchedule.ID
                sSQL = GetSQL_Insert_TaskScheduleGroups(typTaskScheduleGroups:=typTaskSchedule.ReportingGroups(iRow), _
                                                            typConnection:=typConnection)

                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bOK = False Then
                    ' Stops at the first failed insert and returns False; the delete and earlier
                    ' inserts are not undone here.
                    Exit For
                End If
            Next iRow

            Return bOK

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                               ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same single-statement transaction pattern as UpdateTaskScheduleGroups, but after reporting a
    ''' failure it also clears the connector's stored error, so a later call does not report it
    ''' again.
    ''' </summary>
    Public Shared Function InsertTaskScheduleGroups(ByVal typTaskScheduleGroups As cls_TaskScheduleGroups, _
                    ByVal typConnection As clsConnectionVars) As Boolean
        InsertTaskScheduleGroups = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_TaskScheduleGroups(typTaskScheduleGroups:=typTaskScheduleGroups, typConnection:=typConnection)
            InsertTaskScheduleGroups = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertTaskScheduleGroups = True Then
                InsertTaskScheduleGroups = typConnection.dbcConnector.CommitTransaction()
            End If
            If InsertTaskScheduleGroups = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException(), _
                    Microsoft.VisualBasic.MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' ID is left out of the column list, so only the two link values are written; for
    ''' TaskScheduleID 12 and group 5 the values part reads ( 12, 5 ). An empty string is returned
    ''' on error.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TaskScheduleGroups(ByVal typTaskScheduleGroups As cls_TaskScheduleGroups, _
                  ByVal typConnection As clsConnectionVars) As String
        Try
            Dim sSQL As String = ""
            With typTaskScheduleGroups
                sSQL = " INSERT INTO [TaskScheduleGroups] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [TaskScheduleID] " '1
                sSQL = sSQL & ", [ScheduledTaskGroupID] " '2
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .TaskScheduleID '1
                sSQL = sSQL & ", " & .ScheduledTaskGroupID '2
                sSQL = sSQL & " ) "
            End With
            Return sSQL
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Rewrites both link columns of the single row whose ID matches the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_TaskScheduleGroups(ByVal typTaskScheduleGroups As cls_TaskScheduleGroups, _
                  ByVal typConnection As clsConnectionVars) As String
        Try
            Dim sSQL As String = ""
            With typTaskScheduleGroups
                sSQL = " UPDATE [TaskScheduleGroups] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [TaskScheduleID] = " & .TaskScheduleID
                sSQL = sSQL & ", [ScheduledTaskGroupID] = " & .ScheduledTaskGroupID
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
            Return sSQL
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Removes every link for the given schedule in one statement, as the first step of the replace
    ''' in SaveTaskScheduleGroups.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TaskScheduleGroups(ByVal lTaskScheduleID As Long, _
                    ByVal typConnection As clsConnectionVars) As String
        Try
            Dim sSQL As String = ""
            sSQL = " DELETE [TaskScheduleGroups] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " TaskScheduleID = " & lTaskScheduleID
            Return sSQL
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The LEFT JOIN keeps link rows whose group ID has no Param row, with null GroupCode and
    ''' GroupDesc. sCondition is appended as it is, so it must begin with a space and its own WHERE
    ''' or similar keyword.
    ''' </summary>
    Public Shared Function GetSQL_TaskScheduleGroups(ByVal typConnection As clsConnectionVars, _
            Optional ByVal sCondition As String = "") As String
        Try
            Dim sSQL As String = ""
            sSQL = " SELECT "

            sSQL = sSQL & "  [TaskScheduleGroups].[ID] "
            sSQL = sSQL & ", [TaskScheduleGroups].[TaskScheduleID] "
            sSQL = sSQL & ", [TaskScheduleGroups].[ScheduledTaskGroupID] "
            sSQL = sSQL & ", P_Group.Code as GroupCode "
            sSQL = sSQL & ", P_Group.Description as GroupDesc "


            sSQL = sSQL & " FROM [TaskScheduleGroups] "
            sSQL = sSQL & " LEFT JOIN Param AS P_Group ON P_Group.ID = TaskScheduleGroups.ScheduledTaskGroupID "
            sSQL = sSQL & sCondition
            Return sSQL
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Lookup by primary key, delegated to the overload that takes a search clause.
    ''' </summary>
    Public Shared Function GetTaskScheduleGroups(ByVal lTaskScheduleGroupsID As Long, _
                    ByVal typConnection As clsConnectionVars) As cls_TaskScheduleGroups
        GetTaskScheduleGroups = New cls_TaskScheduleGroups
        Try
            GetTaskScheduleGroups = GetTaskScheduleGroups( _
                    sSearchClause:=" WHERE [TaskScheduleGroups].[ID] = " & lTaskScheduleGroupsID, _
                    typConnection:=typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                   ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only row 0 of the result is converted, so if the clause matches several links the others are
    ''' ignored.
    ''' </summary>
    Public Shared Function GetTaskScheduleGroups(ByVal sSearchClause As String, _
                    ByVal typConnection As clsConnectionVars) As cls_TaskScheduleGroups
        GetTaskScheduleGroups = New cls_TaskScheduleGroups
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TaskScheduleGroups(sCondition:=sSearchClause, typConnection:=typConnection)
            GetTaskScheduleGroups = Populate_TaskScheduleGroups( _
                    dtsDataset:=typConnection.dbcConnector.GetDataSet(sSQL), typConnection:=typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                   ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a view over every link of one schedule, with group code and description, for binding
    ''' to a grid. On an empty result the handler is called and Nothing is returned, as also after
    ''' an exception.
    ''' </summary>
    Public Shared Function GetTaskScheduleGroupsDTV(ByVal lTaskScheduleID As Long, _
                ByVal typConnection As clsConnectionVars) As DataView

        Dim dtsDataset As New DataSet
        Dim dtvDataView As DataView = Nothing
        Try
            Dim sSQL As String = ""
            Dim sSearchClause As String = ""

            sSearchClause = " WHERE TaskScheduleID = " & lTaskScheduleID

            sSQL = GetSQL_TaskScheduleGroups(sCondition:=sSearchClause, typConnection:=typConnection)

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException(), _
                    Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsDataset, "")
                dtvDataView = New DataView(dtsDataset.Tables(0))
            End If
            Return dtvDataView
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    ex, MsgBoxStyle.Critical)

        End Try
        Return Nothing
    End Function

End Class
