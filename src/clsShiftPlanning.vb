' Recomputes the start times of batch card plan rows scheduled into one shift on one work centre
' so that they run back to back from the shift's start. The caller sets the date, work centre and
' shift through the properties, or passes them to the overload of TidyShiftPlan that takes them.
' LoadShiftPlan validates those values, queries the matching rows and fills a private list.
' TidyShiftPlan then walks that list in query order. It gives each row the running time, advances
' the time by the row's duration and counts the rows whose time changed. It writes every row back
' only when at least one changed.
Imports DBConnector.DBCommon
Imports ICS_Security.clsMain
Imports System.Data.SqlClient
Imports CentralHandlerLibrary.clsDBCommon

Public Class clsShiftPlanning
    ''' <summary>
    ''' Plain field holder for one combination of shift start date, warehouse, work centre and
    ''' shift.
    ''' </summary>
    Public Class clsShiftToTidy
        Public dtShiftStart As Date
        Public lWarehouseID As Long
        Public lWorkCentreID As Long
        Public lShiftID As Long
    End Class
#Region "Public Parameters"
    ''' <summary>
    ''' Nullable so that CheckIncomingParameters can tell an unset date from a real one;
    ''' LoadShiftPlan reads its Value only after that check passes.
    ''' </summary>
    Private _dtShiftStartDate As Date?
    Public Property ShiftStartDate As Date?
        Get
            Return _dtShiftStartDate
        End Get
        Set(ByVal Value As Date?)
            _dtShiftStartDate = Value
        End Set
    End Property

    Private _lWorkCentreID As Long
    Public Property WorkCentreID As Long
        Get
            Return _lWorkCentreID
        End Get
        Set(ByVal Value As Long)
            _lWorkCentreID = Value
        End Set
    End Property

    Private _lShiftID As Long
    Public Property ShiftID As Long
        Get
            Return _lShiftID
        End Get
        Set(ByVal Value As Long)
            _lShiftID = Value
        End Set
    End Property

    ''' <summary>
    ''' Set only after a load that returns at least one row; an empty plan or a failed load leaves
    ''' the previous run's count in place.
    ''' </summary>
    Private _lNumTimeChanges As Long
    Public ReadOnly Property NumberChanges As Long
        Get
            Return _lNumTimeChanges
        End Get
    End Property

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Stores the arguments in the properties, so they remain set afterwards, then runs the
    ''' parameterless overload.
    ''' </summary>
    Public Function TidyShiftPlan(ByVal dShiftStartDate As Date _
                                                , ByVal lWorkCentreID As Long _
                                                , ByVal lShiftID As Long _
                                                , ByVal typConnection As clsConnectionVars) As Boolean
        Try
            ShiftStartDate = dShiftStartDate
            WorkCentreID = lWorkCentreID
            ShiftID = lShiftID

            Return TidyShiftPlan(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return False
    End Function
    Public Function TidyShiftPlan(ByVal typConnection As clsConnectionVars) As Boolean
        Dim bret As Boolean = False
        Try

            ' Step 1: Load all ScheduleShifts
            If Not LoadShiftPlan(typConnection) Then Exit Function
            ' An empty shift counts as success, with nothing to recalculate or write.
            If _gltypShiftPlan.Count = 0 Then
                bret = True : Return bret
            End If

            ' Step 2: Now recalculate and correct the BatchDateTime for each ScheduledShift.
            Dim dTempDateTime As Date = _gltypShiftPlan.Item(0).typBCPlan.ShiftStartDate
            Dim lCountChanges As Long = 0
            For lngLoop As Long = 0 To _gltypShiftPlan.Count - 1

                ' A row counts as changed when its stored time differs from its computed slot; the
                ' assignment below runs either way.
                If _gltypShiftPlan(lngLoop).typBCPlan.BatchDateTime <> dTempDateTime Then
                    lCountChanges = lCountChanges + 1
                End If
                _gltypShiftPlan(lngLoop).typBCPlan.BatchDateTime = dTempDateTime
                dTempDateTime = dTempDateTime.AddHours(_gltypShiftPlan(lngLoop).typBCPlan.DurationHours)
            Next
            _lNumTimeChanges = lCountChanges

            ' If no changes were made then there is nothing to update.
            If lCountChanges > 0 Then
                ' Step 3: Update the ShiftPlan in the DB
                For lngLoop As Long = 0 To _gltypShiftPlan.Count - 1
                    ' Every row is rewritten once any row has moved; the loop stops at the first
                    ' failed update and the method returns False.
                    If Not clsBatchCardPlan.UpdateFML_BatchCardPlan(_gltypShiftPlan(lngLoop).typBCPlan, typConnection) Then
                        bret = False
                        Exit Function
                    End If
                Next
            End If

            bret = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bret
    End Function
#End Region


#Region "Private Methods"
    ''' <summary>
    ''' Uses And rather than AndAlso, so all three tests run; a missing date, or a zero or negative
    ''' work centre or shift ID, fails the check.
    ''' </summary>
    Private Function CheckIncomingParameters(ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRetVal As Boolean = True
        Try
            bRetVal = ShiftStartDate.HasValue

            bRetVal = bRetVal And (_lWorkCentreID > 0)
            bRetVal = bRetVal And (_lShiftID > 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function
    ''' <summary>
    ''' Filled by LoadShiftPlan and read by TidyShiftPlan in query order, and that order decides
    ''' which batch runs first in the shift.
    ''' </summary>
    Private _gltypShiftPlan As New List(Of clsPlanMoveScheduledItems.clsBatchesToMove.clsFullPlanDetail)
    Private Function LoadShiftPlan(ByVal typConnection As clsConnectionVars) As Boolean
        LoadShiftPlan = False
        Try
            If Not CheckIncomingParameters(typConnection) Then Exit Function

            Dim strSQL As String = " SELECT "
            strSQL &= "  BCP.[ID] "
            strSQL &= ", BCP.[BatchPlanHeaderID] "
            strSQL &= ", BCP.[WarehouseID] "
            strSQL &= ", BCP.[TopMostMasterBatchID] "
            strSQL &= ", BCP.[DependencyDepth] "
            strSQL &= ", BCP.[BatchCardID] "
            strSQL &= ", BCP.[WorkCentreID] "
            strSQL &= ", BCP.[ShiftID] "
            strSQL &= ", BCP.[BatchDateTime] "
            strSQL &= ", NEWSHIFTDATE.ShiftStartDateTime AS ShiftStartDate "
            strSQL &= ", BCP.[DurationHours] "
            strSQL &= ", BCP.[Quantity] "
            strSQL &= ", BCP.[UOMID] "
            strSQL &= ", BC.FormulaID "
            strSQL &= ", BC.StatusID "
            strSQL &= ", BC.FMWorkCentreID "
            strSQL &= ", BC.QtyCompleted "
            strSQL &= ", FORM.ProductID "
            strSQL &= ", SO.DeliveryDate "
            strSQL &= " FROM [FML_BatchCardPlan] BCP "
            strSQL &= " LEFT JOIN [FML_BatchCard] BC ON BC.ID = BCP.BatchCardID "
            strSQL &= " LEFT JOIN [FML_Formula] FORM ON FORM.ID = BC.FormulaID "
            strSQL &= " LEFT JOIN FML_MasterBatch MB ON MB.ID = BC.MasterBatchID "
            strSQL &= " LEFT JOIN SalesOrderLine SOL ON SOL.ID = MB.SalesOrderLineID "
            strSQL &= " LEFT JOIN SalesOrder SO ON SO.ID = SOL.SalesOrderID "
            ' CROSS APPLY drops any plan row for which the function returns no row.
            strSQL &= " CROSS APPLY dbo.GetCompletionShiftDetails(BCP.[ShiftStartDate],BCP.[ShiftID]) NEWSHIFTDATE "

            Dim strSQLWhere As String = " WHERE "
            ' Strips the time from the stored ShiftStartDate, so a row at any time on the same
            ' calendar day as the requested date matches.
            strSQLWhere &= " DATEADD(dd,0,DATEDIFF(DD,0,BCP.[ShiftStartDate])) = " & typConnection.dbcConnector.Date2SQL(_dtShiftStartDate.Value.Date)
            strSQLWhere &= " AND BCP.[WorkCentreID] = " & CStr(_lWorkCentreID)
            strSQLWhere &= " AND BCP.[ShiftID] = " & CStr(_lShiftID)
            ' Ordering by product and then batch card fixes the sequence used when the times are
            ' chained.
            strSQLWhere &= " ORDER BY BC.ProductID, BCP.BatchCardID "

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL & strSQLWhere)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds) ' Returns "-1" if an error has occurred getting the dataset. 
                Case DBConnector.TrueFalseErrorType.Error
                    ' A query error is reported and leaves the result False; empty and non-empty
                    ' results both go on to the row loop.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical) : Exit Function
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                Case Else
            End Select

            If _gltypShiftPlan Is Nothing Then
            Else
                ' Cleared so that a second load on the same instance does not append to the rows
                ' of an earlier one.
                _gltypShiftPlan.Clear()
            End If
            For lngLoop As Integer = 0 To ds.Tables(0).Rows.Count - 1
                Dim typNewShiftPlan As New clsPlanMoveScheduledItems.clsBatchesToMove.clsFullPlanDetail()

                typNewShiftPlan.typBCPlan = clsBatchCardPlan.Populate_FML_BatchCardPlan(ds, typConnection, lngLoop)
                ' CLng throws on a DBNull FormulaID or ProductID coming from the left joins; the
                ' Catch reports it and LoadShiftPlan stays False.
                typNewShiftPlan.FormulaID = CLng(ds.Tables(0).Rows(lngLoop).Item("FormulaID"))
                typNewShiftPlan.ProductID = CLng(ds.Tables(0).Rows(lngLoop).Item("ProductID"))
                ' DeliveryDate is optional, and without a sales order the field keeps its default
                ' value.
                If Not IsDBNull(ds.Tables(0).Rows(lngLoop).Item("DeliveryDate")) Then _
                    typNewShiftPlan.SalesOrderDeliveryDate = CDate(ds.Tables(0).Rows(lngLoop).Item("DeliveryDate"))
                _gltypShiftPlan.Add(typNewShiftPlan)
            Next

            LoadShiftPlan = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

#End Region


End Class
