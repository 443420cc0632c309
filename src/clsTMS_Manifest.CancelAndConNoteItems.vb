' Cancels manifests and their sub-manifests in the database, folds a grid's consignment item lines
' into one summary row per consignment with a linked detail table, and runs single-statement
' updates for print counters, driver flags and sales-order bulk slip links. The transactional
' methods share one pattern: bWithinTxn decides whether a method begins, commits and rolls back
' its own transaction on typConnection.dbcConnector or leaves that to an outer caller. A single
' Boolean is carried through each step so that later steps are skipped once one fails.
' CancelSubManifestByParentManifestID drives RemoveAllConsignmentFromManifest and then
' CancelManifest for each child inside one transaction. ProcessConNoteItems depends on rows being
' sorted by ConsignmentID so that AddConsignmentToItemsTable can walk each consignment as a
' contiguous run. Errors go to typConnection.chlHandler.Err_Handler, and callers see them only as
' a False or default return.
Imports DBConnector.mod_DBConnectionFunctions
Imports CentralHandlerLibrary
Imports DBConnector

Imports CommonLibrary

Partial Public Class clsTMS_Manifest
    Implements AdvancedTextBox.iGetDetails
#Region "Public Functs"

    ''' <summary>
    ''' Cancels each non-cancelled child manifest of lParentManifestID by first removing its
    ''' consignments and then cancelling it. It returns True only if every child succeeded and, when
    ''' it owns the transaction, the commit succeeded. A zero parent ID returns False without
    ''' touching the database. With bWithinTxn True, a failure is reported only through the return
    ''' value, so the caller must roll back.
    ''' </summary>
    Public Shared Function CancelSubManifestByParentManifestID(lParentManifestID As Long, typConnection As clsConnectionVars,
                                                               Optional bWithinTxn As Boolean = False) As Boolean

        Dim bTxnStarted As Boolean
        Dim bResults As Boolean = False

        Try
            If lParentManifestID = 0 Then Return False

            ' bTxnStarted doubles as the running success flag. It starts True so that the child
            ' loop still runs when the caller already owns the transaction.
            bTxnStarted = True

            If bWithinTxn = False Then

                bTxnStarted = typConnection.dbcConnector.BeginTransaction()

                ' Jumps past the Try and returns False; no transaction is open, so there is
                ' nothing to roll back.
                If bTxnStarted = False Then GoTo CancelSubManifest_Err

            End If

            If bTxnStarted = True Then

                Dim lstChildManifestIDS As List(Of Long) = GetNonCancelledSubManifestID(lParentManifestID, typConnection)

                For Each lChildManifestID As Long In lstChildManifestIDS
                    ' Passing True for bWithinTxn keeps each child's work inside this method's
                    ' single transaction, so one failing child rolls back all children. Passing
                    ' False skips the CanManifestBeCancelled gate for children.
                    bTxnStarted = RemoveAllConsignmentFromManifest(lChildManifestID, typConnection, True, False)

                    'No consignments in this manifest so we need to cancel manifest
                    If bTxnStarted = True Then
                        bTxnStarted = CancelManifest(lChildManifestID, typConnection, True)
                    End If
                    If bTxnStarted = False Then
                        ' Stops at the first failing child; changes made for earlier children are
                        ' undone by the rollback below, or left for the caller to roll back.
                        Exit For
                    End If
                Next

            End If

            If bWithinTxn = False Then
                ' The commit result overwrites the flag, so a failed commit also falls into the
                ' rollback branch.
                If bTxnStarted = True Then bTxnStarted = typConnection.dbcConnector.CommitTransaction

                If bTxnStarted = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

            End If

            bResults = bTxnStarted

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

CancelSubManifest_Err:

        Return bResults
    End Function

    ''' <summary>
    ''' Removes all tracking from a manifest through the stored procedure
    ''' dbo.RemoveTrackingFromManifest, optionally gated by CanManifestBeCancelled. Transactions
    ''' follow the same bWithinTxn rule as CancelSubManifestByParentManifestID. When
    ''' bCheckCanItBeCancelled is False, the procedure runs without the gate.
    ''' </summary>
    Public Shared Function RemoveAllConsignmentFromManifest(lManifestID As Long, typConnection As clsConnectionVars,
                                                            Optional bWithinTxn As Boolean = False, Optional bCheckCanItBeCancelled As Boolean = True) As Boolean

        Dim sSQL As String
        Dim bTxnStarted As Boolean
        Dim bResults As Boolean = False

        Try
            bTxnStarted = True

            If bWithinTxn = False Then

                bTxnStarted = typConnection.dbcConnector.BeginTransaction()

                If bTxnStarted = False Then GoTo RemoveAllConsFromManifest_Err

            End If


            If bCheckCanItBeCancelled = True Then
                ' If the manifest cannot be cancelled, the flag becomes False and the EXEC is
                ' skipped. When this method owns the transaction, it then rolls back and reports
                ' through the error handler.
                bTxnStarted = CanManifestBeCancelled(lManifestID, typConnection)

            End If

            sSQL = ""
            ' The ID is appended as plain text; for manifest 1234 this yields "EXEC
            ' dbo.RemoveTrackingFromManifest 1234".
            sSQL = "EXEC dbo.RemoveTrackingFromManifest " & lManifestID

            If bTxnStarted = True Then
                bTxnStarted = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bWithinTxn = False Then
                If bTxnStarted = True Then bTxnStarted = typConnection.dbcConnector.CommitTransaction

                If bTxnStarted = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

            End If

            bResults = bTxnStarted

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

RemoveAllConsFromManifest_Err:

        Return bResults

    End Function


    ''' <summary>
    ''' Builds one SQL batch: the manifest status update to the ID looked up for MANIFEST_STATUS,
    ''' followed by one update per fleet on the manifest setting it to eFleetStatus.Available. The
    ''' batch runs either inside the caller's transaction or through
    ''' clsCommonFunctions.CompleteTransaction, so the status and fleet updates succeed or fail
    ''' together.
    ''' </summary>
    Public Shared Function CancelManifest(lManifestID As Long, typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean

        Dim bResults As Boolean = False


        Try
            Dim sSQL As String = ""
            Dim lStatusCancelledID As Long = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", -1, ManageParameters.ReturnTypes.Code, False)
            Dim lstFleets As List(Of cls_TMS_ManifestFleet) = clsTMS_ManifestFleet.GetManifestFleets(lManifestID, typConnection)

            sSQL = GetSQL_SetTMS_ManifestStatus(lManifestID, lStatusCancelledID, typConnection)

            ' A manifest with two fleets produces three statements in the batch; with no fleets,
            ' only the status update runs.
            For iCount As Integer = 0 To lstFleets.Count - 1
                sSQL &= clsFleet.GetSQL_SetFleetStatus(lstFleets(iCount).FleetID, eFleetStatus.Available, typConnection)
            Next

            If bWithinTxn Then
                bResults = typConnection.dbcConnector.ExecTransaction(sSQL)

            Else
                bResults = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResults

    End Function

    ''' <summary>
    ''' Returns the ID of an active warehouse whose DepotID matches the manifest's FromDepotID, or 0
    ''' if there is none or an error occurs. Because of the LEFT JOIN, an existing manifest without
    ''' a matching warehouse still returns one row with a NULL ID. ToString of DBNull is an empty
    ''' string, and Val turns that into 0.
    ''' </summary>
    Public Shared Function GetManifestWarehouse(lManifestID As Long, typConnection As clsConnectionVars) As Long
        GetManifestWarehouse = 0

        Try
            Dim sSQL As String
            Dim dtsData As DataSet
            Dim enmTF_ErrorEmptyStatus As TrueFalseErrorType
            Dim lWarehouseID As Long

            sSQL = ""
            sSQL &= " SELECT TOP 1 WMS_Warehouse.ID " & vbNewLine
            sSQL &= " FROM TMS_Manifest " & vbNewLine
            sSQL &= " LEFT JOIN WMS_Warehouse " & vbNewLine
            sSQL &= "    ON  WMS_Warehouse.DepotID = TMS_Manifest.FromDepotID  " & vbNewLine
            sSQL &= "    AND WMS_Warehouse.Active = " & YesNoType.Yes & vbNewLine
            sSQL &= " WHERE TMS_Manifest.ID = " & lManifestID & vbNewLine

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            enmTF_ErrorEmptyStatus = typConnection.dbcConnector.DatasetIsEmpty(dtsData)
            Select Case enmTF_ErrorEmptyStatus
                Case TrueFalseErrorType.Error 'Error occured during sql execution
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True 'Dataset is empty
                Case TrueFalseErrorType.False
                    lWarehouseID = CLng(Val(dtsData.Tables(0).Rows(0)("ID").ToString))
                    GetManifestWarehouse = lWarehouseID
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Produces one " OR ManifestLine.ManifestID = n" clause per sub-manifest, each starting with
    ''' OR so the caller can append them after an existing condition. For IDs 5 and 7 the result is
    ''' "OR ManifestLine.ManifestID = 5 OR ManifestLine.ManifestID = 7", split across lines. A
    ''' Nothing or empty list returns "".
    ''' </summary>
    Public Shared Function GetSQL_SubManifestConNotes(lstSubManifest As List(Of cls_TMS_Manifest), typConnection As clsConnectionVars) As String

        GetSQL_SubManifestConNotes = ""

        Try
            Dim sSQL As String = ""


            If lstSubManifest Is Nothing OrElse lstSubManifest.Count < 1 Then Exit Function

            For Each clsCN As cls_TMS_Manifest In lstSubManifest
                sSQL &= " OR" & vbNewLine
                sSQL &= " ManifestLine.ManifestID = " & clsCN.ID & vbNewLine
            Next

            GetSQL_SubManifestConNotes = sSQL
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function


    ''' <summary>
    ''' Detaches the DataView from the grid, sorts it, reshapes it through the DataView overload,
    ''' then clears the sort and rebinds. BeginUpdate/EndUpdate and the detach keep the grid from
    ''' reacting to every row change made during the reshape.
    ''' </summary>
    Public Shared Sub ProcessConNoteItems(ByRef grdXtraGrid As ICSGrid.XtraDBGrid, sGridName As String, sRelationName As String,
                                         typConnection As clsConnectionVars)

        Try

            Dim dtvItems As DataView = grdXtraGrid.DataSource

            grdXtraGrid.DefaultView.BeginUpdate()
            grdXtraGrid.DataSource = Nothing

            ' Sorting groups each consignment's lines together in line order.
            ' AddConsignmentToItemsTable depends on this because it scans forward from the current
            ' row and stops at the first row with a different ConsignmentID.
            dtvItems.Sort = ("ConsignmentID, CNItemLineID ")

            ProcessConNoteItems(dtvItems, sGridName, sRelationName, typConnection)


            dtvItems.Sort = ""

            grdXtraGrid.DataSource = dtvItems

            grdXtraGrid.DefaultView.EndUpdate()



        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reshapes the lines table into master/detail. Item lines with CNItemLineID &gt; 0 are copied
    ''' into a new second table named "Table0". For each consignment, one line is kept as the master
    ''' row holding summed quantities, combined manifest numbers and fleets, and a shared status.
    ''' The other lines are deleted, and a relation named sRelationName links master to detail on
    ''' ConsignmentID.
    ''' </summary>
    Public Shared Sub ProcessConNoteItems(dtvLines As DataView, sGridName As String, sRelationName As String,
                                         typConnection As clsConnectionVars)

        Try

            Dim iCount As Integer = 0
            Dim dtbConsignmentLines As DataTable

            dtbConsignmentLines = dtvLines.Table.Clone
            dtbConsignmentLines.TableName = "Table0"

            ' Removes the detail table and first relation left by an earlier run so that repeated
            ' calls do not stack detail tables. The relation is removed first because it
            ' references the table.
            If dtvLines.Table.DataSet.Tables.Count > 1 Then
                If dtvLines.Table.DataSet.Relations.Count > 0 Then
                    dtvLines.Table.DataSet.Relations.RemoveAt(0)
                End If
                dtvLines.Table.DataSet.Tables.RemoveAt(1)
            End If
            dtvLines.Table.DataSet.Tables.Add(dtbConsignmentLines)

            If Not dtvLines.Table.Columns.Contains("Deleted") Then
                dtvLines.Table.Columns.Add(New DataColumn("Deleted", GetType(Integer)))
            End If
            dtvLines.Table.AcceptChanges()

            ' The clone was taken before Deleted was added to the source table, so the detail
            ' table needs its own Deleted column.
            If Not dtbConsignmentLines.Columns.Contains("Deleted") Then
                dtbConsignmentLines.Columns.Add(New DataColumn("Deleted", GetType(Integer)))
            End If

            ' Only item lines are walked; rows with CNItemLineID of 0 or less stay hidden and
            ' unchanged.
            dtvLines.RowFilter = "CNItemLineID > 0 "

            ' iCount is the row's position in the filtered view and becomes the starting row of
            ' the scan. Example: consignment 10 has lines A and B, and consignment 11 has line C.
            ' At A, both A and B are copied and marked Deleted, then A is unmarked as the master
            ' row. B is skipped because it is marked. At C, C is copied and kept as its own master
            ' row.
            For Each drvLine As DataRowView In dtvLines
                If Val(drvLine("Deleted").ToString) = 0 Then
                    AddConsignmentToItemsTable(drvLine, dtvLines, sGridName, iCount, typConnection)
                End If
                iCount = iCount + 1
            Next

            dtvLines.Table.AcceptChanges()
            ' Deletes the lines that were merged into a master row. Afterwards, only master rows
            ' and rows with CNItemLineID of 0 or less remain in the source table.
            For Each dtrRow As DataRow In dtvLines.Table.Select((("Deleted = " & YesNoType.Yes)))
                dtrRow.Delete()
            Next

            dtvLines.Table.AcceptChanges()
            dtvLines.RowFilter = ""

            ' Resets CNItemLineID on every remaining row. A later run's "CNItemLineID > 0" filter
            ' then finds nothing in the master table to merge again.
            For Each drvLine As DataRowView In dtvLines
                drvLine("CNItemLineID") = 0
            Next

            ' Passing False for createConstraints means no unique constraint is placed on the
            ' master ConsignmentID column.
            dtvLines.Table.DataSet.Relations.Add(New DataRelation(sRelationName, dtvLines.Table.Columns("ConsignmentID"), dtbConsignmentLines.Columns("ConsignmentID"), False))



        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves row iRow of dtvLines and delegates to the DataRowView overload.
    ''' </summary>
    Private Shared Sub AddConsignmentToItemsTable(dtvLines As DataView, ByRef dtvConsLines As DataView, iRow As Integer, sGridName As String,
                                                  iStartingRow As Integer, typConnection As clsConnectionVars)

        Try
            AddConsignmentToItemsTable(dtvLines.Item(iRow), dtvConsLines, sGridName, iStartingRow, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Merges one consignment into drvLine. It walks dtvConsLines from iStartingRow while
    ''' ConsignmentID matches, imports each row into the DataSet's second table, marks the source
    ''' row Deleted and folds its values into drvLine. The scan begins at drvLine itself, so
    ''' drvLine's own values are included in the totals.
    ''' </summary>
    Private Shared Sub AddConsignmentToItemsTable(drvLine As DataRowView, ByRef dtvConsLines As DataView, sGridName As String,
                                                  iStartingRow As Integer, typConnection As clsConnectionVars)

        Dim drvNew As DataRow
        Dim lConsignmentID As Long
        Dim decCubic As Decimal, decWeight As Decimal, decItems As Decimal, decPallets As Decimal
        Dim lStatus As Long


        Try

            lConsignmentID = drvLine.Item("ConsignmentID")

            Dim sStatusDesc As String = ""
            For iCount As Integer = iStartingRow To dtvConsLines.Count - 1
                With dtvConsLines
                    Dim drvLineItems As DataRowView = .Item(iCount)

                    If drvLineItems.Item("ConsignmentID") = lConsignmentID Then
                        ' ImportRow copies the row before the source is marked Deleted, so the
                        ' detail copy does not carry the Yes mark. The copy is the last row of
                        ' Tables(1) and is fetched next so that GridName and SplitFlag can be set
                        ' on it.
                        .Table.DataSet.Tables(1).ImportRow(drvLineItems.Row)
                        drvNew = .Table.DataSet.Tables(1).Rows(.Table.DataSet.Tables(1).Rows.Count - 1)

                        If drvLine.DataView.Table.Columns.Contains("GridName") Then
                            drvNew.Item("GridName") = sGridName
                        End If

                        drvNew.Item("SplitFlag") = YesNoType.No

                        drvLineItems.Item("Deleted") = YesNoType.Yes

                        If dtvConsLines.Table.Columns.Contains("Items") Then
                            ' Example: lines with Items 2 and 3 give a master Items value of 5.
                            ' The same column check guards writing the totals back to drvLine.
                            decCubic += gcmlFunction.GetValue(drvLineItems.Item("Cubic").ToString, 6)
                            decItems += gcmlFunction.GetValue(drvLineItems.Item("Items").ToString, 6)
                            decPallets += gcmlFunction.GetValue(drvLineItems.Item("Pallets").ToString, 6)
                            decWeight += gcmlFunction.GetValue(drvLineItems.Item("Weight").ToString, 6)
                        End If

                        ' Each line's manifest number is appended with a comma separator unless
                        ' drvLine's text already contains it. For example, "M1" followed by "M2"
                        ' gives "M1, M2", and a repeated "M1" adds nothing.
                        If dtvConsLines.Table.Columns.Contains("ManifestNumber") AndAlso drvLine.Item("ManifestNumber").ToString.Contains(drvLineItems.Item("ManifestNumber").ToString) = False Then
                            If drvLine.Item("ManifestNumber").ToString <> "" Then
                                drvLine.Item("ManifestNumber") = drvLine.Item("ManifestNumber").ToString & ", "
                            End If
                            drvLine.Item("ManifestNumber") &= drvLineItems.Item("ManifestNumber").ToString
                        End If

                        ' CurrentFleet values are combined with the same comma rule as
                        ' ManifestNumber.
                        If dtvConsLines.Table.Columns.Contains("CurrentFleet") AndAlso drvLine.Item("CurrentFleet").ToString.Contains(drvLineItems.Item("CurrentFleet").ToString) = False Then
                            If drvLine.Item("CurrentFleet").ToString <> "" Then
                                drvLine.Item("CurrentFleet") = drvLine.Item("CurrentFleet").ToString & ", "
                            End If
                            drvLine.Item("CurrentFleet") &= drvLineItems.Item("CurrentFleet").ToString
                        End If

                        ' The first line sets lStatus to its StatusID and takes its description
                        ' from drvLine's LineStatus or StatusDesc column. Any later line with a
                        ' different StatusID sets lStatus to -1 and clears the description. For
                        ' example, statuses 4,4 keep 4, while statuses 4,5 give -1 and an empty
                        ' description.
                        If lStatus = 0 Then
                            lStatus = drvLineItems.Item("StatusID")
                            If drvLine.DataView.Table.Columns.Contains("LineStatus") = True Then
                                sStatusDesc = drvLine.Item("LineStatus")
                            ElseIf drvLine.DataView.Table.Columns.Contains("StatusDesc") = True Then
                                sStatusDesc = drvLine.Item("StatusDesc")
                            End If
                        Else
                            If lStatus <> drvLineItems.Item("StatusID") Then
                                lStatus = -1
                                sStatusDesc = ""
                            End If
                        End If

                    Else
                        Exit For
                    End If


                End With
            Next

            ' The loop marked drvLine Deleted when it reached its own row at iStartingRow.
            ' Unmarking it here keeps it as the master row through the later Delete pass.
            drvLine.Item("Deleted") = YesNoType.No

            If drvLine.DataView.Table.Columns.Contains("Items") Then
                drvLine.Item("Items") = decItems
                drvLine.Item("Pallets") = decPallets
                drvLine.Item("Weight") = decWeight
                drvLine.Item("Cubic") = decCubic
            End If

            If drvLine.DataView.Table.Columns.Contains("LineStatus") = True Then
                drvLine.Item("LineStatus") = sStatusDesc
            ElseIf drvLine.DataView.Table.Columns.Contains("StatusDesc") = True Then
                drvLine.Item("StatusDesc") = sStatusDesc
            End If


            ' StatusID is written whether or not a status description column exists.
            drvLine.Item("StatusID") = lStatus

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    Public Shared Function GetManifestPalletDetail(typConnection As clsConnectionVars) As List(Of cls_ManifestPalletDetail)
        Dim lstManifestPallet As New List(Of cls_ManifestPalletDetail)
        Return lstManifestPallet
    End Function

    ''' <summary>
    ''' Returns the highest OrderPosition among the manifest's lines, or 0 when it has no lines or
    ''' the query fails.
    ''' </summary>
    Public Shared Function GetManifestMaxOrderNo(lManifestID As Long, typConnection As clsConnectionVars) As Integer
        GetManifestMaxOrderNo = 0

        Try
            Dim sSQL As String
            Dim dtsData As DataSet
            Dim enmTF_ErrorEmptyStatus As TrueFalseErrorType

            sSQL = ""
            sSQL = "SELECT TOP 1 OrderPosition FROM TMS_ManifestLine WHERE ManifestID = " & lManifestID
            sSQL &= " ORDER BY OrderPosition DESC "

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            enmTF_ErrorEmptyStatus = typConnection.dbcConnector.DatasetIsEmpty(dtsData)
            Select Case enmTF_ErrorEmptyStatus
                Case TrueFalseErrorType.Error 'Error occured during sql execution
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True 'Dataset is empty
                Case TrueFalseErrorType.False
                    GetManifestMaxOrderNo = CInt(dtsData.Tables(0).Rows(0)("OrderPosition"))
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sends two statements in one ExecSQL call. The first flags the bulk slip linked to the
    ''' consignment's sales order with PrintNeededFlag Yes; the second sets the order's
    ''' BulkPickSlipID to 0. The order matters because the first statement finds the slip through
    ''' BulkPickSlipID, which the second statement clears.
    ''' </summary>
    Public Shared Function ClearBulkSlipFromConsignment(lConsignmentID As Long, typConnection As clsConnectionVars) As Boolean

        Dim bSuccessful As Boolean

        Try
            Dim sSQL As String

            sSQL = ""
            sSQL &= "UPDATE SalesOrderBulkSlip SET PrintNeededFlag = " & YesNoType.Yes
            sSQL &= " FROM TMS_Consignment "
            sSQL &= " INNER JOIN SalesOrder ON TMS_Consignment.CustomerOrderID = SalesOrder.ID "
            sSQL &= " INNER JOIN SalesOrderBulkSlip ON SalesOrder.BulkPickSlipID = SalesOrderBulkSlip.ID"
            sSQL &= " WHERE TMS_Consignment.ID = " & lConsignmentID & vbNewLine & vbNewLine

            sSQL &= "UPDATE SalesOrder SET BulkPickSlipID = 0 "
            sSQL &= " FROM SalesOrder "
            sSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.CustomerOrderID = SalesOrder.ID "
            sSQL &= " WHERE TMS_Consignment.ID = " & lConsignmentID

            bSuccessful = typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bSuccessful = False
        End Try

        Return bSuccessful

    End Function

    ''' <summary>
    ''' Links the consignment's sales order to the highest-ID bulk slip for lManifestID. This
    ''' happens only when the order's OperationalStatusID equals the looked-up parameter value. The
    ''' one-row derived table joined ON 1 = 1 gives the order that slip, and the IS NOT NULL filter
    ''' makes the update touch nothing when the manifest has no slip.
    ''' </summary>
    Public Shared Function SetSaleOrderBulkSlipIDFromManifest(lConsignmentID As Long, lManifestID As Long, typConnection As clsConnectionVars) As Boolean

        Dim bSuccessful As Boolean

        Try
            Dim sSQL As String

            sSQL = ""
            sSQL = "UPDATE SalesOrder SET BulkPickSlipID = PickSlip.ID "
            sSQL &= " FROM SalesOrder "
            sSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.CustomerOrderID = SalesOrder.ID "
            sSQL &= " LEFT JOIN (SELECT TOP 1 ID FROM SalesOrderBulkSlip WHERE ManifestID = " & lManifestID & " ORDER BY ID DESC) AS PickSlip ON 1 = 1 "
            sSQL &= " WHERE TMS_Consignment.ID = " & lConsignmentID
            sSQL &= " AND SalesOrder.OperationalStatusID = " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 3)
            sSQL &= " AND PickSlip.ID IS NOT NULL "
            bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bSuccessful = False
        End Try

        Return bSuccessful

    End Function

    ''' <summary>
    ''' Stores 0 in IsDriverToldStartTime when iValue is 1, and 1 for any other value. For example,
    ''' iValue 0 or 2 stores 1.
    ''' </summary>
    Public Shared Sub UpdateDriverTold(lManifestID As Long, iValue As Integer, typConnection As clsConnectionVars)

        Try
            Dim sSQL As String

            sSQL = ""
            sSQL = " UPDATE TMS_Manifest "
            sSQL &= " SET IsDriverToldStartTime = " & IIf(iValue = 1, 0, 1)
            sSQL &= " WHERE ID = " & lManifestID

            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Yes stores the flag and increments PrintCount; any other value stores the flag and resets
    ''' PrintCount to 0. YesNoType is concatenated as its numeric value.
    ''' </summary>
    Public Shared Sub UpdatePrintedFlag(lManifestID As Long, ynPrinted As DBConnector.YesNoType, typConnection As clsConnectionVars)
        Try
            Dim sSQL As String

            sSQL = ""
            sSQL = " UPDATE TMS_Manifest "
            sSQL &= " SET PrintedFlag = " & ynPrinted
            If ynPrinted = YesNoType.Yes Then
                sSQL &= " , PrintCount = PrintCount + 1 "
            Else
                sSQL &= " , PrintCount = 0 "
            End If
            sSQL &= " WHERE ID = " & lManifestID

            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same increment-or-reset rule to PickListPrintCount and leaves PrintedFlag
    ''' unchanged.
    ''' </summary>
    Public Shared Sub UpdatePickListPrintCount(lManifestID As Long, ynPrinted As DBConnector.YesNoType, typConnection As clsConnectionVars)
        Try
            Dim sSQL As String

            sSQL = ""
            sSQL = " UPDATE TMS_Manifest "
            sSQL &= " SET "
            If ynPrinted = YesNoType.Yes Then
                sSQL &= " PickListPrintCount = PickListPrintCount + 1 "
            Else
                sSQL &= " PickListPrintCount = 0 "
            End If
            sSQL &= " WHERE ID = " & lManifestID

            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
