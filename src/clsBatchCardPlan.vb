' Reads and writes rows of the FML_BatchCardPlan table and rolls their dates up into batch cards
' and master batches. The GetSQL_ functions build the plan-row statements as SQL text, and the
' other functions run them through typConnection.dbcConnector. Failures are passed to
' typConnection.chlHandler.Err_Handler rather than thrown, so callers judge success by the
' returned Boolean or by an object left at its defaults. Reads go through GetSQL_FML_BatchCardPlan
' and one of the Populate_FML_BatchCardPlan overloads. Saves usually go through
' InsertOrMergeFML_BatchCardPlan, which looks a row up by its shift key before choosing update or
' insert, and the Update...WithSchedule functions then recompute schedule dates from the saved
' plan rows.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Math

''' <summary>
''' Holds only Shared functions and no fields, so each call gets its connection and handler from the
''' clsConnectionVars passed in, and nothing is kept between calls.
''' </summary>
Public Class clsBatchCardPlan

#Region "Interface"
    ''' <summary>
    ''' Copies one row of a view into a new plan object by column name. The row must carry every
    ''' column read here, including the batch-card columns that GetSQL_FML_BatchCardPlan joins in. A
    ''' missing column raises inside the Try; the exception is reported, and the object comes back
    ''' filled only up to that column.
    ''' </summary>
    Public Shared Function Populate_FML_BatchCardPlan(drRow As System.Data.DataRowView, _
                                                        typConnection As clsConnectionVars) _
                                                        As cls_FML_BatchCardPlan
        Dim typFML_BatchCardPlan As New cls_FML_BatchCardPlan
        Try
            typFML_BatchCardPlan.ID = drRow("ID")
            typFML_BatchCardPlan.BatchPlanHeaderID = drRow("BatchPlanHeaderID")
            typFML_BatchCardPlan.WarehouseID = drRow("WarehouseID")
            typFML_BatchCardPlan.TopMostMasterBatchID = drRow("TopMostMasterBatchID")
            typFML_BatchCardPlan.DependencyDepth = drRow("DependencyDepth")
            typFML_BatchCardPlan.BatchCardID = drRow("BatchCardID")
            typFML_BatchCardPlan.WorkCentreID = drRow("WorkCentreID")
            typFML_BatchCardPlan.ShiftID = drRow("ShiftID")
            typFML_BatchCardPlan.BatchDateTime = drRow("BatchDateTime")
            typFML_BatchCardPlan.ShiftStartDate = drRow("ShiftStartDate")
            typFML_BatchCardPlan.DurationHours = drRow("DurationHours")
            typFML_BatchCardPlan.Quantity = drRow("Quantity")
            typFML_BatchCardPlan.UOMID = drRow("UOMID")
            ' The batch-card columns come from a LEFT JOIN and may be null. ToString of DBNull is
            ' an empty string and Val of that is 0, so a plan with no matching batch card gets
            ' _StatusID 0, _CompletedQty 0, and so on.
            typFML_BatchCardPlan._StatusID = Val(drRow("StatusID").ToString) '<BatchCardDetails>
            typFML_BatchCardPlan._CompletedQty = Val(drRow("QtyCompleted").ToString) '<BatchCardDetails>
            typFML_BatchCardPlan._FMWorkCentreID = Val(drRow("FMWorkCentreID").ToString) '<BatchCardDetails>
            typFML_BatchCardPlan._FormulaID = Val(drRow("FormulaID").ToString) '<BatchCardDetails>
            typFML_BatchCardPlan._ProductID = Val(drRow("ProductID").ToString) '<BatchCardDetails>
        Catch ex As Exception
            ' The partly filled object is still returned below, so a caller cannot tell a failed
            ' read from a row of defaults except through the handler.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_BatchCardPlan
    End Function
    ''' <summary>
    ''' Fills a plan from row lRow of the first table. On no rows or a read error the new, unfilled
    ''' object is returned. BatchDateTime and ShiftStartDate keep their defaults when null, and the
    ''' batch card fields go through Val of ToString, so null gives 0. Any exception part way leaves the
    ''' remaining fields at their defaults and is reported, not thrown.
    ''' </summary>
    Public Shared Function Populate_FML_BatchCardPlan(dtsDataset As System.Data.DataSet, _
                                                        typConnection As clsConnectionVars, _
                                                        Optional ByVal lRow As Long = 0) _
                                                        As cls_FML_BatchCardPlan
        Dim typFML_BatchCardPlan As New cls_FML_BatchCardPlan
        Try

            ' DatasetIsEmpty has three outcomes. Error reports the connector's stored exception.
            ' False means rows exist and row lRow is copied. True means no rows, and the object
            ' stays at its defaults.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    'the dataset contains records
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' An lRow past the last row raises here and is caught below, so the caller
                        ' gets an unfilled object. GetFML_BatchCardPlans only passes indices from
                        ' 0 to Count-1.
                        typFML_BatchCardPlan.ID = .Item("ID")
                        typFML_BatchCardPlan.BatchPlanHeaderID = .Item("BatchPlanHeaderID")
                        typFML_BatchCardPlan.WarehouseID = .Item("WarehouseID")
                        typFML_BatchCardPlan.BatchCardID = .Item("BatchCardID")
                        typFML_BatchCardPlan.DependencyDepth = .Item("DependencyDepth")
                        typFML_BatchCardPlan.TopMostMasterBatchID = .Item("TopMostMasterBatchID")
                        typFML_BatchCardPlan.WorkCentreID = .Item("WorkCentreID")
                        typFML_BatchCardPlan.ShiftID = .Item("ShiftID")
                        ' ShiftStartDate in this row is the value computed by
                        ' GetCompletionShiftDetails in the select, not the stored column. Saving
                        ' an object read this way writes that computed value back into the table.
                        If Not IsDBNull(.Item("BatchDateTime")) Then typFML_BatchCardPlan.BatchDateTime = .Item("BatchDateTime")
                        If Not IsDBNull(.Item("ShiftStartDate")) Then typFML_BatchCardPlan.ShiftStartDate = .Item("ShiftStartDate")
                        typFML_BatchCardPlan.DurationHours = .Item("DurationHours")
                        typFML_BatchCardPlan.Quantity = .Item("Quantity")
                        typFML_BatchCardPlan.UOMID = .Item("UOMID")
                        typFML_BatchCardPlan._StatusID = Val(.Item("StatusID").ToString) '<BatchCardDetails>
                        typFML_BatchCardPlan._CompletedQty = Val(.Item("QtyCompleted").ToString) '<BatchCardDetails>
                        typFML_BatchCardPlan._FMWorkCentreID = Val(.Item("FMWorkCentreID").ToString) '<BatchCardDetails>
                        typFML_BatchCardPlan._FormulaID = Val(.Item("FormulaID").ToString) '<BatchCardDetails>
                        typFML_BatchCardPlan._ProductID = Val(.Item("ProductID").ToString) '<BatchCardDetails>
                    End With
                ' No rows: there is nothing to copy, and the new object is returned as it was
                ' made.
                Case TrueFalseErrorType.True

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_BatchCardPlan
    End Function
    ''' <summary>
    ''' Overwrites all twelve stored columns of the row whose ID equals the object's ID, so every
    ''' field must be filled first. A partly filled object would write its defaults over the stored
    ''' values. A False from ExecSQL is reported with the connector's last exception and returned.
    ''' </summary>
    Public Shared Function UpdateFML_BatchCardPlan(typFML_BatchCardPlan As cls_FML_BatchCardPlan, _
                                                typConnection As clsConnectionVars) _
                                            As Boolean

        Dim bIsOK As Boolean = False
        Try
            Dim sSQL As String = ""
            ' If the builder itself fails, it returns an EXEC LogCriticalError statement instead
            ' of the update, and that statement is what gets executed next.
            sSQL = GetSQL_Update_FML_BatchCardPlan(typFML_BatchCardPlan, typConnection)

            ' bIsOK stays False if anything here throws, so the caller sees failure whether the
            ' statement failed or the code around it raised.
            bIsOK = typConnection.dbcConnector.ExecSQL(sSQL)
            'Check for errors
            If bIsOK = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsOK
    End Function
  ''' <summary>
  ''' Saves a plan keyed on warehouse, batch card, work centre, shift and the calendar day of
  ''' BatchDateTime. When that key already has another row, Quantity and DurationHours are added to the
  ''' stored ones and the row is overwritten with the passed object's other fields. Example: stored
  ''' 40 units and 2.5 h, passed 60 units and 1.5 h, gives 100 units and 4.0 h. The passed object is
  ''' changed in place: it ends up holding the totals and the stored ID. When the row found is the
  ''' plan's own, it is updated with the passed values and nothing is added.
  ''' </summary>
  Public Shared Function InsertOrMergeFML_BatchCardPlan(typFML_BatchCardPlan As cls_FML_BatchCardPlan, _
                                                        typConnection As clsConnectionVars, _
                                                        Optional ByRef glNewBatchPlanIDs As Generic.List(Of Long) = Nothing, _
                                                        Optional ByRef lBatchCardPlanID As Long = 0) As Boolean
    ' Filled by ExistFML_BatchCardPlan with the ID of the first row that matches the shift key. It
    ' keeps the Long default of 0 when nothing matches.
    Dim lFoundID As Long ' ID of the record already inserted on required date shift
    Dim bResult As Boolean = False

    Try
      ' Fixed True in this method, so whether quantities are summed depends only on whether the
      ' found row is a different one.
      Dim bMerge As Boolean = True 'Merge is the default
      'Check BatchCardPlan Exists on given DateShift
      If ExistFML_BatchCardPlan(typFML_BatchCardPlan, typConnection, lFoundID) Then
        ' Skipping the sum when the found row is the plan's own stops its totals growing on every
        ' resave. For example, resaving plan 7 with 50 units finds row 7 and writes 50, not 100.
        If bMerge AndAlso lFoundID <> typFML_BatchCardPlan.ID Then
          'Merge with existing Record
          Dim typExistingRecord As cls_FML_BatchCardPlan = GetFML_BatchCardPlan(lFoundID, typConnection)
          typFML_BatchCardPlan.Quantity += typExistingRecord.Quantity
          typFML_BatchCardPlan.DurationHours += typExistingRecord.DurationHours
        End If
        'Set ID and Update
        typFML_BatchCardPlan.ID = lFoundID
        ' A failed update returns False at once; UpdateFML_BatchCardPlan has already reported it.
        ' This branch never reaches the ID list or lBatchCardPlanID below, so a merged row is not
        ' added to glNewBatchPlanIDs.
        If Not UpdateFML_BatchCardPlan(typFML_BatchCardPlan, typConnection) Then
          Return False
        End If
      Else ' Not found on given date

        ' The ID overload returns False for IDs of 0 or less without querying. A new object
        ' therefore goes straight to insert, while an object with an existing ID but a new day or
        ' shift is updated in place.
        If ExistFML_BatchCardPlan(typFML_BatchCardPlan.ID, typConnection) Then 'Might have a pre-supplied ID
          'Update then
          If Not UpdateFML_BatchCardPlan(typFML_BatchCardPlan, typConnection) Then
            Return False
          End If
        Else
          'Insert Record
          If Not InsertFML_BatchCardPlan(typFML_BatchCardPlan, typConnection) Then
            Return False
          End If
        End If

        'Keep track of these for popup if asked
        If glNewBatchPlanIDs IsNot Nothing Then
          ' Runs after InsertFML_BatchCardPlan has copied the new identity into the object, so the
          ' ID added is the inserted or updated row's.
          glNewBatchPlanIDs.Add(typFML_BatchCardPlan.ID)
        End If
        ' The ByRef ID is written back only when the caller passed a value above 0. A caller that
        ' leaves the default of 0 gets nothing back through it.
        If lBatchCardPlanID > 0 Then
          lBatchCardPlanID = typFML_BatchCardPlan.ID
        End If

      End If

      ' Reached only when no step returned False or threw. An exception lands in the Catch and
      ' leaves bResult False.
      bResult = True
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return bResult
  End Function

  ''' <summary>
  ''' Inserts every column except ID. It then copies the connector's Identity into the object's ID,
  ''' so callers such as InsertOrMergeFML_BatchCardPlan can use the new key straight away.
  ''' </summary>
  Public Shared Function InsertFML_BatchCardPlan(typFML_BatchCardPlan As cls_FML_BatchCardPlan, _
                                                typConnection As clsConnectionVars) _
                                            As Boolean

        Dim bIsOK As Boolean = False
        Try
            Dim sSQL As String = ""
            ' Like the update, a builder failure turns this into the LogCriticalError call, and
            ' that call is what ExecSQL runs.
            sSQL = GetSQL_Insert_FML_BatchCardPlan(typFML_BatchCardPlan, typConnection)

            bIsOK = typConnection.dbcConnector.ExecSQL(sSQL)
            'Set The ID of the passed structure
            typFML_BatchCardPlan.ID = typConnection.dbcConnector.Identity()
            'Check for errors
            If bIsOK = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsOK
    End Function
    ''' <summary>
    ''' Reports whether a plan row with this ID can be read through the joined select. IDs of 0 or
    ''' less end the function before any query, which returns the Boolean default, False. A query
    ''' error is reported and also gives False.
    ''' </summary>
    Public Shared Function ExistFML_BatchCardPlan(lBatchCardPlanID As Long, _
                                                typConnection As clsConnectionVars) _
                                            As Boolean

        Dim bIsOK As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim sSearch As String = ""
            'Check id is valid
            If lBatchCardPlanID <= 0 Then Exit Function
            ' Because this goes through GetSQL_FML_BatchCardPlan, a row is found only if it
            ' survives that select's CROSS APPLY.
            sSearch = " WHERE [ID] = " & lBatchCardPlanID
            sSQL = GetSQL_FML_BatchCardPlan(typConnection, sSearch)

            Dim dtsDataset As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    bIsOK = True
                Case TrueFalseErrorType.True
                    bIsOK = False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsOK
    End Function
    ''' <summary>
    ''' Looks a plan up by warehouse, batch card, work centre, shift and calendar day, ignoring its
    ''' ID and the other fields. The ID of the first row returned comes back through lFoundID. With
    ''' no ORDER BY, the database decides which of several matching rows comes first.
    ''' </summary>
    Public Shared Function ExistFML_BatchCardPlan(typFML_BatchCardPlan As cls_FML_BatchCardPlan, _
                                                typConnection As clsConnectionVars, _
                                                Optional ByRef lFoundID As Long = 0) _
                                            As Boolean

        Dim bIsOK As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim sSearch As String = ""
            sSearch = " WHERE [WarehouseID] = " & typFML_BatchCardPlan.WarehouseID
            sSearch &= " AND [BatchCardID] = " & typFML_BatchCardPlan.BatchCardID
            sSearch &= " AND [WorkCentreID] = " & typFML_BatchCardPlan.WorkCentreID
            sSearch &= " AND [ShiftID] = " & typFML_BatchCardPlan.ShiftID
            ' DATEDIFF in days compares calendar dates only. For example, 08:00 and 22:30 on the
            ' same day give 0 and match, while 23:59 and 00:01 the next day give 1 and do not.
            sSearch &= " AND DATEDIFF(d,[BatchDateTime]," & typConnection.dbcConnector.Date2SQL(typFML_BatchCardPlan.BatchDateTime) & ")=0 "
            sSQL = GetSQL_FML_BatchCardPlan(typConnection, sSearch)

            Dim dtsDataset As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' DefaultView(0) is the first row of the unsorted, unfiltered view, which is
                    ' the first row the query returned.
                    lFoundID = dtsDataset.Tables(0).DefaultView(0).Item("ID")
                    bIsOK = True
                Case TrueFalseErrorType.True
                    bIsOK = False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsOK
    End Function
    ''' <summary>
    ''' Same lookup, but with a caller-built clause. The clause is appended straight after the
    ''' derived table's alias, so it must begin with WHERE (or ORDER BY) or be empty. Besides the
    ''' ID, it hands back the first row's TopMostMasterBatchID, DependencyDepth and
    ''' BatchPlanHeaderID. An lTopNumRecords above 0 adds TOP n.
    ''' </summary>
    Public Shared Function ExistFML_BatchCardPlan(sWhere As String, _
                                                typConnection As clsConnectionVars, _
                                                Optional ByRef lFoundID As Long = 0, _
                                                Optional ByRef lTopMostMasterBatchID As Long = 0, _
                                                Optional ByRef iDependencyDepth As Integer = 0, _
                                                Optional ByRef lBatchPlanHeaderID As Long = 0, _
                                                Optional lTopNumRecords As Long = 0) _
                                            As Boolean

        Dim bIsOK As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FML_BatchCardPlan(typConnection, sWhere, lTopNumRecords)

            Dim dtsDataset As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' These ByRef outputs are assigned only when a row is found. On no rows or an
                    ' error they keep whatever values the caller passed in.
                    lFoundID = dtsDataset.Tables(0).DefaultView(0).Item("ID")
                    lTopMostMasterBatchID = dtsDataset.Tables(0).DefaultView(0).Item("TopMostMasterBatchID")
                    iDependencyDepth = dtsDataset.Tables(0).DefaultView(0).Item("DependencyDepth")
                    lBatchPlanHeaderID = dtsDataset.Tables(0).DefaultView(0).Item("BatchPlanHeaderID")
                    bIsOK = True
                Case TrueFalseErrorType.True
                    bIsOK = False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsOK
    End Function
    ''' <summary>
    ''' Deletes by the object's ID only; all its other fields are ignored. A failed ExecSQL is
    ''' reported and returned as False.
    ''' </summary>
    Public Shared Function Delete_FML_BatchCardPlan(typFML_BatchCardPlan As cls_FML_BatchCardPlan, _
                                                    typConnection As clsConnectionVars) _
                                                    As Boolean

        Dim bIsOK As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Delete_FML_BatchCardPlan(typFML_BatchCardPlan, typConnection)

            bIsOK = typConnection.dbcConnector.ExecSQL(sSQL)
            'Check for errors
            If bIsOK = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsOK
    End Function
    ''' <summary>
    ''' Values go in as literals: numbers through their default string form and dates through
    ''' Date2SQL. ID is left out so the database assigns it. The batch-card fields held on the
    ''' object are not written, because they belong to FML_BatchCard.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_BatchCardPlan(typFML_BatchCardPlan As cls_FML_BatchCardPlan, _
                                                typConnection As clsConnectionVars) _
                                           As String
        Dim sSQL As String = ""
        Try
            With typFML_BatchCardPlan
                sSQL = " INSERT INTO [FML_BatchCardPlan] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [BatchPlanHeaderID] "
                sSQL = sSQL & ", [WarehouseID] "
                sSQL = sSQL & ", [TopMostMasterBatchID] "
                sSQL = sSQL & ", [DependencyDepth] "
                sSQL = sSQL & ", [BatchCardID] "
                sSQL = sSQL & ", [WorkCentreID] "
                sSQL = sSQL & ", [ShiftID] "
                sSQL = sSQL & ", [BatchDateTime] "
                sSQL = sSQL & ", [ShiftStartDate] "
                sSQL = sSQL & ", [DurationHours] "
                sSQL = sSQL & ", [Quantity] "
                sSQL = sSQL & ", [UOMID] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .BatchPlanHeaderID
                sSQL = sSQL & ", " & .WarehouseID
                sSQL = sSQL & ", " & .TopMostMasterBatchID
                sSQL = sSQL & ", " & .DependencyDepth
                sSQL = sSQL & ", " & .BatchCardID
                sSQL = sSQL & ", " & .WorkCentreID
                sSQL = sSQL & ", " & .ShiftID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.BatchDateTime)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ShiftStartDate)
                sSQL = sSQL & ", " & .DurationHours
                sSQL = sSQL & ", " & .Quantity
                sSQL = sSQL & ", " & .UOMID
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text is a call to LogCriticalError naming this function. The
            ' caller then executes that instead of a partial insert. The other builders below
            ' follow the same pattern.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Writes the same twelve columns as the insert builder, keyed on ID; the ID itself is never
    ''' changed. An object whose ID is still 0 produces WHERE [ID] = 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_BatchCardPlan(typFML_BatchCardPlan As cls_FML_BatchCardPlan, _
                                                typConnection As clsConnectionVars) _
                                           As String
        Dim sSQL As String = ""
        Try
            With typFML_BatchCardPlan
                sSQL = " UPDATE [FML_BatchCardPlan] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [BatchPlanHeaderID] = " & .BatchPlanHeaderID
                sSQL = sSQL & ", [WarehouseID] = " & .WarehouseID
                sSQL = sSQL & ", [TopMostMasterBatchID] = " & .TopMostMasterBatchID
                sSQL = sSQL & ", [DependencyDepth] = " & .DependencyDepth
                sSQL = sSQL & ", [BatchCardID] = " & .BatchCardID
                sSQL = sSQL & ", [WorkCentreID] = " & .WorkCentreID
                sSQL = sSQL & ", [ShiftID] = " & .ShiftID
                sSQL = sSQL & ", [BatchDateTime] = " & typConnection.dbcConnector.Date2SQL(.BatchDateTime)
                sSQL = sSQL & ", [ShiftStartDate] = " & typConnection.dbcConnector.Date2SQL(.ShiftStartDate)
                sSQL = sSQL & ", [DurationHours] = " & .DurationHours
                sSQL = sSQL & ", [Quantity] = " & .Quantity
                sSQL = sSQL & ", [UOMID] = " & .UOMID
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' T-SQL accepts DELETE without FROM, so this removes the single row with the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_BatchCardPlan(typFML_BatchCardPlan As cls_FML_BatchCardPlan, _
                                                    typConnection As clsConnectionVars) _
                                                    As String

        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FML_BatchCardPlan] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typFML_BatchCardPlan.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Here sWhereClause follows the WHERE keyword directly, so it must be a bare condition such as
    ''' [BatchCardID] = 5. This differs from the select builder, whose condition carries its own
    ''' WHERE.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_BatchCardPlan(sWhereClause As String, _
                                                    typConnection As clsConnectionVars) _
                                                    As String

        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FML_BatchCardPlan] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & sWhereClause
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Wraps the plan-row query in a derived table named BatchCardPlan so that sCondition can
    ''' filter and sort on its output names, including the computed ShiftStartDate and the
    ''' batch-card fields. sCondition is appended as given. An lTopNumRecords of 0 or less means no
    ''' TOP.
    ''' </summary>
    Public Shared Function GetSQL_FML_BatchCardPlan(typConnection As clsConnectionVars, _
                                                    Optional ByVal sCondition As String = "", _
                                                    Optional ByVal lTopNumRecords As Long = 0) _
                                                    As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            ' TOP applies to the outer select, after the condition. For example, 1 with WHERE
            ' [BatchCardID] = 12 returns one of that card's plan rows.
            If lTopNumRecords > 0 Then
                sSQL = sSQL & " TOP " & lTopNumRecords.ToString
            End If
            sSQL = sSQL & " * FROM ("
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  BCP.[ID] "
            sSQL = sSQL & ", BCP.[BatchPlanHeaderID] "
            sSQL = sSQL & ", BCP.[WarehouseID] "
            sSQL = sSQL & ", BCP.[TopMostMasterBatchID] "
            sSQL = sSQL & ", BCP.[DependencyDepth] "
            sSQL = sSQL & ", BCP.[BatchCardID] "
            sSQL = sSQL & ", BCP.[WorkCentreID] "
            sSQL = sSQL & ", BCP.[ShiftID] "
            sSQL = sSQL & ", BCP.[BatchDateTime] "
            ' Filters and readers that use ShiftStartDate see the ShiftStartDateTime that
            ' GetCompletionShiftDetails works out from the stored ShiftStartDate and ShiftID, not
            ' the stored value.
            sSQL = sSQL & ", NEWSHIFTDATE.ShiftStartDateTime AS [ShiftStartDate] "
            sSQL = sSQL & ", BCP.[DurationHours] "
            sSQL = sSQL & ", BCP.[Quantity] "
            sSQL = sSQL & ", BCP.[UOMID] "
            sSQL = sSQL & ", BC.[FormulaID] "
            sSQL = sSQL & ", BC.[StatusID] "
            sSQL = sSQL & ", BC.[QtyCompleted] "
            sSQL = sSQL & ", BC.[ParentBatchCardID] "
            sSQL = sSQL & ", BC.[FMWorkCentreID] "
            sSQL = sSQL & ", BC.[ProductID] "
            sSQL = sSQL & " FROM [FML_BatchCardPlan] BCP "
            ' The LEFT JOIN keeps plan rows whose batch card is missing; their batch-card columns
            ' come back null, and Populate turns those into 0.
            sSQL = sSQL & " LEFT JOIN [FML_BatchCard] BC ON BC.ID = BCP.BatchCardID "
            ' CROSS APPLY drops any plan row for which the function returns no row. Such rows are
            ' then invisible to every read and ID or key Exist check in this class, though DELETE
            ' and UPDATE by ID still reach them.
            sSQL = sSQL & " CROSS APPLY dbo.GetCompletionShiftDetails([ShiftStartDate],[ShiftID]) NEWSHIFTDATE "
            sSQL = sSQL & " ) AS BatchCardPlan "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Lists every readable plan of one batch card through the search-clause overload. An unknown
    ''' card gives an empty list.
    ''' </summary>
    Public Shared Function GetFML_BatchCardPlans(lBatchCardID As Long, _
                                             typConnection As clsConnectionVars) _
                                           As Generic.List(Of cls_FML_BatchCardPlan)
        Dim typFML_BatchCardPlans As New Generic.List(Of cls_FML_BatchCardPlan)
        Try
            typFML_BatchCardPlans = GetFML_BatchCardPlans(" WHERE [BatchCardID] = " & lBatchCardID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_BatchCardPlans
    End Function
    ''' <summary>
    ''' Loads one plan by ID. An unknown ID gives a default object, because Populate finds no rows
    ''' and fills nothing.
    ''' </summary>
    Public Shared Function GetFML_BatchCardPlan(lFML_BatchCardPlanID As Long, _
                                             typConnection As clsConnectionVars) _
                                           As cls_FML_BatchCardPlan
        Dim typFML_BatchCardPlan As New cls_FML_BatchCardPlan
        Try
            typFML_BatchCardPlan = GetFML_BatchCardPlan(" WHERE [ID] = " & lFML_BatchCardPlanID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_BatchCardPlan
    End Function

    ''' <summary>
    '''  Call to retrieve the batch plan for a particular shift and workcentre
    ''' </summary>
    ''' <param name="dtDateShiftStart">Date the shift starts</param>
    ''' <param name="lWorkCentreID">WorkCentre the plan refers to</param>
    ''' <param name="lShiftID">The shift ID the plan refers to</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFML_BatchCardPlan(dtDateShiftStart As Date, _
                                                lWorkCentreID As Long, _
                                                lShiftID As Long, _
                                                  typConnection As clsConnectionVars) _
                                                As System.Data.DataSet
        Dim dtsDataset As New System.Data.DataSet
        Try
            Dim sSQL As String = ""
            Dim sSearch As String = ""
            ' Unlike the other readers, this returns the raw DataSet and does not filter by
            ' warehouse. The day test truncates the computed ShiftStartDate to midnight by
            ' counting whole days from day 0 and adding them back, then compares that with
            ' midnight of dtDateShiftStart. A shift starting at 22:00 therefore matches a request
            ' made for that day at 09:15.
            sSearch = " WHERE [WorkCentreID] = " & lWorkCentreID.ToString
            sSearch = sSearch & " AND [ShiftID] = " & lShiftID.ToString
            sSearch = sSearch & " AND DATEADD(dd,0,DATEDIFF(DD,0,ShiftStartDate)) = " & typConnection.dbcConnector.Date2SQL(dtDateShiftStart.Date)
            sSQL = GetSQL_FML_BatchCardPlan(typConnection, sSearch)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' On an exception, the DataSet created above is returned with no tables.
        Return dtsDataset
    End Function
    Public Shared Function GetFML_BatchCardPlans(sSearchClause As String, _
                                             typConnection As clsConnectionVars) _
                                           As Generic.List(Of cls_FML_BatchCardPlan)
        Dim typFML_BatchCardPlans As New Generic.List(Of cls_FML_BatchCardPlan)
        Try
            Dim sSQL As String = ""
            ' The clause is passed through unchanged, so it must include its own WHERE, as in
            ' GetFML_BatchCardPlans by batch card.
            sSQL = GetSQL_FML_BatchCardPlan(typConnection, sSearchClause)
            Dim dtsDataset As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Each index from 0 to Count-1 is handed to the DataSet Populate, which gives one
            ' object per returned row in query order. If the DataSet has no table, Tables(0)
            ' raises, the error is reported, and an empty list is returned.
            For iRow As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                Dim typFML_BatchCardPlan As New cls_FML_BatchCardPlan
                typFML_BatchCardPlan = Populate_FML_BatchCardPlan(dtsDataset, typConnection, iRow)
                typFML_BatchCardPlans.Add(typFML_BatchCardPlan)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_BatchCardPlans
    End Function
    Public Shared Function GetFML_BatchCardPlan(sSearchClause As String, _
                                             typConnection As clsConnectionVars) _
                                           As cls_FML_BatchCardPlan
        Dim typFML_BatchCardPlan As New cls_FML_BatchCardPlan
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FML_BatchCardPlan(typConnection, sSearchClause)
            ' Only the first row the condition returns is read, and further matches are ignored.
            ' No rows gives a default object.
            typFML_BatchCardPlan = Populate_FML_BatchCardPlan(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_BatchCardPlan
    End Function
    ''' <summary>
    ''' Sets each master batch's ScheduleStartDate to the earliest BatchDateTime over the plan rows
    ''' of all its batch cards. The innermost query reduces plans to one start and end per batch
    ''' card. The middle query groups those by MasterBatchID and takes the smallest start. The inner
    ''' join means master batches with no plan rows keep their date.
    ''' </summary>
    Public Shared Function UpdateMasterBatchWithSchedule(typConnection As clsConnectionVars, Optional lMasterBatchID As Long = 0, Optional bInTransaction As Boolean = False) As Boolean
        Dim bIsOK As Boolean = True
        Try
            Dim sSQL As String = ""
            sSQL = " UPDATE MAST "
            sSQL = sSQL & " SET ScheduleStartDate = MasterStart"
            sSQL = sSQL & " FROM FML_MasterBatch MAST"
            sSQL = sSQL & " INNER JOIN "
            sSQL = sSQL & "  (SELECT "
            sSQL = sSQL & "   MasterBatchID"
            sSQL = sSQL & "   ,MIN(SCHED.SchStart) AS MasterStart"
            sSQL = sSQL & "   ,MAX(SCHED.SchEndDate) AS MasterEnd"
            sSQL = sSQL & "   FROM FML_BatchCard BC"
            sSQL = sSQL & "   INNER JOIN"
            sSQL = sSQL & "   ( SELECT "
            sSQL = sSQL & "     BatchCardID "
            sSQL = sSQL & "     ,COUNT(*) AS CountRecs "
            sSQL = sSQL & "     ,MIN(BatchDateTime) AS SchStart "
            ' The end time adds DurationHours as minutes. For example, 2.5 h gives 150, so a plan
            ' at 08:00 ends at 10:30. DATEADD truncates any fractional minute.
            sSQL = sSQL & "     ,MAX(DATEADD(mi,DurationHours*60.0,BatchDateTime)) as SchEndDate "
            sSQL = sSQL & "     FROM [FML_BatchCardPlan] "
            sSQL = sSQL & "     GROUP BY BatchCardID"
            sSQL = sSQL & "   ) SCHED "
            sSQL = sSQL & "   ON SCHED.BatchCardID = BC.ID"
            sSQL = sSQL & " GROUP BY BC.MasterBatchID "
            sSQL = sSQL & " ) MasterDates "
            sSQL = sSQL & " ON MasterDates.MasterBatchID = MAST.ID"
            ' An ID above 0 limits the update to that master batch; 0 refreshes every master batch
            ' that has planned cards.
            If lMasterBatchID > 0 Then sSQL = sSQL & " WHERE MasterBatchID = " & lMasterBatchID.ToString
            ' When the caller is not in a transaction, this function opens its own and commits or
            ' rolls it back. With bInTransaction True, it only runs the statement in the caller's
            ' transaction and leaves commit and rollback to the caller.
            If Not bInTransaction Then bIsOK = typConnection.dbcConnector.BeginTransaction
            bIsOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            'Check for errors
            If bIsOK = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            ' The commit is attempted only after a successful statement. A failed commit sets
            ' bIsOK to False, which leads to the rollback below.
            If Not bInTransaction Then
                'Commit if in transaction
                If bIsOK Then bIsOK = typConnection.dbcConnector.CommitTransaction()
            End If
            'If there is an error rollback
            If bIsOK = False And Not bInTransaction Then
                'Revert
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsOK

    End Function

  ''' <summary>
  ''' Uses the same transaction handling as UpdateMasterBatchWithSchedule, but groups plan rows
  ''' directly by TopMostMasterBatchID. A top-level master batch therefore gets the earliest
  ''' BatchDateTime of every plan row that names it, including those of nested batches, without
  ''' going through batch cards.
  ''' </summary>
  Public Shared Function UpdateTopLevelMasterBatchWithSchedule(typConnection As clsConnectionVars, Optional TopMostMasterBatchID As Long = 0, _
                                                               Optional bInTransaction As Boolean = False) As Boolean
    Dim bIsOK As Boolean = True
    Try
      Dim sSQL As String = ""
      sSQL = " UPDATE MAST "
      sSQL = sSQL & " SET ScheduleStartDate = MasterStartDate"
      sSQL = sSQL & " FROM FML_MasterBatch MAST"
      sSQL = sSQL & " INNER JOIN "
      sSQL = sSQL & " ( SELECT "
      sSQL = sSQL & "   TopMostMasterBatchID "
      sSQL = sSQL & "   ,COUNT(*) AS CountRecs "
      sSQL = sSQL & "   ,MIN(BatchDateTime) AS MasterStartDate "
      sSQL = sSQL & "   ,MAX(DATEADD(mi,DurationHours*60.0,BatchDateTime)) as MasterEndDate "
      sSQL = sSQL & "   FROM [FML_BatchCardPlan] "
      sSQL = sSQL & "   GROUP BY TopMostMasterBatchID "
      sSQL = sSQL & " ) SCHED "
      sSQL = sSQL & " ON SCHED.TopMostMasterBatchID = MAST.ID"
      ' The filter is qualified with SCHED. A value of 0 updates every master batch that some plan
      ' row names as top-most.
      If TopMostMasterBatchID > 0 Then sSQL = sSQL & " WHERE SCHED.TopMostMasterBatchID = " & TopMostMasterBatchID.ToString
      If Not bInTransaction Then bIsOK = typConnection.dbcConnector.BeginTransaction
      bIsOK = typConnection.dbcConnector.ExecTransaction(sSQL)
      'Check for errors
      If bIsOK = False Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If
      If Not bInTransaction Then
        'Commit if in transaction
        If bIsOK Then bIsOK = typConnection.dbcConnector.CommitTransaction()
      End If
      'If there is an error rollback
      If bIsOK = False And Not bInTransaction Then
        'Revert
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bIsOK

  End Function

    Public Shared Function UpdateBatchCardWorkCentres(typConnection As clsConnectionVars, Optional lBatchCardID As Long = 0, Optional bInTransaction As Boolean = False) As Boolean
        Dim bIsOK As Boolean = True
        Try
            Dim sSQL As String = ""

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsOK
    End Function
    ''' <summary>
    ''' Sets each batch card's ScheduledDate to the earliest BatchDateTime of its plan rows and
    ''' ScheduledEndDate to the latest plan end, which is start plus DurationHours. For example,
    ''' plans at 08:00 for 2.5 h and 14:00 for 1 h give 08:00 and 15:00. Cards with no plan rows
    ''' keep their dates.
    ''' </summary>
    Public Shared Function UpdateBatchCardsWithSchedule(typConnection As clsConnectionVars, Optional lBatchCardID As Long = 0, Optional bInTransaction As Boolean = False) As Boolean
        Dim bIsOK As Boolean = True
        Try
            Dim sSQL As String = ""
            sSQL = " UPDATE BC "
            sSQL = sSQL & " SET BC.ScheduledDate = SchStart "
            sSQL = sSQL & " ,BC.ScheduledEndDate = SchEndDate "
            sSQL = sSQL & " FROM FML_BatchCard BC "
            sSQL = sSQL & " INNER JOIN "
            sSQL = sSQL & " ( SELECT "
            sSQL = sSQL & " 	BatchCardID "
            sSQL = sSQL & " 	,COUNT(*) AS CountRecs "
            sSQL = sSQL & " 	,MIN(BatchDateTime) AS SchStart "
            sSQL = sSQL & " 	,MAX(DATEADD(mi,DurationHours*60.0,BatchDateTime)) as SchEndDate "
            sSQL = sSQL & "   FROM [FML_BatchCardPlan] "
            sSQL = sSQL & "   GROUP BY BatchCardID "
            sSQL = sSQL & " ) SCHED "
            sSQL = sSQL & " ON SCHED.BatchCardID = BC.ID "
            ' lBatchCardID above 0 limits the update to that card; 0 refreshes every card that has
            ' plan rows.
            If lBatchCardID > 0 Then sSQL = sSQL & " WHERE BatchCardID = " & lBatchCardID.ToString
            If Not bInTransaction Then bIsOK = typConnection.dbcConnector.BeginTransaction
            bIsOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            'Check for errors
            If bIsOK = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            If Not bInTransaction Then
                'Commit if in transaction
                If bIsOK Then bIsOK = typConnection.dbcConnector.CommitTransaction()
            End If
            'If there is an error rollback
            If bIsOK = False And Not bInTransaction Then
                'Revert
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsOK

    End Function
    ''' <summary>
    ''' Sets EstDueDate on batch cards. A card with a parent takes the parent's ScheduledDate.
    ''' Otherwise, a card whose top-most card is another card takes that card's ScheduledDate.
    ''' Otherwise it takes its master batch's ScheduleDueDate, or null when it has no master batch.
    ''' </summary>
    Public Shared Function UpdateBatchCardWithEstimatedDueDate(typConnection As clsConnectionVars, Optional lBatchCardID As Long = 0, Optional bInTransaction As Boolean = False) As Boolean
        Dim bIsOK As Boolean = True
        Try
            Dim sSQL As String = ""
            ' Every piece ends in vbCrLf because the SQL text contains a -- comment, which would
            ' otherwise swallow the rest of the statement.
            sSQL = " UPDATE BC " & vbCrLf
            sSQL = sSQL & " SET BC.EstDueDate = " & vbCrLf
            sSQL = sSQL & " CASE " & vbCrLf
            sSQL = sSQL & " 	WHEN PARENT.ID IS NOT NULL  " & vbCrLf
            sSQL = sSQL & " 	THEN PARENT.ScheduledDate " & vbCrLf
            sSQL = sSQL & " 	ELSE " & vbCrLf
            sSQL = sSQL & " 		CASE WHEN TOPBC.ID IS NOT NULL " & vbCrLf
            sSQL = sSQL & " 		THEN TOPBC.ScheduledDate " & vbCrLf
            sSQL = sSQL & " 		ELSE MB.ScheduleDueDate " & vbCrLf
            sSQL = sSQL & " 		END " & vbCrLf
            sSQL = sSQL & "	END " & vbCrLf
            sSQL = sSQL & " FROM FML_BatchCard BC " & vbCrLf
            sSQL = sSQL & " LEFT JOIN FML_MasterBatch MB ON MB.ID = BC.MasterBatchID " & vbCrLf
            sSQL = sSQL & " LEFT JOIN FML_BatchCard PARENT on PARENT.ID = BC.ParentBatchCardID " & vbCrLf
            sSQL = sSQL & " LEFT JOIN FML_BatchCard TOPBC on TOPBC.ID = BC.TopMostBatchCardID  " & vbCrLf
            ' The extra join condition means a card that is its own top-most card gets no TOPBC.
            ' Without a parent, it falls through to its master batch's due date.
            sSQL = sSQL & " 			AND BC.ID <> BC.TopMostBatchCardID -- Not when points to itself " & vbCrLf
            sSQL = sSQL & " LEFT JOIN FML_MasterBatch AS TOPMB ON TOPMB.ID = TOPBC.MasterBatchID " & vbCrLf
            sSQL = sSQL & "" & vbCrLf
            ' With an ID, only the cards whose parent or top-most card is that card are updated,
            ' not the card itself. Those dependants see a changed schedule only after
            ' UpdateBatchCardsWithSchedule has refreshed that card's ScheduledDate.
            If lBatchCardID > 0 Then
                sSQL = sSQL & " WHERE PARENT.ID = " & lBatchCardID.ToString & vbCrLf
                sSQL = sSQL & " OR TOPBC.ID = " & lBatchCardID.ToString & vbCrLf
            End If
            ' Same transaction handling as the schedule updates: the function manages its own
            ' transaction unless bInTransaction says the caller owns one.
            If Not bInTransaction Then bIsOK = typConnection.dbcConnector.BeginTransaction
            bIsOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            'Check for errors
            If bIsOK = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            If Not bInTransaction Then
                'Commit if in transaction
                If bIsOK Then bIsOK = typConnection.dbcConnector.CommitTransaction()
            End If
            'If there is an error rollback
            If bIsOK = False And Not bInTransaction Then
                'Revert
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsOK

    End Function
#End Region

End Class
