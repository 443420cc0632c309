''' <summary>
''' Reads, writes and reverses put-away batch/bin lines in WMS_PutAwayBatchBin, and keeps warehouse
''' reservations, package flags and stock movements in step with them. Populate_WMS_PutAwayBatchBin
''' maps a DataView row onto cls_WMS_PutAwayBatchBin, and the GetSQL_ functions return SQL text for
''' the caller to run. SaveBatchBins is the main entry: it first runs the rollback SQL to release
''' earlier reservations and delete the old lines, then inserts every line again. For a plain
''' put-away each inserted line is then reserved by CommitStock. For an issue it records parts used
''' against the job or batch card and then moves stock through TransferStock and
''' TransferPackageLines.
''' </summary>
Public Class clsPutAwayBatchBin
    Public Shared Function Populate_WMS_PutAwayBatchBin(dtvView As DataView, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_WMS_PutAwayBatchBin
        Dim typPutAwayBatchBin As New cls_WMS_PutAwayBatchBin
        Dim drvRow As DataRowView

        Try

            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                ' A missing view or table is reported with the exception currently held by the
                ' connector, since no exception was thrown here, and the object is returned as New
                ' created it.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            Else
                ' An iRow past the end is not an error; for example, with Count = 3 and iRow = 3
                ' nothing is read and the New object is returned unchanged.
                If dtvView.Count > iRow Then
                    drvRow = dtvView.Item(iRow)
                    ' CLng, CDbl and CInt throw on DBNull, so a null in any of these columns jumps
                    ' to the Catch; fields assigned before the failing column keep their values
                    ' and the partly filled object is still returned.
                    typPutAwayBatchBin.ID = CLng(drvRow("ID"))
                    typPutAwayBatchBin.PutAwayID = CLng(drvRow("PutAwayID"))
                    typPutAwayBatchBin.PrincipalID = CLng(drvRow("PrincipalID"))
                    typPutAwayBatchBin.ProductID = CLng(drvRow("ProductID"))
                    typPutAwayBatchBin.SerialBatch = drvRow("SerialBatch").ToString
                    typPutAwayBatchBin.GradeID = CLng(drvRow("GradeID"))
                    ' Null dates are left at the Date default (year 1); CommitStock relies on that
                    ' and treats Year > 1 as "date present".
                    If Not IsDBNull(drvRow("UseByDate")) Then typPutAwayBatchBin.UseByDate = CDate(drvRow("UseByDate"))
                    If Not IsDBNull(drvRow("MfgDate")) Then typPutAwayBatchBin.MfgDate = CDate(drvRow("MfgDate"))
                    typPutAwayBatchBin.StockQty = CDbl(drvRow("StockQty"))
                    typPutAwayBatchBin.PickedQty = CDbl(drvRow("PickedQty"))
                    typPutAwayBatchBin.BinLocationID = CLng(drvRow("BinLocationID"))
                    typPutAwayBatchBin.UOMID = CLng(drvRow("UOMID"))
                    typPutAwayBatchBin.PackageID = CLng(drvRow("PackageID"))
                    typPutAwayBatchBin.MixName = drvRow("MixName").ToString
                    typPutAwayBatchBin.IssueNo = CInt(drvRow("IssueNo"))
                    drvRow = Nothing
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        ' An object is returned on every path, so callers cannot tell a failed or empty read from
        ' a real row by the return value alone.
        Return typPutAwayBatchBin
    End Function

    ''' <summary>
    ''' ID is not in the column list because the database assigns it; SaveBatchBins reads it back
    ''' through the connector's Identity straight after running this statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_PutAwayBatchBin(typWMS_PutAwayBatchBin As cls_WMS_PutAwayBatchBin, typConnection As clsConnectionVars) As String
        Dim sTemp As String = ""
        Try
            With typWMS_PutAwayBatchBin
                sTemp = " INSERT INTO [WMS_PutAwayBatchBin] "
                sTemp &= " ( "
                sTemp &= "  [PutAwayID] "
                sTemp &= ", [PrincipalID] "
                sTemp &= ", [ProductID] "
                sTemp &= ", [SerialBatch] "
                sTemp &= ", [GradeID] "
                sTemp &= ", [UseByDate] "
                sTemp &= ", [MfgDate] "
                sTemp &= ", [StockQty] "
                sTemp &= ", [PickedQty] "
                sTemp &= ", [BinLocationID] "
                sTemp &= ", [UOMID] "
                sTemp &= ", [PackageID] "
                sTemp &= ", [MixName] "
                sTemp &= ", [IssueNo] "
                sTemp &= " ) "
                sTemp &= " VALUES "
                sTemp &= " ( "
                ' Numeric fields are concatenated as literals, while string and date fields go
                ' through the connector's Str2SQL and Date2SQL helpers.
                sTemp &= "  " & .PutAwayID
                sTemp &= ", " & .PrincipalID
                sTemp &= ", " & .ProductID
                sTemp &= ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                sTemp &= ", " & .GradeID
                sTemp &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sTemp &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sTemp &= ", " & .StockQty
                sTemp &= ", " & .PickedQty
                sTemp &= ", " & .BinLocationID
                sTemp &= ", " & .UOMID
                sTemp &= "," & .PackageID
                sTemp &= ", " & typConnection.dbcConnector.Str2SQL(.MixName)
                sTemp &= ", " & .IssueNo
                sTemp &= " ) "
            End With
        Catch ex As Exception
            ' On failure the text returned is a call to LogCriticalError naming this method, so a
            ' caller that runs the result logs the failure instead of running a half-built insert.
            sTemp = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sTemp
    End Function
    ''' <summary>
    ''' Overwrites every column except ID for the single row whose ID matches .ID, so the object
    ''' must hold the full current values and not just the changed ones.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_PutAwayBatchBin(typWMS_PutAwayBatchBin As cls_WMS_PutAwayBatchBin, typConnection As clsConnectionVars) As String
        Dim sTemp As String = ""
        Try
            With typWMS_PutAwayBatchBin
                sTemp = " UPDATE [WMS_PutAwayBatchBin] "
                sTemp &= " SET "
                sTemp &= "  [PutAwayID] = " & .PutAwayID
                sTemp &= ", [PrincipalID] = " & .PrincipalID
                sTemp &= ", [ProductID] = " & .ProductID
                sTemp &= ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                sTemp &= ", [GradeID] = " & .GradeID
                sTemp &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sTemp &= ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sTemp &= ", [StockQty] = " & .StockQty
                sTemp &= ", [PickedQty] = " & .PickedQty
                sTemp &= ", [BinLocationID] = " & .BinLocationID
                sTemp &= ", [UOMID] = " & .UOMID
                sTemp &= ", [PackageID] = " & .PackageID
                sTemp &= ", [MixName] = " & typConnection.dbcConnector.Str2SQL(.MixName)
                sTemp &= ", [IssueNo] = " & .IssueNo
                sTemp &= " WHERE "
                sTemp &= " [ID] "
                sTemp &= " = "
                sTemp &= .ID
            End With
        Catch ex As Exception
            sTemp = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sTemp
    End Function
    ''' <summary>
    ''' Deletes exactly one row by ID; all other fields of the object are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_PutAwayBatchBin(typWMS_PutAwayBatchBin As cls_WMS_PutAwayBatchBin, typConnection As clsConnectionVars) As String
        Dim sTemp As String = ""
        Try
            sTemp = " DELETE [WMS_PutAwayBatchBin] "
            sTemp &= " WHERE "
            sTemp &= " [ID] = " & typWMS_PutAwayBatchBin.ID
        Catch ex As Exception
            sTemp = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sTemp
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim straight after FROM, so it must start with its own keyword
    ''' and a space, for example " WHERE PutAwayID = 5"; the default empty string selects the whole
    ''' table.
    ''' </summary>
    Public Shared Function GetSQL_WMS_PutAwayBatchBin(typConnection As clsConnectionVars, _
                                     Optional sCondition As String = "") As String
        Dim sTemp As String = ""

        Try
            sTemp = " SELECT "
            sTemp &= "  [ID] "
            sTemp &= ", [PutAwayID] "
            sTemp &= ", [PrincipalID] "
            sTemp &= ", [ProductID] "
            sTemp &= ", [SerialBatch] "
            sTemp &= ", [GradeID] "
            sTemp &= ", [UseByDate] "
            sTemp &= ", [MfgDate] "
            sTemp &= ", [StockQty] "
            sTemp &= ", [PickedQty] "
            sTemp &= ", [BinLocationID] "
            sTemp &= ", [UOMID] "
            sTemp &= ", [PackageID] "
            sTemp &= ", [MixName] "
            sTemp &= ", [IssueNo] "
            sTemp &= " FROM [WMS_PutAwayBatchBin] "
            sTemp &= sCondition

        Catch ex As Exception
            sTemp = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sTemp
    End Function

    ''' <summary>
    ''' Returns up to three statements in one batch: the reservation release, the reset of
    ''' IsReserved on the linked packages, and, unless bDoNotDelete is True, the deletion of all
    ''' lines for the put-away. The delete is appended last because the first two statements find
    ''' their rows by reading WMS_PutAwayBatchBin.
    ''' </summary>
    Public Shared Function GetSQL_RollbackPutAwayBatchBins(lPutAwayID As Long, lBinLocationID As Long, lWarehouseID As Long, _
                                                           bDoNotDelete As Boolean, _
                                                           typConnection As clsConnectionVars) As String
        Dim sTemp As String = ""

        Try
            'If the binlocationid was not on an opening stock transaction then we need to rollback the
            'reserved qty in the productwarehouse bin table.
            sTemp &= " UPDATE " & vbNewLine
            sTemp &= "   [WMS_ProdWHBatchBin] " & vbNewLine
            sTemp &= " SET " & vbNewLine
            ' The amount taken off ReservedQty is the grouped total from the PutAwayBin derived
            ' table, so it mirrors what CommitStock added for the same lines.
            sTemp &= "     [ReservedQty] = [ReservedQty] - [PutAwayBin].[PickedQty] " & vbNewLine
            sTemp &= " FROM " & vbNewLine
            sTemp &= " ( " & vbNewLine
            sTemp &= "      [WMS_ProdWHBatchBin] " & vbNewLine
            sTemp &= "      INNER JOIN " & vbNewLine
            ' Line totals are summed per principal, product, batch, grade and both dates, so each
            ' WMS_ProdWHBatchBin row is joined once; for example, two loose lines of the same
            ' batch with PickedQty 3 and 4 take 7 off that row in one step.
            sTemp &= "      (SELECT SUM(BinLines.PickedQty) AS PickedQty " & vbNewLine
            sTemp &= "             , BinLines.PrincipalID " & vbNewLine
            sTemp &= "             , BinLines.[ProductID] " & vbNewLine
            sTemp &= "             , BinLines.[SerialBatch] " & vbNewLine
            sTemp &= "             , BinLines.[GradeID] " & vbNewLine
            sTemp &= "             , BinLines.[UseByDate] " & vbNewLine
            sTemp &= "             , BinLines.[MfgDate] " & vbNewLine
            sTemp &= "       FROM ( SELECT " & vbNewLine
            sTemp &= "            [WMS_PutAwayBatchBin].[PickedQty] , [WMS_PutAwayBatchBin].[PrincipalID] " & vbNewLine
            sTemp &= "          , [WMS_PutAwayBatchBin].[ProductID] , [WMS_PutAwayBatchBin].[SerialBatch] " & vbNewLine
            sTemp &= "          , [WMS_PutAwayBatchBin].[GradeID] , [WMS_PutAwayBatchBin].[UseByDate] " & vbNewLine
            sTemp &= "          , [WMS_PutAwayBatchBin].[MfgDate] " & vbNewLine
            sTemp &= "      FROM " & vbNewLine
            sTemp &= "            [WMS_PutAwayBatchBin] " & vbNewLine
            sTemp &= "      WHERE  [WMS_PutAwayBatchBin].[PutAwayID] = " & lPutAwayID & vbNewLine
            ' Only loose lines (PackageID = 0) contribute their own PickedQty; lines holding a
            ' package contribute through the second SELECT instead, so their quantity is not
            ' counted twice.
            sTemp &= "      AND WMS_PutAwayBatchBin.PackageID = 0 " & vbNewLine
            sTemp &= "      UNION ALL " & vbNewLine & vbNewLine
            sTemp &= "       SELECT " & vbNewLine
            ' For package lines the quantity comes from WMS_PackageLine.Quantity and the principal
            ' from WMS_Package, the same sources CommitStock uses when it reserves a package.
            sTemp &= "            [WMS_PackageLine].[Quantity] as PickedQty , [WMS_Package].[PrincipalID] " & vbNewLine
            sTemp &= "          , [WMS_PackageLine].[ProductID] , [WMS_PackageLine].[SerialBatch] " & vbNewLine
            sTemp &= "          , [WMS_PackageLine].[GradeID] , [WMS_PackageLine].[UseByDate] " & vbNewLine
            sTemp &= "          , [WMS_PackageLine].[MfgDate] " & vbNewLine
            sTemp &= "       FROM " & vbNewLine
            sTemp &= "            [WMS_PutAwayBatchBin] " & vbNewLine
            sTemp &= "       INNER JOIN WMS_Package ON WMS_Package.ID = WMS_PutAwayBatchBin.PackageID " & vbNewLine
            sTemp &= "       INNER JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID " & vbNewLine
            sTemp &= "       WHERE  [WMS_PutAwayBatchBin].[PutAwayID] = " & lPutAwayID & vbNewLine
            sTemp &= "    ) AS BinLines " & vbNewLine
            sTemp &= "    GROUP BY [SerialBatch], [GradeID], [PrincipalID], [ProductID], [UseByDate], [MfgDate] " & vbNewLine & vbNewLine
            sTemp &= "    ) AS PutAwayBin " & vbNewLine
            sTemp &= " ON ( " & vbNewLine
            ' The warehouse and bin are the put-away's own parameters and not each line's
            ' BinLocationID, matching the bin that CommitStock reserved against.
            sTemp &= "        [WMS_ProdWHBatchBin].[WarehouseID] = " & lWarehouseID & vbNewLine
            sTemp &= "    AND [WMS_ProdWHBatchBin].[PrincipalID] = [PutAwayBin].[PrincipalID] " & vbNewLine
            sTemp &= "    AND [WMS_ProdWHBatchBin].[ProductID] = [PutAwayBin].[ProductID] " & vbNewLine
            sTemp &= "    AND [WMS_ProdWHBatchBin].[Serial_Batch] = [PutAwayBin].[SerialBatch] " & vbNewLine
            sTemp &= "    AND [WMS_ProdWHBatchBin].[GradeID] = [PutAwayBin].[GradeID] " & vbNewLine
            ' Dates are compared with an explicit both-NULL branch because NULL = NULL is not true
            ' in SQL, so undated batches would otherwise never match and would keep their
            ' reservation.
            sTemp &= "    AND ([WMS_ProdWHBatchBin].[UseByDate] = [PutAwayBin].[UseByDate] " & _
                        "        OR ([WMS_ProdWHBatchBin].[UseByDate] IS NULL AND [PutAwayBin].[UseByDate] IS NULL)) "
            sTemp &= "    AND ([WMS_ProdWHBatchBin].[MfgDate] = [PutAwayBin].[MfgDate] " & _
                        "        OR ([WMS_ProdWHBatchBin].[MfgDate] IS NULL AND [PutAwayBin].[MfgDate] IS NULL)) "
            sTemp &= "    AND [WMS_ProdWHBatchBin].[BinLocationID] = " & lBinLocationID & vbNewLine
            sTemp &= "    ) " & vbNewLine
            sTemp &= " ) " & vbNewLine & vbNewLine
            ' Clears the reserved flag on every package that any line of this put-away references,
            ' including the ID 0 carried by loose lines.
            sTemp &= " UPDATE WMS_Package SET IsReserved = 0 WHERE ID IN("
            sTemp &= "SELECT DISTINCT PackageID FROM WMS_PutAwayBatchBin WHERE [PutAwayID] = " & lPutAwayID & ")" & vbNewLine
            If Not bDoNotDelete Then
                sTemp &= "DELETE FROM WMS_PutAwayBatchBin WHERE PutAwayID = " & lPutAwayID
            End If
        Catch ex As Exception
            sTemp = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sTemp

    End Function

    ''' <summary>
    ''' Reads its SELECT from the stored grid definition named grdStockPutawayBatchBin, fills the
    ''' %PutAwayID% and %LangID% placeholders, and appends that definition's Order_By. Any failure
    ''' is logged and an empty DataView is returned.
    ''' </summary>
    Public Shared Function GetPutAwayBatchBins(lPutAwayID As Long, typConnection As clsConnectionVars) As DataView
        Dim dtvReturn As New DataView
        Try
            Dim typSQLStatement As cls_SQLStatements = clsGridInfo.GetSQLStatement(" WHERE Name = 'grdStockPutawayBatchBin'", typConnection)
            Dim sTempSQL As String = typSQLStatement.SQL_Statement.Replace("%PutAwayID%", CStr(lPutAwayID))
            sTempSQL = sTempSQL.Replace("%LangID%", CStr(Mod_GlobalVariables.sysInfo.CurrentLanguageID))
            sTempSQL &= " ORDER BY " & typSQLStatement.Order_By

            dtvReturn = typConnection.dbcConnector.GetDataView(sTempSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return dtvReturn
    End Function

    ''' <summary>
    ''' Returns True only when every step succeeds, and stops at the first failure. With no
    ''' BatchBins it still releases and deletes the old lines and then returns True.
    ''' </summary>
    Public Shared Function SaveBatchBins(typPutAway As cls_WMS_PutAway, bIsIssue As Boolean, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim bReturn As Boolean

            Dim clsMFGParts As New clsMFGJobPartsUsed(typConnection)

            'if we are retrieving existing line qty then rollback all the reservations first
            'before re-reserving to the lines
            sSQL = GetSQL_RollbackPutAwayBatchBins(typPutAway.ID, typPutAway.BinLocationID, typPutAway.WarehouseID, False, typConnection)
            ' Passing False for bDoNotDelete means the existing lines are deleted here and every
            ' line in BatchBins is inserted again below, so lines removed from the collection
            ' disappear from the table.
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bReturn Then Return False

            Dim typJobPartsUsed As cls_MFG_JobPartsUsed
            Dim typBatchCardPartsUsed As cls_FML_BatchCardPartsUsed
            For i As Integer = 0 To typPutAway.BatchBins.Count - 1
                ' Each line is tied to the put-away before insert, since the object may not yet
                ' carry the PutAwayID.
                typPutAway.BatchBins(i).PutAwayID = typPutAway.ID
                sSQL = GetSQL_Insert_WMS_PutAwayBatchBin(typPutAway.BatchBins(i), typConnection)
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bReturn And Not bIsIssue Then
                    ' The new identity must be stored before CommitStock runs, because its package
                    ' branch finds the line by this ID. Issue lines never get their ID set here.
                    typPutAway.BatchBins(i).ID = typConnection.dbcConnector.Identity
                    bReturn = CommitStock(typPutAway, i, typConnection)
                End If
                With typPutAway.BatchBins(i)
                    ' Parts used are only recorded for lines moving away from the put-away bin.
                    ' The quantity is negated, so a line with PickedQty 5 is saved as -5 against
                    ' the job.
                    If bReturn And bIsIssue And typPutAway.MfgJobID > 0 AndAlso .BinLocationID <> typPutAway.BinLocationID Then

                        'now update the parts used
                        typJobPartsUsed = New cls_MFG_JobPartsUsed
                        typJobPartsUsed.JobID = typPutAway.MfgJobID
                        typJobPartsUsed.ProductID = .ProductID
                        typJobPartsUsed.SerialBatch = .SerialBatch
                        typJobPartsUsed.GradeID = .GradeID
                        typJobPartsUsed.UseByDate = .UseByDate
                        typJobPartsUsed.MfgDate = .MfgDate
                        typJobPartsUsed.PickedQty = .PickedQty * -1
                        sSQL = clsMFGParts.GetSQL_SavePartsUsed(typJobPartsUsed)
                        bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                    End If

                    ' The batch-card path is handled like the job path, but also passes MixName
                    ' and IssueNo. It then needs the saved part's ID from PopulateBatchCardPartID
                    ' before the load sequence can be adjusted.
                    If bReturn And bIsIssue And typPutAway.BatchCardID > 0 AndAlso .BinLocationID <> typPutAway.BinLocationID Then

                        'now update the parts used
                        typBatchCardPartsUsed = New cls_FML_BatchCardPartsUsed
                        typBatchCardPartsUsed.BatchCardID = typPutAway.BatchCardID
                        typBatchCardPartsUsed.ProductID = .ProductID
                        typBatchCardPartsUsed.SerialBatch = .SerialBatch
                        typBatchCardPartsUsed.GradeID = .GradeID
                        typBatchCardPartsUsed.UseByDate = .UseByDate
                        typBatchCardPartsUsed.MfgDate = .MfgDate
                        typBatchCardPartsUsed.PickedQty = .PickedQty * -1
                        typBatchCardPartsUsed.MixName = .MixName
                        typBatchCardPartsUsed.IssueNo = .IssueNo
                        sSQL = clsBatchCardPartsUsed.GetSQL_SaveBatchCardPartsUsed(typBatchCardPartsUsed, typConnection)
                        bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                        'Get the PartID
                        If bReturn Then bReturn = clsBatchCardPartsUsed.PopulateBatchCardPartID(typBatchCardPartsUsed, typConnection)

                        If bReturn Then
                            bReturn = clsBatchCardLoadSeq.SavePickedQtyAlterIntoSequence(typBatchCardPartsUsed, typConnection)

                        End If

                    End If
                End With

                If Not bReturn Then Exit For

            Next

            ' Stock moves for an issue happen only after every line and parts-used record has been
            ' saved, and they are skipped if any of them failed.
            If bReturn And bIsIssue Then
                bReturn = TransferStock(typPutAway, typConnection)

            End If

            ' Runs only after a successful issue against a batch card, as the last step.
            If bReturn And bIsIssue And typPutAway.BatchCardID > 0 Then
                sSQL = clsBatchCardPartsUsed.GetSQL_DeleteBlankLines(typPutAway.BatchCardID, typConnection)
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            Return bReturn

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Increases ReservedQty at the put-away's warehouse and BinLocationID for one saved line, the
    ''' reverse of the release in GetSQL_RollbackPutAwayBatchBins. A line holding a package is
    ''' reserved per package-line batch and the package is flagged reserved. Any other line is
    ''' reserved with its own PickedQty.
    ''' </summary>
    Private Shared Function CommitStock(typPutAway As cls_WMS_PutAway, iRow As Integer, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            If typPutAway.BatchBins(iRow).PackageID > 0 Then
                ' Quantities are summed per batch key across the package's lines, so each bin row
                ' receives one combined increase even when several lines of the package share a
                ' batch.
                sSQL = "UPDATE WMS_ProdWHBatchBin SET ReservedQty = ReservedQty + PackLines.Quantity " & vbNewLine
                sSQL &= " FROM WMS_ProdWHBatchBin " & vbNewLine
                sSQL &= " INNER JOIN ( " & vbNewLine
                sSQL &= "       SELECT " & vbNewLine
                sSQL &= "          Sum([WMS_PackageLine].[Quantity]) as Quantity " & vbNewLine
                sSQL &= "          , [WMS_Package].[PrincipalID] " & vbNewLine
                sSQL &= "          , [WMS_PackageLine].[ProductID] " & vbNewLine
                sSQL &= "          , [WMS_PackageLine].[SerialBatch] " & vbNewLine
                sSQL &= "          , [WMS_PackageLine].[GradeID] " & vbNewLine
                sSQL &= "          , [WMS_PackageLine].[UseByDate] " & vbNewLine
                sSQL &= "          , [WMS_PackageLine].[MfgDate] " & vbNewLine
                sSQL &= "       FROM " & vbNewLine
                sSQL &= "            [WMS_PutAwayBatchBin] " & vbNewLine
                sSQL &= "       INNER JOIN WMS_Package ON WMS_Package.ID = WMS_PutAwayBatchBin.PackageID " & vbNewLine
                sSQL &= "       INNER JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID " & vbNewLine
                ' Selects the package through the saved line's ID, so this depends on
                ' SaveBatchBins having stored the identity first.
                sSQL &= "       WHERE  [WMS_PutAwayBatchBin].[ID] = " & typPutAway.BatchBins(iRow).ID & vbNewLine
                sSQL &= "       GROUP BY [WMS_PackageLine].[SerialBatch], [WMS_PackageLine].[GradeID], [WMS_Package].[PrincipalID], " & _
                "       [WMS_PackageLine].[ProductID], [WMS_PackageLine].[UseByDate], [WMS_PackageLine].[MfgDate] " & vbNewLine
                sSQL &= " ) AS PackLines " & vbNewLine
                sSQL &= " ON ( " & vbNewLine
                sSQL &= "        [WMS_ProdWHBatchBin].[WarehouseID] = " & typPutAway.WarehouseID & vbNewLine
                sSQL &= "    AND [WMS_ProdWHBatchBin].[PrincipalID] = [PackLines].[PrincipalID] " & vbNewLine
                sSQL &= "    AND [WMS_ProdWHBatchBin].[ProductID] = [PackLines].[ProductID] " & vbNewLine
                sSQL &= "    AND [WMS_ProdWHBatchBin].[Serial_Batch] = [PackLines].[SerialBatch] " & vbNewLine
                sSQL &= "    AND [WMS_ProdWHBatchBin].[GradeID] = [PackLines].[GradeID] " & vbNewLine
                sSQL &= "    AND ([WMS_ProdWHBatchBin].[UseByDate] = [PackLines].[UseByDate] " & _
                            "        OR ([WMS_ProdWHBatchBin].[UseByDate] IS NULL AND [PackLines].[UseByDate] IS NULL)) "
                sSQL &= "    AND ([WMS_ProdWHBatchBin].[MfgDate] = [PackLines].[MfgDate] " & _
                            "        OR ([WMS_ProdWHBatchBin].[MfgDate] IS NULL AND [PackLines].[MfgDate] IS NULL)) "
                sSQL &= "    AND [WMS_ProdWHBatchBin].[BinLocationID] = " & typPutAway.BinLocationID & vbNewLine
                sSQL &= "    ) " & vbNewLine
                sSQL &= " UPDATE WMS_Package SET IsReserved = 1 WHERE ID = " & typPutAway.BatchBins(iRow).PackageID & vbNewLine
            Else
                ' For a loose line the reservation grows by the line's PickedQty on the single
                ' matching bin row. For example, PickedQty 10 adds 10 to ReservedQty there.
                sSQL = "UPDATE WMS_ProdWHBatchBin SET ReservedQty = ReservedQty + " & typPutAway.BatchBins(iRow).PickedQty
                sSQL &= " WHERE WarehouseID = " & typPutAway.WarehouseID
                sSQL &= " AND PrincipalID = " & typPutAway.BatchBins(iRow).PrincipalID
                sSQL &= " AND ProductID = " & typPutAway.BatchBins(iRow).ProductID
                sSQL &= " AND BinLocationID = " & typPutAway.BinLocationID
                sSQL &= " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(typPutAway.BatchBins(iRow).SerialBatch)
                sSQL &= " AND GradeID = " & typPutAway.BatchBins(iRow).GradeID
                ' A date whose year is 1 is the Date default left when the column was null, so it
                ' is matched with IS NULL and not by value.
                If typPutAway.BatchBins(iRow).UseByDate.Year > 1 Then
                    sSQL &= " AND UseByDate = " & typConnection.dbcConnector.Date2SQL(typPutAway.BatchBins(iRow).UseByDate)
                Else
                    sSQL &= " AND UseByDate IS NULL "
                End If
                If typPutAway.BatchBins(iRow).MfgDate.Year > 1 Then
                    sSQL &= " AND MfgDate = " & typConnection.dbcConnector.Date2SQL(typPutAway.BatchBins(iRow).MfgDate)
                Else
                    sSQL &= " AND MfgDate IS NULL "
                End If
            End If
            Return typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds stock transactions only for lines whose BinLocationID differs from the put-away's
    ''' bin. A package line is posted at once by TransferPackageLines, while every other line adds a
    ''' pair of entries that are all inserted together at the end.
    ''' </summary>
    Private Shared Function TransferStock(typPutAway As cls_WMS_PutAway, typConnection As clsConnectionVars) As Boolean
        Try
            Dim bReturn As Boolean
            Dim lstStockTransactions As New List(Of cls_WMS_StockTransaction)
            Dim typStockTrans As cls_WMS_StockTransaction
            With typPutAway
                For i As Integer = 0 To .BatchBins.Count - 1
                    With .BatchBins(i)
                        If .BinLocationID <> typPutAway.BinLocationID Then
                            If .PackageID > 0 Then
                                'get the batch package's lines from the package table and add them to the transaction
                                bReturn = TransferPackageLines(typPutAway, i, typConnection)
                                If Not bReturn Then
                                    ' A failed package transfer returns at once; package transfers
                                    ' already posted for earlier lines are not reversed here.
                                    Return False
                                End If
                            Else
                                typStockTrans = New cls_WMS_StockTransaction
                                typStockTrans.WarehouseID = typPutAway.WarehouseID
                                typStockTrans.PrincipalID = .PrincipalID
                                typStockTrans.ProductID = .ProductID
                                ' The first entry of the pair takes stock out of the put-away's
                                ' bin. For example, PickedQty 10 moving from bin 7 to bin 12 gives
                                ' -10 at bin 7 and +10 at bin 12.
                                typStockTrans.BinLocationID = typPutAway.BinLocationID
                                typStockTrans.Serial_Batch = .SerialBatch
                                typStockTrans.GradeID = .GradeID
                                typStockTrans.UseByDate = .UseByDate
                                typStockTrans.MfgDate = .MfgDate
                                typStockTrans.Qty = .PickedQty * -1
                                typStockTrans.TransactionQty = .PickedQty * -1
                                ' The UOM recorded is the ID returned by GetProdAltUOM for the
                                ' line's principal, product and UOMID.
                                typStockTrans.UOMID = clsProdAltUOM.GetProdAltUOM(typConnection, .PrincipalID, .ProductID, .UOMID).ID
                                typStockTrans.TransactionType = StockTransType.PUTAWAY
                                typStockTrans.ReferenceID = typPutAway.ID
                                typStockTrans.UserID = typConnection.chlHandler.UserID
                                ' The out-leg is marked as a WIP location whenever the put-away
                                ' belongs to a job or a batch card.
                                If typPutAway.MfgJobID > 0 Or typPutAway.BatchCardID > 0 Then typStockTrans._IsWIPLocation = True
                                lstStockTransactions.Add(typStockTrans)

                                ' The in-leg starts from Clone of the out-leg. Only the bin, the
                                ' positive quantities and the WIP flag are set after it.
                                typStockTrans = typStockTrans.Clone(typConnection)
                                typStockTrans.BinLocationID = .BinLocationID
                                typStockTrans.Qty = .PickedQty
                                typStockTrans.TransactionQty = .PickedQty
                                ' This branch only runs when the line's bin differs from the
                                ' put-away's bin, so the equality test is never met here and the
                                ' in-leg always gets _IsWIPLocation False.
                                If (typPutAway.MfgJobID > 0 Or typPutAway.BatchCardID > 0) And .BinLocationID = typPutAway.BinLocationID Then typStockTrans._IsWIPLocation = True Else typStockTrans._IsWIPLocation = False
                                lstStockTransactions.Add(typStockTrans)
                            End If
                        End If
                    End With
                Next
            End With

            ' With nothing to post the function reports success, so an issue made up only of
            ' package lines, or only of lines already in the put-away bin, passes.
            If lstStockTransactions.Count > 0 Then
                bReturn = clsStockTransaction.InsertStockTransactions(lstStockTransactions, typConnection)
                ' Stock levels are only updated after the transactions were inserted successfully.
                If bReturn Then bReturn = clsProductWarehouseBatchBin.UpdateStockLevels(lstStockTransactions, typConnection, False, False)
            Else
                bReturn = True
            End If

            Return bReturn

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Moves every line of one package from the put-away's bin to the line's BinLocationID as
    ''' out/in transaction pairs, then saves the package's new bin. The lines come from the batch
    ''' bin's PackageLines collection, and GetWMS_Package supplies the package record that is saved.
    ''' </summary>
    Private Shared Function TransferPackageLines(typPutaway As cls_WMS_PutAway, iRow As Integer, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean
        Dim lstStockTransactions As New List(Of cls_WMS_StockTransaction)
        Dim typStockTrans As cls_WMS_StockTransaction
        Dim lUOMID As Long

        Try
            Dim typPackage As cls_WMS_Package = clsPackage.GetWMS_Package(typConnection, typPutaway.BatchBins(iRow).PackageID, False, False)
            ' The new bin is only set on the in-memory package here; it is written by
            ' UpdateWMS_Package at the end, and only if both stock steps succeed.
            typPackage.BinLocationID = typPutaway.BatchBins(iRow).BinLocationID
            'bring the package lines across
            For row As Integer = 0 To typPutaway.BatchBins(iRow).PackageLines.Count - 1
                typStockTrans = New cls_WMS_StockTransaction
                typStockTrans.WarehouseID = typPutaway.WarehouseID
                typStockTrans.PrincipalID = typPutaway.BatchBins(iRow).PrincipalID
                typStockTrans.BinLocationID = typPutaway.BinLocationID

                With typPutaway.BatchBins(iRow).PackageLines(row)
                    ' Package lines have no UOM of their own here, so the product's stock-on-hand
                    ' UOM from GetProductSOH_UOMID is used to look up the alternate UOM.
                    lUOMID = clsProduct.GetProductSOH_UOMID(.ProductID, typConnection)
                    typStockTrans.ProductID = .ProductID
                    typStockTrans.Serial_Batch = .SerialBatch
                    typStockTrans.GradeID = .GradeID
                    typStockTrans.UseByDate = .UseByDate
                    typStockTrans.MfgDate = .MfgDate
                    ' The out-leg negates the package line's Quantity, so a Quantity of 4 leaves
                    ' the put-away bin as -4.
                    typStockTrans.Qty = .Quantity * -1
                    typStockTrans.TransactionQty = .Quantity * -1
                    typStockTrans.UOMID = clsProdAltUOM.GetProdAltUOM(typConnection, typPutaway.BatchBins(iRow).PrincipalID, .ProductID, lUOMID).ID
                    typStockTrans.TransactionType = StockTransType.PUTAWAY
                    typStockTrans.ReferenceID = typPutaway.ID
                    typStockTrans.PackageID = .PackageID
                    typStockTrans.UserID = typConnection.chlHandler.UserID
                    If typPutaway.MfgJobID > 0 Or typPutaway.BatchCardID > 0 Then typStockTrans._IsWIPLocation = True
                End With
                lstStockTransactions.Add(typStockTrans)

                'put the reversal in the WIP Location
                With typPutaway.BatchBins(iRow)
                    typStockTrans = typStockTrans.Clone(typConnection)
                    typStockTrans.BinLocationID = .BinLocationID
                    ' The in-leg negates the cloned out-leg's quantity again, which restores the
                    ' positive value (4 in the example above) at the line's bin.
                    typStockTrans.Qty = typStockTrans.Qty * -1
                    typStockTrans.TransactionQty = typStockTrans.TransactionQty * -1
                    ' As in TransferStock, the equality test can only hold if the line's bin
                    ' equals the put-away's bin, and TransferStock calls this function only when
                    ' they differ.
                    If (typPutaway.MfgJobID > 0 Or typPutaway.BatchCardID > 0) And .BinLocationID = typPutaway.BinLocationID Then typStockTrans._IsWIPLocation = True Else typStockTrans._IsWIPLocation = False
                    lstStockTransactions.Add(typStockTrans)
                End With
            Next

            ' All pairs for the package are inserted in one call, and stock levels are updated
            ' only if that insert succeeded.
            bReturn = clsStockTransaction.InsertStockTransactions(lstStockTransactions, typConnection)
            If bReturn Then bReturn = clsProductWarehouseBatchBin.UpdateStockLevels(lstStockTransactions, typConnection, False, False)
            'set the package location in the database
            If bReturn Then bReturn = clsPackage.UpdateWMS_Package(typPackage, True, typConnection, Today, Nothing, Nothing)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try

        ' A failure is reported by returning False, with the exception passed to Err_Handler
        ' first; otherwise the result of the last step that ran is returned.
        Return bReturn
    End Function

End Class
