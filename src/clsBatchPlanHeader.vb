' Maps rows of the FML_BatchPlanHeader table to cls_FML_BatchPlanHeader objects using shared
' functions that build SQL text, run it through the connector in clsConnectionVars, and copy
' result rows into objects. Reads go from GetFML_BatchPlanHeader to GetSQL_FML_BatchPlanHeader,
' then to the connector's GetDataSet, then to Populate_FML_BatchPlanHeader, which turns row 0 into
' an object. Writes go from an object through the GetSQL_Insert or GetSQL_Update builder to the
' connector's ExecSQL. Each function catches its own exceptions and reports them to the
' connection's handler instead of throwing, so a caller sees failure only as False, a default
' object or a logging statement returned in place of the SQL. ExistFML_BatchPlanHeader finds a row
' by its three batch IDs and returns its ID, which an update needs in the object's ID.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports DBConnector
Imports DBStructure.CentralClass
Imports DBStructure.UserControlClass
''' <summary>
''' Holds no state: every member is Shared and gets the connection object on each call, which
''' supplies the connector (query, execute, date text, emptiness test) and the error handler.
''' </summary>
Public Class clsBatchPlanHeader

#Region "Populate_FML_BatchPlanHeader Function"
    ''' <summary>
    ''' Populates If found ,the class cls_FML_BatchPlanHeader with the values 
    ''' contained in the DB table FML_BatchPlanHeader into the cls_FML_BatchPlanHeader Object 
    ''' </summary>
    ''' <param name="dtsDataset">Dataset Containing Values to be passed into the class cls_FML_BatchPlanHeader Object  </param>
    ''' <param name="typConnection">Knowing Connection Paramiters </param>
    ''' <param name="lRow">Rrequested Row Desired If more than one row populated into the DataSet </param>
    ''' <returns>cls_FML_BatchPlanHeader Object</returns>
    ''' <remarks>This Function DOES NOT ACCESS the DB</remarks>
    Public Shared Function Populate_FML_BatchPlanHeader(ByVal dtsDataset As DataSet,
                                      ByVal typConnection As clsConnectionVars,
                                      Optional ByVal lRow As Long = 0) As cls_FML_BatchPlanHeader

        ' This new default object is returned unchanged when the dataset is empty, when the
        ' emptiness test reports an error, or when an exception is raised before any field is set.
        Dim typFML_BatchPlanHeader As New cls_FML_BatchPlanHeader
        Dim dtrRow As DataRow

        Try

            ' There is no Case for True, so an empty dataset is not reported as an error and
            ' simply yields the default object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error
                    With typConnection
                        .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End With

                Case TrueFalseErrorType.False

                    ' lRow is narrowed with CInt, so it must fit in an Integer and be below the
                    ' table's row count; otherwise the exception goes to the Catch and the object
                    ' comes back unfilled.
                    dtrRow = dtsDataset.Tables(0).Rows(CInt(lRow))

                    ' The ID and count columns are cast without a DBNull check, so a null in any
                    ' of them raises an exception, and the object comes back filled only up to
                    ' that column.
                    typFML_BatchPlanHeader.ID = CType(dtrRow.Item("ID"), Long)
                    typFML_BatchPlanHeader.TopMostMasterBatchID = CType(dtrRow.Item("TopMostMasterBatchID"), Long)
                    typFML_BatchPlanHeader.MasterBatchID = CType(dtrRow.Item("MasterBatchID"), Long)
                    typFML_BatchPlanHeader.BatchCardID = CType(dtrRow.Item("BatchCardID"), Long)
                    ' Nullable date columns are copied only when present; a null leaves the
                    ' property at whatever the new object holds by default.
                    If Not IsDBNull(dtrRow.Item("UsingStartDate")) Then
                        typFML_BatchPlanHeader.UsingStartDate = CType(dtrRow.Item("UsingStartDate"), Date)
                    End If
                    If Not IsDBNull(dtrRow.Item("UsingDueDate")) Then
                        typFML_BatchPlanHeader.UsingDueDate = CType(dtrRow.Item("UsingDueDate"), Date)
                    End If
                    typFML_BatchPlanHeader.UsingStartASAP = CType(dtrRow.Item("UsingStartASAP"), Integer)
                    typFML_BatchPlanHeader.UsingHaveReadyBy = CType(dtrRow.Item("UsingHaveReadyBy"), Integer)
                    If Not IsDBNull(dtrRow.Item("DateScheduleRun")) Then
                        typFML_BatchPlanHeader.DateScheduleRun = CType(dtrRow.Item("DateScheduleRun"), Date)
                    End If
                    typFML_BatchPlanHeader.ScheduledByUserID = CType(dtrRow.Item("ScheduledByUserID"), Long)
                    If Not IsDBNull(dtrRow.Item("DateScheduleUpdated")) Then
                        typFML_BatchPlanHeader.DateScheduleUpdated = CType(dtrRow.Item("DateScheduleUpdated"), Date)
                    End If
                    typFML_BatchPlanHeader.UpdatedByUserID = CType(dtrRow.Item("UpdatedByUserID"), Long)
                    ' This column comes from the LEFT JOIN in GetSQL_FML_BatchPlanHeader, not from
                    ' the table itself, and ToString turns a missing master batch (DBNull) into
                    ' text instead of throwing.
                    typFML_BatchPlanHeader._TopMostMasterBatchNumber = dtrRow.Item("TopMostMasterBatchNumber").ToString

            End Select

        Catch Ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return (typFML_BatchPlanHeader)

    End Function
#End Region

#Region "xxx"
    ''' <summary>
    ''' lFoundID is ByRef so the matching row's ID reaches the caller; it is set to 0 when nothing
    ''' matches and left untouched when the emptiness test reports an error, while the result is
    ''' False in both cases.
    ''' </summary>
    Public Shared Function ExistFML_BatchPlanHeader(ByVal typFML_BatchHeader As cls_FML_BatchPlanHeader,
                                             ByVal typConnection As clsConnectionVars,
                                             Optional ByRef lFoundID As Long = 0) As Boolean

        Dim bolRetVal As Boolean = False

        Try

            Dim sSQL As String = ""
            Dim SearchCondition As String = ""

            ' Uses the three IDs exactly as the object holds them; unlike the three-ID
            ' GetFML_BatchPlanHeader overload, a TopMostMasterBatchID of 0 is not replaced by the
            ' MasterBatchID.
            SearchCondition = " WHERE [TopMostMasterBatchID] = " & typFML_BatchHeader.TopMostMasterBatchID
            SearchCondition += " AND [MasterBatchID] = " & typFML_BatchHeader.MasterBatchID
            SearchCondition += " AND [BatchCardID] = " & typFML_BatchHeader.BatchCardID
            ' The condition is appended after the subquery aliased PlanHeader, so the unqualified
            ' column names resolve against that derived table.
            sSQL = GetSQL_FML_BatchPlanHeader(typConnection, SearchCondition)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    With typConnection
                        .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End With
                Case TrueFalseErrorType.True
                    lFoundID = 0
                    bolRetVal = False

                Case TrueFalseErrorType.False
                    ' If several rows match, only the first row of the default view supplies the
                    ' ID.
                    lFoundID = CType(dtsDataset.Tables(0).DefaultView(0).Item("ID"), Long)
                    bolRetVal = True

            End Select

        Catch Ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return bolRetVal

    End Function


    ''' <summary>
    ''' Writes every column of the row whose ID equals the object's ID, so the object must carry a
    ''' real ID, for example one from ExistFML_BatchPlanHeader or a GetFML_BatchPlanHeader call; a
    ''' nonexistent ID still counts as success, depending only on what ExecSQL returns.
    ''' </summary>
    Public Shared Function UpdateFML_BatchPlanHeader(ByVal typFML_BatchPlanHeader As cls_FML_BatchPlanHeader,
                                                     ByVal typConnection As clsConnectionVars) As Boolean

        Dim bolRetVal As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_FML_BatchPlanHeader(typFML_BatchPlanHeader, typConnection)
            bolRetVal = typConnection.dbcConnector.ExecSQL(sSQL)

            ' A False result from ExecSQL is reported using the connector's stored exception, and
            ' False is also returned when an exception is caught below.
            If Not bolRetVal Then
                With typConnection
                    .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End With
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return bolRetVal

    End Function


    ''' <summary>
    ''' Runs the INSERT text as built; no ID is read back, so a caller needing the new row's ID can
    ''' look it up with ExistFML_BatchPlanHeader using the same three batch IDs.
    ''' </summary>
    Public Shared Function InsertFML_BatchPlanHeader(ByVal typFML_BatchPlanHeader As cls_FML_BatchPlanHeader,
                                                     ByVal typConnection As clsConnectionVars) As Boolean

        Dim bolRetVal As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_FML_BatchPlanHeader(typFML_BatchPlanHeader, typConnection)
            bolRetVal = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bolRetVal Then
                With typConnection
                    .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End With
            End If

        Catch Ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return bolRetVal

    End Function


    ''' <summary>
    ''' Builds the text only; InsertFML_BatchPlanHeader runs it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_BatchPlanHeader(ByVal typFML_BatchPlanHeader As cls_FML_BatchPlanHeader,
                                                            ByVal typConnection As clsConnectionVars) As String

        Dim sRetVal As String = ""

        Try

            With typFML_BatchPlanHeader

                sRetVal = " INSERT INTO [FML_BatchPlanHeader] "

                ' ID and TopMostMasterBatchNumber are not written: the number is read from the
                ' join and is not a column of this table. The column list and the VALUES list must
                ' stay in the same order, one entry each.
                sRetVal += " ( "
                sRetVal += "  [TopMostMasterBatchID] "
                sRetVal += ", [MasterBatchID] "
                sRetVal += ", [BatchCardID] "
                sRetVal += ", [UsingStartDate] "
                sRetVal += ", [UsingDueDate] "
                sRetVal += ", [UsingStartASAP] "
                sRetVal += ", [UsingHaveReadyBy] "
                sRetVal += ", [DateScheduleRun] "
                sRetVal += ", [ScheduledByUserID] "
                sRetVal += ", [DateScheduleUpdated] "
                sRetVal += ", [UpdatedByUserID] "
                sRetVal += " ) "

                sRetVal += " VALUES "

                sRetVal += " ( "
                sRetVal += "  " & .TopMostMasterBatchID
                sRetVal += ", " & .MasterBatchID
                sRetVal += ", " & .BatchCardID
                ' Dates are rendered by the connector's Date2SQL instead of being concatenated
                ' directly, so their SQL form follows that one routine.
                sRetVal += ", " & typConnection.dbcConnector.Date2SQL(.UsingStartDate)
                sRetVal += ", " & typConnection.dbcConnector.Date2SQL(.UsingDueDate)
                sRetVal += ", " & .UsingStartASAP
                sRetVal += ", " & .UsingHaveReadyBy
                sRetVal += ", " & typConnection.dbcConnector.Date2SQL(.DateScheduleRun)
                sRetVal += ", " & .ScheduledByUserID
                sRetVal += ", " & typConnection.dbcConnector.Date2SQL(.DateScheduleUpdated)
                sRetVal += ", " & .UpdatedByUserID
                sRetVal += " ) "

            End With

        Catch Ex As Exception

            ' On failure the caller gets a call to LogCriticalError naming this method instead of
            ' an INSERT, so running the result logs the failure instead of touching the table.
            sRetVal = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return (sRetVal)

    End Function

    ''' <summary>
    ''' Rewrites all eleven data columns, including the three batch IDs, so fields left at default
    ''' on the object overwrite the stored values.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_BatchPlanHeader(ByVal typFML_BatchPlanHeader As cls_FML_BatchPlanHeader,
                                                            ByVal typConnection As clsConnectionVars) As String

        Dim sRetVal As String = ""

        Try

            With typFML_BatchPlanHeader

                sRetVal = " UPDATE [FML_BatchPlanHeader] "
                sRetVal += " SET "
                sRetVal += "  [TopMostMasterBatchID] = " & .TopMostMasterBatchID
                sRetVal += ", [MasterBatchID] = " & .MasterBatchID
                sRetVal += ", [BatchCardID] = " & .BatchCardID
                sRetVal += ", [UsingStartDate] = " & typConnection.dbcConnector.Date2SQL(.UsingStartDate)
                sRetVal += ", [UsingDueDate] = " & typConnection.dbcConnector.Date2SQL(.UsingDueDate)
                sRetVal += ", [UsingStartASAP] = " & .UsingStartASAP
                sRetVal += ", [UsingHaveReadyBy] = " & .UsingHaveReadyBy
                sRetVal += ", [DateScheduleRun] = " & typConnection.dbcConnector.Date2SQL(.DateScheduleRun)
                sRetVal += ", [ScheduledByUserID] = " & .ScheduledByUserID
                sRetVal += ", [DateScheduleUpdated] = " & typConnection.dbcConnector.Date2SQL(.DateScheduleUpdated)
                sRetVal += ", [UpdatedByUserID] = " & .UpdatedByUserID


                sRetVal += " WHERE "
                sRetVal += " [ID] "
                sRetVal += " = "
                ' The row is picked only by ID; an ID of 0 matches no row unless the table holds
                ' one with that ID.
                sRetVal += CStr(.ID)

            End With

        Catch Ex As Exception

            ' As in the insert builder, a failure yields a logging statement that callers run in
            ' place of the UPDATE.
            sRetVal = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return (sRetVal)

    End Function


    ''' <summary>
    ''' Only builds the DELETE text, keyed on ID alone; this class has no function that runs it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_BatchPlanHeader(ByVal typFML_BatchPlanHeader As cls_FML_BatchPlanHeader,
                                                            ByVal typConnection As clsConnectionVars) As String

        Dim sRetVal As String = ""

        Try

            sRetVal = " DELETE [FML_BatchPlanHeader] "
            sRetVal += " WHERE "
            sRetVal += " [ID] = " & typFML_BatchPlanHeader.ID

        Catch Ex As Exception

            sRetVal = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return (sRetVal)

    End Function

