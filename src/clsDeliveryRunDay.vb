''' <summary>
''' Moves DeliveryRunDay rows between the database and cls_DeliveryRunDay objects and builds the SQL
''' text for select, insert, update and delete. The save replaces every day of a run: it deletes
''' them by run ID, then inserts each day in memory, and stops at the first failed statement. The
''' grid-data method merges an example schedule from clsDelivCycleSetup with the stored days,
''' matching them on OffsetDays. Errors are passed to typConnection.chlHandler instead of being
''' thrown, and each SQL builder returns an EXEC LogCriticalError call if building fails.
''' </summary>
Public Class clsDeliveryRunDay

    ''' <summary>
    ''' ID, DeliveryRunID and OffsetDays are converted implicitly, so a DBNull in any of them throws
    ''' into the handler. StartTime is set only when it is not DBNull and otherwise keeps Date's
    ''' default. The method always returns an object, which may be partly filled after an error.
    ''' </summary>
    Public Shared Function Populate_DeliveryRunDay(ByVal rowLine As DataRowView, ByVal typConnection As clsConnectionVars) As DBStructure.cls_DeliveryRunDay

        Dim typDeliveryRunDay As New cls_DeliveryRunDay

        Try
            With rowLine
                typDeliveryRunDay.ID = .Item("ID")
                typDeliveryRunDay.DeliveryRunID = .Item("DeliveryRunID")
                typDeliveryRunDay.OffsetDays = .Item("OffsetDays")
                If Not IsDBNull(.Item("StartTime")) Then
                    typDeliveryRunDay.StartTime = .Item("StartTime")
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return typDeliveryRunDay

    End Function

    ''' <summary>
    ''' A row index at or past Count returns a default object with ID 0 and no error. For example,
    ''' with three rows, lRow 3 gives defaults.
    ''' </summary>
    Public Shared Function Populate_DeliveryRunDay(ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As DBStructure.cls_DeliveryRunDay

        Dim typDeliveryRunDay As New cls_DeliveryRunDay

        Try
            ' A missing view or table is reported with the connector's last stored error
            ' exception, not with a new one.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf lRow < dtvLines.Count Then
                typDeliveryRunDay = Populate_DeliveryRunDay(dtvLines.Item(lRow), typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return typDeliveryRunDay

    End Function

    ''' <summary>
    ''' Replace-all save: the delete clears every stored day of the run, then each entry in
    ''' DeliveryRunDays is inserted through its own ExecTransaction call. With an empty list, only
    ''' the delete runs and its result is returned.
    ''' </summary>
    Public Shared Function SaveDeliveryRunDays(ByVal typDeliveryRun As DBStructure.cls_DeliveryRun, ByVal typConnection As clsConnectionVars) As Boolean

        Dim Result As Boolean

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Delete_DeliveryRunDay(typDeliveryRun.ID, typConnection)
            Result = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Result Then
                For Each typDay In typDeliveryRun.DeliveryRunDays

                    ' The insert builder reads DeliveryRunID from the day itself, so the run's ID
                    ' must be stamped first. This changes the caller's day objects.
                    typDay.DeliveryRunID = typDeliveryRun.ID

                    sSQL = GetSQL_Insert_DeliveryRunDay(typDay, typConnection)
                    Result = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If Not Result Then Exit For

                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' The ID column is not written. Numbers are concatenated directly, and StartTime is formatted
    ''' by Date2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DeliveryRunDay(ByVal typDeliveryRunDay As cls_DeliveryRunDay, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typDeliveryRunDay

                sSQL = " INSERT INTO [DeliveryRunDay] "
                sSQL &= " ( "
                sSQL &= "  [DeliveryRunID] "
                sSQL &= ", [OffsetDays] "
                sSQL &= ", [StartTime] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .DeliveryRunID
                sSQL &= ", " & .OffsetDays
                ' A StartTime that was DBNull when loaded still holds Date's default value here.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.StartTime)
                sSQL &= " ) "

            End With

        Catch ex As Exception
            ' On failure, the caller receives a logging call to run in place of a half-built
            ' INSERT.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Only OffsetDays and StartTime change. DeliveryRunID is left as stored, and the row is chosen
    ''' by its own ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_DeliveryRunDay(ByVal typDeliveryRunDay As cls_DeliveryRunDay, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typDeliveryRunDay

                sSQL = " UPDATE [DeliveryRunDay] "
                sSQL &= " SET "
                sSQL &= "  [OffsetDays] = " & .OffsetDays
                sSQL &= ", [StartTime] = " & typConnection.dbcConnector.Date2SQL(.StartTime)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Filters on DeliveryRunID, not on the day's ID, so it removes all days of one run, which
    ''' SaveDeliveryRunDays relies on.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DeliveryRunDay(ByVal lDeliveryRunID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [DeliveryRunDay] "
            sSQL &= " WHERE "
            sSQL &= " [DeliveryRunID] = " & lDeliveryRunID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must carry its own WHERE, as in "WHERE
    ''' DeliveryRunID = 5". An empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_DeliveryRunDay(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [DeliveryRunID] "
            sSQL &= ", [OffsetDays] "
            sSQL &= ", [StartTime] "
            sSQL &= " FROM [DeliveryRunDay] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns one row per example-schedule day, each with added DeliveryRunID, StartTime, Selected
    ''' and ID columns. Days already stored for lDeliveryRunID are marked Selected, and their
    ''' StartTime is copied in.
    ''' </summary>
    Public Shared Function GetDeliveryRunGridData(ByVal typSetup As cls_TMS_DelivCycleSetup, ByVal lDeliveryRunID As Long, ByVal typConnection As clsConnectionVars) As DataView

        Dim dvResult As DataView = Nothing

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_DeliveryRunDay("WHERE DeliveryRunID = " & lDeliveryRunID, typConnection)

            Dim dvExisting As DataView = typConnection.dbcConnector.GetDataView(sSQL)

            ' If the schedule is Nothing, the method returns Nothing, and the added columns are
            ' never created.
            dvResult = clsDelivCycleSetup.GetExampleSchedule(typSetup, typConnection)

            If dvResult Is Nothing Then Exit Try

            ' DataColumnCollection.Add rejects names that already exist, so the schedule table
            ' must not already contain these four columns.
            dvResult.Table.Columns.Add("DeliveryRunID", GetType(Long))
            dvResult.Table.Columns.Add("StartTime", GetType(DateTime))
            dvResult.Table.Columns.Add("Selected", GetType(Integer))
            dvResult.Table.Columns.Add("ID", GetType(Long))

            For Each dvLine As DataRowView In dvResult
                ' Every row starts unselected, with ID and DeliveryRunID 0 and StartTime DBNull. A
                ' match sets only Selected and StartTime, so ID stays 0 even for a stored day.
                dvLine.Item("DeliveryRunID") = 0
                dvLine.Item("Selected") = DBConnector.YesNoType.No
                dvLine.Item("ID") = 0

                If dvExisting IsNot Nothing Then
                    ' The filter is replaced on each row. For example, if stored offsets are 0 and
                    ' 2 and the schedule has offsets 0 to 6, only rows 0 and 2 become Yes. If
                    ' offsets repeat, only the first match's StartTime is used.
                    dvExisting.RowFilter = "OffsetDays = " & dvLine.Item("OffsetDays")
                    If dvExisting.Count > 0 Then
                        dvLine.Item("Selected") = DBConnector.YesNoType.Yes
                        dvLine.Item("StartTime") = dvExisting.Item(0).Item("StartTime")
                    End If
                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return dvResult

    End Function

End Class
