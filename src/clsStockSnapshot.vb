''' <summary>
''' Builds stock snapshots for one principal and warehouse at an effective date, and turns them into
''' chargeable storage quantities in the WMS_StockSnapshot tables. The shared path (GetSnapshot,
''' CreateSnapshot) inserts a header row, copies current bin stock into WMS_StockSnapshotDetail,
''' rolls it back through later stock transactions, converts it to pallets, and writes per-bin
''' summary and header totals, all inside one database transaction. The instance path starts at
''' CreateSnapshotDetailsByReceiptDate, which picks a storage calculation method, works out the
''' storage period and calls CreateSnapshotByReceiptDateForDateRange either once or once per day.
''' That method fills detail rows, calls one of three rollback methods, then hands off to
''' PopulateSummaryRecords and PopulateCustomerOrderCharges. State shared between calls is the
''' Shared pallet UOM ID cache, the per-instance abort flag checked between steps, and the charge
''' date, whose Year of 1 marks a single-range run rather than a per-day run.
''' </summary>
Public Class clsStockSnapshot

    ''' <summary>
    ''' Pallet unit-of-measure ID shared by every instance and every call; zero means it has not
    ''' been looked up yet. PopulatePalletUOMID and PopulateBinUsageDetailPalletQty each fill it
    ''' with their own parameter lookup when it is zero, and nothing here clears it. Whichever of
    ''' them runs first therefore decides the value used by the rest of the process.
    ''' </summary>
    Public Shared _lPalletUOMID As Long
    ''' <summary>
    ''' Raised by the instance methods when products lack volume, conversion or pallet UOM data. It
    ''' carries a message key plus arguments so the listener can show the text. The shared
    ''' CreateSnapshot path reports through the connection handler instead of this event.
    ''' </summary>
    Public Event ShowErrorMessage As ShowErrorMessageEventHandler

    ''' <summary>
    ''' Set by Abort and cleared at the start of CreateSnapshotDetailsByReceiptDate. The instance
    ''' methods check it after their major SQL steps and return False when it is set, so a run stops
    ''' between statements. A statement already sent to the database still completes.
    ''' </summary>
    Private _bAbort As Boolean

#Region "SQL"
    ''' <summary>
    ''' Builds the header INSERT from the snapshot object. DateGenerated comes from the server clock
    ''' through GetDate, and UserID comes from the connection handler, so those two fields on the
    ''' object are not used here. An exception while building is passed to Err_Handler, and whatever
    ''' text was built up to that point is returned.
    ''' </summary>
    Private Shared Function GetSQL_Insert_WMS_StockSnapshot(ByVal typWMS_StockSnapshot As cls_WMS_StockSnapshot, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_StockSnapshot
                sSQL = " INSERT INTO [WMS_StockSnapshot] "
                sSQL = sSQL & " ( "
                sSQL &= "  [EffectiveDate] "
                sSQL &= ", [DateGenerated] "
                sSQL &= ", [UserID] "
                sSQL &= ", [PrincipalID] "
                sSQL &= ", [WarehouseID] "
                sSQL &= ", [TotalDGPalletsCalc] "
                sSQL &= ", [TotalDGPalletsActual] "
                sSQL &= ", [TotalNonDGPalletsCalc] "
                sSQL &= ", [TotalNonDGPalletsActual] "
                sSQL &= ", [ServiceChargeID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Date2SQL(.EffectiveDate)
                sSQL &= ", GetDate() "
                sSQL &= ", " & CStr(typConnection.chlHandler.UserID)
                sSQL &= ", " & CStr(.PrincipalID)
                sSQL &= ", " & CStr(.WarehouseID)
                sSQL &= ", " & CStr(.TotalDGPalletsCalc)
                sSQL &= ", " & CStr(.TotalDGPalletsActual)
                sSQL &= ", " & CStr(.TotalNonDGPalletsCalc)
                sSQL &= ", " & CStr(.TotalNonDGPalletsActual)
                sSQL &= ", " & CStr(.ServiceChargeID)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a batch of DELETE statements, separated by new lines, for a snapshot and its six
    ''' child tables. With lPrincipalID at its default of -1, or any value up to zero, the header
    ''' row in WMS_StockSnapshot is deleted too. With a positive principal the header is kept and
    ''' each child DELETE gets an extra PrincipalID filter, so only that principal's share is
    ''' removed. Example: ID 40 and principal 7 give six statements, each ending in 'AND PrincipalID
    ''' = 7'.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_StockSnapshot(ByVal lStockSnapshotID As Long, ByVal typConnection As clsConnectionVars, Optional lPrincipalID As Long = -1) As String
        Dim sSQL As String = ""
        Try
            Dim sSQL_PrincipalFilter As String = ""
            If lPrincipalID <= 0 Then
                sSQL = " DELETE FROM WMS_StockSnapshot WHERE ID = " & CStr(lStockSnapshotID) & vbNewLine
            Else
                sSQL_PrincipalFilter = " AND PrincipalID = " & CStr(lPrincipalID)
            End If

            ' The child deletes are appended in both cases. sSQL_PrincipalFilter is empty when no
            ' principal was given, so these statements then remove every child row of the
            ' snapshot.
            sSQL = sSQL & " DELETE FROM WMS_StockSnapshotSummary WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & sSQL_PrincipalFilter & vbNewLine
            sSQL = sSQL & " DELETE FROM WMS_StockSnapshotDetail WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & sSQL_PrincipalFilter & vbNewLine
            sSQL = sSQL & " DELETE FROM WMS_StockSnapshotPrincipal WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & sSQL_PrincipalFilter & vbNewLine
            sSQL = sSQL & " DELETE FROM WMS_StockSnapshotTransaction WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & sSQL_PrincipalFilter & vbNewLine
            sSQL = sSQL & " DELETE FROM WMS_StockSnapshotExtraCharge WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & sSQL_PrincipalFilter & vbNewLine
            sSQL = sSQL & " DELETE FROM WMS_StockSnapshotDetailPackage WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & sSQL_PrincipalFilter & vbNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that writes only ServiceChargeID, for the row whose ID matches the object;
    ''' all other header columns stay as stored.
    ''' </summary>
    Public Shared Function GetSQL_UpdateStockSnapshotChargeID(ByVal typStockSnapshot As cls_WMS_StockSnapshot, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = "UPDATE WMS_StockSnapshot "
            sSQL = sSQL & " SET ServiceChargeID = " & CStr(typStockSnapshot.ServiceChargeID)
            sSQL = sSQL & " WHERE ID = " & CStr(typStockSnapshot.ID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sSQL
    End Function

#End Region

#Region "Populate"
    ''' <summary>
    ''' Copies one row of the first table into a new snapshot object; lRow picks the row and
    ''' defaults to zero. When the dataset is empty, or the check reports an error, the freshly
    ''' created object is returned with its fields at their defaults, so an unset ID is how a
    ''' missing row shows up. Only the two dates are guarded against DBNull. A NULL in any other
    ''' column raises an exception, which goes to Err_Handler and leaves the object partly filled.
    ''' </summary>
    Public Shared Function Populate_WMS_StockSnapshot(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_StockSnapshot
        Dim typWMS_StockSnapshot As New cls_WMS_StockSnapshot
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) 'Most likely first hting in this procedure should be a check, to see if the dataset holds any records ?
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException())
                Case DBConnector.TrueFalseErrorType.False
                    ' A value of lRow past the last row raises an exception, which is caught below
                    ' and reported like any other.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typWMS_StockSnapshot.ID = CLng(.Item("ID"))
                        If Not IsDBNull(.Item("EffectiveDate")) Then typWMS_StockSnapshot.EffectiveDate = CDate(.Item("EffectiveDate"))
                        If Not IsDBNull(.Item("DateGenerated")) Then typWMS_StockSnapshot.DateGenerated = CDate(.Item("DateGenerated"))

                        typWMS_StockSnapshot.UserID = CLng(.Item("UserID"))
                        typWMS_StockSnapshot.PrincipalID = CLng(.Item("PrincipalID"))
                        typWMS_StockSnapshot.WarehouseID = CLng(.Item("WarehouseID"))

                        ' The Calc totals are read as Integer and the Actual totals as Double.
                        ' CreateSnapshot stores whole charge pallets in the Calc columns and
                        ' unrounded pallet sums in the Actual columns.
                        typWMS_StockSnapshot.TotalDGPalletsCalc = CInt(.Item("TotalDGPalletsCalc"))
                        typWMS_StockSnapshot.TotalDGPalletsActual = CDbl(.Item("TotalDGPalletsActual"))

                        typWMS_StockSnapshot.TotalNonDGPalletsCalc = CInt(.Item("TotalNonDGPalletsCalc"))
                        typWMS_StockSnapshot.TotalNonDGPalletsActual = CDbl(.Item("TotalNonDGPalletsActual"))

                        typWMS_StockSnapshot.ServiceChargeID = CLng(.Item("ServiceChargeID"))

                    End With
                Case DBConnector.TrueFalseErrorType.True
                    'No records found ... handle this here or in the calling code ? Up to You !
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typWMS_StockSnapshot
    End Function
#End Region

#Region "Get / Create Snapshot"
    ''' <summary>
    ''' Returns the snapshot for the principal, warehouse and effective date held in typSnapshot,
    ''' creating it first when none exists. If a row exists, typSnapshot is replaced with the loaded
    ''' record. Otherwise CreateSnapshot is called and the new row is read back by ID, because
    ''' CreateSnapshot changes totals in the database after its header insert and the object passed
    ''' in does not hold them. bFromTask and sReturnMessage are passed through so a scheduled caller
    ''' gets message text instead of a message box.
    ''' </summary>
    Public Shared Function GetSnapshot(ByRef typSnapshot As cls_WMS_StockSnapshot, typConnection As clsConnectionVars, Optional bFromTask As Boolean = False, Optional ByRef sReturnMessage As String = "") As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = " SELECT * FROM WMS_StockSnapshot "
            sSQL &= " WHERE "
            sSQL &= " PrincipalID = " & CStr(typSnapshot.PrincipalID)
            sSQL &= " AND WarehouseID = " & CStr(typSnapshot.WarehouseID)
            ' Unlike GetSnapshotID, this does not strip the time part, so
            ' typSnapshot.EffectiveDate is compared exactly as Date2SQL renders it.
            sSQL &= " AND EffectiveDate = " & typConnection.dbcConnector.Date2SQL(typSnapshot.EffectiveDate)

            Dim dstSnapshot As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstSnapshot)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException())
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' An existing snapshot is loaded and returned as stored; its totals are not
                    ' recalculated.
                    typSnapshot = Populate_WMS_StockSnapshot(dstSnapshot, typConnection, 0)
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Dim lSnapshotID As Long = CreateSnapshot(typSnapshot, typConnection, bFromTask, sReturnMessage)

                    ' CreateSnapshot returns 0 on every failure path, including after a rollback,
                    ' so any value below 1 means there is no new row to read.
                    If lSnapshotID < 1 Then
                        Return False
                    End If

                    sSQL = " SELECT * FROM WMS_StockSnapshot "
                    sSQL = sSQL & " WHERE ID = " & lSnapshotID
                    dstSnapshot = typConnection.dbcConnector.GetDataSet(sSQL)

                    ' The reloaded row replaces the caller's object, bringing back DateGenerated
                    ' and the DG and non-DG pallet totals computed inside CreateSnapshot.
                    typSnapshot = Populate_WMS_StockSnapshot(dstSnapshot, typConnection, 0)
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Loads a snapshot by primary key. If no row has that ID, the result is the blank object from
    ''' Populate_WMS_StockSnapshot, with ID left at its default, rather than Nothing.
    ''' </summary>
    Public Shared Function GetSnapshot(ByVal lSnapshotID As Long, typConnection As clsConnectionVars) As cls_WMS_StockSnapshot
        Dim typSnapshot As New cls_WMS_StockSnapshot
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT * FROM WMS_StockSnapshot WHERE ID = " & lSnapshotID
            Dim dstSnapshot As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            typSnapshot = Populate_WMS_StockSnapshot(dstSnapshot, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typSnapshot
    End Function

    ''' <summary>
    ''' Finds the snapshot ID for a warehouse and day, accepting either the principal's own snapshot
    ''' or one stored with PrincipalID 0. The time part of dteEffective is dropped before the
    ''' comparison. Returns 0 when nothing matches or when the query fails.
    ''' </summary>
    Public Shared Function GetSnapshotID(ByVal lWarehouseID As Long, ByVal lPrincipalID As Long, ByVal dteEffective As Date, ByVal typConnection As clsConnectionVars) As Long
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT ID FROM WMS_StockSnapshot "
            sSQL &= " WHERE "
            sSQL &= "     EffectiveDate = " & typConnection.dbcConnector.Date2SQL(dteEffective.Date)
            sSQL &= " AND WarehouseID = " & CStr(lWarehouseID)
            sSQL &= " AND (PrincipalID = " & CStr(lPrincipalID) & " OR PrincipalID = 0) "
            ' Sorting PrincipalID in descending order puts the principal's own row ahead of the
            ' PrincipalID 0 row when both exist, and row 0 is the one returned. Example: for
            ' principal 12, rows with PrincipalID 12 and 0 come back in that order, so the
            ' principal's own snapshot wins.
            sSQL &= " ORDER BY PrincipalID DESC"

            Dim dstResults As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstResults)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException())
                Case DBConnector.TrueFalseErrorType.True
                    Return CLng(0)
                Case DBConnector.TrueFalseErrorType.False
                    Return CLng(dstResults.Tables(0).Rows(0).Item("ID"))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' sWhere is appended directly after the table name. The caller must therefore pass the whole
    ''' clause, including the WHERE keyword and any ORDER BY. Returns the ID of the first row, or 0
    ''' when there is none or the query fails.
    ''' </summary>
    Public Shared Function GetSnapshotSummaryID(sWhere As String, typConnection As clsConnectionVars) As Long
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT ID FROM WMS_StockSnapshotSummary "
            sSQL = sSQL & sWhere

            Dim dstResults As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstResults)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException())
                Case DBConnector.TrueFalseErrorType.True
                    Return CLng(0)
                Case DBConnector.TrueFalseErrorType.False
                    Return CLng(dstResults.Tables(0).Rows(0).Item("ID"))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Builds a complete snapshot inside one database transaction and returns its new ID, or 0 on
    ''' any failure. The steps run in a fixed order because each reads what the one before wrote:
    ''' insert header, copy bin stock, roll back to the end of the effective day, add back the
    ''' week's despatches, check pallet UOMs, convert to pallets, drop zero lines, summarise per
    ''' bin, write header totals. After the first failed step bTransComplete stays False, every
    ''' later statement is skipped, and the transaction is rolled back at the end.
    ''' </summary>
    Private Shared Function CreateSnapshot(ByVal typStockSnapshot As cls_WMS_StockSnapshot, ByVal typConnection As clsConnectionVars, ByVal bFromTask As Boolean, ByRef sReturnMessage As String) As Long
        Try
            Dim sSQL As String = ""

            ' The pallet UOM ID must be known before any SQL is built, because the pallet check
            ' and the CalcPallets update both put _lPalletUOMID into their text. This return
            ' happens before a transaction is opened, so nothing needs rolling back.
            If PopulatePalletUOMID(typConnection) = False Then
                Return 0
            End If

            Dim bTransComplete As Boolean = False
            bTransComplete = typConnection.dbcConnector.BeginTransaction()
            If Not bTransComplete Then
                Return 0
            End If

            sSQL = GetSQL_Insert_WMS_StockSnapshot(typStockSnapshot, typConnection)

            bTransComplete = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bTransComplete = True Then
                ' Every later statement writes or filters by StockSnapshotID, so the new header ID
                ' is read straight after the insert.
                typStockSnapshot.ID = typConnection.dbcConnector.Identity()
            End If


            '---------------------------------------------------------------------------------
            ' Populate the Detail table
            '---------------------------------------------------------------------------------
            sSQL = "INSERT INTO WMS_StockSnapshotDetail(StockSnapshotID, BinLocationID, ProductID, GradeID, Serial_Batch"
            ' Copies current stock for the principal and warehouse from WMS_ProdWHBatchBin, one
            ' detail row per batch-bin row, in the product's SOH UOM. The LEFT JOINs keep a stock
            ' row even when the product or its SOH ProdAltUOM row is missing; Volume is then NULL.
            ' ProductGroupID takes StorageProdGroupID when that is above zero, and ProductGroupID
            ' otherwise.
            sSQL &= ", UseByDate, MfgDate, UOMID, SOHQty, DGFlag, PrincipalID, ProductGroupID, Volume)" & vbNewLine
            sSQL &= " SELECT " & vbNewLine
            sSQL = sSQL & CStr(typStockSnapshot.ID) & " AS StockSnapshotID " & vbNewLine
            sSQL &= "	, WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
            sSQL &= "	, WMS_ProdWHBatchBin.ProductID " & vbNewLine
            sSQL &= "	, WMS_ProdWHBatchBin.GradeID " & vbNewLine
            sSQL &= "	, WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
            sSQL &= "   , WMS_ProdWHBatchBin.UseByDate " & vbNewLine
            sSQL &= "   , WMS_ProdWHBatchBin.MfgDate " & vbNewLine
            sSQL &= "	, Product.SOH_UOMID " & vbNewLine
            sSQL &= "	, WMS_ProdWHBatchBin.SOHQty " & vbNewLine
            sSQL &= "	, CASE WHEN Product.DGClassID > 0 THEN 1 ELSE 0 END AS DGFlag " & vbNewLine
            sSQL &= "   , WMS_ProdWHBatchBin.PrincipalID " & vbNewLine
            sSQL &= "   , CASE WHEN Product.StorageProdGroupID > 0 THEN" & vbNewLine
            sSQL &= "       Product.StorageProdGroupID " & vbNewLine
            sSQL &= "     ELSE " & vbNewLine
            sSQL &= "       Product.ProductGroupID " & vbNewLine
            sSQL &= "     END AS ProductGroupID " & vbNewLine
            sSQL &= "   , ProdAltUOM.Volume " & vbNewLine
            sSQL &= " FROM WMS_ProdWHBatchBin " & vbNewLine
            sSQL &= " LEFT JOIN Product ON Product.ID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
            sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID AND ProdAltUOM.UOMID = Product.SOH_UOMID " & vbNewLine
            sSQL &= " WHERE WMS_ProdWHBatchBin.PrincipalID = " & CStr(typStockSnapshot.PrincipalID) & vbNewLine
            sSQL &= "   AND WMS_ProdWHBatchBin.WarehouseID = " & CStr(typStockSnapshot.WarehouseID) & vbNewLine

            If bTransComplete = True Then
                bTransComplete = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            '----------------------------------------
            ' Roll actual soh back to effective date
            '----------------------------------------
            Dim dActualEndDate As Date = New Date(typStockSnapshot.EffectiveDate.Year, typStockSnapshot.EffectiveDate.Month, typStockSnapshot.EffectiveDate.Day, 23, 59, 59)
            ' Turns current stock into stock at the end of the effective day by undoing every
            ' transaction dated after dActualEndDate. The inner query negates and sums quantities
            ' per bin, product, grade, batch and dates, so adding that sum reverses them. Example:
            ' 100 on hand now, with +30 received and -10 despatched after the day, gives SUM(-30,
            ' +10) = -20 and a snapshot quantity of 80. Only detail rows copied in the previous
            ' step are updated; the INNER JOIN adds no rows.
            sSQL = "UPDATE WMS_StockSnapshotDetail " & vbNewLine
            sSQL &= "	SET SOHQty = SOHQty + WMS_StockTransaction.Qty " & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= "	WMS_StockSnapshotDetail" & vbNewLine
            sSQL &= "	INNER JOIN (" & vbNewLine
            sSQL &= " SELECT SUM(WMS_StockTransaction.Qty * -1) AS Qty " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.BinLocationID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.ProductID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.GradeID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.Serial_Batch " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.UseByDate " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.MfgDate " & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= "   WMS_StockTransaction " & vbNewLine
            sSQL &= " WHERE " & vbNewLine
            sSQL &= "	WMS_StockTransaction.DocumentDate > " & typConnection.dbcConnector.Date2SQL(dActualEndDate) & vbNewLine
            sSQL &= "   AND WMS_StockTransaction.PrincipalID = " & typStockSnapshot.PrincipalID & vbNewLine
            sSQL &= "   AND WMS_StockTransaction.WarehouseID = " & typStockSnapshot.WarehouseID & vbNewLine
            sSQL &= " GROUP BY " & vbNewLine
            sSQL &= "		  WMS_StockTransaction.BinLocationID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.ProductID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.GradeID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.Serial_Batch " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.UseByDate " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.MfgDate " & vbNewLine
            sSQL &= "  ) AS WMS_StockTransaction ON " & vbNewLine
            sSQL &= "		WMS_StockTransaction.BinLocationID = WMS_StockSnapshotDetail.BinLocationID" & vbNewLine
            sSQL &= "		AND WMS_StockTransaction.ProductID = WMS_StockSnapshotDetail.ProductID" & vbNewLine
            sSQL &= "		AND WMS_StockTransaction.GradeID = WMS_StockSnapshotDetail.GradeID" & vbNewLine
            sSQL &= "		AND WMS_StockTransaction.Serial_Batch = WMS_StockSnapshotDetail.Serial_Batch" & vbNewLine
            ' UseByDate and MfgDate may be NULL on either side, so the join treats two NULLs as
            ' equal explicitly. A plain equality would never match a NULL date.
            sSQL &= "       AND (WMS_StockTransaction.UseByDate = WMS_StockSnapshotDetail.UseByDate " & vbNewLine
            sSQL &= "        OR (WMS_StockTransaction.UseByDate IS NULL AND WMS_StockSnapshotDetail.UseByDate IS NULL)) "
            sSQL &= "       AND (WMS_StockTransaction.MfgDate = WMS_StockSnapshotDetail.MfgDate " & vbNewLine
            sSQL &= "        OR (WMS_StockTransaction.MfgDate IS NULL AND WMS_StockSnapshotDetail.MfgDate IS NULL)) "
            sSQL &= " WHERE StockSnapshotID = " & typStockSnapshot.ID & vbNewLine
            If bTransComplete = True Then
                bTransComplete = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            '-----------------------------------------
            ' Roll despatch stock back to storage week
            '-----------------------------------------
            Dim dSQL_StorageWeekStart As Date = typStockSnapshot.EffectiveDate.AddDays(-6)
            ' The storage week runs from midnight six days before the effective day to
            ' dActualEndDate at 23:59:59. Example: for an effective day D the range is D-6
            ' 00:00:00 to D 23:59:59, which is seven calendar days.
            dSQL_StorageWeekStart = New Date(dSQL_StorageWeekStart.Year, dSQL_StorageWeekStart.Month, dSQL_StorageWeekStart.Day, 0, 0, 0)
            ' Despatches inside the storage week are added back to SOHQty and also recorded in
            ' DespatchSOHQty. Despatched stock is therefore still counted in SOHQty and can be
            ' shown separately. Example: a despatch of -5 within the week adds +5 to both columns.
            sSQL = "UPDATE WMS_StockSnapshotDetail " & vbNewLine
            sSQL &= "	SET SOHQty = SOHQty + WMS_StockTransaction.Qty " & vbNewLine
            sSQL &= "   , DespatchSOHQty = DespatchSOHQty + WMS_StockTransaction.Qty " & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= "	WMS_StockSnapshotDetail" & vbNewLine
            sSQL &= "	INNER JOIN (" & vbNewLine
            sSQL &= " SELECT SUM(WMS_StockTransaction.Qty * -1) AS Qty " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.BinLocationID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.ProductID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.GradeID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.Serial_Batch " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.UseByDate " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.MfgDate " & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= "   WMS_StockTransaction " & vbNewLine
            sSQL &= " WHERE " & vbNewLine
            sSQL &= "   WMS_StockTransaction.DocumentDate >= " & typConnection.dbcConnector.Date2SQL(dSQL_StorageWeekStart) & vbNewLine
            sSQL &= "	AND WMS_StockTransaction.DocumentDate <= " & typConnection.dbcConnector.Date2SQL(dActualEndDate) & vbNewLine
            sSQL &= "   AND WMS_StockTransaction.PrincipalID = " & typStockSnapshot.PrincipalID & vbNewLine
            sSQL &= "   AND WMS_StockTransaction.WarehouseID = " & typStockSnapshot.WarehouseID & vbNewLine
            sSQL &= "   AND WMS_StockTransaction.TransactionType = " & CInt(StockTransType.STOCKDESPATCH) & vbNewLine

            sSQL &= " GROUP BY " & vbNewLine
            sSQL &= "		  WMS_StockTransaction.BinLocationID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.ProductID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.GradeID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.Serial_Batch " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.UseByDate " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.MfgDate " & vbNewLine
            sSQL &= "  ) AS WMS_StockTransaction ON " & vbNewLine
            sSQL &= "		WMS_StockTransaction.BinLocationID = WMS_StockSnapshotDetail.BinLocationID" & vbNewLine
            sSQL &= "		AND WMS_StockTransaction.ProductID = WMS_StockSnapshotDetail.ProductID" & vbNewLine
            sSQL &= "		AND WMS_StockTransaction.GradeID = WMS_StockSnapshotDetail.GradeID" & vbNewLine
            sSQL &= "		AND WMS_StockTransaction.Serial_Batch = WMS_StockSnapshotDetail.Serial_Batch" & vbNewLine
            sSQL &= "       AND (WMS_StockTransaction.UseByDate = WMS_StockSnapshotDetail.UseByDate " & vbNewLine
            sSQL &= "        OR (WMS_StockTransaction.UseByDate IS NULL AND WMS_StockSnapshotDetail.UseByDate IS NULL)) "
            sSQL &= "       AND (WMS_StockTransaction.MfgDate = WMS_StockSnapshotDetail.MfgDate " & vbNewLine
            sSQL &= "        OR (WMS_StockTransaction.MfgDate IS NULL AND WMS_StockSnapshotDetail.MfgDate IS NULL)) "
            sSQL &= " WHERE StockSnapshotID = " & typStockSnapshot.ID & vbNewLine
            If bTransComplete = True Then
                bTransComplete = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            '----------------------------------------------------------------------------------
            ' Get lines where there is no pallet UOM linked to the product
            '----------------------------------------------------------------------------------
            If bTransComplete = True Then
                ' Lists each product in this snapshot that has no ProdAltUOM row for the pallet
                ' UOM. The NOT IN subquery collects the products that do have such a row, and the
                ' outer query returns the rest with code and description.
                sSQL = " SELECT " & vbNewLine
                sSQL &= "  DISTINCT Product.Code " & vbNewLine
                sSQL &= "  , Product.LongDescription " & vbNewLine
                sSQL &= " FROM WMS_StockSnapshotDetail " & vbNewLine
                sSQL &= " LEFT JOIN Product on Product.Id = WMS_StockSnapshotDetail.ProductID " & vbNewLine
                sSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & typStockSnapshot.ID & vbNewLine
                sSQL &= " AND WMS_StockSnapshotDetail.ProductID NOT IN (" & vbNewLine
                sSQL &= "   SELECT DISTINCT WMS_StockSnapshotDetail.ProductID " & vbNewLine
                sSQL &= " FROM WMS_StockSnapshotDetail " & vbNewLine
                sSQL &= "	INNER JOIN ProdAltUOM ON ProdAltUOM.ProductID = WMS_StockSnapshotDetail.ProductID" & vbNewLine
                sSQL &= "   AND ProdAltUOM.UOMID =" & CStr(_lPalletUOMID) & vbNewLine
                sSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & typStockSnapshot.ID & vbNewLine
                sSQL &= " ) " & vbNewLine

                Dim dstResults As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

                ' No rows means every product has a pallet UOM, and processing continues with
                ' bTransComplete unchanged.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dstResults)
                    Case DBConnector.TrueFalseErrorType.Error
                        Return 0
                    Case DBConnector.TrueFalseErrorType.False
                        Dim sList As String = ""
                        For i = 0 To dstResults.Tables(0).Rows.Count - 1
                            With dstResults.Tables(0).Rows(i)
                                ' Each entry ends in a comma, a space and vbNewLine, which is four
                                ' characters in all, since vbNewLine is a carriage return plus a
                                ' line feed. The Left call below removes exactly that tail from
                                ' the last entry.
                                sList = sList & "    " & .Item("Code").ToString & " - " & .Item("LongDescription") & ", " & vbNewLine
                            End With
                        Next

                        sList = Left(sList, sList.Length - 4)
                        ' A task run has no user to see a message box, so the text goes back
                        ' through sReturnMessage; an interactive run shows it instead. Either way
                        ' bTransComplete is set to False, and the snapshot is rolled back at the
                        ' end.
                        If bFromTask = True Then
                            sReturnMessage = typConnection.chlHandler.GetMLMessage("clsStockSnapshot_3", sList)
                        Else
                            typConnection.chlHandler.MLMsg_Handler("clsStockSnapshot_3", MsgBoxStyle.Exclamation, sList)
                        End If

                        bTransComplete = False
                End Select
            End If

            '--------------------------------------------------
            ' Populate the Stock Pallet Uom
            ' Round the storage pallets up to 2 decimal places
            '--------------------------------------------------
            sSQL = " UPDATE WMS_StockSnapshotDetail"
            ' CalcPallets and DespatchPallets are quantities divided by the pallet conversion and
            ' rounded to two places; a zero conversion gives 0 instead of a division error.
            ' Example: SOHQty 130 with ConversionQty 48 gives ROUND(2.7083, 2) = 2.71 pallets.
            ' Because of the INNER JOIN, only rows that have a pallet ProdAltUOM row are updated,
            ' which the check above has already required.
            sSQL &= "	SET CalcPallets = CASE WHEN ProdAltUOM.ID IS NULL OR ProdAltUOM.ConversionQty = 0 THEN"
            sSQL &= "		0"
            sSQL &= "	ELSE"
            sSQL &= "		ROUND(WMS_StockSnapshotDetail.SOHQty / ConversionQty,2)"
            sSQL &= "	END "
            sSQL &= "  , DespatchPallets = CASE WHEN ProdAltUOM.ID IS NULL OR ProdAltUOM.ConversionQty = 0  THEN"
            sSQL &= "		0"
            sSQL &= "	ELSE"
            sSQL &= "		ROUND(WMS_StockSnapshotDetail.DespatchSOHQty / ConversionQty,2)"
            sSQL &= "	END "
            sSQL &= " FROM "
            sSQL &= "	WMS_StockSnapshotDetail"
            sSQL &= "	INNER JOIN ProdAltUOM ON ProdAltUOM.ProductID = WMS_StockSnapshotDetail.ProductID"
            sSQL &= "  AND ProdAltUOM.UOMID =" & CStr(_lPalletUOMID)
            sSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & typStockSnapshot.ID

            If bTransComplete = True Then
                bTransComplete = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Remove all lines with no stock
            sSQL = "DELETE FROM WMS_StockSnapshotDetail WHERE StockSnapshotID = " & typStockSnapshot.ID
            ' Rows rolled back to zero are removed after the pallet step and before the summary,
            ' so they add no empty bins to the summary.
            sSQL &= " AND SOHQty = 0"

            If bTransComplete = True Then
                bTransComplete = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            '--------------------------------------------------------------------------------------------------------
            ' Now we have calculated pallets up to 2 decimal places for each bin - force checks to be up to nearest
            '--------------------------------------------------------------------------------------------------------
            sSQL = "INSERT INTO WMS_StockSnapshotSummary (StockSnapshotID, BinLocationID, SOHQuantity, Pallets,"
            ' Writes one summary row per bin, summing quantities and pallets across the bin's
            ' detail lines, then rounds the charge columns up to whole pallets. The test
            ' ROUND(x,2) > ROUND(x,0) is true only when x would round down, so adding 1 before
            ' rounding gives the next whole number. Examples: 2.30 becomes 3, 2.60 becomes 3
            ' through the ELSE branch, and 2.00 stays 2. A bin is DG when any of its lines is DG;
            ' BinCount is written as 0.
            sSQL &= " ChargePallets, DespPallets, DespChargePallets, DGStorageFlag, BinCount)"
            sSQL &= " SELECT "
            sSQL &= "	" & typStockSnapshot.ID & " AS StockSnapshotID"
            sSQL &= "	, BinLocationID"
            sSQL &= "	, SUM(SOHQty)"
            sSQL &= "	, SUM(CalcPallets)"
            sSQL &= "	, CASE WHEN ROUND(SUM(CalcPallets),2) > ROUND(SUM(CalcPallets),0) THEN"
            sSQL &= "		ROUND(SUM(CalcPallets) + 1,0)"
            sSQL &= "	ELSE"
            sSQL &= "		ROUND(SUM(CalcPallets),0)"
            sSQL &= "	END AS ChargePallets"
            sSQL &= "   , SUM(DespatchPallets)"
            sSQL &= "	, CASE WHEN ROUND(SUM(DespatchPallets),2) > ROUND(SUM(DespatchPallets),0) THEN"
            sSQL &= "		ROUND(SUM(DespatchPallets) + 1,0)"
            sSQL &= "	ELSE"
            sSQL &= "		ROUND(SUM(DespatchPallets),0)"
            sSQL &= "	END AS DespatchPallets"
            sSQL &= "	, CASE WHEN SUM(DGFlag) > 0 THEN"
            sSQL &= "		1"
            sSQL &= "	ELSE"
            sSQL &= "		0"
            sSQL &= "	END AS DGFlag"
            sSQL &= "    ,   0"
            sSQL &= "	FROM WMS_StockSnapshotDetail"
            sSQL &= "	WHERE StockSnapshotID = " & CStr(typStockSnapshot.ID)
            sSQL &= "	GROUP BY BinLocationID"

            If bTransComplete = True Then
                bTransComplete = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'Update the snapshot table
            sSQL = " UPDATE WMS_StockSnapshot "
            ' Copies the DG bins' totals into the header: summed ChargePallets go to
            ' TotalDGPalletsCalc and summed Pallets to TotalDGPalletsActual. Because of the INNER
            ' JOIN, when there are no DG summary rows the header keeps the values written at
            ' insert.
            sSQL &= "	SET TotalDGPalletsCalc = ChargePallets, TotalDGPalletsActual = Pallets"
            sSQL &= " FROM WMS_StockSnapshot "
            sSQL &= "	INNER JOIN ("
            sSQL &= " SELECT SUM(ChargePallets) AS ChargePallets, SUM(Pallets) AS Pallets, StockSnapshotID "
            sSQL &= " FROM "
            sSQL &= " WMS_StockSnapshotSummary "
            sSQL &= " WHERE StockSnapshotID = " & CStr(typStockSnapshot.ID)
            sSQL &= " AND DGStorageFlag = 1 "
            sSQL &= " GROUP BY StockSnapshotID "
            sSQL &= " ) AS SnapshotLines ON WMS_StockSnapshot.ID = SnapshotLines.StockSnapshotID  "
            sSQL &= " WHERE WMS_StockSnapshot.ID = " & CStr(typStockSnapshot.ID)

            If bTransComplete = True Then
                bTransComplete = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'Update the snapshot table
            sSQL = " UPDATE WMS_StockSnapshot "
            ' The same update for bins with DGStorageFlag 0, filling the non-DG totals.
            sSQL &= "	SET TotalNonDGPalletsCalc = ChargePallets, TotalNonDGPalletsActual = Pallets"
            sSQL &= " FROM WMS_StockSnapshot "
            sSQL &= "	INNER JOIN ("
            sSQL &= " SELECT SUM(ChargePallets) AS ChargePallets, SUM(Pallets) AS Pallets, StockSnapshotID "
            sSQL &= " FROM "
            sSQL &= " WMS_StockSnapshotSummary "
            sSQL &= " WHERE StockSnapshotID = " & CStr(typStockSnapshot.ID)
            sSQL &= " AND DGStorageFlag = 0 "
            sSQL &= " GROUP BY StockSnapshotID "
            sSQL &= " ) AS SnapshotLines ON WMS_StockSnapshot.ID = SnapshotLines.StockSnapshotID  "
            sSQL &= " WHERE WMS_StockSnapshot.ID = " & CStr(typStockSnapshot.ID)

            If bTransComplete = True Then
                bTransComplete = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' The commit is attempted only when every step succeeded; a failed commit also leads
            ' into the rollback below.
            If bTransComplete = True Then
                bTransComplete = typConnection.dbcConnector.CommitTransaction()
            End If

            ' On failure the whole transaction is undone and the connector's stored exception is
            ' reported if there is one. ID is reset to 0, so callers see that no snapshot was
            ' created even though the header insert had set it.
            If bTransComplete = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                End If
                typStockSnapshot.ID = 0
            End If
            Return typStockSnapshot.ID

        Catch ex As Exception
            ' An exception at any step also undoes the open transaction, and callers get 0.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Inserts only the header row, with no BeginTransaction of its own and no detail rows. ID is
    ''' set on the passed object from Identity only when the insert succeeded, and the insert result
    ''' is returned.
    ''' </summary>
    Public Shared Function InsertSnapshot(typSnapshot As cls_WMS_StockSnapshot, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_WMS_StockSnapshot(typSnapshot, typConnection)

            Dim bTransComplete As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bTransComplete = True Then
                typSnapshot.ID = typConnection.dbcConnector.Identity()
            End If

            Return bTransComplete
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes a running CreateSnapshotDetailsByReceiptDate on this instance stop at its next check;
    ''' that run then returns False.
    ''' </summary>
    Public Sub Abort()
        _bAbort = True
    End Sub


    ''' <summary>
    ''' Entry point of the instance path: fills detail and summary rows for one principal under an
    ''' existing snapshot ID. It resolves the storage calculation method, moves the effective date
    ''' to the end of its day, works out the start of the storage period, and removes or respects
    ''' any other snapshot for the same day. It then runs the pre-checks the method needs and builds
    ''' the data once for the whole period or once per day, depending on STORAGE_CHARGES_BY_DAY.
    ''' Back-dated transactions are processed last when requested. Returns False on any failure or
    ''' abort.
    ''' </summary>
    Public Function CreateSnapshotDetailsByReceiptDate(ByVal lStockSnapshotID As Long, ByVal typPrincipal As cls_WMS_Principal _
                                                     , ByVal lWarehouseID As Long, ByVal dteEffectiveDate As Date _
                                                     , ByVal bRoundUpStorageQty As Boolean, ByVal bCheckForBackDatedTrans As Boolean, ByVal typConnection As clsConnectionVars _
                                                     , ByVal bChargingByProductGroup As Boolean, ByVal bChargingBypallettype As Boolean, typStoragePrefs As clsDefaultValueVar) As Boolean
        Try
            ' Cleared on each run so an abort requested during an earlier run does not stop this
            ' one.
            _bAbort = False
            Dim eCalcMethod As eStorageCalcType = CType(clsParamVar.GetEnum(typConnection, "STORAGE_CALC_TYPE" _
                                                                 , typPrincipal.StorageCalcMethodID, ManageParameters.ReturnTypes.NumField1), eStorageCalcType)

            ' A lookup result of -9999 is replaced by VirtualPalletByProductBin before any branch
            ' is chosen.
            If eCalcMethod = CType(-9999, eStorageCalcType) Then eCalcMethod = eStorageCalcType.VirtualPalletByProductBin

            ' set the time to be at the end of the day
            dteEffectiveDate = New Date(dteEffectiveDate.Year, dteEffectiveDate.Month, dteEffectiveDate.Day, 23, 59, 59)

            ' dteFromDate becomes the first moment of the storage period. It steps back one
            ' interval times the frequency from the end of the effective day, moves forward one
            ' day, then drops the time. Example, if GetIntervalDate steps a weekly, frequency 1
            ' period back seven days: D 23:59:59 goes to D-7, then D-6, then D-6 00:00:00, so the
            ' period covers D-6 to D.
            Dim dteFromDate As Date
            Dim iInterval As EnumIntervalType
            Dim iFrequency As Integer

            GetStorageFrequencySettings(typStoragePrefs, iInterval, iFrequency, typConnection)

            dteFromDate = clsCommonFunctions.GetIntervalDate(dteEffectiveDate, iInterval, iFrequency * -1, typConnection)

            ' now move this forward 1 to get the previous complete period
            dteFromDate = dteFromDate.AddDays(1)

            ' finally set the time to be start of the day, to include all transactions for this day
            dteFromDate = dteFromDate.Date

            '----------------------------------------------------------------------------------------------------
            ' Remove any existing snapshots for a date on the storage charge - this occurs when recreating a
            ' snapshot that has charged storage in the past but for which we did not remove the invoice
            '----------------------------------------------------------------------------------------------------
            Dim bSkipPrincipal As Boolean = False
            ' A False return means the lookup or the delete failed, and it stops the run.
            ' bSkipPrincipal means another snapshot for the same day already has a service charge;
            ' the run then ends with True without writing anything for this principal.
            If RemoveDuplicateSnapshotEntry(lStockSnapshotID, typPrincipal, lWarehouseID, dteEffectiveDate, bSkipPrincipal, typConnection) = False Then Return False
            If bSkipPrincipal = True Then Return True

            ' For Actual Pallets we do not create (round back) a storage snapshot if:
            ' 1) No mapped transaction exists (receipt pallet links to stock import strategy or post import validation not run)
            ' 2) PREVENT_PALLET_CREATION_FROM_RECEIPT preference is Yes (as we would be unable to differentiate which pallets belong to which receipt)
            If eCalcMethod = eStorageCalcType.ActualPallets AndAlso clsClientPreferences.GetClientPrefDefaultID("PREVENT_PALLET_CREATION_FROM_RECEIPT", typConnection) <> clsYesNoVar.Yes(typConnection) Then
                ' Runs only when the client preference is not Yes. If any transaction in the
                ' period has no package, the check shows a message and the run stops with False.
                If CheckTransactionsNotOnPallet(dteFromDate, lWarehouseID, typPrincipal.ID, typConnection) = False Then Return False
            End If

            Dim bUseReceiptDates As Boolean = False
            If eCalcMethod <> eStorageCalcType.ActualPallets Then
                ' For non-pallet methods, receipt-date detail is used only when every transaction
                ' since dteFromDate links to a receipt transaction row. A single unlinked
                ' transaction switches the whole run to plain batch-bin quantities without receipt
                ' dates.
                If CheckReceiptDateTransactions(dteFromDate, lWarehouseID, bUseReceiptDates, typConnection, typPrincipal) = False Then Return False
            End If
            ' The Double TotalDays is converted to Integer by rounding. Example: from D-6 00:00:00
            ' to D 23:59:59 is 6.99998 days, which becomes 7, so the per-day loop below runs seven
            ' times.
            Dim iDays As Integer = dteEffectiveDate.Subtract(dteFromDate).TotalDays

            Dim bResult As Boolean

            ' STORAGE_CHARGES_BY_DAY chooses between one charge date per day and a single pass
            ' over the whole period.
            If typStoragePrefs.GetValue_DefaultValue("STORAGE_CHARGES_BY_DAY") = clsYesNoVar.Yes(typConnection) Then

                ' In per-day mode each day gets its own ChargeDate, running from that day's
                ' midnight to its end of day, and all days share the same snapshot ID. Day i
                ' starts at dteFromDate plus i days. The first day that fails stops the run with
                ' False.
                For i As Integer = 0 To iDays - 1

                    'set the to date as the end of the from date
                    Dim dDateByDay As Date = clsCommonFunctions.DateEndofDay(dteFromDate.AddDays(i), typConnection)

                    bResult = CreateSnapshotByReceiptDateForDateRange(lStockSnapshotID, typPrincipal, lWarehouseID, dDateByDay.Date _
                                                    , dDateByDay, dDateByDay.Date, bRoundUpStorageQty, bCheckForBackDatedTrans, typConnection, bChargingByProductGroup, bChargingBypallettype, typStoragePrefs, eCalcMethod, bUseReceiptDates)

                    If bResult = False Then
                        Return False
                    End If
                Next

                'add entry in [WMS_StockSnapshotPrincipal]
                Dim sSQL1 As String = "INSERT INTO WMS_StockSnapshotPrincipal(StockSnapshotID, PrincipalID, GeneratedDate) "
                ' In per-day mode the summary methods skip the WMS_StockSnapshotPrincipal insert,
                ' because their charge date has a Year above 1. The single row for the principal
                ' is therefore written here, once, after all days. Its result becomes bResult.
                sSQL1 &= " VALUES(" & CStr(lStockSnapshotID) & ", " & CStr(typPrincipal.ID) & ", GetDate() )"
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL1)

            Else
                ' Single-range mode passes Nothing as the charge date, which is Date.MinValue with
                ' Year 1. The methods below add a ChargeDate filter only when Year is above 1, and
                ' the summary methods insert the principal row only when it is 1.
                bResult = CreateSnapshotByReceiptDateForDateRange(lStockSnapshotID, typPrincipal, lWarehouseID, dteFromDate _
                                                    , dteEffectiveDate, Nothing, bRoundUpStorageQty, bCheckForBackDatedTrans, typConnection, bChargingByProductGroup, bChargingBypallettype, typStoragePrefs, eCalcMethod, bUseReceiptDates)

            End If


            If bCheckForBackDatedTrans = True And bResult = True Then
                ' Back-dated transactions are handled once for the whole snapshot, after all
                ' periods or days have been built, and only when those succeeded.
                bResult = ProcessBackDatedTransactions(lStockSnapshotID, typPrincipal, lWarehouseID, dteEffectiveDate, typConnection)
            End If

            Return bResult

        Catch ex As Exception
            ' Any exception rolls back the connector's open transaction before it is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds one period's data for one principal under the given charge date. ActualPallets writes
    ''' package rows; the other methods write batch-bin detail rows, with or without receipt dates.
    ''' The matching rollback method then moves those quantities back to dteToDate, virtual pallets
    ''' get pallet quantities per line, zero lines are deleted, and summary rows are written.
    ''' Customer-order receiver charges are added when the principal charges receivers. The returned
    ''' flag is the outcome of the last step that ran.
    ''' </summary>
    Private Function CreateSnapshotByReceiptDateForDateRange(ByVal lStockSnapshotID As Long, ByVal typPrincipal As cls_WMS_Principal, _
                                                     ByVal lWarehouseID As Long, ByVal dteFromDate As Date _
                                                     , ByVal dteToDate As Date, ByVal dteChargeDate As Date _
                                                     , ByVal bRoundUpStorageQty As Boolean, ByVal bCheckForBackDatedTrans As Boolean, ByVal typConnection As clsConnectionVars _
                                                     , ByVal bChargingByProductGroup As Boolean, ByVal bChargingBypallettype As Boolean, ByVal typStoragePrefs As clsDefaultValueVar,
                                                     ByVal eCalcMethod As eStorageCalcType, ByVal bUseReceiptDates As Boolean) As Boolean
        Try

            Dim sSQL As String = ""
            Dim bTrans As Boolean

            If eCalcMethod = eStorageCalcType.ActualPallets Then
                ' Populate the Detail Packaging table
                sSQL = "INSERT INTO WMS_StockSnapshotDetailPackage (StockSnapshotID, PrincipalID, PackageID, ProductID, ChargeDate, Quantity)" & vbNewLine
                ' Writes one row per package that is in a bin, not despatched and not marked
                ' NotForStorage. A package may hold several lines, so its ProductID is the
                ' smallest product ID among them, and Quantity is the sum of all its lines.
                sSQL &= "SELECT "
                sSQL &= CStr(lStockSnapshotID) & " AS StockSnapshotID" & vbNewLine
                sSQL &= "    , " & CStr(typPrincipal.ID) & " AS PrincipalID " & vbNewLine
                sSQL &= "    , WMS_Package.ID AS PackageID " & vbNewLine
                sSQL &= "    , MIN(WMS_PackageLine.ProductID) AS ProductID "
                sSQL &= "    , " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & " AS ChargeDate "
                sSQL &= "    , SUM(WMS_PackageLine.Quantity) AS Quantity "
                sSQL &= " FROM WMS_Package" & vbNewLine
                sSQL &= " INNER JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID " & vbNewLine
                sSQL &= " WHERE WMS_Package.PrincipalID = " & CStr(typPrincipal.ID) & vbNewLine
                sSQL &= "    AND WMS_Package.WarehouseID = " & CStr(lWarehouseID) & vbNewLine
                sSQL &= "    AND WMS_Package.BinLocationID > 0" & vbNewLine
                sSQL &= "    AND WMS_Package.IsDespatched = 0" & vbNewLine
                sSQL &= "    AND WMS_Package.NotForStorageFlag = 0"
                sSQL &= " GROUP BY WMS_Package.ID "

                bTrans = typConnection.dbcConnector.ExecTransaction(sSQL)
                If _bAbort = True Then
                    Return False
                End If
            Else
                ' Populate the Detail Table
                sSQL = "INSERT INTO WMS_StockSnapshotDetail(StockSnapshotID, BinLocationID, ProductID, GradeID, Serial_Batch"
                sSQL &= ", UseByDate, MfgDate, UOMID, SOHQty, DGFlag, ReceiptDate, PrincipalID, BinClassID, ProductGroupID, Volume, ChargeDate)" & vbNewLine
                sSQL &= " SELECT "
                sSQL = sSQL & CStr(lStockSnapshotID) & " AS StockSnapshotID " & vbNewLine
                sSQL &= "	, WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
                sSQL &= "	, WMS_ProdWHBatchBin.ProductID " & vbNewLine
                sSQL &= "	, WMS_ProdWHBatchBin.GradeID " & vbNewLine
                sSQL &= "	, WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
                sSQL &= "   , WMS_ProdWHBatchBin.UseByDate " & vbNewLine
                sSQL &= "   , WMS_ProdWHBatchBin.MfgDate " & vbNewLine
                ' VirtualPalletByProductBin works in the SOH UOM, and all other methods work in
                ' the storage UOM. The same choice is made again in the ProdAltUOM join, so Volume
                ' belongs to the chosen UOM.
                If eCalcMethod = eStorageCalcType.VirtualPalletByProductBin Then
                    sSQL &= "	, Product.SOH_UOMID " & vbNewLine
                Else
                    sSQL &= "   , Product.Storage_UOMID " & vbNewLine
                End If

                ' With receipt dates, each batch-bin row is joined to its receipt rows and grouped
                ' by receipt date, so one batch-bin row can give several detail rows, each with
                ' its own quantity. Example: 50 units received on two days as 20 and 30 give two
                ' rows, of 20 and 30.
                If bUseReceiptDates = True Then
                    sSQL &= "	, SUM(WMS_ProdWHBatchBinReceipt.SOHQty) AS SOHQty " & vbNewLine
                Else
                    sSQL &= "   , WMS_ProdWHBatchBin.SOHQty " & vbNewLine
                End If

                sSQL &= "	, CASE WHEN Product.DGClassID > 0 THEN 1 ELSE 0 END AS DGFlag " & vbNewLine
                If bUseReceiptDates = True Then
                    sSQL &= "   , WMS_ProdWHBatchBinReceipt.ReceiptDate" & vbNewLine
                Else
                    sSQL &= "   , NULL AS ReceiptDate " & vbNewLine
                End If

                sSQL &= "   , WMS_ProdWHBatchBin.PrincipalID " & vbNewLine
                sSQL &= "   , WMS_BinLocation.BinClassID " & vbNewLine
                sSQL &= "   , CASE WHEN Product.StorageProdGroupID > 0 THEN " & vbNewLine
                sSQL &= "       Product.StorageProdGroupID " & vbNewLine
                sSQL &= "     ELSE " & vbNewLine
                sSQL &= "       Product.ProductGroupID " & vbNewLine
                sSQL &= "     END AS ProductGroupID " & vbNewLine
                ' Volume is written as 0 rather than NULL when the product has no ProdAltUOM row
                ' in the chosen UOM.
                sSQL &= "   , ISNULL(ProdAltUOM.Volume, 0) " & vbNewLine
                sSQL &= "   , " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & vbNewLine
                sSQL &= " FROM WMS_ProdWHBatchBin " & vbNewLine
                If bUseReceiptDates = True Then
                    sSQL &= " INNER JOIN WMS_ProdwHBatchBinReceipt ON WMS_ProdwHBatchBinReceipt.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID " & vbNewLine
                End If
                sSQL &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
                sSQL &= " LEFT JOIN Product ON Product.ID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
                sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID " & vbNewLine
                If eCalcMethod = eStorageCalcType.VirtualPalletByProductBin Then
                    sSQL &= " AND ProdAltUOM.UOMID = Product.SOH_UOMID " & vbNewLine
                Else
                    sSQL &= " AND ProdAltUOM.UOMID = Product.Storage_UOMID " & vbNewLine
                End If
                sSQL &= " WHERE WMS_ProdWHBatchBin.PrincipalID = " & CStr(typPrincipal.ID) & vbNewLine
                sSQL &= "   AND WMS_ProdWHBatchBin.WarehouseID = " & CStr(lWarehouseID) & vbNewLine
                ' Only rows in a real bin (BinLocationID above zero) with a non-zero quantity are
                ' copied. In the receipt case the filter is on the receipt quantity instead of the
                ' batch-bin quantity.
                sSQL &= "   AND WMS_ProdWHBatchBin.BinLocationID > 0 " & vbNewLine
                If bUseReceiptDates Then
                    sSQL &= " AND WMS_ProdWHBatchBinReceipt.SOHqty <> 0 "
                    ' The GROUP BY lists every non-aggregated column, including both UOM columns
                    ' and both group columns, because which of them the SELECT uses depends on the
                    ' method.
                    sSQL &= " GROUP BY WMS_ProdWHBatchBin.BinLocationID, WMS_ProdWHBatchBin.ProductID, WMS_ProdWHBatchBin.GradeID " & vbNewLine
                    sSQL &= "  , WMS_ProdWHBatchBin.Serial_Batch, WMS_ProdWHBatchBin.UseByDate, WMS_ProdWHBatchBin.MfgDate " & vbNewLine
                    sSQL &= "  , Product.SOH_UOMID, Product.Storage_UOMID, Product.DGClassID, WMS_ProdWHBatchBin.PrincipalID, WMS_BinLocation.BinClassID " & vbNewLine
                    sSQL &= "  , Product.ProductGroupID, Product.StorageProdGroupID, ProdAltUOM.Volume, WMS_ProdWHBatchBinReceipt.ReceiptDate " & vbNewLine
                Else
                    sSQL &= " AND WMS_ProdWHBatchBin.SOHqty <> 0 "
                End If

                bTrans = typConnection.dbcConnector.ExecTransaction(sSQL)
                If _bAbort = True Then Return False
            End If

            '-------------------------------------------------------------------------------------------------
            ' Roll actual soh quantity back through all transactions to the storage date of the Receipt Date
            '-------------------------------------------------------------------------------------------------
            Dim bRollback As Boolean
            ' The rollback runs only when the insert succeeded. bRollback starts as False, so a
            ' failed insert also skips the pallet, delete and summary steps below.
            If bTrans = True Then
                If eCalcMethod = eStorageCalcType.ActualPallets Then
                    bRollback = RollbackStockPalletsToStorageDate(dteToDate, dteFromDate, typPrincipal, lWarehouseID, lStockSnapshotID, typConnection, dteChargeDate)
                ElseIf bUseReceiptDates = True Then
                    bRollback = RollbackStockToStorageDateWithReceiptDates(dteToDate, dteFromDate, typPrincipal, lWarehouseID, lStockSnapshotID, typConnection, dteChargeDate, eCalcMethod)
                Else
                    bRollback = RollbackStockToStorageDateWithoutReceiptDates(dteToDate, dteFromDate, typPrincipal, lWarehouseID, lStockSnapshotID, typConnection, dteChargeDate, eCalcMethod)
                End If
            End If

            ' if rolled back ok and we are population by virtual pallets by product bin calculate the pallet qty per line
            If bRollback = True And eCalcMethod = eStorageCalcType.VirtualPalletByProductBin Then
                ' Pallet quantities are computed after the rollback because they divide the
                ' rolled-back SOHQty and DespatchSOHQty. A False result ends the run at once.
                bRollback = PopulateBinUsageDetailPalletQty(lStockSnapshotID, typPrincipal, typConnection, dteChargeDate)
                If bRollback = False Then Return False
            End If

            If _bAbort = True Then Return False

            ' Zero-quantity lines are removed before summarising, so they do not create empty
            ' summary rows. The filter is by snapshot only, so it covers every charge date already
            ' written under this snapshot.
            sSQL = "DELETE FROM WMS_StockSnapshotDetail WHERE StockSnapshotID = " & CStr(lStockSnapshotID)
            sSQL &= " AND SOHQty = 0 "
            If bRollback = True Then
                bRollback = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            '-----------------------------------------------------
            'now summarise the Snapshot detail table based on the Calc method
            '-----------------------------------------------------

            If bRollback = True Then
                bRollback = PopulateSummaryRecords(lStockSnapshotID, eCalcMethod, dteToDate, typPrincipal, bRoundUpStorageQty, typConnection, bChargingByProductGroup, bChargingBypallettype, dteChargeDate)
            End If

            ' Receiver charges are added whenever the principal is flagged for them. Their result
            ' replaces bRollback, so the return value then reflects that step rather than the
            ' summary.
            If typPrincipal.ChargeReceiverForStorage = DBConnector.YesNoType.Yes Then
                bRollback = PopulateCustomerOrderCharges(lStockSnapshotID, eCalcMethod, dteToDate, typPrincipal, bRoundUpStorageQty, lWarehouseID, typConnection, dteChargeDate)
            End If

            If _bAbort = True Then Return False

            Return bRollback

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the length of one storage period. A STORAGE_INTERVAL of 0 means one week with
    ''' frequency 1. Any other value is mapped to an interval type through the INTERVAL parameter
    ''' and paired with STORAGE_FREQUENCY. On an exception the ByRef values keep whatever they held
    ''' before the call.
    ''' </summary>
    Public Shared Sub GetStorageFrequencySettings(typStoragePrefs As clsDefaultValueVar, ByRef iInterval As EnumIntervalType, ByRef iFrequency As Integer, typConnection As clsConnectionVars)
        Try
            If typStoragePrefs.GetValue_DefaultValue("STORAGE_INTERVAL") = CLng(0) Then
                iInterval = EnumIntervalType.Week
                iFrequency = 1
            Else
                iInterval = CType(clsParamVar.GetEnum(typConnection, "INTERVAL", typStoragePrefs.GetValue_DefaultValue("STORAGE_INTERVAL"), ManageParameters.ReturnTypes.NumField1), EnumIntervalType)
                iFrequency = CInt(typStoragePrefs.GetValue_DefaultValue("STORAGE_FREQUENCY"))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rolls receipt-dated detail rows back to dteEffectiveDate and then adds back the period's
    ''' despatches. Both phases follow the same pattern in one batch. They sum the negated
    ''' receipt-transaction quantities into a temp table keyed by bin, product, grade, batch, dates,
    ''' receipt date and principal. They insert a zero-quantity detail row for any key the snapshot
    ''' does not have yet. Finally they add the temp quantities to the matching rows and drop the
    ''' temp table.
    ''' </summary>
    Private Function RollbackStockToStorageDateWithReceiptDates(ByVal dteEffectiveDate As Date, ByVal dteFromDate As Date _
                                                       , ByVal typPrincipal As cls_WMS_Principal, ByVal lWarehouseID As Long, ByVal lStockSnapshotID As Long _
                                                       , ByVal typConnection As clsConnectionVars, dteChargeDate As Date, eCalcMethod As eStorageCalcType) As Boolean
        Try
            Dim sSQL As String = ""

            ' Phase one covers transactions dated after the period end. Quantities come from
            ' WMS_ProdWHBatchBinReceiptTransaction, the part of each stock transaction booked to a
            ' receipt, so stock goes back to the receipt it left. Example: a receipt row now at 10
            ' that lost 6 after the period end has -6 booked, which gives +6 and a snapshot
            ' quantity of 16.
            sSQL &= "       SELECT SUM(WMS_ProdWHBatchBinReceiptTransaction.SOHQty * -1) AS Qty " & vbNewLine
            sSQL &= "		   , WMS_StockTransaction.BinLocationID " & vbNewLine
            sSQL &= "		   , WMS_StockTransaction.ProductID " & vbNewLine
            sSQL &= "		   , WMS_StockTransaction.GradeID " & vbNewLine
            sSQL &= "		   , WMS_StockTransaction.Serial_Batch " & vbNewLine
            sSQL &= "          , WMS_StockTransaction.UseByDate " & vbNewLine
            sSQL &= "          , WMS_StockTransaction.MfgDate " & vbNewLine
            sSQL &= "          , WMS_ProdWHBatchBinReceipt.ReceiptDate " & vbNewLine
            sSQL &= "          , WMS_StockTransaction.PrincipalID " & vbNewLine
            sSQL &= "       INTO #ReceiptTransaction "
            sSQL &= "       FROM WMS_StockTransaction" & vbNewLine
            sSQL &= "       INNER JOIN WMS_ProdWHBatchBinReceiptTransaction ON WMS_StockTransaction.ID = WMS_ProdWHBatchBinReceiptTransaction.StockTransactionID"
            sSQL &= "       INNER JOIN WMS_ProdWHBatchBinReceipt ON WMS_ProdWHBatchBinReceipt.ID = WMS_ProdWHBatchBinReceiptTransaction.ProdWHBatchBinReceiptID "
            sSQL &= "       WHERE " & vbNewLine
            sSQL &= "	       WMS_StockTransaction.DocumentDate > " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate) & vbNewLine
            sSQL &= "          AND WMS_StockTransaction.PrincipalID = " & CStr(typPrincipal.ID) & vbNewLine
            sSQL &= "          AND WMS_StockTransaction.WarehouseID = " & CStr(lWarehouseID) & vbNewLine
            sSQL &= "       GROUP BY " & vbNewLine
            sSQL &= "		   WMS_StockTransaction.BinLocationID " & vbNewLine
            sSQL &= "		 , WMS_StockTransaction.ProductID " & vbNewLine
            sSQL &= "		 , WMS_StockTransaction.GradeID " & vbNewLine
            sSQL &= "		 , WMS_StockTransaction.Serial_Batch " & vbNewLine
            sSQL &= "        , WMS_StockTransaction.UseByDate " & vbNewLine
            sSQL &= "        , WMS_StockTransaction.MfgDate " & vbNewLine
            sSQL &= "        , WMS_ProdWHBatchBinReceipt.ReceiptDate " & vbNewLine
            sSQL &= "        , WMS_StockTransaction.PrincipalID " & vbNewLine

            ' Keys that moved after the period end may have no current stock and so no detail row
            ' yet. The LEFT JOIN with 'ID IS NULL' inserts those with SOHQty 0, so the UPDATE
            ' below has a row to add to. Without this, stock that has since left a bin completely
            ' would be missing from the snapshot.
            sSQL &= " INSERT INTO WMS_StockSnapshotDetail(StockSnapshotID, BinLocationID, ProductID, GradeID, Serial_Batch"
            sSQL &= ", UseByDate, MfgDate, UOMID, SOHQty, DGFlag, ReceiptDate, PrincipalID, BinClassID, ProductGroupID, Volume, ChargeDate)" & vbNewLine
            sSQL &= " SELECT " & CStr(lStockSnapshotID) & ", ReceiptTransaction.BinLocationID, ReceiptTransaction.ProductID, ReceiptTransaction.GradeID, ReceiptTransaction.Serial_Batch "
            sSQL &= ", ReceiptTransaction.UseByDate, ReceiptTransaction.MfgDate "

            If eCalcMethod = eStorageCalcType.VirtualPalletByProductBin Then
                sSQL &= "	, Product.SOH_UOMID " & vbNewLine
            Else
                sSQL &= "   , Product.Storage_UOMID " & vbNewLine
            End If

            sSQL &= "	, 0 AS SOHQty " & vbNewLine
            sSQL &= "	, CASE WHEN Product.DGClassID > 0 THEN 1 ELSE 0 END AS DGFlag " & vbNewLine
            sSQL &= "   , ReceiptTransaction.ReceiptDate" & vbNewLine
            sSQL &= "   , ReceiptTransaction.PrincipalID " & vbNewLine
            sSQL &= "   , WMS_BinLocation.BinClassID " & vbNewLine
            sSQL &= "   , CASE WHEN Product.StorageProdGroupID > 0 THEN " & vbNewLine
            sSQL &= "       Product.StorageProdGroupID " & vbNewLine
            sSQL &= "     ELSE " & vbNewLine
            sSQL &= "       Product.ProductGroupID " & vbNewLine
            sSQL &= "     END AS ProductGroupID " & vbNewLine
            sSQL &= "   , ProdAltUOM.Volume " & vbNewLine
            sSQL &= "   , " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & vbNewLine
            sSQL &= " FROM #ReceiptTransaction As ReceiptTransaction" & vbNewLine
            sSQL &= " LEFT JOIN WMS_StockSnapshotDetail On " & vbNewLine
            sSQL &= "		ReceiptTransaction.BinLocationID = WMS_StockSnapshotDetail.BinLocationID" & vbNewLine
            sSQL &= "		And ReceiptTransaction.ProductID = WMS_StockSnapshotDetail.ProductID" & vbNewLine
            sSQL &= "		And ReceiptTransaction.GradeID = WMS_StockSnapshotDetail.GradeID" & vbNewLine
            sSQL &= "		And ReceiptTransaction.Serial_Batch = WMS_StockSnapshotDetail.Serial_Batch" & vbNewLine
            ' NULL dates are replaced with the same fixed date on both sides, so two NULLs compare
            ' as equal in the join.
            sSQL &= "       And ISNULL(ReceiptTransaction.UseByDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.UseByDate, '1900-01-01') " & vbNewLine
            sSQL &= "       AND ISNULL(ReceiptTransaction.MfgDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.MfgDate, '1900-01-01') " & vbNewLine
            sSQL &= "       AND ISNULL(ReceiptTransaction.ReceiptDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.ReceiptDate, '1900-01-01')"
            sSQL &= "        AND ReceiptTransaction.PrincipalID = WMS_StockSnapshotDetail.PrincipalID "
            sSQL &= "       AND WMS_StockSnapshotDetail.StocksnapshotID = " & CStr(lStockSnapshotID)

            ' In per-day mode each day adds its own rows. Limiting the match to this charge date
            ' stops rows of other days from counting as already present.
            If dteChargeDate.Year > 1 Then
                sSQL &= " AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
            End If

            sSQL &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = ReceiptTransaction.BinLocationID " & vbNewLine
            sSQL &= " LEFT JOIN Product ON Product.ID = ReceiptTransaction.ProductID " & vbNewLine
            sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID " & vbNewLine
            If eCalcMethod = eStorageCalcType.VirtualPalletByProductBin Then
                sSQL &= " AND ProdAltUOM.UOMID = Product.SOH_UOMID " & vbNewLine
            Else
                sSQL &= " AND ProdAltUOM.UOMID = Product.Storage_UOMID " & vbNewLine
            End If
            sSQL &= " WHERE WMS_StockSnapshotDetail.ID IS NULL " & vbNewLine & vbNewLine

            sSQL &= "UPDATE WMS_StockSnapshotDetail " & vbNewLine
            sSQL &= "	SET SOHQty = SOHQty + ReceiptTransaction.Qty " & vbNewLine
            sSQL &= " FROM WMS_StockSnapshotDetail" & vbNewLine
            sSQL &= " INNER JOIN #ReceiptTransaction AS ReceiptTransaction ON " & vbNewLine
            sSQL &= "		ReceiptTransaction.BinLocationID = WMS_StockSnapshotDetail.BinLocationID" & vbNewLine
            sSQL &= "		AND ReceiptTransaction.ProductID = WMS_StockSnapshotDetail.ProductID" & vbNewLine
            sSQL &= "		AND ReceiptTransaction.GradeID = WMS_StockSnapshotDetail.GradeID" & vbNewLine
            sSQL &= "		AND ReceiptTransaction.Serial_Batch = WMS_StockSnapshotDetail.Serial_Batch" & vbNewLine
            sSQL &= "       AND ISNULL(ReceiptTransaction.UseByDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.UseByDate, '1900-01-01') " & vbNewLine
            sSQL &= "       AND ISNULL(ReceiptTransaction.MfgDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.MfgDate, '1900-01-01') " & vbNewLine
            sSQL &= "       AND ISNULL(ReceiptTransaction.ReceiptDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.ReceiptDate, '1900-01-01')"
            sSQL &= "        AND ReceiptTransaction.PrincipalID = WMS_StockSnapshotDetail.PrincipalID "
            sSQL &= " WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & vbNewLine
            If dteChargeDate.Year > 1 Then
                sSQL &= " AND ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
            End If

            ' The temp table is dropped in the same batch, so phase two can create it again under
            ' the same name.
            sSQL &= " DROP TABLE #ReceiptTransaction "
            Dim bTrans As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)
            If _bAbort = True Then Return False

            ' Phase two adds despatches between dteFromDate and dteEffectiveDate, both ends
            ' included, back to SOHQty and to DespatchSOHQty, so despatched stock still counts for
            ' the period.
            sSQL = " SELECT SUM(WMS_ProdWHBatchBinReceiptTransaction.SOHQty * -1) AS Qty " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.BinLocationID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.ProductID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.GradeID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.Serial_Batch " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.UseByDate " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.MfgDate " & vbNewLine
            sSQL &= "       , WMS_ProdWHBatchBinReceipt.ReceiptDate " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.PrincipalID " & vbNewLine
            sSQL &= " INTO #ReceiptTransaction "
            sSQL &= " FROM WMS_StockTransaction " & vbNewLine
            sSQL &= " INNER JOIN WMS_ProdWHBatchBinReceiptTransaction ON WMS_ProdWHBatchBinReceiptTransaction.StockTransactionID = WMS_StockTransaction.ID "
            sSQL &= " INNER JOIN WMS_ProdWHBatchBinReceipt ON WMS_ProdWHBatchBinReceipt.ID = WMS_ProdWHBatchBinReceiptTransaction.ProdWHBatchBinReceiptID "
            sSQL &= " WHERE " & vbNewLine
            sSQL = sSQL & "   WMS_StockTransaction.DocumentDate >= " & typConnection.dbcConnector.Date2SQL(dteFromDate) & vbNewLine
            sSQL = sSQL & "	AND WMS_StockTransaction.DocumentDate <= " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate) & vbNewLine
            sSQL = sSQL & "   AND WMS_StockTransaction.PrincipalID = " & CStr(typPrincipal.ID) & vbNewLine
            sSQL = sSQL & "   AND WMS_StockTransaction.WarehouseID = " & CStr(lWarehouseID) & vbNewLine
            sSQL = sSQL & "   AND WMS_StockTransaction.TransactionType = " & CInt(StockTransType.STOCKDESPATCH) & vbNewLine

            sSQL &= " GROUP BY " & vbNewLine
            sSQL &= "		  WMS_StockTransaction.BinLocationID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.ProductID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.GradeID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.Serial_Batch " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.UseByDate " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.MfgDate " & vbNewLine
            sSQL &= "       , WMS_ProdWHBatchBinReceipt.ReceiptDate " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.PrincipalID " & vbNewLine

            sSQL &= " INSERT INTO WMS_StockSnapshotDetail(StockSnapshotID, BinLocationID, ProductID, GradeID, Serial_Batch"
            sSQL &= ", UseByDate, MfgDate, UOMID, SOHQty, DGFlag, ReceiptDate, PrincipalID, BinClassID, ProductGroupID, Volume, ChargeDate)" & vbNewLine
            sSQL &= " SELECT " & CStr(lStockSnapshotID) & ", StockTransaction.BinLocationID, StockTransaction.ProductID, StockTransaction.GradeID, StockTransaction.Serial_Batch "
            sSQL &= ", StockTransaction.UseByDate, StockTransaction.MfgDate "
            If eCalcMethod = eStorageCalcType.VirtualPalletByProductBin Then
                sSQL &= "	, Product.SOH_UOMID " & vbNewLine
            Else
                sSQL &= "   , Product.Storage_UOMID " & vbNewLine
            End If
            sSQL &= "	, 0 AS SOHQty " & vbNewLine
            sSQL &= "	, CASE WHEN Product.DGClassID > 0 THEN 1 ELSE 0 END AS DGFlag " & vbNewLine
            sSQL &= "   , StockTransaction.ReceiptDate" & vbNewLine
            sSQL &= "   , StockTransaction.PrincipalID " & vbNewLine
            sSQL &= "   , WMS_BinLocation.BinClassID " & vbNewLine
            sSQL &= "   , CASE WHEN Product.StorageProdGroupID > 0 THEN " & vbNewLine
            sSQL &= "       Product.StorageProdGroupID " & vbNewLine
            sSQL &= "     ELSE " & vbNewLine
            sSQL &= "       Product.ProductGroupID " & vbNewLine
            sSQL &= "     END AS ProductGroupID " & vbNewLine
            sSQL &= "   , ProdAltUOM.Volume " & vbNewLine
            sSQL &= "   , " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= "	#ReceiptTransaction AS StockTransaction" & vbNewLine
            sSQL &= "	LEFT JOIN WMS_StockSnapshotDetail ON " & vbNewLine
            sSQL &= "		StockTransaction.BinLocationID = WMS_StockSnapshotDetail.BinLocationID" & vbNewLine
            sSQL &= "		AND StockTransaction.ProductID = WMS_StockSnapshotDetail.ProductID" & vbNewLine
            sSQL &= "		AND StockTransaction.GradeID = WMS_StockSnapshotDetail.GradeID" & vbNewLine
            sSQL &= "		AND StockTransaction.Serial_Batch = WMS_StockSnapshotDetail.Serial_Batch" & vbNewLine
            sSQL &= "       AND StockTransaction.PrincipalID = WMS_StockSnapshotDetail.PrincipalID "
            sSQL &= "       AND ISNULL(StockTransaction.UseByDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.UseByDate, '1900-01-01') " & vbNewLine
            sSQL &= "       AND ISNULL(StockTransaction.MfgDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.MfgDate, '1900-01-01') " & vbNewLine
            sSQL &= "       AND WMS_StockSnapshotDetail.StockSnapshotID = " & CStr(lStockSnapshotID) & vbNewLine
            sSQL &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = StockTransaction.BinLocationID " & vbNewLine
            sSQL &= " LEFT JOIN Product ON Product.ID = StockTransaction.ProductID " & vbNewLine
            sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID " & vbNewLine
            If eCalcMethod = eStorageCalcType.VirtualPalletByProductBin Then
                sSQL &= " AND ProdAltUOM.UOMID = Product.SOH_UOMID " & vbNewLine
            Else
                sSQL &= " AND ProdAltUOM.UOMID = Product.Storage_UOMID " & vbNewLine
            End If
            sSQL &= " WHERE WMS_StockSnapshotDetail.ID IS NULL " & vbNewLine & vbNewLine

            sSQL &= "UPDATE WMS_StockSnapshotDetail " & vbNewLine
            sSQL &= "	SET SOHQty = SOHQty + ReceiptTransaction.Qty " & vbNewLine
            sSQL &= "   , DespatchSOHQty = DespatchSOHQty + ReceiptTransaction.Qty " & vbNewLine
            sSQL &= " FROM WMS_StockSnapshotDetail" & vbNewLine
            sSQL &= " INNER JOIN #ReceiptTransaction AS ReceiptTransaction ON " & vbNewLine
            sSQL &= "		ReceiptTransaction.BinLocationID = WMS_StockSnapshotDetail.BinLocationID" & vbNewLine
            sSQL &= "		AND ReceiptTransaction.ProductID = WMS_StockSnapshotDetail.ProductID" & vbNewLine
            sSQL &= "		AND ReceiptTransaction.GradeID = WMS_StockSnapshotDetail.GradeID" & vbNewLine
            sSQL &= "		AND ReceiptTransaction.Serial_Batch = WMS_StockSnapshotDetail.Serial_Batch" & vbNewLine
            sSQL &= "       AND ReceiptTransaction.PrincipalID = WMS_StockSnapshotDetail.PrincipalID "
            sSQL &= "       AND ISNULL(ReceiptTransaction.UseByDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.UseByDate, '1900-01-01') " & vbNewLine
            sSQL &= "       AND ISNULL(ReceiptTransaction.MfgDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.MfgDate, '1900-01-01') " & vbNewLine
            sSQL &= "       AND ISNULL(ReceiptTransaction.ReceiptDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.ReceiptDate, '1900-01-01')"
            sSQL &= " WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & vbNewLine
            If dteChargeDate.Year > 1 Then
                sSQL &= " AND ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
            End If
            sSQL &= " DROP TABLE #ReceiptTransaction "

            ' Phase two runs only when phase one succeeded, and its result is what this method
            ' returns.
            If bTrans = True Then
                bTrans = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If _bAbort = True Then Return False

            Return bTrans


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The same two-phase rollback as the receipt-date method, but keyed without receipt date and
    ''' using WMS_StockTransaction quantities directly. Here the temp table from phase one is
    ''' dropped by a separate statement, while phase two drops its own in the same batch.
    ''' </summary>
    Private Function RollbackStockToStorageDateWithoutReceiptDates(ByVal dteEffectiveDate As Date, ByVal dteFromDate As Date _
                                                       , ByVal typPrincipal As cls_WMS_Principal, ByVal lWarehouseID As Long, ByVal lStockSnapshotID As Long _
                                                       , ByVal typConnection As clsConnectionVars, dteChargeDate As Date, eCalcMethod As eStorageCalcType) As Boolean

        Try

            Dim sSQL As String = ""

            ' Negated sum of all transactions after the period end, per bin, product, grade,
            ' batch, dates and principal. Example: current stock of 40, with +15 received and -5
            ' despatched after the end, gives -10 and a rolled-back quantity of 30.
            sSQL = "           SELECT SUM(WMS_StockTransaction.Qty * -1) AS Qty " & vbNewLine
            sSQL &= "		   , WMS_StockTransaction.BinLocationID " & vbNewLine
            sSQL &= "		   , WMS_StockTransaction.ProductID " & vbNewLine
            sSQL &= "		   , WMS_StockTransaction.GradeID " & vbNewLine
            sSQL &= "		   , WMS_StockTransaction.Serial_Batch " & vbNewLine
            sSQL &= "          , WMS_StockTransaction.UseByDate " & vbNewLine
            sSQL &= "          , WMS_StockTransaction.MfgDate " & vbNewLine
            sSQL &= "          , WMS_StockTransaction.PrincipalID " & vbNewLine
            sSQL &= "       INTO #ReceiptTransaction "
            sSQL &= "       FROM " & vbNewLine
            sSQL &= "          WMS_StockTransaction" & vbNewLine
            sSQL &= "       WHERE " & vbNewLine
            sSQL &= "	       WMS_StockTransaction.DocumentDate > " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate) & vbNewLine
            sSQL &= "          AND WMS_StockTransaction.PrincipalID = " & CStr(typPrincipal.ID) & vbNewLine
            sSQL &= "          AND WMS_StockTransaction.WarehouseID = " & CStr(lWarehouseID) & vbNewLine
            sSQL &= "       GROUP BY " & vbNewLine
            sSQL &= "		   WMS_StockTransaction.BinLocationID " & vbNewLine
            sSQL &= "		 , WMS_StockTransaction.ProductID " & vbNewLine
            sSQL &= "		 , WMS_StockTransaction.GradeID " & vbNewLine
            sSQL &= "		 , WMS_StockTransaction.Serial_Batch " & vbNewLine
            sSQL &= "        , WMS_StockTransaction.UseByDate " & vbNewLine
            sSQL &= "        , WMS_StockTransaction.MfgDate " & vbNewLine
            sSQL &= "        , WMS_StockTransaction.PrincipalID " & vbNewLine

            ' Inserts zero rows for keys that moved later but have no current stock, so the
            ' following UPDATE can restore them. ChargeDate is matched only in per-day mode.
            sSQL &= " INSERT INTO WMS_StockSnapshotDetail(StockSnapshotID, BinLocationID, ProductID, GradeID, Serial_Batch"
            sSQL &= ", UseByDate, MfgDate, UOMID, SOHQty, DGFlag, PrincipalID, BinClassID, ProductGroupID, Volume, ChargeDate)" & vbNewLine
            sSQL &= " SELECT " & CStr(lStockSnapshotID) & ", ReceiptTransaction.BinLocationID, ReceiptTransaction.ProductID, ReceiptTransaction.GradeID, ReceiptTransaction.Serial_Batch "
            sSQL &= ", ReceiptTransaction.UseByDate, ReceiptTransaction.MfgDate "
            If eCalcMethod = eStorageCalcType.VirtualPalletByProductBin Then
                sSQL &= "	, Product.SOH_UOMID " & vbNewLine
            Else
                sSQL &= "   , Product.Storage_UOMID " & vbNewLine
            End If
            sSQL &= "	, 0 AS SOHQty " & vbNewLine
            sSQL &= "	, CASE WHEN Product.DGClassID > 0 THEN 1 ELSE 0 END AS DGFlag " & vbNewLine
            sSQL &= "   , ReceiptTransaction.PrincipalID " & vbNewLine
            sSQL &= "   , WMS_BinLocation.BinClassID " & vbNewLine
            sSQL &= "   , CASE WHEN Product.StorageProdGroupID > 0 THEN " & vbNewLine
            sSQL &= "       Product.StorageProdGroupID " & vbNewLine
            sSQL &= "     ELSE " & vbNewLine
            sSQL &= "       Product.ProductGroupID " & vbNewLine
            sSQL &= "     END AS ProductGroupID " & vbNewLine
            sSQL &= "   , ProdAltUOM.Volume " & vbNewLine
            sSQL &= "   , " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & vbNewLine
            sSQL &= " FROM #ReceiptTransaction As ReceiptTransaction " & vbNewLine
            sSQL &= " LEFT JOIN WMS_StockSnapshotDetail On " & vbNewLine
            sSQL &= "		ReceiptTransaction.BinLocationID = WMS_StockSnapshotDetail.BinLocationID" & vbNewLine
            sSQL &= "		And ReceiptTransaction.ProductID = WMS_StockSnapshotDetail.ProductID" & vbNewLine
            sSQL &= "		And ReceiptTransaction.GradeID = WMS_StockSnapshotDetail.GradeID" & vbNewLine
            sSQL &= "		And ReceiptTransaction.Serial_Batch = WMS_StockSnapshotDetail.Serial_Batch" & vbNewLine
            sSQL &= "       And ISNULL(ReceiptTransaction.UseByDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.UseByDate, '1900-01-01') " & vbNewLine
            sSQL &= "       AND ISNULL(ReceiptTransaction.MfgDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.MfgDate, '1900-01-01') " & vbNewLine
            sSQL &= "       AND ReceiptTransaction.PrincipalID = WMS_StockSnapshotDetail.PrincipalID "
            sSQL &= "       AND WMS_StockSnapshotDetail.StocksnapshotID = " & CStr(lStockSnapshotID)

            If dteChargeDate.Year > 1 Then
                sSQL &= " AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
            End If


            sSQL &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = ReceiptTransaction.BinLocationID " & vbNewLine
            sSQL &= " LEFT JOIN Product ON Product.ID = ReceiptTransaction.ProductID " & vbNewLine
            sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID " & vbNewLine
            If eCalcMethod = eStorageCalcType.VirtualPalletByProductBin Then
                sSQL &= " AND ProdAltUOM.UOMID = Product.SOH_UOMID " & vbNewLine
            Else
                sSQL &= " AND ProdAltUOM.UOMID = Product.Storage_UOMID " & vbNewLine
            End If

            sSQL &= " WHERE WMS_StockSnapshotDetail.ID IS NULL " & vbNewLine & vbNewLine

            sSQL &= "UPDATE WMS_StockSnapshotDetail " & vbNewLine
            sSQL &= "	SET SOHQty = SOHQty + StockTransaction.Qty " & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= "	WMS_StockSnapshotDetail" & vbNewLine
            sSQL &= "	INNER JOIN #ReceiptTransaction AS StockTransaction ON "
            sSQL &= "		StockTransaction.BinLocationID = WMS_StockSnapshotDetail.BinLocationID" & vbNewLine
            sSQL &= "		AND StockTransaction.ProductID = WMS_StockSnapshotDetail.ProductID" & vbNewLine
            sSQL &= "		AND StockTransaction.GradeID = WMS_StockSnapshotDetail.GradeID" & vbNewLine
            sSQL &= "		AND StockTransaction.Serial_Batch = WMS_StockSnapshotDetail.Serial_Batch" & vbNewLine
            sSQL &= "       AND ISNULL(StockTransaction.UseByDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.UseByDate, '1900-01-01') " & vbNewLine
            sSQL &= "       AND ISNULL(StockTransaction.MfgDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.MfgDate, '1900-01-01') " & vbNewLine
            sSQL &= "       AND StockTransaction.PrincipalID = WMS_StockSnapshotDetail.PrincipalID "
            sSQL &= " WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & vbNewLine

            If dteChargeDate.Year > 1 Then
                sSQL &= " AND ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
            End If

            ' The insert and update run as one batch, so an abort is only noticed after the batch
            ' returns.
            Dim bTrans As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)
            If _bAbort = True Then Return False

            sSQL = " DROP TABLE #ReceiptTransaction "

            If bTrans = True Then
                bTrans = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If _bAbort = True Then Return False

            '--------------------------------------------------------------------------
            ' Now rollback despatches that have occured in the storage period
            '--------------------------------------------------------------------------
            sSQL = " SELECT SUM(WMS_StockTransaction.Qty * -1) AS Qty " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.BinLocationID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.ProductID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.GradeID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.Serial_Batch " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.UseByDate " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.MfgDate " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.PrincipalID " & vbNewLine
            sSQL &= " INTO #ReceiptTransaction "
            sSQL &= " FROM " & vbNewLine
            sSQL &= "   WMS_StockTransaction " & vbNewLine
            sSQL &= " WHERE " & vbNewLine
            sSQL = sSQL & "   WMS_StockTransaction.DocumentDate >= " & typConnection.dbcConnector.Date2SQL(dteFromDate) & vbNewLine
            sSQL = sSQL & "	AND WMS_StockTransaction.DocumentDate <= " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate) & vbNewLine
            sSQL = sSQL & "   AND WMS_StockTransaction.PrincipalID = " & CStr(typPrincipal.ID) & vbNewLine
            sSQL = sSQL & "   AND WMS_StockTransaction.WarehouseID = " & CStr(lWarehouseID) & vbNewLine
            sSQL = sSQL & "   AND WMS_StockTransaction.TransactionType = " & CInt(StockTransType.STOCKDESPATCH) & vbNewLine

            sSQL &= " GROUP BY " & vbNewLine
            sSQL &= "		  WMS_StockTransaction.BinLocationID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.ProductID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.GradeID " & vbNewLine
            sSQL &= "		, WMS_StockTransaction.Serial_Batch " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.UseByDate " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.MfgDate " & vbNewLine
            sSQL &= "       , WMS_StockTransaction.PrincipalID " & vbNewLine

            sSQL &= " INSERT INTO WMS_StockSnapshotDetail(StockSnapshotID, BinLocationID, ProductID, GradeID, Serial_Batch"
            sSQL &= ", UseByDate, MfgDate, UOMID, SOHQty, DGFlag, PrincipalID, BinClassID, ProductGroupID, Volume, ChargeDate)" & vbNewLine
            sSQL &= " SELECT " & CStr(lStockSnapshotID) & ", StockTransaction.BinLocationID, StockTransaction.ProductID, StockTransaction.GradeID, StockTransaction.Serial_Batch "
            sSQL &= ", StockTransaction.UseByDate, StockTransaction.MfgDate "
            If eCalcMethod = eStorageCalcType.VirtualPalletByProductBin Then
                sSQL &= "	, Product.SOH_UOMID " & vbNewLine
            Else
                sSQL &= "   , Product.Storage_UOMID " & vbNewLine
            End If
            sSQL &= "	, 0 AS SOHQty " & vbNewLine
            sSQL &= "	, CASE WHEN Product.DGClassID > 0 THEN 1 ELSE 0 END AS DGFlag " & vbNewLine
            sSQL &= "   , StockTransaction.PrincipalID " & vbNewLine
            sSQL &= "   , WMS_BinLocation.BinClassID " & vbNewLine
            sSQL &= "   , CASE WHEN Product.StorageProdGroupID > 0 THEN " & vbNewLine
            sSQL &= "       Product.StorageProdGroupID " & vbNewLine
            sSQL &= "     ELSE " & vbNewLine
            sSQL &= "       Product.ProductGroupID " & vbNewLine
            sSQL &= "     END AS ProductGroupID " & vbNewLine
            sSQL &= "   , ProdAltUOM.Volume " & vbNewLine
            sSQL &= "   , " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= "	#ReceiptTransaction AS StockTransaction " & vbNewLine
            sSQL &= "	LEFT JOIN WMS_StockSnapshotDetail ON " & vbNewLine
            sSQL &= "		StockTransaction.BinLocationID = WMS_StockSnapshotDetail.BinLocationID" & vbNewLine
            sSQL &= "		AND StockTransaction.ProductID = WMS_StockSnapshotDetail.ProductID" & vbNewLine
            sSQL &= "		AND StockTransaction.GradeID = WMS_StockSnapshotDetail.GradeID" & vbNewLine
            sSQL &= "		AND StockTransaction.Serial_Batch = WMS_StockSnapshotDetail.Serial_Batch" & vbNewLine
            sSQL &= "       AND StockTransaction.PrincipalID = WMS_StockSnapshotDetail.PrincipalID "
            sSQL &= "       AND ISNULL(StockTransaction.UseByDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.UseByDate, '1900-01-01') " & vbNewLine
            sSQL &= "       AND ISNULL(StockTransaction.MfgDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.MfgDate, '1900-01-01') " & vbNewLine
            sSQL &= "       AND WMS_StockSnapshotDetail.StockSnapshotID = " & CStr(lStockSnapshotID) & vbNewLine
            sSQL &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = StockTransaction.BinLocationID " & vbNewLine
            sSQL &= " LEFT JOIN Product ON Product.ID = StockTransaction.ProductID " & vbNewLine
            sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID " & vbNewLine
            If eCalcMethod = eStorageCalcType.VirtualPalletByProductBin Then
                sSQL &= " AND ProdAltUOM.UOMID = Product.SOH_UOMID " & vbNewLine
            Else
                sSQL &= " AND ProdAltUOM.UOMID = Product.Storage_UOMID " & vbNewLine
            End If
            sSQL &= " WHERE WMS_StockSnapshotDetail.ID IS NULL" & vbNewLine & vbNewLine

            sSQL &= "UPDATE WMS_StockSnapshotDetail " & vbNewLine
            sSQL &= "	SET SOHQty = SOHQty + StockTransaction.Qty " & vbNewLine
            sSQL &= "   , DespatchSOHQty = DespatchSOHQty + StockTransaction.Qty " & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= "	WMS_StockSnapshotDetail" & vbNewLine
            sSQL &= "	INNER JOIN #ReceiptTransaction AS StockTransaction ON " & vbNewLine
            sSQL &= "		StockTransaction.BinLocationID = WMS_StockSnapshotDetail.BinLocationID" & vbNewLine
            sSQL &= "		AND StockTransaction.ProductID = WMS_StockSnapshotDetail.ProductID" & vbNewLine
            sSQL &= "		AND StockTransaction.GradeID = WMS_StockSnapshotDetail.GradeID" & vbNewLine
            sSQL &= "		AND StockTransaction.Serial_Batch = WMS_StockSnapshotDetail.Serial_Batch" & vbNewLine
            sSQL &= "       AND StockTransaction.PrincipalID = WMS_StockSnapshotDetail.PrincipalID "
            sSQL &= "       AND ISNULL(StockTransaction.UseByDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.UseByDate, '1900-01-01') " & vbNewLine
            sSQL &= "       AND ISNULL(StockTransaction.MfgDate, '1900-01-01') = ISNULL(WMS_StockSnapshotDetail.MfgDate, '1900-01-01') " & vbNewLine
            sSQL &= " WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & vbNewLine
            If dteChargeDate.Year > 1 Then
                sSQL &= " AND ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & vbNewLine
            End If
            sSQL &= " DROP TABLE #ReceiptTransaction "

            If bTrans = True Then
                bTrans = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If _bAbort = True Then Return False

            ' The result is the outcome of the despatch phase, which ran only if phase one and the
            ' drop succeeded.
            Return bTrans

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Package version of the rollback, used for ActualPallets. Movements after dteEffectiveDate on
    ''' packages not marked NotForStorage are summed per package and negated. Packages with a
    ''' positive result and no row yet are inserted, quantities are added to existing rows, and rows
    ''' left at zero or below are deleted. A package is therefore counted only if it held stock at
    ''' the period end. The whole batch is sent in one call.
    ''' </summary>
    Private Function RollbackStockPalletsToStorageDate(ByVal dteEffectiveDate As Date, ByVal dteFromDate As Date _
                                   , ByVal typPrincipal As cls_WMS_Principal, ByVal lWarehouseID As Long, ByVal lStockSnapshotID As Long _
                                   , ByVal typConnection As clsConnectionVars, ByVal dteChargeDate As Date) As Boolean

        Try
            Dim sSQL As String = ""

            sSQL &= "       SELECT SUM(WMS_StockTransaction.Qty * -1) AS Qty " & vbNewLine
            sSQL &= "		   , WMS_StockTransaction.PackageID " & vbNewLine
            ' The result needs one ProductID per package, so the smallest is kept, matching how
            ' the package rows were built.
            sSQL &= "          , MIN(WMS_StockTransaction.ProductID) AS ProductID "
            sSQL &= "       INTO #TransactionPackages "
            sSQL &= "       FROM WMS_StockTransaction" & vbNewLine
            sSQL &= "       INNER JOIN WMS_Package ON WMS_Package.ID = WMS_StockTransaction.PackageID "
            sSQL &= "       WHERE " & vbNewLine
            sSQL &= "	       WMS_StockTransaction.DocumentDate > " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate) & vbNewLine
            sSQL &= "          AND WMS_StockTransaction.PrincipalID = " & CStr(typPrincipal.ID) & vbNewLine
            sSQL &= "          AND WMS_StockTransaction.WarehouseID = " & CStr(lWarehouseID) & vbNewLine
            sSQL &= "          AND WMS_Package.NotForStorageFlag = 0"
            sSQL &= "       GROUP BY " & vbNewLine
            sSQL &= "		   WMS_StockTransaction.PackageID " & vbNewLine

            sSQL &= "INSERT INTO WMS_StockSnapshotDetailPackage (StockSnapshotID, PrincipalID, PackageID, ProductID, ChargeDate)" & vbNewLine
            sSQL &= " SELECT " & CStr(lStockSnapshotID) & " AS StockSnapshotID " & vbNewLine
            sSQL &= "	, " & CStr(typPrincipal.ID) & " AS PrincipalID " & vbNewLine
            sSQL &= "   , TransactionPackages.PackageID " & vbNewLine
            sSQL &= "   , TransactionPackages.ProductID " & vbNewLine
            sSQL &= "    , " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & " AS ChargeDate " & vbNewLine
            sSQL &= " FROM #TransactionPackages as TransactionPackages "
            sSQL &= " LEFT JOIN WMS_StockSnapshotDetailPackage AS SnapshotDetailPackage ON SnapshotDetailPackage.StockSnapshotID = " & CStr(lStockSnapshotID) & vbNewLine
            sSQL &= " AND SnapshotDetailPackage.PrincipalID = " & CStr(typPrincipal.ID) & "AND SnapshotDetailPackage.PackageID = TransactionPackages.PackageID " & vbNewLine
            ' Only packages with a positive rolled-back quantity that are not in the snapshot yet
            ' get a new row. This brings back packages that were despatched or emptied after the
            ' period end.
            sSQL &= " WHERE TransactionPackages.Qty > 0 AND SnapshotDetailPackage.ID IS NULL " & vbNewLine & vbNewLine

            sSQL &= "UPDATE WMS_StockSnapshotDetailPackage " & vbNewLine
            sSQL &= "	" & "SET Quantity = SnapshotDetailPackage.Quantity + TransactionPackages.Qty " & vbNewLine
            sSQL &= " FROM WMS_StockSnapshotDetailPackage AS SnapshotDetailPackage " & vbNewLine
            sSQL &= " INNER JOIN #TransactionPackages AS TransactionPackages ON SnapshotDetailPackage.StockSnapshotID = " & CStr(lStockSnapshotID) & vbNewLine
            sSQL &= " AND SnapshotDetailPackage.PrincipalID = " & CStr(typPrincipal.ID) & "AND SnapshotDetailPackage.PackageID = TransactionPackages.PackageID " & vbNewLine
            sSQL &= " WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & vbNewLine
            If dteChargeDate.Year > 1 Then
                sSQL &= " AND ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
            End If

            ' Rows at zero or below after the update held nothing at the period end, so they are
            ' removed before pallets are counted.
            sSQL &= " DELETE FROM WMS_StockSnapshotDetailPackage WHERE StockSnapshotID = " & CStr(lStockSnapshotID)
            sSQL &= " AND Quantity <= 0 " & vbNewLine
            If dteChargeDate.Year > 1 Then
                sSQL &= " AND ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
            End If

            sSQL &= " DROP TABLE #TransactionPackages "

            Return typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when no transaction for this principal and warehouse since dteFromDate has
    ''' PackageID 0. If one exists, a message is shown and False stops the snapshot; a query error
    ''' also returns False.
    ''' </summary>
    Private Function CheckTransactionsNotOnPallet(ByVal dteFromDate As Date, ByVal lWarehouseID As Long, lPrincipalID As Long, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            ' First check that all transactions post the last storage period are linked to a pallet
            sSQL = "SELECT TOP 1 Trans.ID "
            sSQL &= " FROM WMS_StockTransaction AS Trans "
            sSQL &= " WHERE Trans.DocumentDate >= " & typConnection.dbcConnector.Date2SQL(dteFromDate)
            sSQL &= " And Trans.WarehouseID = " & lWarehouseID
            sSQL &= " And Trans.PrincipalID = " & lPrincipalID
            sSQL &= " And Trans.PackageID = 0 "

            Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException())
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    typConnection.chlHandler.MLMsg_Handler("clsStockSnapshot_7", MsgBoxStyle.Exclamation)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return True
            End Select

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decides whether receipt-date detail can be used. Returns True whenever the query runs, with
    ''' bUseReceiptDates carrying the answer; returns False only on an error.
    ''' </summary>
    Private Function CheckReceiptDateTransactions(ByVal dteFromDate As Date, ByVal lWarehouseID As Long, ByRef bUseReceiptDates As Boolean _
                                                , typConnection As clsConnectionVars, typPrincipal As cls_WMS_Principal) As Boolean
        Try
            Dim sSQL As String = ""

            ' First check that all transactions post the last storage period are linked to a receipt (binbatchreceipt table)
            sSQL = "SELECT TOP 1 Trans.ID "
            sSQL &= " FROM WMS_StockTransaction AS Trans "
            sSQL &= " LEFT JOIN WMS_ProdWHBatchBinReceiptTransaction AS BinReceiptTrans ON BinReceiptTrans.StockTransactionID = Trans.ID "
            ' The LEFT JOIN with 'ID Is NULL' finds transactions that have no receipt transaction
            ' row. TOP 1 is enough, because one such transaction decides the answer.
            sSQL &= " WHERE Trans.DocumentDate >= " & typConnection.dbcConnector.Date2SQL(dteFromDate) & " And BinReceiptTrans.ID Is NULL "
            sSQL &= " And Trans.WarehouseID = " & lWarehouseID
            sSQL &= " And Trans.PrincipalID = " & typPrincipal.ID

            Dim dstTest As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstTest)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException())
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    bUseReceiptDates = False
                Case DBConnector.TrueFalseErrorType.True
                    bUseReceiptDates = True

            End Select

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handles another snapshot for the same warehouse, principal and day that already has a
    ''' principal row. If its ServiceChargeID is above 0, bSkipPrincipal is set and nothing is
    ''' deleted. Otherwise that whole snapshot is deleted, header and all child tables, because no
    ''' principal is passed to GetSQL_Delete_WMS_StockSnapshot. TOP 1 means at most one other
    ''' snapshot is handled per call.
    ''' </summary>
    Private Function RemoveDuplicateSnapshotEntry(ByVal lStockSnapshotID As Long, ByVal typPrincipal As cls_WMS_Principal, ByVal lWarehouseID As Long, ByVal dteEffectiveDate As Date, ByRef bSkipPrincipal As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = "SELECT TOP 1 WMS_StockSnapshot.ID, WMS_StockSnapshotPrincipal.ServiceChargeID FROM WMS_StockSnapshot "
            sSQL &= " INNER JOIN WMS_StockSnapshotPrincipal ON WMS_StockSnapshotPrincipal.StockSnapshotID = WMS_StockSnapshot.ID "
            sSQL &= " WHERE WMS_StockSnapshot.WarehouseID = " & CStr(lWarehouseID)
            sSQL &= " And WMS_StockSnapshot.PrincipalID = " & CStr(typPrincipal.ID)
            sSQL &= " And WMS_StockSnapshot.EffectiveDate = " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate.Date)
            ' The snapshot being built is excluded, so it is never treated as its own duplicate.
            sSQL &= " And WMS_StockSnapshot.ID <> " & lStockSnapshotID

            Dim dstTest As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstTest)
                Case DBConnector.TrueFalseErrorType.Error
                    'error
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    'not found - all ok, nothing to do
                    Return True
                Case DBConnector.TrueFalseErrorType.False
                    'found - see if storage charge raised for this snapshot
                    If dstTest.Tables(0).Rows(0).Item("ServiceChargeID") > 0 Then
                        ' A service charge has already been raised, so the earlier snapshot is
                        ' kept and the caller skips this principal.
                        bSkipPrincipal = True
                        Return True
                    End If

                    ' remove duplicate
                    sSQL = GetSQL_Delete_WMS_StockSnapshot(CLng(dstTest.Tables(0).Rows(0).Item("ID")), typConnection)
                    If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                        Return False
                    End If

            End Select
                Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes WMS_StockSnapshotSummary rows for one principal and charge date, following the
    ''' method's rules. Virtual pallets and bin classes hand off to their summarise methods, which
    ''' also write the principal row. Actual pallets count packages. Every other method converts
    ''' detail quantities into storage units and sums them by product group, DG flag and UOM, after
    ''' which a WMS_StockSnapshotPrincipal row is inserted in single-range mode.
    ''' </summary>
    Private Function PopulateSummaryRecords(ByVal lStockSnapshotID As Long, ByVal eCalcMethod As eStorageCalcType, ByVal dteEffectiveDate As Date _
                                                     , ByVal typPrincipal As cls_WMS_Principal, ByVal bRoundUpStorageQty As Boolean _
                                                     , ByVal typConnection As clsConnectionVars _
                                                     , ByVal bChargingByProductGroup As Boolean, ByVal bChargingByPackageType As Boolean, dteChargeDate As Date) As Boolean
        Dim bOK As Boolean
        Try

            Dim sSQL As String = ""
            Select Case eCalcMethod
                Case eStorageCalcType.VirtualPalletByProductBin

                    bOK = SummariseBinUsageDetails(lStockSnapshotID, typPrincipal, dteEffectiveDate, typConnection, dteChargeDate)

                Case eStorageCalcType.BinClass
                    bOK = SummariseBinClassUsageDetails(lStockSnapshotID, typPrincipal, dteEffectiveDate, typConnection, dteChargeDate)

                Case eStorageCalcType.ActualPallets
                    ' Each package row counts as one pallet. With neither flag set there is one
                    ' row for the principal; with one flag, one row per value; with both, one row
                    ' per package type and product group. The literal 0 columns fill
                    ' ProductGroupID or PalletTypeID when the matching flag is off, so the GROUP
                    ' BY lists only selected columns.
                    sSQL = "INSERT INTO WMS_StockSnapshotSummary (StockSnapshotID, PrincipalID, ChargePallets, ProductGroupID, PalletTypeID, ChargeDate)" & vbNewLine
                    sSQL &= "SELECT " & vbNewLine
                    sSQL &= "	" & lStockSnapshotID & " AS StockSnapshotID" & vbNewLine
                    sSQL &= "   , " & typPrincipal.ID & " AS PrincipalID" & vbNewLine
                    sSQL &= "   , COUNT(WMS_StockSnapshotDetailPackage.PackageID) AS ChargePallets " & vbNewLine

                    If bChargingByProductGroup = True Then
                        sSQL &= "   , Product.ProductGroupID " & vbNewLine
                    Else
                        sSQL &= "   , 0 AS ProductGroupID " & vbNewLine
                    End If

                    If bChargingByPackageType = True Then
                        sSQL &= "   , WMS_Package.PackageTypeID " & vbNewLine
                    Else
                        sSQL &= "    , 0 AS PalletTypeID " & vbNewLine
                    End If

                    sSQL &= ", " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & " AS ChargeDate " & vbNewLine

                    sSQL &= "	FROM WMS_StockSnapshotDetailPackage " & vbNewLine
                    sSQL &= "   LEFT JOIN Product ON Product.ID = WMS_StockSnapshotDetailPackage.ProductID " & vbNewLine
                    sSQL &= "   LEFT JOIN WMS_Package ON WMS_Package.ID = WMS_StockSnapshotDetailPackage.PackageID " & vbNewLine
                    sSQL &= "	WHERE WMS_StockSnapshotDetailPackage.StockSnapshotID = " & CStr(lStockSnapshotID) & vbNewLine
                    sSQL &= "       AND WMS_StockSnapshotDetailPackage.PrincipalID = " & typPrincipal.ID & vbNewLine
                    If dteChargeDate.Year > 1 Then
                        sSQL &= " AND WMS_StockSnapshotDetailPackage.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
                    End If

                    ' The GROUP BY clause is built in pieces: the keyword when either flag is set,
                    ' then PackageTypeID, a comma only when both flags are set, then
                    ' ProductGroupID.
                    If bChargingByPackageType = True Or bChargingByProductGroup = True Then sSQL = sSQL & "  GROUP BY "
                    If bChargingByPackageType = True Then sSQL = sSQL & "  WMS_Package.PackageTypeID "

                    If bChargingByPackageType = True Then
                        If bChargingByProductGroup = True Then
                            sSQL = sSQL & ", "
                        End If
                    End If

                    If bChargingByProductGroup = True Then
                        sSQL = sSQL & " Product.ProductGroupID"
                    End If

                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

                Case Else

                    ' Cubic needs both a volume and a conversion for the storage UOM, while the
                    ' other methods need only the conversion. A missing value raises
                    ' ShowErrorMessage and ends summarising with False before any quantity is
                    ' changed.
                    If eCalcMethod = eStorageCalcType.Cubic Then
                        bOK = ValidateCubicEntered(lStockSnapshotID, typPrincipal, typConnection)
                    Else
                        bOK = ValidateStorageConversionEntered(lStockSnapshotID, typPrincipal, typConnection)
                    End If
                    If bOK = False Then Return False

                    'Update cubic / conversion per line (rounding to 6)
                    sSQL = "UPDATE WMS_StockSnapshotDetail " & vbNewLine
                    ' Converts each detail quantity from base units to storage units, rounded to
                    ' six places; with no ProdAltUOM row it divides by 1 and leaves the quantity
                    ' unchanged. Example: 300 units with a storage ConversionQty of 24 become
                    ' 12.5. This changes the detail rows in place, so running it twice for the
                    ' same principal and charge date would divide them again.
                    sSQL &= "   SET SOHQty = ROUND(SOHQty / ISNULL(ProdAltUOM.ConversionQty, 1), 6) " & vbNewLine
                    sSQL &= " FROM WMS_StockSnapshotDetail " & vbNewLine
                    sSQL &= " INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " & vbNewLine
                    sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID And ProdAltUOM.UOMID = Product.Storage_UOMID " & vbNewLine
                    sSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & CStr(lStockSnapshotID)
                    sSQL &= " And WMS_StockSnapshotDetail.PrincipalID = " & CStr(typPrincipal.ID)
                    If dteChargeDate.Year > 1 Then
                        sSQL &= " AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
                    End If

                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bOK = True Then

                        sSQL = "INSERT INTO WMS_StockSnapshotSummary (StockSnapshotID, SOHQuantity, TotalCubic, DGStorageFlag, ProductGroupID, PrincipalID, UOMID, ChargeDate)" & vbNewLine
                        sSQL &= "SELECT " & vbNewLine
                        sSQL &= "	" & lStockSnapshotID & " AS StockSnapshotID" & vbNewLine
                        ' With bRoundUpStorageQty, each product's total is rounded up to a whole
                        ' storage unit before summing, and the cubic uses the rounded figure.
                        ' Example: a product at 2.30 storage units with Volume 0.5 counts as 3
                        ' units and 1.5 cubic; without rounding it would be 2.30 and 1.15.
                        If bRoundUpStorageQty = True Then
                            sSQL &= "	, SUM(CASE WHEN ROUND(SOHQty, 2) > ROUND(SOHQty, 0) THEN " & vbNewLine
                            sSQL &= "       ROUND(SOHQty + 1, 0) " & vbNewLine
                            sSQL &= "    ELSE " & vbNewLine
                            sSQL &= "       ROUND(SOHQty, 0) " & vbNewLine
                            sSQL &= "    END) AS SOHQuantity " & vbNewLine
                            sSQL &= "	, SUM(CASE WHEN ROUND(SOHQty, 2) > ROUND(SOHQty, 0) THEN " & vbNewLine
                            sSQL &= "       ROUND(SOHQty + 1, 0) " & vbNewLine
                            sSQL &= "    ELSE " & vbNewLine
                            sSQL &= "       ROUND(SOHQty, 0) " & vbNewLine
                            sSQL &= "    END * ProdAltUOM.Volume) AS TotalCubic " & vbNewLine

                        Else
                            sSQL &= "	, SUM(SOHQty) AS SOHQuantity " & vbNewLine
                            sSQL &= "	, SUM(SOHQty * ProdAltUOM.Volume) AS TotalCubic " & vbNewLine
                        End If
                        sSQL &= "	, WMS_StockSnapshotDetail.DGFlag" & vbNewLine
                        sSQL &= "   , WMS_StockSnapshotDetail.ProductGroupID " & vbNewLine
                        sSQL &= "   , WMS_StockSnapshotDetail.PrincipalID " & vbNewLine
                        sSQL &= "   , WMS_StockSnapshotDetail.Storage_UOMID " & vbNewLine
                        sSQL &= "   , " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & " AS ChargeDate " & vbNewLine


                        ' The inner query first sums SOH per product, so rounding applies per
                        ' product rather than per detail line. Lines still inside their free
                        ' storage days are left out. A line counts if it has no receipt date, if
                        ' its product has no free days, or if receipt date plus free days falls
                        ' before the effective day. Example: received 3 days before the effective
                        ' day with 5 free days gives a date 2 days after it, so the line is
                        ' excluded.
                        sSQL &= "	FROM ( " & vbNewLine
                        sSQL &= "           SELECT WMS_StockSnapshotDetail.DGFlag " & vbNewLine
                        sSQL &= "           , WMS_StockSnapshotDetail.ProductID " & vbNewLine
                        sSQL &= "           , WMS_StockSnapshotDetail.PrincipalID " & vbNewLine
                        sSQL &= "           , SUM(WMS_StockSnapshotDetail.SOHQty) AS SOHQty " & vbNewLine
                        sSQL &= "           , WMS_StockSnapshotDetail.ProductGroupID " & vbNewLine
                        sSQL &= "           , Product.Storage_UOMID " & vbNewLine
                        sSQL &= "       FROM WMS_StockSnapshotDetail" & vbNewLine
                        sSQL &= "       INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " & vbNewLine
                        sSQL &= "	    WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & CStr(lStockSnapshotID) & vbNewLine
                        sSQL &= "       AND WMS_StockSnapshotDetail.PrincipalID = " & CStr(typPrincipal.ID) & vbNewLine
                        sSQL &= "       AND (WMS_StockSnapshotDetail.ReceiptDate IS NULL OR Product.FreeStorageDays = 0 "
                        If dteChargeDate.Year > 1 Then
                            sSQL &= "       AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
                        End If
                        sSQL &= "       OR DATEADD(dd, Product.FreeStorageDays, WMS_StockSnapshotDetail.ReceiptDate) < " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate.Date) & ")" & vbNewLine
                        sSQL &= "       GROUP BY WMS_StockSnapshotDetail.ProductID, WMS_StockSnapshotDetail.DGFlag, WMS_StockSnapshotDetail.PrincipalID "
                        sSQL &= "       ,Product.Storage_UOMID, WMS_StockSnapshotDetail.ProductGroupID " & vbNewLine
                        sSQL &= "   ) AS WMS_StockSnapshotDetail " & vbNewLine
                        sSQL &= "LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = WMS_StockSnapshotDetail.ProductID AND ProdAltUOM.UOMID = WMS_StockSnapshotDetail.Storage_UOMID " & vbNewLine
                        sSQL &= "GROUP BY WMS_StockSnapshotDetail.ProductGroupID, WMS_StockSnapshotDetail.DGFlag, WMS_StockSnapshotDetail.Storage_UOMID, WMS_StockSnapshotDetail.PrincipalID " & vbNewLine

                        bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If _bAbort = True Then Return False
                    End If
            End Select

            If bOK = True Then

                ' VirtualPalletByProductBin and BinClass are left out here because their summarise
                ' methods insert the principal row, with pallet totals, themselves.
                Select Case eCalcMethod
                    Case eStorageCalcType.VirtualPalletByProductBin, eStorageCalcType.BinClass
                    Case Else
                        ' This runs only in single-range mode. In per-day mode,
                        ' CreateSnapshotDetailsByReceiptDate inserts one principal row after all
                        ' days.
                        If dteChargeDate.Year = 1 Then
                            sSQL = "INSERT INTO WMS_StockSnapshotPrincipal(StockSnapshotID, PrincipalID, GeneratedDate) "
                            sSQL &= " VALUES(" & CStr(lStockSnapshotID) & ", " & CStr(typPrincipal.ID) & ", GetDate() )"
                            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                        End If
                End Select
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Lists products on this snapshot and principal whose storage UOM has no volume or no
    ''' conversion, whether the row is missing or holds NULL or 0. Any result raises
    ''' ShowErrorMessage with the list and returns False; True means every product has both values.
    ''' A query error returns False without raising the event.
    ''' </summary>
    Private Function ValidateCubicEntered(ByVal lStockSnapshotID As Long, typPrincipal As cls_WMS_Principal, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT Product.ID, Product.Code, Product.LongDescription " & vbNewLine
            sSQL &= " FROM WMS_StockSnapshotDetail " & vbNewLine
            sSQL &= " INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " & vbNewLine
            sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID AND ProdAltUOM.UOMID = Product.Storage_UOMID " & vbNewLine
            sSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & CStr(lStockSnapshotID)
            sSQL &= " AND WMS_StockSnapshotDetail.PrincipalID = " & CStr(typPrincipal.ID)
            sSQL &= " AND (ISNULL(ProdAltUOM.Volume, 0) = 0 OR ISNULL(ProdAltUOM.ConversionQty, 0) = 0) "
            sSQL &= " GROUP BY Product.ID, Product.Code, Product.LongDescription " & vbNewLine

            Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)

                Case DBConnector.TrueFalseErrorType.Error
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    Dim sList As String = ""
                    For Each myRow As DataRow In dst.Tables(0).Rows
                        sList = sList & "    " & myRow.Item("Code").ToString & " - " & myRow.Item("LongDescription") & ", " & vbNewLine
                    Next
                    ' Removes the comma, the space and the two-character vbNewLine after the last
                    ' entry.
                    sList = Left(sList, sList.Length - 4)

                    RaiseEvent ShowErrorMessage(Me, New ShowErrorMessageArgs("clsStockSnapshot_4", sList, typPrincipal.Customer.DebtorNo))
                    Return False

            End Select

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' The same check as ValidateCubicEntered, but only for a missing or zero storage conversion,
    ''' reported under its own message key.
    ''' </summary>
    Private Function ValidateStorageConversionEntered(ByVal lStockSnapshotID As Long, typPrincipal As cls_WMS_Principal, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT Product.ID, Product.Code, Product.LongDescription " & vbNewLine
            sSQL &= " FROM WMS_StockSnapshotDetail " & vbNewLine
            sSQL &= " INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " & vbNewLine
            sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID And ProdAltUOM.UOMID = Product.Storage_UOMID " & vbNewLine
            sSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & CStr(lStockSnapshotID)
            sSQL &= " And WMS_StockSnapshotDetail.PrincipalID = " & CStr(typPrincipal.ID)
            sSQL &= " And ISNULL(ProdAltUOM.ConversionQty, 0) = 0 "
            sSQL &= " GROUP BY Product.ID, Product.Code, Product.LongDescription " & vbNewLine

            Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)

                Case DBConnector.TrueFalseErrorType.Error
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    Dim sList As String = ""
                    For Each myRow As DataRow In dst.Tables(0).Rows
                        sList = sList & "    " & myRow.Item("Code").ToString & " - " & myRow.Item("LongDescription") & ", " & vbNewLine
                    Next
                    sList = Left(sList, sList.Length - 4)

                    RaiseEvent ShowErrorMessage(Me, New ShowErrorMessageArgs("clsStockSnapshot_5", sList, typPrincipal.Customer.DebtorNo))
                    Return False

            End Select
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Fills CalcPallets and DespatchPallets for virtual pallets by product and bin. It first makes
    ''' sure _lPalletUOMID is known, looking it up through the UOM_TYPE and UNIT_OF_MEASURE
    ''' parameters if the cache is empty. Products without a pallet conversion are listed through
    ''' ShowErrorMessage and leave bOK False. That skips the update and makes the caller stop.
    ''' </summary>
    Private Function PopulateBinUsageDetailPalletQty(ByVal lStockSnapshotID As Long, ByVal typPrincipal As cls_WMS_Principal, ByVal typConnection As clsConnectionVars, dteChargeDate As Date) As Boolean
        Dim bOK As Boolean = True

        Try
            Dim sSQL As String = ""

            If _lPalletUOMID = 0 Then
                Dim lUOMType As Long = clsParamVar.GetID(typConnection, "UOM_TYPE", 1, ManageParameters.ReturnTypes.NumField1)
                _lPalletUOMID = CLng(typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE" _
                                                            , CType(5, ManageParameters.SearchParam_Types) _
                                                            , CStr(lUOMType), ManageParameters.SearchParam_SortByTypes.ID))

                ' No pallet UOM was found, so the cache stays at 0 and the next call tries the
                ' lookup again.
                If _lPalletUOMID = 0 Then
                    RaiseEvent ShowErrorMessage(Me, New ShowErrorMessageArgs("clsStockSnapshot_2", typPrincipal.Customer.DebtorNo))
                    Return False
                End If

            End If

            sSQL = "SELECT Product.ID, Product.Code, Product.LongDescription " & vbNewLine
            sSQL &= " FROM WMS_StockSnapshotDetail " & vbNewLine
            sSQL &= " INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " & vbNewLine
            ' Lists products with no pallet ProdAltUOM row, or with a NULL or zero pallet
            ' conversion.
            sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID And ProdAltUOM.UOMID = " & _lPalletUOMID & vbNewLine
            sSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & CStr(lStockSnapshotID)
            sSQL &= " And WMS_StockSnapshotDetail.PrincipalID = " & CStr(typPrincipal.ID)
            sSQL &= " And ISNULL(ProdAltUOM.ConversionQty, 0) = 0 "
            sSQL &= " GROUP BY Product.ID, Product.Code, Product.LongDescription " & vbNewLine

            Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException())

                Case DBConnector.TrueFalseErrorType.False
                    Dim sList As String = ""
                    For i = 0 To dst.Tables(0).Rows.Count - 1
                        With dst.Tables(0).Rows(i)
                            sList = sList & "    " & .Item("Code").ToString & " - " & .Item("LongDescription") & ", " & vbNewLine
                        End With
                    Next

                    sList = Left(sList, sList.Length - 4)
                    RaiseEvent ShowErrorMessage(Me, New ShowErrorMessageArgs("clsStockSnapshot_6", sList, typPrincipal.Customer.DebtorNo))
                    bOK = False

            End Select

            If _bAbort = True Then Return False

            sSQL = " UPDATE WMS_StockSnapshotDetail"
            ' The same two-place pallet division as in CreateSnapshot. Example: DespatchSOHQty 36
            ' with ConversionQty 48 gives 0.75 despatch pallets. Filtering by principal and charge
            ' date limits the update to the rows this period has just built.
            sSQL &= "	SET CalcPallets = CASE WHEN ISNULL(ProdAltUOM.ConversionQty, 0) = 0 THEN "
            sSQL &= "		0 "
            sSQL &= "	ELSE "
            sSQL &= "		ROUND(WMS_StockSnapshotDetail.SOHQty / ConversionQty,2) "
            sSQL &= "	END "
            sSQL &= "  , DespatchPallets = CASE WHEN ISNULL(ProdAltUOM.ConversionQty, 0) = 0  THEN "
            sSQL &= "		0 "
            sSQL &= "	ELSE "
            sSQL &= "		ROUND(WMS_StockSnapshotDetail.DespatchSOHQty / ConversionQty,2) "
            sSQL &= "	END "
            sSQL &= " FROM "
            sSQL &= "	WMS_StockSnapshotDetail"
            sSQL &= "	INNER JOIN ProdAltUOM ON ProdAltUOM.ProductID = WMS_StockSnapshotDetail.ProductID "
            sSQL &= "  And ProdAltUOM.UOMID =" & _lPalletUOMID
            sSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & CStr(lStockSnapshotID)
            sSQL &= " And WMS_StockSnapshotDetail.PrincipalID = " & CStr(typPrincipal.ID)
            If dteChargeDate.Year > 1 Then
                sSQL &= " AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
            End If

            If bOK = True Then
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Per-bin summary for one principal and charge date. It uses the same round-up to whole
    ''' pallets as CreateSnapshot and the same free-storage-days filter as the product-group
    ''' summary. In single-range mode it then writes the principal row with DG and non-DG totals.
    ''' </summary>
    Private Function SummariseBinUsageDetails(ByVal lStockSnapshotID As Long, ByVal typPrincipal As cls_WMS_Principal, ByVal dteEffectiveDate As Date, _
        ByVal typConnection As clsConnectionVars, dteChargeDate As Date) As Boolean
        Dim bOK As Boolean
        Try
            Dim sSQL As String = ""

            'Create the Summary table
            sSQL = "INSERT INTO WMS_StockSnapshotSummary (StockSnapshotID, BinLocationID, SOHQuantity, Pallets,"
            sSQL &= " ChargePallets, DespPallets, DespChargePallets, DGStorageFlag, PrincipalID, ChargeDate)"
            sSQL &= " SELECT "
            sSQL &= "	" & lStockSnapshotID & " AS StockSnapshotID"
            sSQL &= "	, BinLocationID"
            sSQL &= "	, SUM(SOHQty)"
            sSQL &= "	, SUM(CalcPallets)"
            sSQL &= "	, CASE WHEN ROUND(SUM(CalcPallets),2) > ROUND(SUM(CalcPallets),0) THEN"
            sSQL &= "		ROUND(SUM(CalcPallets) + 1,0)"
            sSQL &= "	ELSE"
            sSQL &= "		ROUND(SUM(CalcPallets),0)"
            sSQL &= "	END AS ChargePallets"
            sSQL &= "   , SUM(DespatchPallets)"
            sSQL &= "	, CASE WHEN ROUND(SUM(DespatchPallets),2) > ROUND(SUM(DespatchPallets),0) THEN"
            sSQL &= "		ROUND(SUM(DespatchPallets) + 1,0)"
            sSQL &= "	ELSE"
            sSQL &= "		ROUND(SUM(DespatchPallets),0)"
            sSQL &= "	END AS DespatchPallets"
            sSQL &= "	, CASE WHEN SUM(DGFlag) > 0 THEN "
            sSQL &= "		1"
            sSQL &= "	ELSE"
            sSQL &= "		0"
            sSQL &= "	END AS DGFlag"
            sSQL &= "   , WMS_StockSnapshotDetail.PrincipalID "
            sSQL &= "   , " & typConnection.dbcConnector.Date2SQL(dteChargeDate)

            sSQL &= "	FROM WMS_StockSnapshotDetail"
            sSQL &= "       INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " & vbNewLine
            sSQL &= "	WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & CStr(lStockSnapshotID)
            ' Lines still inside the product's free storage days are left out of the bin totals.
            ' Lines with no receipt date, or whose product has zero free days, always count.
            sSQL &= "       And (WMS_StockSnapshotDetail.ReceiptDate Is NULL Or Product.FreeStorageDays = 0 "
            sSQL &= "       Or DATEADD(dd, Product.FreeStorageDays, WMS_StockSnapshotDetail.ReceiptDate) < " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate.Date) & ")" & vbNewLine
            sSQL &= "   And WMS_StockSnapshotDetail.PrincipalID = " & CStr(typPrincipal.ID)
            If dteChargeDate.Year > 1 Then
                sSQL &= "   AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
            End If

            sSQL &= "	GROUP BY BinLocationID, WMS_StockSnapshotDetail.PrincipalID "

            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If _bAbort = True Then Return False

            ' This runs only in single-range mode. In per-day mode the caller writes the principal
            ' row once, after all days.
            If dteChargeDate.Year = 1 Then
                '------------------------------------------------------------------
                ' Now update the Stock Snapshot header table with the Pallet qty
                '------------------------------------------------------------------
                sSQL = "INSERT INTO WMS_StockSnapshotPrincipal(StockSnapshotID, PrincipalID, TotalDGPalletsCalc, TotalDGPalletsActual, TotalNonDGPalletsCalc, TotalNonDGPalletsActual, GeneratedDate) " & vbNewLine
                ' The DG and non-DG totals come from two grouped subqueries joined with FULL JOIN,
                ' so a principal with only one kind of stock still gets a row. ISNULL turns the
                ' missing side into 0. Example: DG bins charging 4 and no non-DG bins give
                ' TotalDGPalletsCalc 4 and TotalNonDGPalletsCalc 0.
                sSQL &= "SELECT " & CStr(lStockSnapshotID) & " AS StockSnapshotID, " & CStr(typPrincipal.ID) & " AS PrincipalID" & vbNewLine
                sSQL &= " , ISNULL(DGLines.ChargePallets, 0) AS TotalDGPalletsCalc, ISNULL(DGLines.Pallets, 0) AS TotalDGPalletsActual" & vbNewLine
                sSQL &= " , ISNULL(NonDGLines.ChargePallets, 0) AS TotalNonDGPalletsCalc, ISNULL(NonDGLines.Pallets, 0) AS TotalNonDGPalletsActual, GetDate() AS GeneratedDate " & vbNewLine
                sSQL &= " FROM "
                sSQL &= "(SELECT SUM(ChargePallets) AS ChargePallets, SUM(Pallets) AS Pallets, StockSnapshotID " & vbNewLine
                sSQL &= " FROM " & vbNewLine
                sSQL &= " WMS_StockSnapshotSummary " & vbNewLine
                sSQL &= " WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & vbNewLine
                sSQL &= " And PrincipalID = " & CStr(typPrincipal.ID) & vbNewLine
                sSQL &= " And DGStorageFlag = 1 " & vbNewLine
                sSQL &= " GROUP BY StockSnapshotID " & vbNewLine
                sSQL &= " ) AS DGLines " & vbNewLine
                sSQL &= " FULL JOIN " & vbNewLine
                sSQL &= " (" & vbNewLine
                sSQL &= " SELECT SUM(ChargePallets) AS ChargePallets, SUM(Pallets) AS Pallets, StockSnapshotID " & vbNewLine
                sSQL &= " FROM " & vbNewLine
                sSQL &= " WMS_StockSnapshotSummary " & vbNewLine
                sSQL &= " WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & vbNewLine
                sSQL &= " And PrincipalID = " & CStr(typPrincipal.ID) & vbNewLine
                sSQL &= " And DGStorageFlag = 0 " & vbNewLine
                sSQL &= " GROUP BY StockSnapshotID " & vbNewLine
                sSQL &= " ) AS NonDGLines ON NonDGLines.StockSnapshotID = DGLines.StockSnapshotID  " & vbNewLine
                If bOK = True Then
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Bin-class summary for one principal and charge date. It sums SOH per bin class and counts
    ''' the distinct bins in each class, applying the free-storage-days filter. Example: three lines
    ''' spread over two bins of one class give BinCount 2. In single-range mode the principal row is
    ''' then written with the same totals query as SummariseBinUsageDetails.
    ''' </summary>
    Private Function SummariseBinClassUsageDetails(ByVal lStockSnapshotID As Long, ByVal typPrincipal As cls_WMS_Principal, ByVal dteEffectiveDate As Date, _
        ByVal typConnection As clsConnectionVars, dteChargeDate As Date) As Boolean
        Dim bOK As Boolean
        Try
            Dim sSQL As String = ""

            'Create the Summary table
            sSQL = "INSERT INTO WMS_StockSnapshotSummary (StockSnapshotID, SOHQuantity, "
            sSQL &= " PrincipalID, BinClassID, BinCount, ChargeDate)"
            sSQL &= " SELECT "
            sSQL &= "	" & lStockSnapshotID & " AS StockSnapshotID"
            sSQL &= "	, SUM(SOHQty)"
            sSQL &= "   , WMS_StockSnapshotDetail.PrincipalID, WMS_BinLocation.BinClassID, COUNT(DISTINCT WMS_StockSnapshotDetail.BinLocationID) "
            sSQL &= "   , " & typConnection.dbcConnector.Date2SQL(dteChargeDate)

            sSQL &= "	FROM WMS_StockSnapshotDetail"
            sSQL &= "       INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " & vbNewLine
            ' The LEFT JOIN keeps lines whose bin has no WMS_BinLocation row; they are grouped
            ' under a NULL BinClassID.
            sSQL &= "        LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = WMS_StockSnapshotDetail.BinLocationID" & vbNewLine
            sSQL &= "	WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & CStr(lStockSnapshotID)
            sSQL &= "       And (WMS_StockSnapshotDetail.ReceiptDate Is NULL Or Product.FreeStorageDays = 0 "
            sSQL &= "       Or DATEADD(dd, Product.FreeStorageDays, WMS_StockSnapshotDetail.ReceiptDate) < " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate.Date) & ")" & vbNewLine
            sSQL &= "   And WMS_StockSnapshotDetail.PrincipalID = " & CStr(typPrincipal.ID)
            If dteChargeDate.Year > 1 Then
                sSQL &= " AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & vbNewLine
            End If
            sSQL &= "	GROUP BY WMS_BinLocation.BinClassID, WMS_StockSnapshotDetail.PrincipalID "

            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If _bAbort = True Then Return False

            If dteChargeDate.Year = 1 Then
                '------------------------------------------------------------------
                ' Now update the Stock Snapshot header table with the Pallet qty
                '------------------------------------------------------------------
                sSQL = "INSERT INTO WMS_StockSnapshotPrincipal(StockSnapshotID, PrincipalID, TotalDGPalletsCalc, TotalDGPalletsActual, TotalNonDGPalletsCalc, TotalNonDGPalletsActual, GeneratedDate) " & vbNewLine
                sSQL &= "SELECT " & CStr(lStockSnapshotID) & " AS StockSnapshotID, " & CStr(typPrincipal.ID) & " AS PrincipalID" & vbNewLine
                sSQL &= " , ISNULL(DGLines.ChargePallets, 0) AS TotalDGPalletsCalc, ISNULL(DGLines.Pallets, 0) AS TotalDGPalletsActual" & vbNewLine
                sSQL &= " , ISNULL(NonDGLines.ChargePallets, 0) AS TotalNonDGPalletsCalc, ISNULL(NonDGLines.Pallets, 0) AS TotalNonDGPalletsActual, GetDate() AS GeneratedDate " & vbNewLine
                sSQL &= " FROM "
                sSQL &= "(SELECT SUM(ChargePallets) AS ChargePallets, SUM(Pallets) AS Pallets, StockSnapshotID " & vbNewLine
                sSQL &= " FROM " & vbNewLine
                sSQL &= " WMS_StockSnapshotSummary " & vbNewLine
                sSQL &= " WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & vbNewLine
                sSQL &= " And PrincipalID = " & CStr(typPrincipal.ID) & vbNewLine
                sSQL &= " And DGStorageFlag = 1 " & vbNewLine
                sSQL &= " GROUP BY StockSnapshotID " & vbNewLine
                sSQL &= " ) AS DGLines " & vbNewLine
                sSQL &= " FULL JOIN " & vbNewLine
                sSQL &= " (" & vbNewLine
                sSQL &= " SELECT SUM(ChargePallets) AS ChargePallets, SUM(Pallets) AS Pallets, StockSnapshotID " & vbNewLine
                sSQL &= " FROM " & vbNewLine
                sSQL &= " WMS_StockSnapshotSummary " & vbNewLine
                sSQL &= " WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & vbNewLine
                sSQL &= " And PrincipalID = " & CStr(typPrincipal.ID) & vbNewLine
                sSQL &= " And DGStorageFlag = 0 " & vbNewLine

                sSQL &= " GROUP BY StockSnapshotID " & vbNewLine
                sSQL &= " ) AS NonDGLines ON NonDGLines.StockSnapshotID = DGLines.StockSnapshotID  " & vbNewLine
                If bOK = True Then
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Adds storage for stock held at customer order receivers. Order lines for this principal and
    ''' warehouse that have a destination and one of four physical statuses become detail rows per
    ''' product and receiver, in storage units. These are summarised per receiver, the receiver
    ''' totals are subtracted from the principal's own summary rows, and rows left at zero are
    ''' deleted. In single-range mode a principal row is then added for each receiver.
    ''' </summary>
    Private Function PopulateCustomerOrderCharges(ByVal lStockSnapshotID As Long, eCalcMethod As eStorageCalcType, ByVal dteEffectiveDate As Date _
                                                     , ByVal typPrincipal As cls_WMS_Principal, ByVal bRoundUpStorageQty As Boolean, lWarehouseID As Long _
                                                     , ByVal typConnection As clsConnectionVars, dteChargeDate As Date) As Boolean
        Dim bOK As Boolean
        Try
            Dim sSQL As New System.Text.StringBuilder

            'For Customer Order Lines
            sSQL.AppendLine("INSERT INTO WMS_StockSnapshotDetail(StockSnapshotID, ProductID, Serial_Batch, UOMID, SOHQty, DGFlag, PrincipalID, ProductGroupID, Volume, ReceiverID, ChargeDate)")
            sSQL.AppendLine("SELECT " & CStr(lStockSnapshotID) & " AS StockSnapshotID ")
            sSQL.AppendLine("     , CustomerOrderLine.ProductID ")
            sSQL.AppendLine("     , '' AS Serial_Batch ")
            sSQL.AppendLine("     , Product.Storage_UOMID ")
            ' Orders in the first listed status count their ordered quantity, and the other three
            ' count the shipped quantity. The line quantity is turned into base units with the
            ' order UOM's conversion, then into storage units. Example: 10 ordered in a UOM of 12,
            ' with a storage conversion of 48, gives 120 / 48 = 2.5.
            sSQL.AppendLine("     , SUM(CASE WHEN CustomerOrder.OperationalStatusID = " & CStr(clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 2, ManageParameters.ReturnTypes.NumField1)) & " THEN ")
            sSQL.AppendLine("         ROUND((CustomerOrderLine.QtyOrdered * ProdAltUOM.ConversionQty) / ISNULL(StorageUOM.ConversionQty, 1), 6) ")
            sSQL.AppendLine("     ELSE ")
            sSQL.AppendLine("         ROUND((CustomerOrderLine.QtyShipped * ProdAltUOM.ConversionQty) / ISNULL(StorageUOM.ConversionQty, 1), 6) ")
            sSQL.AppendLine("     END) AS SOHQty ")
            sSQL.AppendLine("     , CASE WHEN Product.DGClassID > 0 THEN 1 ELSE 0 END AS DGFlag ")
            sSQL.AppendLine("     , CustomerOrder.PrincipalID ")
            sSQL.AppendLine("     , CASE WHEN Product.StorageProdGroupID > 0 THEN")
            sSQL.AppendLine("         Product.StorageProdGroupID ")
            sSQL.AppendLine("     ELSE ")
            sSQL.AppendLine("         Product.ProductGroupID ")
            sSQL.AppendLine("     END AS ProductGroupID ")
            sSQL.AppendLine("     , ProdAltUOM.Volume ")
            sSQL.AppendLine("     , CustomerOrder.DestinationID AS ReceiverID ")
            sSQL.AppendLine("     , " & typConnection.dbcConnector.Date2SQL(dteChargeDate))
            sSQL.AppendLine("FROM CustomerOrder")
            sSQL.AppendLine("INNER JOIN CustomerOrderLine ON CustomerOrderLine.CustomerOrderID = CustomerOrder.ID ")
            sSQL.AppendLine("INNER JOIN Product ON Product.ID = CustomerOrderLine.ProductID ")
            ' The INNER JOIN on the line's own UOM row drops lines whose ProductUOMID has no
            ' ProdAltUOM row. A missing storage UOM row divides by 1 instead.
            sSQL.AppendLine("INNER JOIN ProdAltUOM ON ProdAltUOM.ID = CustomerOrderLine.ProductUOMID ")
            sSQL.AppendLine("LEFT JOIN ProdAltUOM AS StorageUOM ON StorageUOM.ProductID = Product.ID AND StorageUOM.UOMID = Product.Storage_UOMID ")
            sSQL.AppendLine("WHERE CustomerOrder.PrincipalID = " & CStr(typPrincipal.ID))
            sSQL.AppendLine("AND CustomerOrder.WarehouseID = " & CStr(lWarehouseID))
            sSQL.AppendLine("AND CustomerOrder.DestinationID > 0  ")
            ' The four status IDs come from the CUSTOMER_ORDER_PHYSICAL_STATUS parameter, looked
            ' up by their positions 2 to 5.
            sSQL.Append("AND CustomerOrder.OperationalStatusID IN (" & CStr(clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 2, ManageParameters.ReturnTypes.NumField1)))
            sSQL.Append(", " & CStr(clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 3, ManageParameters.ReturnTypes.NumField1)))
            sSQL.Append(", " & CStr(clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 4, ManageParameters.ReturnTypes.NumField1)))
            sSQL.Append(", " & CStr(clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 5, ManageParameters.ReturnTypes.NumField1)))
            sSQL.AppendLine(")")
            sSQL.Append("GROUP BY CustomerOrderLine.ProductID, Product.Storage_UOMID, Product.DGClassID, CustomerOrder.PrincipalID, Product.StorageProdGroupID, Product.ProductGroupID")
            sSQL.AppendLine(", ProdAltUOM.Volume, CustomerOrder.DestinationID")

            bOK = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)

            'Create the Summary table
            If bOK = True Then
                sSQL.Clear()
                ' Uses the same per-product rounding and cubic as the product-group summary, but
                ' also groups by receiver and only takes detail rows with ReceiverID above 0.
                ' There is no free-storage-days filter here.
                sSQL.AppendLine("INSERT INTO WMS_StockSnapshotSummary (StockSnapshotID, SOHQuantity, TotalCubic, DGStorageFlag, ProductGroupID, PrincipalID, UOMID, ReceiverID, ChargeDate) ")
                sSQL.AppendLine("SELECT ")
                sSQL.AppendLine("	" & CStr(lStockSnapshotID) & " AS StockSnapshotID")
                If bRoundUpStorageQty = True Then
                    sSQL.AppendLine("	, SUM(CASE WHEN ROUND(SOHQty, 2) > ROUND(SOHQty, 0) THEN ")
                    sSQL.AppendLine("       ROUND(SOHQty + 1, 0) ")
                    sSQL.AppendLine("    ELSE ")
                    sSQL.AppendLine("       ROUND(SOHQty, 0) ")
                    sSQL.AppendLine("    END) AS SOHQuantity ")
                    sSQL.AppendLine("	, SUM(CASE WHEN ROUND(SOHQty, 2) > ROUND(SOHQty, 0) THEN ")
                    sSQL.AppendLine("       ROUND(SOHQty + 1, 0) ")
                    sSQL.AppendLine("    ELSE ")
                    sSQL.AppendLine("       ROUND(SOHQty, 0) ")
                    sSQL.AppendLine("    END * ProdAltUOM.Volume) AS TotalCubic ")
                Else
                    sSQL.AppendLine("	, SUM(SOHQty) AS SOHQuantity ")
                    sSQL.AppendLine("	, SUM(SOHQty * ProdAltUOM.Volume) AS TotalCubic ")
                End If
                sSQL.AppendLine("	  , WMS_StockSnapshotDetail.DGFlag")
                sSQL.AppendLine("   , WMS_StockSnapshotDetail.ProductGroupID ")
                sSQL.AppendLine("   , WMS_StockSnapshotDetail.PrincipalID ")
                sSQL.AppendLine("   , WMS_StockSnapshotDetail.Storage_UOMID ")
                sSQL.AppendLine("   , WMS_StockSnapshotDetail.ReceiverID ")
                sSQL.AppendLine("   , " & typConnection.dbcConnector.Date2SQL(dteChargeDate))

                sSQL.AppendLine("	FROM ( ")
                sSQL.AppendLine("           SELECT WMS_StockSnapshotDetail.DGFlag ")
                sSQL.AppendLine("           , WMS_StockSnapshotDetail.ProductID ")
                sSQL.AppendLine("           , WMS_StockSnapshotDetail.PrincipalID ")
                sSQL.AppendLine("           , SUM(WMS_StockSnapshotDetail.SOHQty) AS SOHQty ")
                sSQL.AppendLine("           , WMS_StockSnapshotDetail.ProductGroupID ")
                sSQL.AppendLine("           , Product.Storage_UOMID ")
                sSQL.AppendLine("           , WMS_StockSnapshotDetail.ReceiverID ")
                sSQL.AppendLine("       FROM WMS_StockSnapshotDetail")
                sSQL.AppendLine("       INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID ")
                sSQL.AppendLine("	      WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & CStr(lStockSnapshotID))
                sSQL.AppendLine("       AND WMS_StockSnapshotDetail.PrincipalID = " & CStr(typPrincipal.ID))
                sSQL.AppendLine("       AND WMS_StockSnapshotDetail.ReceiverID > 0 ")
                If dteChargeDate.Year > 1 Then
                    sSQL.AppendLine(" AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate))
                End If
                sSQL.AppendLine("       GROUP BY WMS_StockSnapshotDetail.ProductID, WMS_StockSnapshotDetail.DGFlag, WMS_StockSnapshotDetail.PrincipalID ")
                sSQL.AppendLine("       ,Product.Storage_UOMID, WMS_StockSnapshotDetail.ProductGroupID, WMS_StockSnapshotDetail.ReceiverID ")
                sSQL.AppendLine("   ) AS WMS_StockSnapshotDetail ")
                sSQL.AppendLine("LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = WMS_StockSnapshotDetail.ProductID AND ProdAltUOM.UOMID = WMS_StockSnapshotDetail.Storage_UOMID ")
                sSQL.AppendLine("GROUP BY WMS_StockSnapshotDetail.ProductGroupID, WMS_StockSnapshotDetail.DGFlag, WMS_StockSnapshotDetail.Storage_UOMID, WMS_StockSnapshotDetail.PrincipalID, WMS_StockSnapshotDetail.ReceiverID ")

                bOK = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)
            End If

            'update the summary records where the customer order receivers store their own goods - minus customer order quantity so we don't double charge
            If bOK = True Then
                sSQL.Clear()

                ' Receiver quantities are subtracted from the principal's own rows (ReceiverID 0)
                ' of this snapshot and charge date with the same product group, DG flag and UOM.
                ' This keeps the same stock from being charged to both the principal and the
                ' receiver.
                sSQL.AppendLine("UPDATE WMS_StockSnapshotSummary SET SOHQuantity = WMS_StockSnapshotSummary.SOHQuantity - ReceiverLines.SOHQuantity")
                sSQL.AppendLine(" , TotalCubic = WMS_StockSnapshotSummary.TotalCubic - ReceiverLines.TotalCubic ")
                sSQL.AppendLine(" FROM WMS_StockSnapshotSummary ")
                sSQL.AppendLine(" INNER JOIN ( ")
                sSQL.AppendLine("       SELECT ")
                sSQL.AppendLine("              SUM(WMS_StockSnapshotSummary.SOHQuantity) AS SOHQuantity ")
                sSQL.AppendLine("            , SUM(WMS_StockSnapshotSummary.TotalCubic) AS TotalCubic ")
                sSQL.AppendLine("            , WMS_StockSnapshotSummary.ProductGroupID ")
                sSQL.AppendLine("            , WMS_StockSnapshotSummary.DGStorageFlag ")
                sSQL.AppendLine("            , WMS_StockSnapshotSummary.PrincipalID ")
                sSQL.AppendLine("            , WMS_StockSnapshotSummary.UOMID ")
                sSQL.AppendLine("        FROM ")
                sSQL.AppendLine("           WMS_StocksnapshotSummary ")
                sSQL.AppendLine("        WHERE StockSnapshotID = " & CStr(lStockSnapshotID))
                sSQL.AppendLine("        AND PrincipalID = " & CStr(typPrincipal.ID))
                sSQL.AppendLine("        AND ReceiverID > 0 ")
                If dteChargeDate.Year > 1 Then
                    sSQL.AppendLine(" AND ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate))
                End If

                sSQL.AppendLine("        GROUP BY WMS_StockSnapshotSummary.StockSnapshotID,  WMS_StockSnapshotSummary.ProductGroupID, WMS_StockSnapshotSummary.DGStorageFlag ")
                sSQL.AppendLine("       , WMS_StockSnapshotSummary.PrincipalID, WMS_StockSnapshotSummary.UOMID ")
                sSQL.AppendLine(" ) AS ReceiverLines ON ReceiverLines.ProductGroupID = WMS_StockSnapshotSummary.ProductGroupID ")
                sSQL.AppendLine(" AND ReceiverLines.DGStorageFlag = WMS_StockSnapshotSummary.DGStorageFlag ")
                sSQL.AppendLine(" AND ReceiverLines.PrincipalID = WMS_StockSnapshotSummary.PrincipalID ")
                sSQL.AppendLine(" AND ReceiverLines.UOMID = WMS_StockSnapshotSummary.UOMID ")
                sSQL.AppendLine(" WHERE WMS_StockSnapshotSummary.ReceiverID = 0")
                sSQL.AppendLine(" AND WMS_StockSnapshotSummary.StockSnapshotID = " & CStr(lStockSnapshotID))
                If dteChargeDate.Year > 1 Then
                    sSQL.AppendLine(" AND WMS_StockSnapshotSummary.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate))
                End If
                sSQL.AppendLine()
                ' Rows whose quantity and cubic are both zero are removed for this principal,
                ' across every charge date of the snapshot. This batch runs through ExecSQL rather
                ' than ExecTransaction.
                sSQL.AppendLine(" DELETE FROM WMS_Stocksnapshotsummary WHERE PrincipalID = " & CStr(typPrincipal.ID) & " AND StockSnapshotID = " & CStr(lStockSnapshotID) & " AND SOHQuantity = 0 AND TotalCubic = 0 ")
                bOK = typConnection.dbcConnector.ExecSQL(sSQL.ToString)
            End If

            'Add Customer Order Receivers to the StockSnapshotPrincipal table
            If bOK = True AndAlso dteChargeDate.Year = 1 Then
                ' Adds one principal row per distinct ReceiverID, in single-range mode only.
                sSQL.Clear()

                sSQL.AppendLine("INSERT INTO WMS_StockSnapshotPrincipal(StockSnapshotID, PrincipalID, GeneratedDate, ReceiverID) ")
                sSQL.AppendLine("SELECT DISTINCT " & CStr(lStockSnapshotID) & ", " & typPrincipal.ID & ", GetDate(), ReceiverID ")
                sSQL.AppendLine(" FROM WMS_StockSnapshotSummary ")
                sSQL.AppendLine(" WHERE PrincipalID = " & CStr(typPrincipal.ID))
                sSQL.AppendLine(" AND StockSnapshotID = " & CStr(lStockSnapshotID))
                sSQL.AppendLine(" AND ReceiverID > 0 ")

                bOK = typConnection.dbcConnector.ExecSQL(sSQL.ToString)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Charges storage for transactions entered late. Transactions recorded since the principal's
    ''' last other snapshot, but dated before this snapshot's week, are copied into
    ''' WMS_StockSnapshotTransaction. Their quantities are spread over the earlier weeks they would
    ''' have affected, gathered per product and charge date in a dictionary, and written to
    ''' WMS_StockSnapshotExtraCharge. The extra rows are then converted to storage units with their
    ''' cubic. When there are no such transactions it returns True with nothing written.
    ''' </summary>
    Private Function ProcessBackDatedTransactions(ByVal lStockSnapshotID As Long, ByVal typPrincipal As cls_WMS_Principal _
                                                , ByVal lWarehouseID As Long, ByVal dteEffectiveDate As Date, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOk As Boolean
        Try
            Dim sSQL As String = ""

            Dim dstSnapshot As DataSet
            Dim dteExtraCharge As Date
            Dim lProduct As Long
            Dim dteFromDateAdjusted As Date
            Dim dteSnapshotStart As Date

            Dim dictExtraCharges As New Dictionary(Of Long, Dictionary(Of Date, Decimal))

            'Get week start date of current snapshot
            dteSnapshotStart = dteEffectiveDate.AddDays(-6)
            ' The week starts at midnight six days before the effective date, the same seven-day
            ' window that CreateSnapshot uses.
            dteSnapshotStart = dteSnapshotStart.Date

            'Find all transactions on or after the start time of the last snapshot for principal, where the document date (transaction log entry date)
            'is earlier than the start date of the current snapshot week.

            sSQL = "IF EXISTS(SELECT TOP 1 ID FROM WMS_StockSnapshotPrincipal WHERE PrincipalID = " & CStr(typPrincipal.ID) & " AND StockSnapshotID <> " & CStr(lStockSnapshotID) & ")" & vbNewLine _
                & " BEGIN " & vbNewLine _
                & "INSERT INTO WMS_StockSnapshotTransaction(StockSnapshotID, PrincipalID, ProductID, BinLocationID, Serial_Batch, GradeID, Qty, TransactionDate, TransactionType, ReferenceID " & vbNewLine _
                & ", UserID, ReasonID, UOMID, TransactionQty, DocumentDate, UseByDate, MFGDate, Reference, PackageID, ReferenceDetailLineID, NonTraceSerialBatch) " & vbNewLine _
                & " SELECT " & CStr(lStockSnapshotID) & ", PrincipalID, ProductID, BinLocationID, Serial_Batch, GradeID, Qty, TransactionDate, TransactionType, ReferenceID " & vbNewLine _
                & ", UserID, ReasonID, UOMID, TransactionQty, ISNULL(DocumentDate, TransactionDate), UseByDate, MFGDate, Reference, PackageID, ReferenceDetailLineID, NonTraceSerialBatch " & vbNewLine _
                & " FROM WMS_StockTransaction" & vbNewLine _
                & " WHERE PrincipalID = " & CStr(typPrincipal.ID) & vbNewLine _
                & " AND DocumentDate < " & typConnection.dbcConnector.Date2SQL(dteSnapshotStart) & vbNewLine _
                & " AND TransactionDate > (SELECT TOP 1 GeneratedDate FROM WMS_StockSnapshotPrincipal WHERE PrincipalID = " & typPrincipal.ID & vbNewLine _
                & " AND StockSnapshotID <> " & CStr(lStockSnapshotID) & vbNewLine _
                & " ORDER BY GeneratedDate DESC) " & vbNewLine _
                & " END " & vbNewLine

            ' The IF EXISTS guard means a principal with no earlier snapshot gets nothing copied.
            ' The cutoff is the latest GeneratedDate among the principal's other snapshots, and
            ' only transactions recorded after it but dated before this week are copied. In the
            ' copy, ISNULL puts TransactionDate where DocumentDate is NULL.
            bOk = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bOk = False Then
                Return False
            End If

            ' Reads back what the copy above wrote for this snapshot and principal; no rows means
            ' there were no late transactions.
            sSQL = "SELECT * FROM WMS_StockSnapshotTransaction WHERE StockSnapshotID = " & CStr(lStockSnapshotID) & " AND PrincipalID = " & CStr(typPrincipal.ID)
            dstSnapshot = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstSnapshot)
                Case DBConnector.TrueFalseErrorType.Error
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return True

                Case DBConnector.TrueFalseErrorType.False
                    For Each myRow As DataRow In dstSnapshot.Tables(0).Rows

                        lProduct = CLng(myRow.Item("ProductID"))

                        If myRow.Item("TransactionType") = StockTransType.STOCKDESPATCH Then
                            'If the transaction is a despatch and was actioned before the start date - DOCUMENT DATE - of the last snapshot start date - 1 week, increase SOHQty 
                            'by the despatch qty for each week between the start week
                            'and the snapshot week

                            If CDate(myRow.Item("DocumentDate")) < dteSnapshotStart.AddDays(-7) Then
                                ' Despatches dated within the week before this one add nothing.
                                ' Older ones are spread, and the loop stops at week 2, so the most
                                ' recent earlier week is skipped. Example: a despatch 10 days
                                ' before the week start gives Ceiling(10 / 7) = 2, so only j = 2
                                ' runs, and the charge date is 14 days before the effective date.
                                dteFromDateAdjusted = CDate(myRow.Item("DocumentDate"))
                                Dim iNoOfWeeks As Integer = CInt(Math.Ceiling(dteSnapshotStart.Subtract(dteFromDateAdjusted.Date).Days / 7))

                                'for each week - count back
                                For j = iNoOfWeeks To 2 Step -1
                                    ' Charge dates step back from the effective date in whole
                                    ' weeks, with the time dropped so the dictionary keys match.
                                    dteExtraCharge = dteEffectiveDate.AddDays(j * -7)
                                    dteExtraCharge = dteExtraCharge.Date

                                    ' Inner dictionaries are created on first use, so quantities
                                    ' for the same product and week from several transactions add
                                    ' up in one entry.
                                    If dictExtraCharges.ContainsKey(lProduct) = False Then dictExtraCharges.Add(lProduct, New Dictionary(Of Date, Decimal))
                                    If dictExtraCharges(lProduct).ContainsKey(dteExtraCharge.Date) = False Then dictExtraCharges(lProduct).Add(dteExtraCharge.Date, 0)

                                    dictExtraCharges(lProduct)(dteExtraCharge.Date) += myRow.Item("Qty")
                                Next
                            End If

                        Else
                            'for every other transaction If the transaction was actioned before the start date - DOCUMENT DATE - of the last snapshot start date, increase SOHQty by the 
                            'despatch qty for each week between the start week and the snapshot week

                            dteFromDateAdjusted = CDate(myRow.Item("DocumentDate"))
                            ' Other transactions count for every earlier week back to their
                            ' document date. Example: a receipt 10 days before the week start
                            ' gives 2 weeks, adding its quantity to the charge dates 14 and 7 days
                            ' before the effective date. Both dates in Subtract are at midnight,
                            ' so Days is a whole number.
                            Dim iNoOfWeeks As Integer = CInt(Math.Ceiling(dteSnapshotStart.Subtract(dteFromDateAdjusted.Date).Days / 7))

                            'for each week - count back
                            For j = iNoOfWeeks To 1 Step -1
                                dteExtraCharge = dteEffectiveDate.AddDays(j * -7)
                                dteExtraCharge = dteExtraCharge.Date

                                If dictExtraCharges.ContainsKey(lProduct) = False Then dictExtraCharges.Add(lProduct, New Dictionary(Of Date, Decimal))
                                If dictExtraCharges(lProduct).ContainsKey(dteExtraCharge.Date) = False Then dictExtraCharges(lProduct).Add(dteExtraCharge.Date, 0)

                                dictExtraCharges(lProduct)(dteExtraCharge.Date) += myRow.Item("Qty")
                            Next
                        End If
                    Next

                    'Using our dictionary of extra charges now insert into WMS_StocksnapshotExtraCharge table
                    For Each iProduct In dictExtraCharges.Keys
                        For Each dteCharge In dictExtraCharges(iProduct).Keys
                            ' Entries that net to zero, such as a receipt and an equal return in
                            ' the same week, are not written.
                            If dictExtraCharges(iProduct)(dteCharge) <> 0 Then
                                sSQL = "INSERT INTO WMS_StocksnapshotExtraCharge(StockSnapshotID, PrincipalID, ProductID, SOHQuantity, ChargeDate) "
                                sSQL &= " VALUES(" & lStockSnapshotID
                                sSQL &= ", " & typPrincipal.ID
                                sSQL &= ", " & iProduct
                                sSQL &= ", " & dictExtraCharges(iProduct)(dteCharge)
                                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(dteCharge) & ")"

                                bOk = typConnection.dbcConnector.ExecTransaction(sSQL)
                                If bOk = False Then
                                    Return False
                                End If
                            End If
                        Next
                    Next

                    ' Every right-hand expression of one UPDATE reads the row's values from before
                    ' the update. TotalCubic is therefore computed from the original quantity
                    ' divided by the conversion, the same figure written to SOHQuantity but
                    ' without rounding. Example: 96 units, conversion 48 and volume 1.2 give
                    ' SOHQuantity 2 and TotalCubic 2.4.
                    sSQL = "UPDATE WMS_StockSnapshotExtraCharge SET SOHQuantity = ROUND(WMS_StockSnapshotExtraCharge.SOHQuantity / ISNULL(ProdAltUOM.ConversionQty, 1), 6) "
                    sSQL &= ", UOMID = Product.Storage_UOMID "
                    sSQL &= ", TotalCubic = (WMS_StockSnapshotExtraCharge.SOHQuantity / ISNULL(ProdAltUOM.ConversionQty, 1)) * ISNULL(ProdAltUOM.Volume, 0) "
                    sSQL &= " FROM WMS_StockSnapshotExtraCharge "
                    sSQL &= " INNER JOIN Product ON Product.ID = WMS_StockSnapshotExtraCharge.ProductID "
                    sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID AND ProdAltUOM.UOMID = Product.Storage_UOMID "
                    sSQL &= " WHERE WMS_StockSnapshotExtraCharge.StockSnapshotID = " & CStr(lStockSnapshotID)
                    sSQL &= " AND WMS_StockSnapshotExtraCharge.PrincipalID = " & CStr(typPrincipal.ID)

                    Return typConnection.dbcConnector.ExecTransaction(sSQL)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return bOk
    End Function

    ''' <summary>
    ''' Looks up the main pallet UOM once and caches it in _lPalletUOMID; a cached value above 0
    ''' returns True at once. When the lookup finds nothing, a task run gets the message through
    ''' sReturnMessage, an interactive run sees a message box, and False is returned.
    ''' </summary>
    Public Shared Function PopulatePalletUOMID(ByVal typConnection As clsConnectionVars, Optional ByVal bFromTask As Boolean = False _
                                      , Optional ByRef sReturnMessage As String = "") As Boolean
        Try
            If _lPalletUOMID > 0 Then Return True

            'Get the UOMID for the main unit quantity ...
            Dim lMainPalletUOMID As Long = CLng(typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE" _
                                                                        , ManageParameters.SearchParam_Types.NumField1 _
                                                                        , "1", ManageParameters.SearchParam_SortByTypes.ID))
            ' Only a positive ID is stored, so a failed lookup leaves the cache at 0 and the next
            ' call tries again.
            If lMainPalletUOMID > 0 Then
                _lPalletUOMID = lMainPalletUOMID
                Return True
            Else
                If bFromTask = True Then
                    sReturnMessage = typConnection.chlHandler.GetMLMessage("clsStockSnapshot_1")
                Else
                    typConnection.chlHandler.MLMsg_Handler("clsStockSnapshot_1", MsgBoxStyle.Exclamation)
                End If

                Return False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            Return False
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Payload of ShowErrorMessage. ErrorMessage carries the message key. Arguments carries the
    ''' values to insert into that message: the product list and the principal's DebtorNo, or only
    ''' the DebtorNo when the pallet UOM is missing.
    ''' </summary>
    Public Class ShowErrorMessageArgs
        Inherits EventArgs
        Public ErrorMessage As String
        Public Arguments() As String

        Public Sub New(ByVal sMessage As String, ByVal ParamArray sArguments() As String)
            ErrorMessage = sMessage
            Arguments = sArguments
        End Sub
    End Class
    ''' <summary>
    ''' Signature for ShowErrorMessage; sender is the clsStockSnapshot instance that raised it.
    ''' </summary>
    Public Delegate Sub ShowErrorMessageEventHandler(ByVal sender As Object, ByVal e As ShowErrorMessageArgs)

End Class
