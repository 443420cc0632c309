' Supports manufacturing jobs in five areas: creating a default one-operation routing for a BOM,
' date arithmetic over operating days, looking up shift hours, copying routing operations into job
' operation lines, and linking a job to chassis records. fncAddOperatingDays and
' fncCountOperatingDays step one calendar day at a time and ask fncIsOperatingDay about each date.
' fncIsOperatingDay caches weekday flags and unavailable dates in class fields, keyed by the last
' work centre and warehouse it saw, and calls fncGetShiftHours for shift times. Both of those
' methods write the shared fields _dShiftHours, _dteShiftStartTime and _dteShiftFinishTime, so
' callers read them after a call for the date they care about. LinkToChassis either joins the
' caller's transaction or opens, commits and rolls back its own.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports DBConnector.DBGeneralFunctions
Imports iDatabaseInterface = DBConnector.iDatabaseInterface
Imports ManageParameters
Imports CommonLibrary
Imports CommonLibrary.clsGeneralFunctions

Partial Public Class clsMFGJob
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Returns the ID of the BOM's existing routing detail, or inserts a new default routing and
    ''' returns its ID. It returns 0 when the warehouse is not positive, no BOM can be found, the
    ''' insert fails or an exception is handled.
    ''' </summary>
    Private Function addDefaultRouting(ByVal lProductID As Long, ByVal lBOMID As Long, ByVal lWarehouseID As Long) As Long
        Try
            Dim sSQLString As String = ""
            Dim dsInfo As DataSet
            Dim lRoutingDetailID As Long = 0
            Dim lJobOperationTypeID As Long = 0
            Dim lWorkCentreID As Long = 0
            Dim dShiftHours As Decimal
            ' Reads the operation type for the new labour operation from the
            ' ROUTING_OPERATION_TYPE parameter.
            lJobOperationTypeID = clsParamVar.GetID(_typConnection, "ROUTING_OPERATION_TYPE", 3, ManageParameters.ReturnTypes.NumField1, False)
            If lWorkCentreID <= 0 Then
                ' Takes the active work centre with the lowest non-blank code. If no work centre
                ' qualifies, lWorkCentreID stays 0 and the routing is still built with work centre
                ' 0.
                sSQLString = "SELECT TOP 1 ID, DirectHour FROM MFG_WorkCentre"
                sSQLString = sSQLString & " WHERE CODE > ' ' and Active = 1"
                sSQLString = sSQLString & " Order by CODE"
                dsInfo = _dbcConnector.GetDataSet(sSQLString)
                If _dbcConnector.DatasetIsEmpty(dsInfo) = False Then
                    lWorkCentreID = CLng(dsInfo.Tables(0).Rows(0)("ID"))
                    dShiftHours = CDec(dsInfo.Tables(0).Rows(0)("DirectHour"))
                End If
            End If
            ' The new routing needs a warehouse, so without one nothing is looked up or created
            ' beyond the work centre query above.
            If lWarehouseID <= 0 Then Return 0
            ' With no BOM passed in, falls back to the product's BOM flagged DefaultEntry. If
            ' several BOMs are flagged, the first row returned is used.
            If lBOMID = 0 Then
                sSQLString = "SELECT ID FROM MFG_BOM  "
                sSQLString = sSQLString & " WHERE ProductID = " & lProductID
                sSQLString = sSQLString & " AND DefaultEntry = 1"
                dsInfo = _dbcConnector.GetDataSet(sSQLString)
                If _dbcConnector.DatasetIsEmpty(dsInfo) = False Then
                    lBOMID = CLng(dsInfo.Tables(0).Rows(0)("ID"))
                End If
            End If
            If lBOMID = 0 Then Return 0

            ' Reuses any routing already on the BOM, so repeated calls for the same BOM return the
            ' same ID and never insert a second routing.
            sSQLString = "SELECT TOP 1 ID FROM MFG_RoutingDetail "
            sSQLString = sSQLString & " WHERE BOMID = " & lBOMID
            dsInfo = _dbcConnector.GetDataSet(sSQLString)
            If _dbcConnector.DatasetIsEmpty(dsInfo) = False Then
                lRoutingDetailID = CLng(dsInfo.Tables(0).Rows(0)("ID"))
            End If
            If lRoutingDetailID > 0 Then Return lRoutingDetailID

            ' The header takes the given warehouse for both issue and finished goods, has batch
            ' size 1 and no budget, and both debits material and credits finished goods.
            Dim typRoutingDetail As New cls_MFG_RoutingDetail
            Dim typRoutingOperation As New cls_MFG_RoutingOperation
            typRoutingDetail.BOMID = lBOMID
            typRoutingDetail.DefaultEntry = YesNoType.Yes
            typRoutingDetail.IssueNo = 0
            typRoutingDetail.WarehouseID = lWarehouseID
            typRoutingDetail.FGWarehouseID = typRoutingDetail.WarehouseID
            typRoutingDetail.BatchSize = 1
            typRoutingDetail.BudgetHours = 0
            typRoutingDetail.BudgetAmount = 0
            typRoutingDetail.DebitMaterial = YesNoType.Yes
            typRoutingDetail.CreditFinishedGoods = YesNoType.Yes
            typRoutingDetail.Notes = " "
            typRoutingDetail.LastUpdated = DateTime.Now
            typRoutingDetail.Active = YesNoType.Yes
            typRoutingDetail.WorkCentreID = lWorkCentreID
            typRoutingOperation.RoutingDetailID = lRoutingDetailID
            ' The single operation is numbered 1 and carries zero hours, quantity and cost, with
            ' no BOM node or product.
            typRoutingOperation.OperationNo = 1
            typRoutingOperation.WorkCentreID = lWorkCentreID
            typRoutingOperation.OperationDesc = "Labour"
            typRoutingOperation.SetupHours = 0
            typRoutingOperation.FabricationHours = 0
            typRoutingOperation.BOMNodeID = 0
            typRoutingOperation.ProductID = 0
            typRoutingOperation.Quantity = 0
            typRoutingOperation.ProcessUnitCost = 0
            typRoutingOperation.ProcessTotalCost = 0
            typRoutingOperation.OperationTypeID = lJobOperationTypeID
            typRoutingOperation.CommentID = 0

            ' Sizes the operation list to exactly one element, so the insert writes the header
            ' with this one line.
            ReDim typRoutingDetail.OperationLines(0)
            typRoutingDetail.OperationLines(0) = typRoutingOperation
            If clsRoutingDetail.InsertMFG_RoutingDetail(typRoutingDetail, _typConnection, True) = False Then Return 0

            ' Relies on the insert having filled typRoutingDetail.ID with the new record's ID.
            lRoutingDetailID = typRoutingDetail.ID

            Return lRoutingDetailID
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Moves from the start date by whole operating days. Each step goes one calendar day, then
    ''' skips days that fncIsOperatingDay rejects. Example with Monday–Friday shifts and no
    ''' unavailable dates: start Friday, add 2. Saturday and Sunday are skipped and Monday counts as
    ''' 1, then Tuesday counts as 2, so Tuesday is returned.
    ''' </summary>
    Public Function fncAddOperatingDays(ByVal lWarehouseID As Long, ByVal lWorkCentreID As Long, ByVal dteStartDate As Date, ByVal dAddDays As Decimal, ByVal dHrsPerDay As Decimal) As Date
        Dim dteResultDate As Date = dteStartDate
        Try
            Dim lCount As Integer = 0
            Dim bIsOperatingDay As Boolean = True
            Dim lOneDay As Integer = 1
            Dim lAddDays As Integer = Fix(dAddDays)
            Dim lHrsLeft As Decimal = dAddDays - lAddDays
            ' The count actually used comes from this assignment. Decimal-to-Integer conversion
            ' rounds to nearest with ties to even, so 2.6 adds 3 days and 2.5 adds 2.
            lAddDays = dAddDays
            If dAddDays < 0 Then
                lOneDay = -1
            End If
            ' Seeds the shared shift fields with defaults: the given hours or 8, and 07:00–16:00.
            ' Each fncIsOperatingDay call below overwrites them for the date it checks.
            _dShiftHours = dHrsPerDay
            If _dShiftHours <= 0 Then
                _dShiftHours = 8
            End If
            _dteShiftStartTime = CDate("2000/01/01 07:00")
            _dteShiftFinishTime = CDate("2000/01/01 16:00")

            ' A start date of Nothing (Date.MinValue) skips the loop and is returned unchanged.
            If dteStartDate = Nothing Then GoTo Err_Handler
            Do Until lAddDays = 0
                dteResultDate = dteResultDate.AddDays(lOneDay)
                bIsOperatingDay = fncIsOperatingDay(lWarehouseID, lWorkCentreID, dteResultDate, dHrsPerDay)
                lCount = 0
                ' Skips over non-operating days in the current direction. After 31 extra days it
                ' stops, so a calendar with no operating days cannot loop forever, and the date
                ' reached then is counted as an operating day.
                Do Until bIsOperatingDay = True
                    dteResultDate = dteResultDate.AddDays(lOneDay)
                    bIsOperatingDay = fncIsOperatingDay(lWarehouseID, lWorkCentreID, dteResultDate, dHrsPerDay)
                    lCount += 1
                    If lCount > 30 Then Exit Do
                Loop 'Move on to next day

                lAddDays = lAddDays + (lOneDay * -1)
            Loop

            Return dteResultDate

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
Err_Handler:
        Return dteResultDate
    End Function

    ''' <summary>
    ''' Returns False when the date is a cached unavailable date, when its weekday flag is No, or
    ''' when the resulting shift hours are 0; otherwise it returns True. As a side effect it leaves
    ''' _dShiftHours and the shift start and finish times set for that date.
    ''' </summary>
    Public Function fncIsOperatingDay(ByVal lWarehouseID As Long, ByVal lWorkCentreID As Long, ByVal dteDate As Date, ByVal dDftHrsPerDay As Decimal) As Boolean
        Try
            Dim dsShift As DataSet
            Dim sSQLString As String = ""
            Dim dteThisDate As Date
            Dim lCount As Integer = 0
            ' Static, so the value survives between calls on this instance. It records whether the
            ' cached work centre has shift rows, and it is recomputed only when the cache key
            ' changes, together with _typShiftDays.
            Static bShiftExists As Boolean = False
            Dim sDateString As String = ""
            If dDftHrsPerDay <= 0 Then
                dDftHrsPerDay = 8
            End If
            ' Year 1 is the default Date value. Such a date is treated as operating without any
            ' lookups.
            If dteDate.Year = 1 Then Return True

            ' With work centre 0 the weekday flags are reset to Monday–Friday on every call. On
            ' calls that reuse the cache, these defaults are what the weekday check sees.
            If lWorkCentreID = 0 Then
                _typShiftDays.MondayFlag = YesNoType.Yes
                _typShiftDays.TuesdayFlag = YesNoType.Yes
                _typShiftDays.WednesdayFlag = YesNoType.Yes
                _typShiftDays.ThursdayFlag = YesNoType.Yes
                _typShiftDays.FridayFlag = YesNoType.Yes
                _typShiftDays.SaturdayFlag = YesNoType.No
                _typShiftDays.SundayFlag = YesNoType.No
            End If
            ' The cache reloads only when the work centre or warehouse differs from the previous
            ' call. Unavailable dates are loaded for a window around the date of that first call:
            ' from more than 50 days before to less than 150 days after. Later dates with the same
            ' key outside that window never match an unavailable date.
            If (_lWorkCentreIDDays <> lWorkCentreID) Or
                (_lWarehouseIDDays <> lWarehouseID) Then
                bShiftExists = False

                _typShiftDays.MondayFlag = YesNoType.Yes
                _typShiftDays.TuesdayFlag = YesNoType.Yes
                _typShiftDays.WednesdayFlag = YesNoType.Yes
                _typShiftDays.ThursdayFlag = YesNoType.Yes
                _typShiftDays.FridayFlag = YesNoType.Yes
                _typShiftDays.SaturdayFlag = YesNoType.No
                _typShiftDays.SundayFlag = YesNoType.No

                sSQLString = "SELECT MAX(MondayFlag), MAX(TuesdayFlag), MAX(WednesdayFlag), MAX(ThursdayFlag), MAX(FridayFlag), "
                sSQLString = sSQLString & " MAX(SaturdayFlag), MAX(SundayFlag) "
                sSQLString = sSQLString & " FROM MFG_WorkCentreShift WCS "
                sSQLString = sSQLString & " LEFT JOIN Shift SHF ON SHF.ID  = WCS.ShiftID "
                sSQLString = sSQLString & " WHERE  WCS.WorkCentreID = " & lWorkCentreID
                dsShift = _dbcConnector.GetDataSet(sSQLString)
                ' Any failure while reading the flags is ignored, leaving whatever flags had been
                ' assigned up to that point.
                Try
                    If _dbcConnector.DatasetIsEmpty(dsShift) = False Then
                        If IsDBNull(dsShift.Tables(0).Rows(0).Item(0)) = False Then
                            bShiftExists = True
                            _typShiftDays.MondayFlag = dsShift.Tables(0).Rows(0).Item(0)
                            _typShiftDays.TuesdayFlag = dsShift.Tables(0).Rows(0).Item(1)
                            _typShiftDays.WednesdayFlag = dsShift.Tables(0).Rows(0).Item(2)
                            _typShiftDays.ThursdayFlag = dsShift.Tables(0).Rows(0).Item(3)
                            _typShiftDays.FridayFlag = dsShift.Tables(0).Rows(0).Item(4)
                            _typShiftDays.SaturdayFlag = dsShift.Tables(0).Rows(0).Item(5)
                            _typShiftDays.SundayFlag = dsShift.Tables(0).Rows(0).Item(6)
                        End If
                    End If
                Catch ex As Exception

                End Try
                ' Counts dates marked for this work centre, for this warehouse, or globally (both
                ' IDs 0). Entries are keyed by date only, so a date listed under several scopes is
                ' stored once. The stored value is just the row index.
                _hstUnavailDates.Clear()
                lCount = 0
                sSQLString = "SELECT dateDayUnavail FROM UnavailableDates "
                sSQLString = sSQLString & " WHERE  (WorkCentreID = " & lWorkCentreID
                sSQLString = sSQLString & " OR WarehouseID = " & lWarehouseID
                sSQLString = sSQLString & " OR (WarehouseID = 0 AND WorkCentreID = 0 ))"
                sSQLString = sSQLString & " AND dateDayUnavail > " & _dbcConnector.Date2SQL(dteDate.Date.AddDays(-50))
                sSQLString = sSQLString & " AND dateDayUnavail < " & _dbcConnector.Date2SQL(dteDate.Date.AddDays(150))
                sSQLString = sSQLString & " AND Active = 1"
                sSQLString = sSQLString & " Order By dateDayUnavail"
                dsShift = _dbcConnector.GetDataSet(sSQLString)
                If _dbcConnector.DatasetIsEmpty(dsShift) = False Then
                    For lCount = 0 To dsShift.Tables(0).Rows.Count - 1
                        dteThisDate = CDate(dsShift.Tables(0).Rows(lCount).Item(0))
                        dteThisDate = dteThisDate.Date
                        If _hstUnavailDates.ContainsKey(dteThisDate) = False Then
                            _hstUnavailDates.Add(dteThisDate, lCount)
                        End If
                    Next lCount
                End If
                _lWorkCentreIDDays = lWorkCentreID
                _lWarehouseIDDays = lWarehouseID
            End If

            _dShiftHours = Nothing
            If bShiftExists = False Then
                _dShiftHours = dDftHrsPerDay
                If _dShiftHours <= 0 Then
                    _dShiftHours = 8
                End If
            End If

            Try
                ' Default shift times are 07:00 and 16:00 on the checked date. fncGetShiftHours
                ' keeps this date part and replaces only the time of day, so these must be set
                ' before it runs.
                sDateString = Format(dteDate, "yyyy/MM/dd") & " " & "07:00"
                _dteShiftStartTime = CDate(sDateString)
                sDateString = Format(dteDate, "yyyy/MM/dd") & " " & "16:00"
                _dteShiftFinishTime = CDate(sDateString)
            Catch ex As Exception
            End Try

            dteThisDate = CDate(Format(dteDate, "yyyy/MM/dd"))

            If _hstUnavailDates.ContainsKey(dteThisDate) Then
                _dShiftHours = 0
                Return False
            End If

            ' A weekday flag of No rejects the day. For a Yes day with shift rows,
            ' fncGetShiftHours puts that weekday's summed active shift hours into _dShiftHours.
            Select Case dteDate.DayOfWeek
                Case DayOfWeek.Monday
                    If _typShiftDays.MondayFlag = YesNoType.No Then Return False
                    If bShiftExists Then
                        fncGetShiftHours(lWorkCentreID, "MON")
                    End If
                Case DayOfWeek.Tuesday
                    If _typShiftDays.TuesdayFlag = YesNoType.No Then Return False
                    If bShiftExists Then
                        fncGetShiftHours(lWorkCentreID, "TUE")
                    End If
                Case DayOfWeek.Wednesday
                    If _typShiftDays.WednesdayFlag = YesNoType.No Then Return False
                    If bShiftExists Then
                        fncGetShiftHours(lWorkCentreID, "WED")
                    End If
                Case DayOfWeek.Thursday
                    If _typShiftDays.ThursdayFlag = YesNoType.No Then Return False
                    If bShiftExists Then
                        fncGetShiftHours(lWorkCentreID, "THU")
                    End If
                Case DayOfWeek.Friday
                    If _typShiftDays.FridayFlag = YesNoType.No Then Return False
                    If bShiftExists Then
                        fncGetShiftHours(lWorkCentreID, "FRI")
                    End If
                Case DayOfWeek.Saturday
                    If _typShiftDays.SaturdayFlag = YesNoType.No Then Return False
                    If bShiftExists Then
                        fncGetShiftHours(lWorkCentreID, "SAT")
                    End If
                Case DayOfWeek.Sunday
                    If _typShiftDays.SundayFlag = YesNoType.No Then Return False
                    If bShiftExists Then
                        fncGetShiftHours(lWorkCentreID, "SUN")
                    End If
            End Select

            If _dShiftHours = 0 Then
                Return False
            End If

            Return True
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
' Reached only after an exception has been handled, so a failed lookup counts as an operating day.
Err_Handler:
        Return True
    End Function

    ''' <summary>
    ''' Counts operating days after the start date by stepping whole days while the current value is
    ''' before the end. Start Monday 00:00 and end Wednesday 00:00 checks Tuesday and Wednesday.
    ''' Start Monday 08:00 and end Wednesday 10:00 also checks Thursday, because Wednesday 08:00 is
    ''' still before the end.
    ''' </summary>
    Public Function fncCountOperatingDays(ByVal lWarehouseID As Long, ByVal lWorkCentreID As Long, ByVal dteStartDate As DateTime, ByVal dteEndDate As DateTime, ByVal dDftHrsPerDay As Decimal) As Decimal
        Try
            Dim dteThisDate As Date = dteStartDate
            Dim dOne As Decimal = 1
            Dim dCount As Decimal = 0
            ' An end on the same calendar day as the start, or earlier, gives 0.
            If DateDiff(DateInterval.Day, dteStartDate, dteEndDate) <= 0 Then Return 0

            Do While dteThisDate < dteEndDate
                dteThisDate = dteThisDate.AddDays(dOne)
                If fncIsOperatingDay(lWarehouseID, lWorkCentreID, dteThisDate, dDftHrsPerDay) = True Then dCount += 1
            Loop
            Return dCount
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
Err_Handler:
        ' Nothing converts to 0 for a Decimal result, so a handled exception returns 0.
        Return Nothing
    End Function

    ''' <summary>
    ''' Sums OverallHours over the work centre's active shifts that work the given weekday and takes
    ''' their earliest start and latest finish. The day is upper-cased and cut to three letters, so
    ''' "Monday" becomes "MON". Any other value adds no weekday filter, so every active shift of the
    ''' work centre is summed.
    ''' </summary>
    Public Function fncGetShiftHours(ByVal lWorkCentreID As Long, Optional ByVal sDayOfWeek As String = "MON") As Decimal
        Dim sSQLString As String = ""
        Dim dShiftHours As Decimal
        Dim dteStartTime As Date = _dteShiftStartTime
        Dim dteFinishTime As Date = _dteShiftFinishTime
        Dim dsShift As DataSet
        Dim sDateTimeString As String = ""
        sDayOfWeek = sDayOfWeek.ToUpper
        If sDayOfWeek.Length > 3 Then
            sDayOfWeek = sDayOfWeek.Substring(0, 3)
        End If

        Try
            sSQLString = "SELECT SUM(OverallHours), MIN(StartTime), MAX(FinishTime) "
            sSQLString = sSQLString & " FROM MFG_WorkCentreShift WCS "
            sSQLString = sSQLString & " LEFT JOIN Shift SHF ON SHF.ID  = WCS.ShiftID "
            sSQLString = sSQLString & " WHERE  WCS.WorkCentreID = " & lWorkCentreID
            sSQLString = sSQLString & " AND SHF.Active = 1"
            ' The inner join condition SHF.Active = 1 together with the weekday flag limits the
            ' sum to shifts that run on that day.
            If sDayOfWeek = "MON" Then
                sSQLString = sSQLString & " AND MondayFlag = 1"
            End If
            If sDayOfWeek = "TUE" Then
                sSQLString = sSQLString & " AND TuesdayFlag = 1"
            End If
            If sDayOfWeek = "WED" Then
                sSQLString = sSQLString & " AND WednesdayFlag = 1"
            End If
            If sDayOfWeek = "THU" Then
                sSQLString = sSQLString & " AND ThursdayFlag = 1"
            End If
            If sDayOfWeek = "FRI" Then
                sSQLString = sSQLString & " AND FridayFlag = 1"
            End If
            If sDayOfWeek = "SAT" Then
                sSQLString = sSQLString & " AND SaturdayFlag = 1"
            End If
            If sDayOfWeek = "SUN" Then
                sSQLString = sSQLString & " AND SundayFlag = 1"
            End If
            dsShift = _dbcConnector.GetDataSet(sSQLString)
            ' With no matching shift, SUM is NULL, so the method returns 0 and the existing start
            ' and finish times are kept unchanged.
            If _dbcConnector.DatasetIsEmpty(dsShift) = False Then
                If IsDBNull(dsShift.Tables(0).Rows(0).Item(0)) = False Then
                    dShiftHours = dsShift.Tables(0).Rows(0).Item(0)
                    dteStartTime = dsShift.Tables(0).Rows(0).Item(1)
                    dteFinishTime = dsShift.Tables(0).Rows(0).Item(2)
                End If
            End If

        Catch ex As Exception

        End Try

        ' Writes the hours to the shared field even when they are 0, which makes fncIsOperatingDay
        ' reject the day.
        _dShiftHours = dShiftHours
        Try
            ' Keeps the date already held in the shared fields and takes only the time of day from
            ' the shift query. Callers must therefore set those fields to the target date first,
            ' as fncIsOperatingDay does.
            sDateTimeString = Format(_dteShiftStartTime, "yyyy/MM/dd") & " " & Format(dteStartTime, "HH:mm:ss")
            _dteShiftStartTime = CDate(sDateTimeString)
            sDateTimeString = Format(_dteShiftFinishTime, "yyyy/MM/dd") & " " & Format(dteFinishTime, "HH:mm:ss")
            _dteShiftFinishTime = CDate(sDateTimeString)
        Catch ex As Exception

        End Try

        Return dShiftHours
    End Function

    ''' <summary>
    ''' Builds one job operation per routing operation, in input order. Quantity is scaled by the
    ''' job quantity (2 per unit × 5 = 10), while hours and costs are copied as they are. Actual
    ''' hours are zeroed and status is set to 0. The work centre is fetched for each line to supply
    ''' the offsite flag and code.
    ''' </summary>
    Private Function PopulateSubJobOperationLines(ByVal typRoutingOperations() As cls_MFG_RoutingOperation, ByVal decJobQty As Decimal) As cls_MFG_JobOperation()
        Dim typJobOperations(-1) As cls_MFG_JobOperation

        Try
            Dim typJobOperationLine As cls_MFG_JobOperation
            Dim typWorkCentre As cls_MFG_WorkCentre
            ReDim typJobOperations(-1)
            For Each typRoutingOperation As cls_MFG_RoutingOperation In typRoutingOperations
                typWorkCentre = clsWorkCentre.GetMFG_WorkCentre(typRoutingOperation.WorkCentreID, _typConnection)
                typJobOperationLine = New cls_MFG_JobOperation
                typJobOperationLine.ActualFabHours = 0
                typJobOperationLine.ActualHours = Nothing
                typJobOperationLine.ActualSetupHours = 0
                typJobOperationLine.BlockText = typRoutingOperation.BlockText
                typJobOperationLine.BOMNodeID = typRoutingOperation.BOMNodeID
                typJobOperationLine.FabricationHours = typRoutingOperation.FabricationHours
                typJobOperationLine.MoveTo = typRoutingOperation.MoveTo
                typJobOperationLine.OperationDesc = typRoutingOperation.OperationDesc
                typJobOperationLine.OperationNo = typRoutingOperation.OperationNo
                typJobOperationLine.OperationStatusID = 0
                typJobOperationLine.ProcessTotalCost = typRoutingOperation.ProcessTotalCost
                typJobOperationLine.ProcessUnitCost = typRoutingOperation.ProcessUnitCost
                typJobOperationLine.ProductDesc = typRoutingOperation.ProductDesc
                typJobOperationLine.ProductID = typRoutingOperation.ProductID
                typJobOperationLine.Quantity = typRoutingOperation.Quantity * decJobQty
                typJobOperationLine.RoutingOpID = typRoutingOperation.ID
                typJobOperationLine.SetupHours = typRoutingOperation.SetupHours
                typJobOperationLine.WorkCentreID = typRoutingOperation.WorkCentreID
                typJobOperationLine.DrawingReference = typRoutingOperation.DrawingReference
                typJobOperationLine._Offsite = typWorkCentre.Offsite
                typJobOperationLine._OperationStatusCode = ""
                typJobOperationLine._WorkCentreCode = typWorkCentre.Code
                ' Grows the result by one slot per operation so the output stays in step with the
                ' input order.
                ReDim Preserve typJobOperations(typJobOperations.Length)
                typJobOperations(typJobOperations.Length - 1) = typJobOperationLine
            Next typRoutingOperation

            Return typJobOperations
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        ' Reached after an exception, including a Nothing input array. Lines built before the
        ' failure are discarded and an empty array is returned.
        Return New cls_MFG_JobOperation() {}
    End Function

    ''' <summary>
    ''' Moves a job's chassis link from the previous chassis to a new one, creating the new chassis
    ''' by number when no ID is given. The previous chassis is released only if it still points to
    ''' this job. The new chassis is claimed only if it is unassigned.
    ''' </summary>
    Public Function LinkToChassis(ByVal lJobID As Long, ByVal lPreviousChassisID As Long, ByVal lNewChassisID As Long,
                                  ByVal sNewChassisNo As String, ByVal bWithinTxn As Boolean,
                                  ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQLString As String = ""
            Dim bSuccess As Boolean = True
            Dim lOtherAssignedJobID As Long = 0
            ' When bWithinTxn is False this method owns the transaction: it begins it here and
            ' commits or rolls it back at the end. When True, the caller must commit or roll back,
            ' and only the success flag is returned.
            If bWithinTxn = False Then
                bSuccess = typConnection.dbcConnector.BeginTransaction
            End If
            Dim dsInfo As DataSet
            Dim lChassisStatus As Long = clsParamVar.GetID(typConnection, "CHASSIS_STATUS", 5, ManageParameters.ReturnTypes.NumField1, False)
            ' Runs only when the chassis actually changes. The old chassis passes to the other job
            ' using it with the lowest JobNumber, or to 0 if there is none. The JobID condition
            ' leaves the chassis untouched if it already belongs to a different job.
            If lJobID > 0 And
               lPreviousChassisID > 0 And
                 lPreviousChassisID <> lNewChassisID Then

                lOtherAssignedJobID = 0
                sSQLString = "SELECT TOP 1 ID From MFG_Job Where ID <> " & lJobID
                sSQLString = sSQLString & " AND ChassisID = " & lPreviousChassisID
                sSQLString = sSQLString & " Order By JobNumber"
                dsInfo = typConnection.dbcConnector.GetDataSet(sSQLString)
                If typConnection.dbcConnector.DatasetIsEmpty(dsInfo) = False Then
                    lOtherAssignedJobID = CLng(dsInfo.Tables(0).Rows(0)("ID").ToString)
                End If
                sSQLString = "UPDATE MFG_Chassis set JobID = " & lOtherAssignedJobID & " where ID = " & lPreviousChassisID & " AND JOBID = " & lJobID
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQLString)
            End If
            Try
                ' A non-blank number with no ID is looked up by code, with quotes doubled. If not
                ' found, a chassis is inserted with the job's product and the CHASSIS_STATUS
                ' parameter status, then re-read to get its new ID, which is also stored in
                ' _lChassisID0.
                If sNewChassisNo > " " And lNewChassisID = 0 Then
                    Dim typNewChassis As New cls_MFG_Chassis
                    Dim dbcMFGChassis As New clsMFGChassis
                    typNewChassis = clsMFGChassis.GetMFG_Chassis(" WHERE Code = '" & sNewChassisNo.Replace("'", "''") & "'", typConnection)
                    If typNewChassis.ID <= 0 Then
                        typNewChassis.Code = sNewChassisNo
                        typNewChassis.Description = "Added with Job " & _sParentJobNumber0 & ", " & _sRunReference0
                        typNewChassis.ProductID = _lProductID
                        typNewChassis.Active = 1
                        typNewChassis.StatusID = lChassisStatus
                        bSuccess = bSuccess AndAlso clsMFGChassis.InsertMFG_Chassis(typNewChassis, typConnection, True)
                        typNewChassis = clsMFGChassis.GetMFG_Chassis(" WHERE Code = '" & sNewChassisNo.Replace("'", "''") & "'", typConnection)
                    End If
                    _lChassisID0 = typNewChassis.ID
                    lNewChassisID = typNewChassis.ID
                End If
            Catch ex As Exception
                bSuccess = False
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
            End Try
            If lJobID > 0 And
              lNewChassisID > 0 Then
                ' The JobID = 0 condition stops this from taking over a chassis already linked to
                ' another job.
                sSQLString = "UPDATE MFG_Chassis set JobID = " & lJobID & " where ID = " & lNewChassisID & " AND JobID = 0"
                bSuccess = bSuccess AndAlso typConnection.dbcConnector.ExecTransaction(sSQLString)
            End If

            If bWithinTxn = False Then
                If bSuccess = True Then
                    bSuccess = typConnection.dbcConnector.CommitTransaction
                End If
                ' On failure, rolls back the method's own transaction and reports any error the
                ' connector recorded.
                If bSuccess = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException Is Nothing = False Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If
            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try
    End Function


End Class