#End Region

#Region "GetSQL_FML_BatchPlanHeader Function"
    ''' <summary>
    ''' Return the SQL to retrieve values from the DB table FML_BatchPlanHeader
    ''' </summary>
    ''' <param name="typConnection">Connection parameters</param>
    ''' <param name="sCondition">An SQL Where clause</param>
    ''' <returns>SQL string</returns>
    ''' <remarks>This function does not access the DB</remarks>
    Public Shared Function GetSQL_FML_BatchPlanHeader(ByVal typConnection As clsConnectionVars,
                                                       Optional ByVal sCondition As String = "") As String

        Dim sRetVal As String = ""

        Try

            ' The inner SELECT is wrapped as a derived table so callers can filter on the joined
            ' alias TopMostMasterBatchNumber and on bare column names in their WHERE text.
            sRetVal = " SELECT * FROM ("

            sRetVal += " SELECT "
            sRetVal += "  [FML_BatchPlanHeader].[ID] "
            sRetVal += ", [FML_BatchPlanHeader].[TopMostMasterBatchID] "
            sRetVal += ", [FML_BatchPlanHeader].[MasterBatchID] "
            sRetVal += ", [FML_BatchPlanHeader].[BatchCardID] "
            sRetVal += ", [FML_BatchPlanHeader].[UsingStartDate] "
            sRetVal += ", [FML_BatchPlanHeader].[UsingDueDate] "
            sRetVal += ", [FML_BatchPlanHeader].[UsingStartASAP] "
            sRetVal += ", [FML_BatchPlanHeader].[UsingHaveReadyBy] "
            sRetVal += ", [FML_BatchPlanHeader].[DateScheduleRun] "
            sRetVal += ", [FML_BatchPlanHeader].[ScheduledByUserID] "
            sRetVal += ", [FML_BatchPlanHeader].[DateScheduleUpdated] "
            sRetVal += ", [FML_BatchPlanHeader].[UpdatedByUserID] "
            sRetVal += ", [FML_MasterBatch].BatchNumber AS TopMostMasterBatchNumber"
            sRetVal += " FROM [FML_BatchPlanHeader] "
            ' A LEFT JOIN keeps plan headers whose top-most master batch has no matching
            ' FML_MasterBatch row; their TopMostMasterBatchNumber is then null.
            sRetVal += " LEFT JOIN [FML_MasterBatch] ON [FML_MasterBatch].ID = [FML_BatchPlanHeader].[TopMostMasterBatchID] "

            sRetVal += " ) AS PlanHeader "
            ' sCondition is appended verbatim, so it must begin with its own space and WHERE; left
            ' empty, the query returns every plan header.
            sRetVal += sCondition

        Catch Ex As Exception

            sRetVal = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return (sRetVal)
    End Function
#End Region

#Region "GetFML_BatchPlanHeader Function"
    ''' <summary>
    ''' Returns a populated cls_FML_BatchPlanHeader Object from the DB Table FML_BatchPlanHeader
    ''' </summary>
    ''' <param name="lFML_BatchPlanHeaderID">ID of object requested from the DB Row FML_BatchPlanHeader</param>
    ''' <param name="typConnection">knowing Connection Paramiters</param>
    ''' <returns>A populated cls_FML_BatchPlanHeader object</returns>
    ''' <remarks>This Function DOES Access the DB</remarks>
    Public Shared Function GetFML_BatchPlanHeader(ByVal lFML_BatchPlanHeaderID As Long,
                                        ByVal typConnection As clsConnectionVars) As cls_FML_BatchPlanHeader

        Dim typFML_BatchPlanHeader As New cls_FML_BatchPlanHeader

        Try
            ' Delegates to the search-clause overload; for example, an ID of 42 produces " WHERE
            ' [ID] = 42".
            typFML_BatchPlanHeader = GetFML_BatchPlanHeader(" WHERE [ID] = " & lFML_BatchPlanHeaderID, typConnection)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return (typFML_BatchPlanHeader)
    End Function


    ''' <summary>
    ''' sSearchClause must be a complete WHERE clause; only row 0 of the result is turned into an
    ''' object, and no match gives a default object.
    ''' </summary>
    Public Shared Function GetFML_BatchPlanHeader(ByVal sSearchClause As String,
                        ByVal typConnection As clsConnectionVars) As cls_FML_BatchPlanHeader
        Dim typFML_BatchPlanHeader As New cls_FML_BatchPlanHeader
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FML_BatchPlanHeader(typConnection, sSearchClause)
            typFML_BatchPlanHeader = Populate_FML_BatchPlanHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch Ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return (typFML_BatchPlanHeader)

    End Function

    Public Shared Function GetFML_BatchPlanHeader(ByVal lTopMostMasterBatchID As Long, ByVal lMasterBatchID As Long, ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As cls_FML_BatchPlanHeader

        Dim typFML_BatchPlanHeader As New cls_FML_BatchPlanHeader

        Try
            Dim Searchcondition As String = ""
            Dim sSQL As String = ""

            'If the top-most master batch is zero, the master batch is the top-most one
            If lTopMostMasterBatchID = 0 And lMasterBatchID > 0 Then
                Searchcondition = " WHERE [TopMostMasterBatchID] = " & lMasterBatchID
            Else
                Searchcondition = " WHERE [TopMostMasterBatchID] = " & lTopMostMasterBatchID

            End If
            Searchcondition += " AND [MasterBatchID] = " & lMasterBatchID
            Searchcondition += " AND [BatchCardID] = " & lBatchCardID
            ' As in the other reads, the result is the first matching row, or a default object if
            ' none match.
            sSQL = GetSQL_FML_BatchPlanHeader(typConnection, Searchcondition)
            typFML_BatchPlanHeader = Populate_FML_BatchPlanHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch Ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return (typFML_BatchPlanHeader)

    End Function

#End Region

End Class
