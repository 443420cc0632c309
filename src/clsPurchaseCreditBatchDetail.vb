' Reads, writes and stock-posts the per-batch detail rows of a purchase credit, where each row
' splits one credit line's quantity across a serial/batch, bin, grade, package and dates. Rows for
' a whole credit are loaded once through a configured grid query, filtered per line and copied
' into each line's BatchDetailLines. Saving walks those lists, converts quantities to
' stock-on-hand units, inserts each row and, for a despatch, posts negative stock transactions.
' The GetSQL functions only build statement text, including rollback and re-apply of batch
' commitments and bin reservations, and leave running it to the caller.
Imports CentralHandlerLibrary
Imports CentralHandlerLibrary.General
Imports ICS_Enums
Imports ICSGrid
Imports StdGrid

''' <summary>
''' Holds no state of its own; every member is Shared and takes a clsConnectionVars, whose
''' dbcConnector runs the SQL and whose chlHandler receives every caught exception.
''' </summary>
Public Class clsPurchaseCreditBatchDetail
#Region " Populate Object from DataView "

    ''' <summary>
    ''' Copies row iRow of the view into a new detail object; the index counts rows as the view
    ''' currently shows them, so a RowFilter set by the caller changes which row is read.
    ''' </summary>
    Public Shared Function Populate_PurchaseCreditBatchDetail(ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_PurchaseCreditBatchDetail

        Dim typPurchaseCreditBatchDetail As New cls_PurchaseCreditBatchDetail

        Try

            ' Check that the Dataview & Table exists.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            ElseIf dtvLines.Count <= iRow Then
                Exit Try
            End If

            ' Get the required row.
            Dim drvField As DataRowView = dtvLines.Item(iRow)

            ' Populate it
            typPurchaseCreditBatchDetail.ID = CLng(drvField("ID"))
            typPurchaseCreditBatchDetail.PurchaseCreditID = CLng(drvField("PurchaseCreditID"))
            typPurchaseCreditBatchDetail.PurchaseCreditLineID = CLng(drvField("PurchaseCreditLineID"))
            typPurchaseCreditBatchDetail.QtyCredited = CDbl(drvField("QtyCredited"))
            typPurchaseCreditBatchDetail.SOHQtyCredited = CDbl(drvField("SOHQtyCredited"))
            typPurchaseCreditBatchDetail.QtyDespatched = CDbl(drvField("QtyDespatched"))
            typPurchaseCreditBatchDetail.SOHQtyDespatched = CDbl(drvField("SOHQtyDespatched"))
            typPurchaseCreditBatchDetail.ProdWHBatchBinID = CLng(drvField("ProdWHBatchBinID"))
            typPurchaseCreditBatchDetail.SerialBatchID = CLng(drvField("SerialBatchID"))
            typPurchaseCreditBatchDetail.SerialBatch = drvField("SerialBatch").ToString
            If Not IsDBNull(drvField("UseByDate")) Then
                typPurchaseCreditBatchDetail.UseByDate = CDate(drvField("UseByDate"))
            End If
            If Not IsDBNull(drvField("MfgDate")) Then
                typPurchaseCreditBatchDetail.MfgDate = CDate(drvField("MfgDate"))
            End If
            typPurchaseCreditBatchDetail.GradeID = CLng(drvField("GradeID"))
            typPurchaseCreditBatchDetail.PackageID = CLng(drvField("PackageID"))
            typPurchaseCreditBatchDetail.Notes = drvField("Notes").ToString
            ' BinLocationID is read here but is not among the columns the insert and update
            ' statements write; it is what PopulateTransaction and GetSQL_UpdateReservations pass
            ' on as the bin location.
            If Not IsDBNull(drvField("BinLocationID")) Then
                typPurchaseCreditBatchDetail._BinLocationID = CLng(drvField("BinLocationID"))
            End If

        Catch ex As Exception
            ' Nothing is rethrown, so callers cannot tell a failed read from a good one by the
            ' return value alone.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPurchaseCreditBatchDetail

    End Function

#End Region

#Region " Insert, Update, Delete Methods "

    ''' <summary>
    ''' Builds the UPDATE text and runs it at once through ExecSQL; the result is ExecSQL's Boolean,
    ''' and on False the connector's own last error is passed to the handler, since no exception is
    ''' raised in that case.
    ''' </summary>
    Public Shared Function UpdatePurchaseCreditBatchDetail(ByVal typPurchaseCreditBatchDetail As cls_PurchaseCreditBatchDetail, ByVal typConnection As clsConnectionVars) As Boolean

        UpdatePurchaseCreditBatchDetail = False

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Update_PurchaseCreditBatchDetail(typPurchaseCreditBatchDetail, typConnection)
            UpdatePurchaseCreditBatchDetail = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not UpdatePurchaseCreditBatchDetail Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as the update: build the INSERT text, run it with ExecSQL and report the
    ''' connector's error when it returns False. The new row's ID is not read back here;
    ''' SaveBatchDetails does that through Identity.
    ''' </summary>
    Public Shared Function InsertPurchaseCreditBatchDetail(ByVal typPurchaseCreditBatchDetail As cls_PurchaseCreditBatchDetail, ByVal typConnection As clsConnectionVars) As Boolean

        InsertPurchaseCreditBatchDetail = False

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_PurchaseCreditBatchDetail(typPurchaseCreditBatchDetail, typConnection)
            InsertPurchaseCreditBatchDetail = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not InsertPurchaseCreditBatchDetail Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a single INSERT for one detail row. ID is left to the server, so 14 columns are
    ''' listed, and the VALUES list must stay in exactly the same order as the column list above.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseCreditBatchDetail(ByVal typPurchaseCreditBatchDetail As cls_PurchaseCreditBatchDetail, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_PurchaseCreditBatchDetail = ""

        Try

            With typPurchaseCreditBatchDetail

                GetSQL_Insert_PurchaseCreditBatchDetail = " INSERT INTO [PurchaseCreditBatchDetail] "

                GetSQL_Insert_PurchaseCreditBatchDetail &= " ( "
                GetSQL_Insert_PurchaseCreditBatchDetail &= "  [PurchaseCreditID] "
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", [PurchaseCreditLineID] "
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", [QtyCredited] "
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", [SOHQtyCredited] "
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", [QtyDespatched] "
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", [SOHQtyDespatched] "
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", [ProdWHBatchBinID] "
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", [SerialBatchID] "
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", [SerialBatch] "
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", [UseByDate] "
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", [MfgDate] "
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", [GradeID] "
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", [PackageID] "
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", [Notes] "
                GetSQL_Insert_PurchaseCreditBatchDetail &= " ) "

                GetSQL_Insert_PurchaseCreditBatchDetail &= " VALUES "

                GetSQL_Insert_PurchaseCreditBatchDetail &= " ( "
                ' Numeric fields are concatenated as they stand, while the text and date fields go
                ' through the connector's Str2SQL and Date2SQL helpers so the server gets literals
                ' in the connector's format.
                GetSQL_Insert_PurchaseCreditBatchDetail &= "  " & .PurchaseCreditID
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", " & .PurchaseCreditLineID
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", " & .QtyCredited
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", " & .SOHQtyCredited
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", " & .QtyDespatched
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", " & .SOHQtyDespatched
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", " & .ProdWHBatchBinID
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", " & .SerialBatchID
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", " & .GradeID
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", " & .PackageID
                GetSQL_Insert_PurchaseCreditBatchDetail &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_PurchaseCreditBatchDetail &= " ) "

            End With

        Catch ex As Exception
            ' On any exception the returned text becomes a call to LogCriticalError named after
            ' this method, so a caller that runs the result executes that call instead of a
            ' half-built INSERT.
            GetSQL_Insert_PurchaseCreditBatchDetail = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites all 14 data columns of the row whose ID matches the object's ID; an object whose ID
    ''' was never filled in targets whatever row has that default ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseCreditBatchDetail(ByVal typPurchaseCreditBatchDetail As cls_PurchaseCreditBatchDetail, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_PurchaseCreditBatchDetail = ""

        Try

            With typPurchaseCreditBatchDetail

                GetSQL_Update_PurchaseCreditBatchDetail = " UPDATE [PurchaseCreditBatchDetail] "
                GetSQL_Update_PurchaseCreditBatchDetail &= " SET "
                GetSQL_Update_PurchaseCreditBatchDetail &= "  [PurchaseCreditID] = " & .PurchaseCreditID
                GetSQL_Update_PurchaseCreditBatchDetail &= ", [PurchaseCreditLineID] = " & .PurchaseCreditLineID
                GetSQL_Update_PurchaseCreditBatchDetail &= ", [QtyCredited] = " & .QtyCredited
                GetSQL_Update_PurchaseCreditBatchDetail &= ", [SOHQtyCredited] = " & .SOHQtyCredited
                GetSQL_Update_PurchaseCreditBatchDetail &= ", [QtyDespatched] = " & .QtyDespatched
                GetSQL_Update_PurchaseCreditBatchDetail &= ", [SOHQtyDespatched] = " & .SOHQtyDespatched
                GetSQL_Update_PurchaseCreditBatchDetail &= ", [ProdWHBatchBinID] = " & .ProdWHBatchBinID
                GetSQL_Update_PurchaseCreditBatchDetail &= ", [SerialBatchID] = " & .SerialBatchID
                GetSQL_Update_PurchaseCreditBatchDetail &= ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                GetSQL_Update_PurchaseCreditBatchDetail &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                GetSQL_Update_PurchaseCreditBatchDetail &= ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                GetSQL_Update_PurchaseCreditBatchDetail &= ", [GradeID] = " & .GradeID
                GetSQL_Update_PurchaseCreditBatchDetail &= ", [PackageID] = " & .PackageID
                GetSQL_Update_PurchaseCreditBatchDetail &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_PurchaseCreditBatchDetail &= " WHERE "
                GetSQL_Update_PurchaseCreditBatchDetail &= " [ID] "
                GetSQL_Update_PurchaseCreditBatchDetail &= " = "
                GetSQL_Update_PurchaseCreditBatchDetail &= .ID

            End With

        Catch ex As Exception
            GetSQL_Update_PurchaseCreditBatchDetail = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Only returns the DELETE text for one row by ID; nothing here executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseCreditBatchDetail(ByVal typPurchaseCreditBatchDetail As cls_PurchaseCreditBatchDetail, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_PurchaseCreditBatchDetail = ""

        Try

            GetSQL_Delete_PurchaseCreditBatchDetail = " DELETE [PurchaseCreditBatchDetail] "
            GetSQL_Delete_PurchaseCreditBatchDetail &= " WHERE "
            GetSQL_Delete_PurchaseCreditBatchDetail &= " [ID] = " & typPurchaseCreditBatchDetail.ID

        Catch ex As Exception
            GetSQL_Delete_PurchaseCreditBatchDetail = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region " SQL Functions "
    ''' <summary>
    ''' Returns the base SELECT over all detail columns; sCondition is appended verbatim after the
    ''' FROM line, so it must carry its own keyword, e.g. "WHERE [PurchaseCreditID] = 12", and the
    ''' empty default selects every row.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseCreditBatchDetail(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_PurchaseCreditBatchDetail = ""

        Try

            GetSQL_PurchaseCreditBatchDetail = " SELECT "
            GetSQL_PurchaseCreditBatchDetail &= "  [PurchaseCreditBatchDetail].[ID] "
            GetSQL_PurchaseCreditBatchDetail &= ", [PurchaseCreditBatchDetail].[PurchaseCreditID] "
            GetSQL_PurchaseCreditBatchDetail &= ", [PurchaseCreditBatchDetail].[PurchaseCreditLineID] "
            GetSQL_PurchaseCreditBatchDetail &= ", [PurchaseCreditBatchDetail].[QtyCredited] "
            GetSQL_PurchaseCreditBatchDetail &= ", [PurchaseCreditBatchDetail].[SOHQtyCredited] "
            GetSQL_PurchaseCreditBatchDetail &= ", [PurchaseCreditBatchDetail].[QtyDespatched] "
            GetSQL_PurchaseCreditBatchDetail &= ", [PurchaseCreditBatchDetail].[SOHQtyDespatched] "
            GetSQL_PurchaseCreditBatchDetail &= ", [PurchaseCreditBatchDetail].[ProdWHBatchBinID] "
            GetSQL_PurchaseCreditBatchDetail &= ", [PurchaseCreditBatchDetail].[SerialBatchID] "
            GetSQL_PurchaseCreditBatchDetail &= ", [PurchaseCreditBatchDetail].[SerialBatch] "
            GetSQL_PurchaseCreditBatchDetail &= ", [PurchaseCreditBatchDetail].[UseByDate] "
            GetSQL_PurchaseCreditBatchDetail &= ", [PurchaseCreditBatchDetail].[MfgDate] "
            GetSQL_PurchaseCreditBatchDetail &= ", [PurchaseCreditBatchDetail].[GradeID] "
            GetSQL_PurchaseCreditBatchDetail &= ", [PurchaseCreditBatchDetail].[PackageID] "
            GetSQL_PurchaseCreditBatchDetail &= ", [PurchaseCreditBatchDetail].[Notes] " & vbNewLine
            GetSQL_PurchaseCreditBatchDetail &= " FROM [PurchaseCreditBatchDetail] " & vbNewLine
            GetSQL_PurchaseCreditBatchDetail &= sCondition

        Catch ex As Exception
            GetSQL_PurchaseCreditBatchDetail = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that takes a credit's summed batch quantities back off
    ''' WMS_ProdWHBatch.CommittedQty. sQuantity is a bare column name of PurchaseCreditBatchDetail,
    ''' such as QtyCredited, used three times: as the summed column, as its alias and in the outer
    ''' SET.
    ''' </summary>
    Public Shared Function GetSQL_RollbackCommitments(ByVal lPurchaseCreditID As Long, ByVal sQuantity As String, ByVal typConnection As clsConnectionVars) As String

        GetSQL_RollbackCommitments = ""

        Try

            GetSQL_RollbackCommitments &= " UPDATE [WMS_ProdWHBatch] " & vbNewLine
            ' Worked example: two detail rows of credit 7 resolve to batch 40 with 5 and 3 in the
            ' chosen column; the derived table yields one row (8, 40), and a CommittedQty of 20 on
            ' batch 40 becomes 12.
            GetSQL_RollbackCommitments &= "     SET [CommittedQty] = [CommittedQty] - [PurchaseCreditBatchDetail]." & sQuantity & vbNewLine
            GetSQL_RollbackCommitments &= " FROM " & vbNewLine
            GetSQL_RollbackCommitments &= "  ( " & vbNewLine
            GetSQL_RollbackCommitments &= "       [WMS_ProdWHBatch] " & vbNewLine
            GetSQL_RollbackCommitments &= "   	INNER JOIN " & vbNewLine
            GetSQL_RollbackCommitments &= "        ( SELECT " & vbNewLine
            GetSQL_RollbackCommitments &= "              Sum( [PurchaseCreditBatchDetail]." & sQuantity & ") AS " & sQuantity & vbNewLine
            ' The batch is found from the detail's bin through the joins below; when no batch row
            ' matches, Batch.ID is NULL and the detail's own SerialBatchID is used instead, so
            ' rows without a matching bin still roll back against a batch.
            GetSQL_RollbackCommitments &= "            , CASE WHEN Batch.ID IS NOT NULL THEN" & vbNewLine
            GetSQL_RollbackCommitments &= "                Batch.ID " & vbNewLine
            GetSQL_RollbackCommitments &= "              ELSE " & vbNewLine
            GetSQL_RollbackCommitments &= "                [PurchaseCreditBatchDetail].[SerialBatchID] " & vbNewLine
            GetSQL_RollbackCommitments &= "              END AS SerialBatchID " & vbNewLine
            GetSQL_RollbackCommitments &= "          FROM [PurchaseCreditBatchDetail] " & vbNewLine
            GetSQL_RollbackCommitments &= "          LEFT JOIN WMS_ProdWHBatchBin AS [Bin] ON Bin.ID = PurchaseCreditBatchDetail.ProdWHBatchBinID " & vbNewLine
            GetSQL_RollbackCommitments &= "          LEFT JOIN WMS_ProdWHBatch AS Batch " & vbNewLine
            GetSQL_RollbackCommitments &= "              ON  Batch.ProductID = Bin.ProductID " & vbNewLine
            GetSQL_RollbackCommitments &= "              AND Batch.PrincipalID = Bin.PrincipalID " & vbNewLine
            GetSQL_RollbackCommitments &= "              AND Batch.Serial_Batch = Bin.Serial_Batch AND Batch.GradeID = Bin.GradeID "
            ' A plain = is never true when both sides are NULL, so the extra IS NULL pair lets a
            ' bin and batch that both lack a use-by or manufacture date still count as the same
            ' batch.
            GetSQL_RollbackCommitments &= "              AND (Batch.UseByDate = Bin.UseByDate OR (Batch.UseByDate IS NULL AND Bin.UseByDate IS NULL)) "
            GetSQL_RollbackCommitments &= "              AND (Batch.MfgDate = Bin.MfgDate OR (Batch.MfgDate IS NULL AND Bin.MfgDate IS NULL)) "
            GetSQL_RollbackCommitments &= "              AND Batch.WarehouseID = Bin.WarehouseID " & vbNewLine
            GetSQL_RollbackCommitments &= " 		   WHERE [PurchaseCreditBatchDetail].[PurchaseCreditID] = " & lPurchaseCreditID & vbNewLine
            ' Grouping collapses all detail rows that resolve to the same batch into one summed
            ' row, so each WMS_ProdWHBatch row is adjusted by the total rather than per detail.
            GetSQL_RollbackCommitments &= " 		   GROUP BY [SerialBatchID], Batch.ID " & vbNewLine
            GetSQL_RollbackCommitments &= " 	     ) AS [PurchaseCreditBatchDetail] " & vbNewLine
            GetSQL_RollbackCommitments &= "  	    ON " & vbNewLine
            GetSQL_RollbackCommitments &= "  	    ( " & vbNewLine
            GetSQL_RollbackCommitments &= "  		   [WMS_ProdWHBatch].[ID] = [PurchaseCreditBatchDetail].[SerialBatchID]"
            GetSQL_RollbackCommitments &= "       ) " & vbNewLine
            GetSQL_RollbackCommitments &= "  ) " & vbNewLine

        Catch ex As Exception
            GetSQL_RollbackCommitments = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that takes a credit's summed quantity off ReservedQty of each referenced
    ''' bin in WMS_ProdWHBatchBin, grouping detail rows by ProdWHBatchBinID. sQuantity is used the
    ''' same way as in GetSQL_RollbackCommitments.
    ''' </summary>
    Public Shared Function GetSQL_RollbackReservations(ByVal lPurchaseCreditID As Long, ByVal sQuantity As String, ByVal bDoNotDelete As Boolean, ByVal typConnection As clsConnectionVars) As String

        GetSQL_RollbackReservations = ""

        Try

            GetSQL_RollbackReservations &= " UPDATE [WMS_ProdWHBatchBin] " & vbNewLine
            GetSQL_RollbackReservations &= "     SET    [ReservedQty] = [ReservedQty] - [BatchDetail]." & sQuantity & vbNewLine
            GetSQL_RollbackReservations &= " FROM [WMS_ProdWHBatchBin] " & vbNewLine
            GetSQL_RollbackReservations &= " INNER JOIN ( " & vbNewLine
            GetSQL_RollbackReservations &= "     SELECT " & vbNewLine
            GetSQL_RollbackReservations &= "         Sum([PurchaseCreditBatchDetail]." & sQuantity & ") AS " & sQuantity & vbNewLine
            GetSQL_RollbackReservations &= "       , [PurchaseCreditBatchDetail].[ProdWHBatchBinID] " & vbNewLine
            GetSQL_RollbackReservations &= "     FROM [PurchaseCreditBatchDetail] " & vbNewLine
            ' The join to PurchaseCredit means detail rows only count while their credit header
            ' row exists.
            GetSQL_RollbackReservations &= "     INNER JOIN [PurchaseCredit] ON [PurchaseCredit].[ID] = [PurchaseCreditBatchDetail].[PurchaseCreditID] " & vbNewLine
            GetSQL_RollbackReservations &= "     WHERE [PurchaseCredit].[ID] = " & lPurchaseCreditID & vbNewLine
            ' Detail rows with a bin ID of zero or less carry no bin reservation and are left out,
            ' so no bin row is adjusted for them.
            GetSQL_RollbackReservations &= "     AND   [ProdWHBatchBinID] > 0 " & vbNewLine
            GetSQL_RollbackReservations &= "     GROUP BY [ProdWHBatchBinID] " & vbNewLine
            GetSQL_RollbackReservations &= " ) AS BatchDetail " & vbNewLine
            GetSQL_RollbackReservations &= " ON ( [WMS_ProdWHBatchBin].[ID] = [BatchDetail].[ProdWHBatchBinID] ) " & vbNewLine

            ' The DELETE is appended after the UPDATE in the same text, so the reservations are
            ' reversed from the detail rows before those rows are removed; putting it first would
            ' leave nothing to subtract. Pass bDoNotDelete = True to keep the rows.
            If Not bDoNotDelete Then
                GetSQL_RollbackReservations &= " DELETE FROM [PurchaseCreditBatchDetail] WHERE [PurchaseCreditID] = " & lPurchaseCreditID & vbNewLine
            End If

        Catch ex As Exception
            GetSQL_RollbackReservations = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the opposite of GetSQL_RollbackCommitments: adds the credit's summed sQuantity back
    ''' onto CommittedQty of the matching WMS_ProdWHBatch rows.
    ''' </summary>
    Public Shared Function GetSQL_ReApplyCommitments(ByVal lPurchaseCreditID As Long, ByVal sQuantity As String, ByVal typConnection As clsConnectionVars) As String

        GetSQL_ReApplyCommitments = ""

        Try


            ' The warehouse is taken from the credit header once into a variable; if no credit row
            ' has this ID the variable is NULL, no batch matches and the UPDATE changes nothing.
            GetSQL_ReApplyCommitments &= " DECLARE @DespatchWHID AS Bigint "
            GetSQL_ReApplyCommitments &= " SET @DespatchWHID = "
            GetSQL_ReApplyCommitments &= "      (SELECT WarehouseID FROM PurchaseCredit WHERE ID = " & lPurchaseCreditID & ")" & vbNewLine
            GetSQL_ReApplyCommitments &= " UPDATE [WMS_ProdWHBatch] " & vbNewLine
            GetSQL_ReApplyCommitments &= "     SET [CommittedQty] = [CommittedQty] + [PurchaseCreditBatchDetail]." & sQuantity & vbNewLine
            GetSQL_ReApplyCommitments &= " FROM ( " & vbNewLine
            GetSQL_ReApplyCommitments &= "     [WMS_ProdWHBatch] " & vbNewLine
            GetSQL_ReApplyCommitments &= "     INNER JOIN " & vbNewLine
            GetSQL_ReApplyCommitments &= "        ( SELECT " & vbNewLine
            GetSQL_ReApplyCommitments &= "              Sum([PurchaseCreditBatchDetail]." & sQuantity & ") AS " & sQuantity & vbNewLine
            ' Unlike the rollback there is no fallback to the detail's SerialBatchID: detail rows
            ' whose bin has no matching batch get a NULL ID, fail the join and are not re-applied.
            GetSQL_ReApplyCommitments &= "            , Batch.ID AS SerialBatchID "
            GetSQL_ReApplyCommitments &= "          FROM [PurchaseCreditBatchDetail] " & vbNewLine
            GetSQL_ReApplyCommitments &= "          LEFT JOIN WMS_ProdWHBatchBin AS [Bin] ON Bin.ID = PurchaseCreditBatchDetail.ProdWHBatchBinID " & vbNewLine
            GetSQL_ReApplyCommitments &= "          LEFT JOIN WMS_ProdWHBatch AS Batch " & vbNewLine
            GetSQL_ReApplyCommitments &= "              ON  Batch.ProductID = Bin.ProductID " & vbNewLine
            GetSQL_ReApplyCommitments &= "              AND Batch.PrincipalID = Bin.PrincipalID " & vbNewLine
            GetSQL_ReApplyCommitments &= "              AND Batch.Serial_Batch = Bin.Serial_Batch "
            GetSQL_ReApplyCommitments &= "              AND Batch.GradeID = Bin.GradeID "
            GetSQL_ReApplyCommitments &= "              AND (Batch.UseByDate = Bin.UseByDate OR (Batch.UseByDate IS NULL AND Bin.UseByDate IS NULL)) "
            GetSQL_ReApplyCommitments &= "              AND (Batch.MfgDate = Bin.MfgDate OR (Batch.MfgDate IS NULL AND Bin.MfgDate IS NULL)) "
            ' Matching is on the credit's warehouse rather than the bin's warehouse, so
            ' commitments are re-applied to the batch held in the credit's warehouse.
            GetSQL_ReApplyCommitments &= "              AND Batch.WarehouseID = @DespatchWHID "
            GetSQL_ReApplyCommitments &= " 		   WHERE [PurchaseCreditBatchDetail].[PurchaseCreditID] = " & lPurchaseCreditID & vbNewLine
            GetSQL_ReApplyCommitments &= " 		   GROUP BY [SerialBatchID], Batch.ID " & vbNewLine
            GetSQL_ReApplyCommitments &= " 	     ) AS [PurchaseCreditBatchDetail] " & vbNewLine
            GetSQL_ReApplyCommitments &= "        ON [WMS_ProdWHBatch].[ID] = [PurchaseCreditBatchDetail].[SerialBatchID]"
            GetSQL_ReApplyCommitments &= "  ) " & vbNewLine

        Catch ex As Exception
            GetSQL_ReApplyCommitments = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region " Batch Numbers - Populate Dataset and Store Batches "

    ''' <summary>
    ''' Loads all detail rows of the credit in one query, then for each credit line filters the view
    ''' to that line's ID and appends each filtered row, in view order, to the line's
    ''' BatchDetailLines.
    ''' </summary>
    Public Shared Sub PopulatePurchaseCreditBatchDetails(ByVal typPurchaseCredit As cls_PurchaseCredit, ByVal typConnection As clsConnectionVars)

        Try

            Dim dtvLines As DataView = GetPurchaseCreditBatchDetails(typPurchaseCredit.ID, typConnection)

            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then Exit Try

            ' Add each detail to the main object. These are populated separately because they need to be held by line.
            For iLineCount As Integer = 0 To typPurchaseCredit.PurchaseCreditLines.Count - 1

                With typPurchaseCredit.PurchaseCreditLines(iLineCount)

                    ' Set a filter against the table
                    dtvLines.RowFilter = "PurchaseCreditLineID = " & .ID

                    ' Populate the data, using the filter applied.
                    For iBatchCount As Integer = 0 To dtvLines.Count - 1

                        Dim typPurchaseCreditBatchDetail As cls_PurchaseCreditBatchDetail
                        ' The row index passed is relative to the filtered view, which is why the
                        ' filter must be set before this loop and not changed inside it.
                        typPurchaseCreditBatchDetail = Populate_PurchaseCreditBatchDetail(dtvLines, typConnection, iBatchCount)

                        ' Add the populated object to the List(Of)
                        .BatchDetailLines.Add(typPurchaseCreditBatchDetail)

                    Next

                End With

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the detail rows of one credit using the SQL stored for the grid named
    ''' grdPurchaseCreditBatches, so the columns available to Populate_PurchaseCreditBatchDetail
    ''' depend on that stored statement.
    ''' </summary>
    Public Shared Function GetPurchaseCreditBatchDetails(ByVal lPurchaseCreditID As Long, ByVal typConnection As clsConnectionVars) As DataView

        GetPurchaseCreditBatchDetails = Nothing

        Try

            Dim sSQL As String = ""
            sSQL = clsGridInfo.GetSQLStatement("WHERE Name = " & typConnection.dbcConnector.Str2SQL("grdPurchaseCreditBatches"), typConnection).SQL_Statement
            ' String.Replace swaps every occurrence of each placeholder, so the stored statement
            ' may use %PurchaseCreditID% and %LangID% any number of times; the language comes from
            ' the handler's current language.
            sSQL = sSQL.Replace("%PurchaseCreditID%", CStr(lPurchaseCreditID))
            sSQL = sSQL.Replace("%LangID%", CStr(typConnection.chlHandler.Language.CurrentLanguageID))
            Dim dtvCreditDetails As DataView = typConnection.dbcConnector.GetDataView(sSQL)
            ' On failure the connector's error is reported and then cleared, so it is not reported
            ' again by a later call; the method still returns what GetDataView gave, which may be
            ' Nothing or a view without a table.
            If dtvCreditDetails Is Nothing OrElse dtvCreditDetails.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            Else

                ' Set the defaults here. Because we later save this, we don't have to do it
                ' in the save methods.
                gcmlFunction.SetDefault(dtvCreditDetails.Table.DataSet, "")

            End If

            ' PopulatePurchaseCreditBatchDetails checks both Nothing and a missing Table on the
            ' result, matching the two failure forms above.
            Return dtvCreditDetails

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Saves every batch detail of the line at iLineCounter: fills in the stock-on-hand quantities,
    ''' inserts each row, stores its new ID and, for a despatch, posts the stock transactions.
    ''' Returns True only if every step that ran succeeded.
    ''' </summary>
    Public Shared Function SaveBatchDetails(ByVal typPurchaseCredit As cls_PurchaseCredit, ByVal iLineCounter As Integer, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bSuccess As Boolean

        Try

            Dim decQty As Decimal
            Dim decSOHQty As Decimal
            Dim sSQL As String = ""

            With typPurchaseCredit.PurchaseCreditLines(iLineCounter)

                ' A line with no batch details counts as saved and returns before the despatch
                ' step, so no stock transaction is posted for it.
                If .BatchDetailLines.Count = 0 Then Return True

                For iCount As Integer = 0 To .BatchDetailLines.Count - 1

                    ' ****************************
                    ' Create the StockOnHand Qtys.
                    ' ****************************
                    decQty = CDec(.BatchDetailLines(iCount).QtyCredited)
                    ' The line's ProductUOMID drives the conversion, so every batch row of the
                    ' line is converted with the same unit of measure.
                    decSOHQty = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, decQty, typConnection)
                    .BatchDetailLines(iCount).SOHQtyCredited = CDbl(decSOHQty)

                    decQty = CDec(.BatchDetailLines(iCount).QtyDespatched)
                    ' A zero despatched quantity is stored as 0 without calling the conversion;
                    ' the credited quantity is always converted, even when it is zero.
                    If decQty = 0 Then
                        decSOHQty = 0
                    Else
                        decSOHQty = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, decQty, typConnection)
                    End If
                    .BatchDetailLines(iCount).SOHQtyDespatched = CDbl(decSOHQty)

                    ' Create the Insert statement
                    sSQL = GetSQL_Insert_PurchaseCreditBatchDetail(.BatchDetailLines(iCount), typConnection) & vbNewLine

                    ' Execute the insert
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                    ' Get the ID back from the server so we can tag it against the SA detail record
                    ' for any future reading!
                    If bSuccess Then
                        ' Identity is read straight after this row's insert and written back to
                        ' the object, so later updates and transactions can refer to the row by
                        ' ID.
                        .BatchDetailLines(iCount).ID = typConnection.dbcConnector.Identity()
                    Else
                        ' The first failed insert stops the loop and leaves bSuccess False; rows
                        ' already inserted in this call stay inserted by this method, and the
                        ' remaining rows keep their old ID.
                        Exit For
                    End If

                Next

                ' Transactions are created only when every insert succeeded and the credit is a
                ' despatch.
                If typPurchaseCredit._IsDespatch And bSuccess Then
                    ' Create the Transaction
                    bSuccess = CreateTransactions(typPurchaseCredit, iLineCounter, typConnection)
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' If an exception is caught, bSuccess still holds its last value, which is False unless an
        ' earlier insert had succeeded.
        Return bSuccess

    End Function

    ''' <summary>
    ''' Posts one negative stock transaction per despatched batch row of the line, first writing the
    ''' transaction records and then adjusting stock levels. Starts as True, so a line with nothing
    ''' to post returns True.
    ''' </summary>
    Public Shared Function CreateTransactions(ByVal typPurchaseCredit As cls_PurchaseCredit, ByVal iProductLine As Integer, ByVal typConnection As clsConnectionVars) As Boolean

        CreateTransactions = True

        Try
            Dim typTransaction As cls_WMS_StockTransaction
            Dim lstTransactions As New List(Of cls_WMS_StockTransaction)
            Dim bAllowNegative As Boolean = False

            Dim clsDefaults As New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            ' ALLOW_NEGATIVE is read from the WMS_GEN_DEFAULTS set and compared numerically with
            ' the ID of the Yes value; Val gives 0 for text that is not a number, which leaves
            ' negative stock disallowed unless Yes's ID is 0.
            If Val(clsDefaults.GetValue("ALLOW_NEGATIVE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = CDbl(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                bAllowNegative = True
            End If

            ' Add each transaction detail to a list
            With typPurchaseCredit.PurchaseCreditLines(iProductLine)

                For iCount As Integer = 0 To .BatchDetailLines.Count - 1

                    ' Dont decrease stock for Non Inventory Products.
                    If ._NonInventory = DBConnector.YesNoType.No And .BatchDetailLines(iCount).QtyDespatched <> 0 Then

                        ' Populate the object
                        typTransaction = PopulateTransaction(typPurchaseCredit, iProductLine, iCount, typConnection)

                        ' Non-inventory products and batch rows with a zero despatched quantity
                        ' are skipped, so the list may end up empty.
                        lstTransactions.Add(typTransaction)

                    End If

                Next

            End With

            ' With an empty list neither the transaction insert nor the stock update runs and the
            ' result stays True.
            If lstTransactions.Count > 0 Then

                ' Update Audit logs
                CreateTransactions = clsStockTransaction.InsertStockTransactions(lstTransactions, typConnection)

                ' Stock levels are changed only after the transaction records were inserted, and
                ' the flag from the defaults decides whether levels may go below zero.
                If CreateTransactions Then

                    ' Update stock levels 
                    CreateTransactions = clsProductWarehouseBatchBin.UpdateStockLevels(lstTransactions, typConnection, bAllowNegative, False)

                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            CreateTransactions = False
        End Try

    End Function

    ''' <summary>
    ''' Builds one stock transaction for batch row iBatchLine of credit line iProductLine, taking
    ''' principal, warehouse, dates and reference from the credit header and the stock attributes
    ''' from the batch row.
    ''' </summary>
    Private Shared Function PopulateTransaction(ByVal typPurchaseCredit As cls_PurchaseCredit, ByVal iProductLine As Integer, ByVal iBatchLine As Integer, ByVal typConnection As clsConnectionVars) As cls_WMS_StockTransaction

        Dim typTransaction As New cls_WMS_StockTransaction

        Try

            ' Populate the transaction object
            With typPurchaseCredit.PurchaseCreditLines(iProductLine)

                typTransaction.PrincipalID = typPurchaseCredit.PrincipalID
                typTransaction.ProductID = .ProductID
                typTransaction.WarehouseID = typPurchaseCredit.WarehouseID
                typTransaction.Serial_Batch = .BatchDetailLines(iBatchLine).SerialBatch

                typTransaction.BinLocationID = .BatchDetailLines(iBatchLine)._BinLocationID
                typTransaction.GradeID = .BatchDetailLines(iBatchLine).GradeID
                typTransaction.UseByDate = .BatchDetailLines(iBatchLine).UseByDate
                typTransaction.MfgDate = .BatchDetailLines(iBatchLine).MfgDate
                ' Both quantities are negated because a despatched credit takes stock out: with
                ' QtyDespatched = 2 and SOHQtyDespatched = 24, Qty becomes -24 in stock-on-hand
                ' units and TransactionQty -2 in the line's UOM.
                typTransaction.Qty = .BatchDetailLines(iBatchLine).SOHQtyDespatched * -1
                ' TransactionDate records when the posting ran, while DocumentDate carries the
                ' credit's despatch date.
                typTransaction.TransactionDate = Now
                typTransaction.DocumentDate = typPurchaseCredit.DespatchDate
                typTransaction.ReferenceID = typPurchaseCredit.ID
                typTransaction.TransactionType = StockTransType.PURCHASECREDIT
                typTransaction.UserID = typConnection.chlHandler.UserID
                typTransaction.UOMID = .ProductUOMID
                typTransaction.TransactionQty = .BatchDetailLines(iBatchLine).QtyDespatched * -1
                typTransaction.PackageID = .BatchDetailLines(iBatchLine).PackageID

            End With

            Return typTransaction

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' After an exception the partly filled object is still returned, and
            ' CreateTransactions adds it to the list without checking.
            Return typTransaction
        End Try

    End Function

    ''' <summary>
    ''' Returns the concatenated SQL that raises bin amounts for every batch row of one credit line,
    ''' and on the way overwrites each row's SOHQtyCredited and SOHQtyDespatched in the caller's
    ''' objects. Nothing is executed here.
    ''' </summary>
    Public Shared Function GetSQL_UpdateReservations(ByVal typPurchaseCreditLine As cls_PurchaseCreditLine, ByVal lWarehouseID As Long, ByVal lPrincipalID As Long, ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As String

        GetSQL_UpdateReservations = ""

        Try

            Dim typTransaction As New cls_WMS_StockTransaction
            Dim typUOM As New cls_ProdAltUOM

            typTransaction.WarehouseID = lWarehouseID
            typTransaction.PrincipalID = lPrincipalID

            Dim lUOMID As Long
            Dim decQty As Decimal
            Dim decSOHQty As Decimal

            For iCount As Integer = 0 To typPurchaseCreditLine.BatchDetailLines.Count - 1

                ' The UOM record is fetched only when the UOM ID differs from the last one seen;
                ' lUOMID starts at 0, so a ProductUOMID of 0 skips the fetch and the new
                ' cls_ProdAltUOM is used as it was created.
                If lUOMID <> typPurchaseCreditLine.ProductUOMID Then
                    lUOMID = typPurchaseCreditLine.ProductUOMID
                    ' This will be used to determine the Factor needed to establish the SOH Qty of each.
                    typUOM = clsProdAltUOM.GetProdAltUOM(lUOMID, typConnection)
                End If

                With typPurchaseCreditLine.BatchDetailLines(iCount)

                    Dim lBatchID As Long = .ProdWHBatchBinID

                    decQty = CDec(.QtyCredited)
                    ' Stock-on-hand quantity is the entered quantity times the UOM's
                    ' ConversionQty, e.g. 3 boxes with a factor of 12 give 36; this uses the
                    ' factor directly rather than clsUnitOfMeasure.GetStockOnHandUOMQty as
                    ' SaveBatchDetails does.
                    decSOHQty = CDec(decQty * typUOM.ConversionQty)
                    .SOHQtyCredited = CDbl(decSOHQty)

                    decQty = CDec(.QtyDespatched)
                    decSOHQty = CDec(decQty * typUOM.ConversionQty)
                    .SOHQtyDespatched = CDbl(decSOHQty)

                    typTransaction.ProductID = typPurchaseCreditLine.ProductID
                    ' Once a pick job has been generated the despatched quantity is used; in every
                    ' other status the credited quantity is used.
                    If lStatusID = clsPurchaseCreditStatusVar.GetStatusID(ePurchaseCreditStatus.PickJobGenerated, typConnection) Then
                        typTransaction.Qty = .SOHQtyDespatched
                    Else
                        typTransaction.Qty = .SOHQtyCredited
                    End If
                    typTransaction.BinLocationID = ._BinLocationID
                    typTransaction.GradeID = .GradeID
                    typTransaction.Serial_Batch = .SerialBatch
                    typTransaction.UseByDate = .UseByDate
                    typTransaction.MfgDate = .MfgDate

                    ' The same transaction object is reused for every row and only the per-row
                    ' fields are overwritten before each call, so the fragments appended here
                    ' follow the order of BatchDetailLines.
                    GetSQL_UpdateReservations &= clsProductWarehouseBatchBin.GetSQL_IncreaseAmounts(typTransaction, typConnection, True)

                End With

            Next

        Catch ex As Exception
            GetSQL_UpdateReservations = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

End Class
