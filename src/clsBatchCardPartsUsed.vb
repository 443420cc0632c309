' Reads, saves and reconciles FML_BatchCardPartsUsed rows, which hold the quantity picked and the
' quantity used for each product and mix on a batch card. SavePartsUsed drives completion. First
' AutoIssueConsumables builds and inserts a pick job for parts flagged for auto issue, and
' AllocateIssues copies the resulting trace rows back onto the in-memory parts and completion
' parts. Then each part is written with an update-or-insert statement and given its ID, and it is
' pushed into the load sequence; the line totals are updated, and on a completion any excess
' picked stock is moved out of WIP. The GetSQL_ builders only return SQL text, and on an exception
' they return a LogCriticalError call instead. Rows are matched on product, serial/batch, grade,
' batch card, use-by and manufacturing dates, mix name and issue number, and a date whose year is
' 1 is treated as NULL.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters

''' <summary>
''' Has no fields and only Shared functions, so nothing is kept between calls. Every method receives
''' the connection object, which carries both the database connector and the message handler.
''' </summary>
Public Class clsBatchCardPartsUsed

#Region "Populate Methods"
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Populates the Batch Card Parts Used structure from data view
  ''' </summary>
  ''' <param name="dtvLines">The data view containing the line data</param>
  ''' <param name="typConnection">The connection object - used for error handling / messages</param>
  ''' <param name="iRow">The row of the data view to process</param>
  ''' <returns>An Filled FML Batch Card Parts Used structure</returns>
  ''' <remarks>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Public Shared Function Populate_FML_BatchCardPartsUsed(
    ByVal dtvLines As DataView,
    ByVal typConnection As clsConnectionVars,
    Optional ByVal iRow As Integer = 0) _
  As cls_FML_BatchCardPartsUsed

    ' This object is returned in every path, including failed validation and caught exceptions, so
    ' callers get an unfilled object rather than Nothing.
    Dim typFML_BatchCardPartsUsed As New cls_FML_BatchCardPartsUsed
    Dim drvRow As DataRowView

    Try
      'Check to see if everything in place
      If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
        ' A missing view or table is reported with the connector's last stored error, and the
        ' function then falls through to return the unfilled object.
        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             vbCritical)
        Exit Try
      End If

      'Check to see if we have enough records in the list
      If dtvLines.Count <= iRow Then
        Exit Try
      End If

      drvRow = dtvLines.Item(iRow)
      With typFML_BatchCardPartsUsed
        ' These columns are read without a DBNull check, so a NULL in any of them raises a cast
        ' exception. The Catch below handles it and the object is returned partly filled.
        .ID = drvRow.Item("ID")
        .ProductID = drvRow.Item("ProductID")
        .SerialBatch = drvRow.Item("SerialBatch").ToString
        .GradeID = drvRow.Item("GradeID")
        .UOMID = drvRow.Item("UOMID")
        ' A NULL date leaves the property at its default, whose year is 1. The SQL builders in
        ' this class turn a year-1 date into "IS NULL", so a row read here matches itself again
        ' when it is saved.
        If Not IsDBNull(drvRow.Item("UseByDate")) Then .UseByDate = drvRow.Item("UseByDate")
        If Not IsDBNull(drvRow.Item("MfgDate")) Then .MfgDate = drvRow.Item("MfgDate")
        .BatchCardID = drvRow.Item("BatchCardID")
        .MixName = drvRow.Item("MixName").ToString
        .UsedQty = drvRow.Item("UsedQty")
        .PickedQty = drvRow.Item("PickedQty")
        .IssueNo = drvRow.Item("IssueNo")
        ' ReOrgBatchUse is read only when the source query included it. Val of its text must equal
        ' 1 for True, so "1" gives True, while "0", "" and DBNull (which becomes "") give False.
        If dtvLines.Table.Columns.Contains("ReOrgBatchUse") Then
          ._ReOrgBatchUse = Val(drvRow.Item("ReOrgBatchUse").ToString) = 1
        End If

      End With


    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                            ex,
                                           vbCritical)
    End Try

    Populate_FML_BatchCardPartsUsed = typFML_BatchCardPartsUsed

  End Function

  ''' <summary>
  ''' Saves every completion part of a batch card and returns False at the first step that fails.
  ''' Auto issue must run before the save loop, because AllocateIssues can append extra trace parts
  ''' to CompletionPartsUsed, and those parts are saved here.
  ''' </summary>
  Public Shared Function SavePartsUsed(
    ByVal typBatchCard As cls_FML_BatchCard,
    ByVal typConnection As clsConnectionVars) _
  As Boolean

    Dim iCount As Integer
    Dim sSQL As String = ""

    Try
      ' A Nothing list counts as success with nothing written. An empty but non-null list still
      ' goes through auto issue and the line-quantity update.
      If typBatchCard.CompletionPartsUsed Is Nothing Then Return True

      If Not AutoIssueConsumables(typBatchCard, typConnection) Then Return False

      ' VB evaluates the For bound once, here, after AutoIssueConsumables has run, so any parts it
      ' appended are included.
      For iCount = 0 To typBatchCard.CompletionPartsUsed.Count - 1
        ' The batch card ID is stamped onto each part before its SQL is built, because BatchCardID
        ' is part of the key used by both the update-or-insert and the ID lookup.
        typBatchCard.CompletionPartsUsed(iCount).BatchCardID = typBatchCard.ID
        ' Parts with a ProductID of 0 or less are skipped completely: they are not written, given
        ' an ID or put into the load sequence.
        If typBatchCard.CompletionPartsUsed(iCount).ProductID > 0 Then

          sSQL = GetSQL_SaveBatchCardPartsUsed(typBatchCard.CompletionPartsUsed(iCount), typConnection)

          If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then Return False
          'If the Used Part is new get it's ID so it can be used in the Load sequence 
          If typBatchCard.CompletionPartsUsed(iCount).ID = 0 Then
            ' The update-or-insert statement does not return the new row's ID, so the ID is looked
            ' up afterwards by the same key fields. The load sequence save needs it. The lookup's
            ' result is ignored, so when no row is found the ID stays 0.
            PopulateBatchCardPartID(typBatchCard.CompletionPartsUsed(iCount), typConnection)
          End If
          If Not clsBatchCardLoadSeq.SavePartsUsedIntoSequence(typBatchCard.CompletionPartsUsed(iCount), typConnection) Then
            Return False
          End If

        End If
      Next iCount

      'to set the SOHStdQtyCompleted field in the FML_BatchCardLine
      If Not clsBatchCardLine.UpdateQtyCompleted(typBatchCard.ID, typConnection) Then Return False

      ' PutBackExcessStock runs last because it reads PickedQty and UsedQty as the loop above has
      ' just saved them, and then it resets PickedQty.
      If typBatchCard._IsCompletion Then
        If Not PutBackExcessStock(typBatchCard, typConnection) Then Return False
      End If


      Return True

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex,
                                           vbCritical)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Moves picked-but-unused stock for a batch card out of the warehouse's WIP bin and back into
  ''' each product's own bin, then sets picked equal to used. Despite its name, blnErr holds True
  ''' for success.
  ''' </summary>
  Friend Shared Function PutBackExcessStock(typBatchCard As cls_FML_BatchCard, typConnection As clsConnectionVars) As Boolean

    Dim ds As DataSet
    Dim sSql As String = ""
    Dim blnErr As Boolean
    Dim stkTrans As cls_WMS_StockTransaction
    Dim lstTrans As New List(Of cls_WMS_StockTransaction)
    Dim lngNullID As Long = -1
    Dim wmsFromBin As cls_WMS_ProdWH
    Dim wmsWarehouse As cls_WMS_Warehouse

    Try
      '2018-01-23 Create stock transactions to put back partialy used stock
      sSql = "SELECT PickedQty - UsedQty AS Quantity, ProductID"
      sSql &= " , SerialBatch, GradeID, UseByDate, MfgDate, UOMID "
      sSql &= "FROM FML_BatchCardPartsUsed "
      sSql &= $" WHERE BatchCardID = {typBatchCard.ID} AND PickedQty > UsedQty "

      ds = typConnection.dbcConnector.GetDataSet(sSql)

      ' An empty result means there is nothing to put back, which is success. An Error result is
      ' reported and fails. A False result, meaning rows were found, falls through to build the
      ' transactions.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
        Case TrueFalseErrorType.True
          Return True
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                               typConnection.dbcConnector.GetErrorException,
                                               vbCritical)
          Return False
      End Select

      ' The warehouse is loaded once, outside the loop, because only its WIP bin is used and that
      ' bin is the same for every row.
      wmsWarehouse = clsWarehouse.GetWarehouse(typConnection, typBatchCard.WarehouseID, True, False)

      For iCount = 0 To ds.Tables(0).Rows.Count - 1

        With ds.Tables(0).Rows(iCount)

          ' The destination bin comes from the product-warehouse record looked up with principal
          ' -1, the same value set as PrincipalID on both transactions.
          wmsFromBin = clsProductWarehouse.GetWMS_ProdWH(typBatchCard.WarehouseID, lngNullID, .Item("ProductID"), typConnection)

          ' Each row becomes a pair of transactions. The first takes the excess out of the WIP bin
          ' as a negative quantity, and the second is a clone that adds it to the product's bin.
          ' For example, Quantity 3 gives -3 at the WIP bin and +3 at the product bin.
          stkTrans = New cls_WMS_StockTransaction
          stkTrans.PrincipalID = lngNullID
          stkTrans.WarehouseID = typBatchCard.WarehouseID
          stkTrans.ProductID = .Item("ProductID")
          stkTrans.BinLocationID = wmsWarehouse.WIPBinLocationID
          stkTrans.Serial_Batch = .Item("SerialBatch").ToString
          stkTrans.GradeID = .Item("GradeID")
          stkTrans.Qty = .Item("Quantity") * -1
          stkTrans.TransactionDate = Now
          stkTrans.TransactionType = StockTransType.BATCHCARDCOMPLETION
          stkTrans.ReferenceID = typBatchCard.ID
          stkTrans.UserID = typConnection.chlHandler.UserID
          stkTrans.UOMID = .Item("UOMID")
          stkTrans.TransactionQty = .Item("Quantity") * -1
          stkTrans.DocumentDate = typBatchCard.CompletionDate
          If Not IsDBNull(.Item("UseByDate")) Then stkTrans.UseByDate = .Item("UseByDate")
          If Not IsDBNull(.Item("MfgDate")) Then stkTrans.MfgDate = .Item("MfgDate")
          stkTrans._IsWIPLocation = True

          lstTrans.Add(stkTrans)

          ' On the clone only the quantity signs, the bin and the WIP flag are changed, so both
          ' halves keep the product, batch, grade, dates and reference set above.
          stkTrans = stkTrans.Clone(typConnection)
          stkTrans.Qty *= -1
          stkTrans.TransactionQty *= -1
          stkTrans.BinLocationID = wmsFromBin.BinLocationID
          stkTrans._IsWIPLocation = False

          lstTrans.Add(stkTrans)

        End With
      Next


      ' Each row adds two entries to the list, so this test is False only when the table had no
      ' rows.
      If lstTrans.Count > 0 Then
        'Save stock transactions to table
        sSql = clsStockTransaction.SaveStocktransactions(lstTrans, typConnection)
        ' The transactions are saved first, then stock levels are updated, then quantities are
        ' reset. Each step runs only if the previous one returned True, and the final value of
        ' blnErr is returned.
        blnErr = typConnection.dbcConnector.ExecTransaction(sSql)

        If blnErr Then
          'update the product warehouse stock levels
          blnErr = clsProductWarehouseBatchBin.UpdateStockLevels(lstTrans, typConnection, True, False)
        End If

        If blnErr Then
          'reset all of the quantities for the Batch Card
          sSql = $" UPDATE FML_BatchCardPartsUsed SET PickedQty = UsedQty WHERE BatchCardID = {typBatchCard.ID}{vbNewLine}"
          sSql &= $" UPDATE FML_BatchCardLoadSeq SET SeqPickedQty = SeqUsedQty, FML_BatchCardLoadSeq.Quantity = 0 FROM FML_BatchCardLoadSeq {vbNewLine}"
          sSql &= $" INNER JOIN FML_BatchCardPartsUsed ON FML_BatchCardPartsUsed.ID = FML_BatchCardLoadSeq.BatchCardPartsUsedID {vbNewLine}"
          sSql &= $" WHERE FML_BatchCardPartsUsed.BatchCardID = {typBatchCard.ID}"
          'Run the update
          blnErr = typConnection.dbcConnector.ExecTransaction(sSql)
        End If

      Else

        Return True

      End If


    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex,
                                           vbCritical)
      ' An exception anywhere in the method forces a False return, even if some of the SQL above
      ' has already run.
      blnErr = False
    End Try

    Return blnErr

  End Function

  ''' <summary>
  ''' Auto Issue Consumables
  ''' </summary>
  ''' <param name="typBatchCard">Batchcard object</param>
  ''' <param name="typConnection">Connection object</param>
  ''' <returns>Boolean</returns>
  ''' <remarks></remarks>
  Public Shared Function AutoIssueConsumables(typBatchCard As cls_FML_BatchCard, typConnection As clsConnectionVars) As Boolean

    Dim typBatchPickJob As cls_FML_BatchPickJob
    Dim typPickJobLine As cls_FML_BatchPickJobLine
    Dim iCount As Integer
    Dim int As Integer
    Dim blnAutoIssue As Boolean
    Dim typFormulaLine As cls_FML_FormulaLine
    Dim typProdAltUOM As cls_ProdAltUOM
    Dim sTranslationPack As String

    Try
      ' A single pick job collects one line per auto-issue part. It is saved only when at least
      ' one part was flagged.
      typBatchPickJob = New cls_FML_BatchPickJob

      sTranslationPack = clsParamVar.GetValue(typConnection, "TRANSLATIONS", ReturnTypes.Code, "Packaging", ReturnTypes.Description, False, False)

      For iCount = 0 To typBatchCard.CompletionPartsUsed.Count - 1
        With typBatchCard.CompletionPartsUsed(iCount)
          ' blnAutoIssue is set to True by the first flagged part and is never reset, so it
          ' records whether any part was flagged.
          If typBatchCard.CompletionPartsUsed(iCount)._AutoIssue Then
            blnAutoIssue = True
            'Find the formula line for this product
            typFormulaLine = Nothing
            ' The first formula line whose product matches the part, and whose parent product is
            ' the batch card's product, is used.
            For int = 0 To typBatchCard.Formula.FormulaLines.Count - 1
              With typBatchCard.Formula.FormulaLines(int)
                If .ProductID = typBatchCard.CompletionPartsUsed(iCount).ProductID And _
                   .ParentProductID = typBatchCard.ProductID Then
                  typFormulaLine = typBatchCard.Formula.FormulaLines(int)
                  Exit For
                End If
              End With
            Next
            ' When no formula line matches, the message is both shown and logged. The method then
            ' returns False before any pick job is inserted.
            If typFormulaLine Is Nothing Then
              typConnection.chlHandler.MLMsg_Handler("clsBatchCardPartsUsed_3", vbExclamation, CStr(.ProductID))
              typConnection.chlHandler.LogError(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.chlHandler.GetMLMessage("clsBatchCardPartsUsed_3", CStr(.ProductID)))
              Return False
            End If

            ' The alternate UOM is found from the part's product and UOM. Its conversion quantity
            ' is stored on the formula line and then copied to the pick job line below.
            typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, .ProductID, .UOMID)

            typFormulaLine._SOHConversionQty = typProdAltUOM.ConversionQty

            typPickJobLine = New cls_FML_BatchPickJobLine
            typPickJobLine.LineNumber = 1
            typPickJobLine.ProductID = .ProductID
            typPickJobLine.ProductUOMID = typProdAltUOM.ID
            typPickJobLine.MixName = .MixName
            ' UsedQty fills the quantity, the SOH quantity and the needed quantity. PendingQty
            ' starts at 0, so any positive value found after PopulateBins was set during bin
            ' population.
            typPickJobLine.Quantity = .UsedQty
            typPickJobLine.SOHQuantity = .UsedQty
            typPickJobLine.IsPackaging = typFormulaLine.IsPackaging
            typPickJobLine.IsPrePack = typFormulaLine.IsPrePack
            typPickJobLine.NeededQty = .UsedQty
            typPickJobLine.NeededSOHQty = typPickJobLine.SOHQuantity
            typPickJobLine.PendingQty = 0
            typPickJobLine._UOMConvQty = typFormulaLine._SOHConversionQty
            typPickJobLine._TraceabilityID = typFormulaLine._TraceabilityID
            typPickJobLine._ProductNonInv = typFormulaLine._NonInventory
            'Put the line into the pick job so we can populate with the bins to be issued from
            If Not clsBatchPickJob.PopulateBins(typBatchPickJob, typBatchCard, typPickJobLine, typConnection) Then Return False


            '2017-07-28 Edit issue to work with trace in negative balance
            If typPickJobLine.BatchBinLines.Count = 0 Then
              Dim s1 As String = $"[{typFormulaLine._ProductCode}]{typFormulaLine._ProductDesc}"
              typConnection.chlHandler.MLMsg_Handler("clsBatchCardPartsUsed_4", vbExclamation, s1)
              Return False
            End If

            ' Any shortfall is added onto the last bin line, so the full used quantity is issued
            ' even if this drives that bin negative. For example, with UsedQty 10 and bin lines
            ' totalling 8 with PendingQty 2, the last bin line gains 2 and the lines then total
            ' 10.
            If typPickJobLine.PendingQty > 0 Then
              typPickJobLine.Quantity = .UsedQty
              typPickJobLine.SOHQuantity = .UsedQty
              typPickJobLine.BatchBinLines(typPickJobLine.BatchBinLines.Count - 1).Quantity += typPickJobLine.PendingQty
              typPickJobLine.PendingQty = 0
            End If


            typBatchPickJob.PickJobLines.Add(typPickJobLine)

          End If
        End With
      Next


      ' When no part was flagged, no pick job is written and the method succeeds.
      If Not blnAutoIssue Then
        Return True
      End If


      'Save the new pickjob
      typBatchPickJob.BatchCardID = typBatchCard.ID
      typBatchPickJob.StatusID = clsParamVar.GetID(typConnection, "BATCH_PICK_JOB_STATUS", 2, ReturnTypes.NumField1, False)
      typBatchPickJob.PickDate = Today
      typBatchPickJob.EnteredByID = typConnection.chlHandler.UserID
      typBatchPickJob.EnteredDate = Now
      typBatchPickJob.LastUpdated = Now
      typBatchPickJob.LastUserID = typConnection.chlHandler.UserID
      typBatchPickJob.WarehouseID = typBatchCard.WarehouseID
      typBatchPickJob.PickQty = 0
      typBatchPickJob.OutstandingFlag = 1
      typBatchPickJob._BatchNumber = typBatchCard.BatchNumber

      ' AllocateIssues reads back the FML_BatchCardPartsUsed rows for this pick job's IssueNo, so
      ' it runs only after the insert has succeeded.
      If Not clsBatchPickJob.InsertFML_BatchPickJob(typBatchPickJob, True, True, typConnection, True) Then Return False

      Return AllocateIssues(typBatchCard, typBatchPickJob, typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex,
                                           vbCritical)
      Return False
    End Try


  End Function

  ''' <summary>
  ''' Populates the batch Card parts used and complete lines based off trace allocations  
  ''' </summary>
  ''' <param name="typBatchCard">The Batch Card object</param>
  ''' <param name="typPickJob">The Batch Pick Job object</param>
  ''' <param name="typConnection">The DB Connection Object</param>
  ''' <returns>Boolean</returns>
  ''' <remarks>
  ''' </remarks>
  Private Shared Function AllocateIssues(typBatchCard As cls_FML_BatchCard, typPickJob As cls_FML_BatchPickJob,
                                         typConnection As clsConnectionVars) As Boolean

    Dim sSql As String = ""
    Dim dtvBatchCardPartsUsed As DataView
    Dim typBatchCardPartUsed As cls_FML_BatchCardPartsUsed
    Dim int As Integer
    Dim typTraceCompleteLine As cls_FML_BatchCardCompletePart
    Dim decAllocQty As Decimal
    Dim lstComplinesAdditional As New List(Of cls_FML_BatchCardCompletePart)
    Dim lstBCPusedAdditional As New List(Of cls_FML_BatchCardPartsUsed)

    Try
      'Set the ReadyToLoad flag in the Batch Card Load Sequence
      '2016-01-15 Update the ready to load flag for the requested Issue Number Only
      sSql = "UPDATE FML_BatchCardLoadSeq SET ReadyToLoad = " & YesNoType.Yes & " WHERE BatchCardPartsUsedID IN "
      sSql &= $" (SELECT ID FROM FML_BatchCardPartsUsed WHERE BatchCardID = {typBatchCard.ID} AND IssueNo = {typPickJob.IssueNo})"
      If Not typConnection.dbcConnector.ExecTransaction(sSql) Then Return False

      ' One view is loaded once and then re-filtered for each part. Setting RowFilter replaces the
      ' previous filter rather than combining with it.
      sSql = $"SELECT * FROM FML_BatchCardPartsUsed WHERE BatchCardID = {typBatchCard.ID} AND IssueNo = {typPickJob.IssueNo}"
      dtvBatchCardPartsUsed = typConnection.dbcConnector.GetDataView(sSql)

      If dtvBatchCardPartsUsed Is Nothing OrElse dtvBatchCardPartsUsed.Table Is Nothing Then
        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             vbCritical)
        ' The stored error is cleared after it is reported, so a later error check does not report
        ' it a second time.
        typConnection.dbcConnector.ClearErrorException()
        Return False
      End If

      For iCount = 0 To typBatchCard.CompletionPartsUsed.Count - 1
        With typBatchCard.CompletionPartsUsed(iCount)
          If typBatchCard.CompletionPartsUsed(iCount)._AutoIssue Then
            ' Str2RowFilter formats the mix name for use in a DataView filter. Product and mix
            ' together select this part's trace rows within the issue.
            dtvBatchCardPartsUsed.RowFilter = "ProductID = " & .ProductID & " AND MixName = " & typConnection.dbcConnector.Str2RowFilter(.MixName)
            If dtvBatchCardPartsUsed.Count > 0 Then
              ' The first matching row is copied onto the in-memory part, including its ID.
              ' UsedQty takes that row's whole PickedQty, so everything picked for that trace row
              ' counts as used.
              .GradeID = dtvBatchCardPartsUsed.Item(0).Item("GradeID")
              .IssueNo = typPickJob.IssueNo
              If Not IsDBNull(dtvBatchCardPartsUsed.Item(0).Item("MfgDate")) Then .MfgDate = dtvBatchCardPartsUsed.Item(0).Item("MfgDate")
              If Not IsDBNull(dtvBatchCardPartsUsed.Item(0).Item("UseByDate")) Then .UseByDate = dtvBatchCardPartsUsed.Item(0).Item("UseByDate")
              .SerialBatch = dtvBatchCardPartsUsed.Item(0).Item("SerialBatch").ToString
              .UsedQty = dtvBatchCardPartsUsed.Item(0).Item("PickedQty")
              .ID = dtvBatchCardPartsUsed.Item(0).Item("ID")

              'IF has more the one trace line this is an addtional line which needs to be inserted
              If dtvBatchCardPartsUsed.Count > 1 Then
                For int = 1 To dtvBatchCardPartsUsed.Count - 1
                  typBatchCardPartUsed = Populate_FML_BatchCardPartsUsed(dtvBatchCardPartsUsed, typConnection, int)
                  typBatchCardPartUsed.UsedQty = typBatchCardPartUsed.PickedQty
                  ' PickedQty is zeroed because the later save adds both quantities onto the
                  ' existing row. That row already holds its picked amount, so only the used
                  ' amount should be added to it.
                  typBatchCardPartUsed.PickedQty = 0
                  lstBCPusedAdditional.Add(typBatchCardPartUsed)
                Next
              End If
            End If


          End If
        End With
      Next

      'Need to add some lines here to the used parts
      If lstBCPusedAdditional.Count > 0 Then
        ' The extra parts are appended so that SavePartsUsed saves and sequences them along with
        ' the original parts.
        typBatchCard.CompletionPartsUsed.AddRange(lstBCPusedAdditional)
      End If

      '2016-01-14 Fixed the issue where part were added into the completion lines instead of the last completion line.
      '2018-01-23 Changed for where condition for number of addition parts  to the number of completion lines rather than 0
      For iBatchCompletion As Integer = 0 To typBatchCard.CompletionLines.Length - 1

        lstComplinesAdditional.Clear()

        'Add in additional parts for final output lines if need be
        For int = 0 To typBatchCard.CompletionLines(iBatchCompletion).CompletionParts.Count - 1
          With typBatchCard.CompletionLines(iBatchCompletion).CompletionParts(int)
            If typBatchCard.CompletionLines(iBatchCompletion).CompletionParts(int)._AutoIssue Then
              ' The PickedQty > 0 condition skips trace rows that earlier completion lines have
              ' already used up in this view. The view is only changed in memory here, not in the
              ' database, so the allocation carries across lines.
              dtvBatchCardPartsUsed.RowFilter = "ProductID = " & .ProductID & " AND MixName = " &
                                                typConnection.dbcConnector.Str2RowFilter(.MixName) & " AND PickedQty > 0 "
              If dtvBatchCardPartsUsed.Count > 0 Then
                .GradeID = dtvBatchCardPartsUsed.Item(0).Item("GradeID")
                .IssueNo = typPickJob.IssueNo
                If Not IsDBNull(dtvBatchCardPartsUsed.Item(0).Item("MfgDate")) Then .MfgDate = dtvBatchCardPartsUsed.Item(0).Item("MfgDate")
                If Not IsDBNull(dtvBatchCardPartsUsed.Item(0).Item("UseByDate")) Then .UseByDate = dtvBatchCardPartsUsed.Item(0).Item("UseByDate")
                .SerialBatch = dtvBatchCardPartsUsed.Item(0).Item("SerialBatch").ToString
                .BatchCardPartsUsedID = dtvBatchCardPartsUsed.Item(0).Item("ID")
                ' decAllocQty starts at the part's full quantity. It is then spread over the trace
                ' rows from index 1 onward, while the first row is linked to the existing part.
                decAllocQty = .Quantity

                'IF has more the one trace line this is an addtional line which needs to be inserted
                If dtvBatchCardPartsUsed.Count > 1 Then
                  Dim lstZeroRows As New List(Of DataRow)
                  For iIssueNo As Integer = 1 To dtvBatchCardPartsUsed.Count - 1
                    typTraceCompleteLine = New cls_FML_BatchCardCompletePart
                    typTraceCompleteLine.BatchCompletionID = typBatchCard.CompletionLines(iBatchCompletion).ID
                    typTraceCompleteLine.BatchCardPartsUsedID = dtvBatchCardPartsUsed.Item(iIssueNo).Item("ID")
                    typTraceCompleteLine.GradeID = dtvBatchCardPartsUsed.Item(iIssueNo).Item("GradeID")
                    typTraceCompleteLine.IssueNo = typPickJob.IssueNo
                    If Not IsDBNull(dtvBatchCardPartsUsed.Item(iIssueNo).Item("MfgDate")) _
                    Then typTraceCompleteLine.MfgDate = dtvBatchCardPartsUsed.Item(iIssueNo).Item("MfgDate")
                    If Not IsDBNull(dtvBatchCardPartsUsed.Item(iIssueNo).Item("UseByDate")) _
                    Then typTraceCompleteLine.UseByDate = dtvBatchCardPartsUsed.Item(iIssueNo).Item("UseByDate")
                    typTraceCompleteLine.SerialBatch = dtvBatchCardPartsUsed.Item(iIssueNo).Item("SerialBatch").ToString

                    'If need be add the qty to the split complete part line
                    If decAllocQty > dtvBatchCardPartsUsed.Item(iIssueNo).Item("PickedQty") Then
                      typTraceCompleteLine.Quantity = dtvBatchCardPartsUsed.Item(iIssueNo).Item("PickedQty")
                      decAllocQty -= dtvBatchCardPartsUsed.Item(iIssueNo).Item("PickedQty")
                      ' Used-up rows are zeroed only after the loop. Zeroing them now would drop
                      ' them out of the PickedQty > 0 filter and shift the view's indexes
                      ' mid-loop. The Else branch can also bring a row to 0, but the loop exits
                      ' straight after it.
                      lstZeroRows.Add(dtvBatchCardPartsUsed.Item(iIssueNo).Row)
                    Else
                      typTraceCompleteLine.Quantity = decAllocQty
                      dtvBatchCardPartsUsed.Item(iIssueNo).Item("PickedQty") -= decAllocQty
                      decAllocQty = 0
                    End If

                    lstComplinesAdditional.Add(typTraceCompleteLine)

                    If decAllocQty <= 0 Then Exit For

                  Next
                  For Each drZeroRow As DataRow In lstZeroRows
                    drZeroRow.Item("PickedQty") = 0
                  Next


                Else
                  ' With only one trace row, the part's quantity is replaced by that row's picked
                  ' quantity.
                  .Quantity = dtvBatchCardPartsUsed.Item(0).Item("PickedQty")
                End If
              End If
            End If
          End With
        Next


        'Need to add an additional complete lines here
        If lstComplinesAdditional.Count > 0 Then
          ' The new lines are appended after the inner loop has finished, so they are not
          ' allocated again in this pass.
          typBatchCard.CompletionLines(iBatchCompletion).CompletionParts.AddRange(lstComplinesAdditional)
        End If


      Next


      Return True

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex,
                                           vbCritical)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Generates the SQL insert statement of the Batch Card Parts Used structure
  ''' </summary>
  ''' <param name="typFML_BatchCardPartsUsed">The structure containing the data</param>
  ''' <param name="typConnection">The connection object - used for error handling / messages</param>
  ''' <returns>The string containing the SQL statement to insert data</returns>
  ''' <remarks>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Public Shared Function GetSQL_Insert_FML_BatchCardPartsUsed(ByVal typFML_BatchCardPartsUsed As cls_FML_BatchCardPartsUsed, ByVal typConnection As clsConnectionVars) As String

    Dim sSQL As String = ""

    Try

      'Do insert statement
      With typFML_BatchCardPartsUsed
        sSQL = " INSERT INTO [FML_BatchCardPartsUsed] "
        sSQL &= " ( "
        sSQL &= "  [ProductID] "
        sSQL &= ", [SerialBatch] "
        sSQL &= ", [GradeID] "
        sSQL &= ", [UOMID] "
        sSQL &= ", [UseByDate] "
        sSQL &= ", [MfgDate] "
        sSQL &= ", [BatchCardID] "
        sSQL &= ", [UsedQty] "
        sSQL &= ", [PickedQty] "
        sSQL &= ", [MixName] "
        sSQL &= ", [IssueNo] "
        sSQL &= " ) "
        sSQL &= " VALUES "
        sSQL &= " ( "
        sSQL &= "  " & .ProductID
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
        sSQL &= ", " & .GradeID
        sSQL &= ", " & .UOMID
        sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
        sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
        sSQL &= ", " & .BatchCardID
        sSQL &= ", " & .UsedQty
        sSQL &= ", " & .PickedQty
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.MixName)
        sSQL &= ", " & .IssueNo
        sSQL &= " ) "
      End With

    Catch ex As Exception
      ' On an exception the returned text is a LogCriticalError call, so a caller that executes it
      ' records the failure instead of running a half-built statement.
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex,
                                           vbCritical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Generates the SQL update statement of the Batch Card Parts Used structure
  ''' </summary>
  ''' <param name="typFML_BatchCardPartsUsed">The structure containing the data</param>
  ''' <param name="typConnection">The connection object - used for error handling / messages</param>
  ''' <returns>The string containing the SQL statement to update data</returns>
  ''' <remarks>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Public Shared Function GetSQL_Update_FML_BatchCardPartsUsed(ByVal typFML_BatchCardPartsUsed As cls_FML_BatchCardPartsUsed, ByVal typConnection As clsConnectionVars) As String

    Dim sSQL As String = ""

    Try

      'Do update statement
      With typFML_BatchCardPartsUsed
        sSQL = " UPDATE [FML_BatchCardPartsUsed] "
        sSQL &= " SET "
        ' Quantities are added to the stored values rather than replacing them. For example, a row
        ' with used 5 and picked 8, saved with UsedQty 2 and PickedQty 0, becomes used 7 and
        ' picked 8. Saving the same object twice adds the amounts twice.
        sSQL &= "  [UsedQty] = [UsedQty] + " & .UsedQty
        sSQL &= ", [PickedQty] = [PickedQty] + " & .PickedQty
        sSQL &= " WHERE "
        sSQL &= "    ProductID = " & .ProductID
        sSQL &= "    AND SerialBatch = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
        sSQL &= "    AND GradeID = " & .GradeID
        sSQL &= "    AND BatchCardID =" & .BatchCardID
        ' A date whose year is 1 is the DateTime default, left when the column was NULL, so it is
        ' matched with IS NULL. Any other date is matched exactly.
        If .UseByDate.Year > 1 Then sSQL &= "    AND UseByDate = " & typConnection.dbcConnector.Date2SQL(.UseByDate) Else sSQL &= "    AND UseByDate IS NULL "
        If .MfgDate.Year > 1 Then sSQL &= "    AND MfgDate = " & typConnection.dbcConnector.Date2SQL(.MfgDate) Else sSQL &= "    AND MfgDate IS NULL "
        sSQL &= "    AND MixName = " & typConnection.dbcConnector.Str2SQL(.MixName)
        sSQL &= "    AND IssueNo = " & .IssueNo
      End With

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex,
                                           vbCritical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Build SQL statement to get the Batch Card Parts Used Information
  ''' </summary>
  ''' <param name="typConnection">The connection object</param>
  ''' <param name="sCondition">Where Condition</param>
  ''' <returns>SQL Command</returns>
  ''' <remarks></remarks>
  Public Shared Function GetSQL_FML_BatchCardPartsUsed(ByVal typConnection As clsConnectionVars,
    Optional ByVal sCondition As String = "") As String

    Dim sSQL As String = ""

    Try
      sSQL = " SELECT "
      sSQL &= "  [ID] "
      sSQL &= ", [ProductID] "
      sSQL &= ", [SerialBatch] "
      sSQL &= ", [GradeID] "
      sSQL &= ", [UOMID] "
      sSQL &= ", [UseByDate] "
      sSQL &= ", [MfgDate] "
      sSQL &= ", [BatchCardID] "
      sSQL &= ", [MixName] "
      sSQL &= ", [UsedQty] "
      sSQL &= ", [PickedQty] "
      sSQL &= ", [IssueNo] "
      ' AvailQty is the amount still unused. For example, picked 10 and used 7 give an AvailQty of
      ' 3.
      sSQL &= ", [PickedQty] - [UsedQty] AS [AvailQty] "
      sSQL &= " FROM [FML_BatchCardPartsUsed] "
      ' The condition is appended as given, so it must begin with a space and its own WHERE
      ' keyword.
      sSQL &= sCondition

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex,
                                           vbCritical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Build SQL statement to insert or update the Batch Card Parts Used Information
  ''' </summary>
  ''' <param name="typBatchCardPartsUsed">Batch Card Parts Used Information</param>
  ''' <param name="typConnection">The connection object</param>
  ''' <returns>SQL Command</returns>
  ''' <remarks></remarks>
  Public Shared Function GetSQL_SaveBatchCardPartsUsed(ByVal typBatchCardPartsUsed As cls_FML_BatchCardPartsUsed,
                                                       ByVal typConnection As clsConnectionVars) As String

    Dim sSQL As String = ""

    Try
      'Check to see if row for update in database
      With typBatchCardPartsUsed
        ' The EXISTS test uses the same key as the UPDATE's WHERE clause, so the update touches
        ' exactly the rows found here and the insert runs only when there are none. The in-memory
        ' ID plays no part in choosing between them.
        sSQL = "IF EXISTS(SELECT ID FROM FML_BatchCardPartsUsed WHERE "
        sSQL &= " ProductID = " & .ProductID
        sSQL &= " AND SerialBatch = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
        sSQL &= " AND GradeID = " & .GradeID
        sSQL &= "  AND BatchCardID =" & .BatchCardID
        If .UseByDate.Year > 1 Then sSQL &= "   AND UseByDate = " & typConnection.dbcConnector.Date2SQL(.UseByDate) Else sSQL &= "   AND UseByDate IS NULL "
        If .MfgDate.Year > 1 Then sSQL &= "   AND MfgDate = " & typConnection.dbcConnector.Date2SQL(.MfgDate) Else sSQL &= "   AND MfgDate IS NULL "
        sSQL &= " AND MixName = " & typConnection.dbcConnector.Str2SQL(.MixName)
        sSQL &= " AND IssueNo = " & .IssueNo
        sSQL &= ")"
      End With

      ' The check and the write form a single batch, so one ExecTransaction call runs both.
      sSQL &= " BEGIN " & vbNewLine
      sSQL &= GetSQL_Update_FML_BatchCardPartsUsed(typBatchCardPartsUsed, typConnection) & vbNewLine
      sSQL &= " END " & vbNewLine

      sSQL &= " ELSE " & vbNewLine
      sSQL &= " BEGIN " & vbNewLine
      sSQL &= GetSQL_Insert_FML_BatchCardPartsUsed(typBatchCardPartsUsed, typConnection) & vbNewLine
      sSQL &= " END " & vbNewLine

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex,
                                           vbCritical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Builds three DELETEs for a batch card's empty rows. The first two remove load sequence rows
  ''' whose part has PickedQty 0 or whose own SeqPickedQty is 0. The third removes the parts with
  ''' PickedQty 0, after the load sequence rows that refer to them are gone.
  ''' </summary>
  Public Shared Function GetSQL_DeleteBlankLines(ByVal lBatchCardID As Long,
                                                 ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""

    Try

      'DELETE ANY Load sequence Information 
      sSQL = "DELETE FML_BatchCardLoadSeq FROM FML_BatchCardLoadSeq "
      sSQL &= " INNER JOIN FML_BatchCardPartsUsed ON FML_BatchCardPartsUsed.ID = FML_BatchCardLoadSeq.BatchCardPartsUsedID "
      sSQL &= " WHERE FML_BatchCardPartsUsed.BatchCardID = " & lBatchCardID
      sSQL &= " AND FML_BatchCardPartsUsed.PickedQty = 0 " & vbNewLine & vbNewLine

      sSQL &= "DELETE FML_BatchCardLoadSeq FROM FML_BatchCardLoadSeq "
      sSQL &= " INNER JOIN FML_BatchCardPartsUsed ON FML_BatchCardPartsUsed.ID = FML_BatchCardLoadSeq.BatchCardPartsUsedID "
      sSQL &= " WHERE FML_BatchCardPartsUsed.BatchCardID = " & lBatchCardID
      sSQL &= " AND FML_BatchCardLoadSeq.SeqPickedQty = 0 " & vbNewLine & vbNewLine

      sSQL &= "DELETE FROM FML_BatchCardPartsUsed "
      sSQL &= " WHERE BatchCardID = " & lBatchCardID
      sSQL &= " AND PickedQty = 0 " & vbNewLine

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex,
                                           vbCritical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Generate the SQL to update the Stock used in each batch card line
  ''' </summary>
  ''' <param name="lBatchCardID">The Batch Card ID to Update</param>
  ''' <param name="typConnection">The connection object</param>
  ''' <returns>The SQL Statement for updating completed amounts to batch card lines</returns>
  ''' <remarks>
  ''' </remarks>
  Public Shared Function GetSQL_UpdateBatchCardLines(ByVal lBatchCardID As Long,
                                                    ByVal typConnection As clsConnectionVars) As String


    Dim sSQL As String = ""

    Try
      ' Sets SOHStdQtyCompleted on each FML_BatchCardLine row whose product and mix match, using
      ' the total UsedQty across all of this card's issues, batches and grades. For example, rows
      ' used at 3 and 4 give 7. Lines with no matching parts are left unchanged because of the
      ' inner join.
      sSQL = " UPDATE FML_BatchCardLine SET SOHStdQtyCompleted = Lines.UsedQty "
      sSQL &= "FROM FML_BatchCardLine "
      sSQL &= "INNER JOIN ("
      sSQL &= " SELECT SUM(UsedQty) AS UsedQty"
      sSQL &= "   , ProductID"
      sSQL &= "   , MixName "
      sSQL &= " FROM FML_BatchCardPartsUsed "
      sSQL &= " WHERE BatchCardID =" & lBatchCardID
      sSQL &= " GROUP BY ProductID, MixName "
      sSQL &= ") AS Lines ON Lines.ProductID = FML_BatchCardLine.ProductID AND Lines.MixName = FML_BatchCardLine.MixName "

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex,
                                           vbCritical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Get Batch Card Parts Used Information
  ''' </summary>
  ''' <param name="lBatchCardID">Batch Card ID</param>
  ''' <param name="typConnection">The connection object</param>
  ''' <returns>Information as a DataSet</returns>
  ''' <remarks></remarks>
  Public Shared Function GetFML_BatchCardPartsUsed(ByVal lBatchCardID As Long,
                                                ByVal typConnection As clsConnectionVars) As DataSet

    Dim sSQL As String = ""

    Try
      Dim ds As DataSet

      sSQL = GetSQL_FML_BatchCardPartsUsed(typConnection, " WHERE BatchCardID = " & lBatchCardID)
      ds = typConnection.dbcConnector.GetDataSet(sSQL)

      ' Only an Error result is reported. An empty DataSet is still returned, so callers must
      ' check for empty themselves. Nothing is returned only after an exception.
      If typConnection.dbcConnector.DatasetIsEmpty(ds) = TrueFalseErrorType.Error Then
        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             vbCritical)
        typConnection.dbcConnector.ClearErrorException()
      End If

      Return ds

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex,
                                           vbCritical)
    End Try

    Return Nothing

  End Function

  ''' <summary>
  ''' Get Batch Card Part Used
  ''' </summary>
  ''' <param name="lPartID">Part ID</param>
  ''' <param name="typConnection">The connection object</param>
  ''' <returns>The Batch Card Part Used structure</returns>
  ''' <remarks></remarks>
  Public Shared Function GetFML_BatchCardPart(ByVal lPartID As Long,
                                                ByVal typConnection As clsConnectionVars) As cls_FML_BatchCardPartsUsed

    Dim typFML_BatchCardPartsUsed As New cls_FML_BatchCardPartsUsed

    Try
      Dim sSQL As String = ""
      Dim ds As DataSet
      Dim dtv As New DataView

      sSQL = GetSQL_FML_BatchCardPartsUsed(typConnection, " WHERE ID = " & lPartID)
      ds = typConnection.dbcConnector.GetDataSet(sSQL)

      ' On an error the view stays a new DataView with no table, which
      ' Populate_FML_BatchCardPartsUsed reports before returning an unfilled object. An empty
      ' result gives a view over an empty table, which returns an unfilled object without any
      ' message.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
        Case TrueFalseErrorType.Error
        Case Else
          dtv = New DataView(ds.Tables(0))
      End Select

      typFML_BatchCardPartsUsed = Populate_FML_BatchCardPartsUsed(dtv, typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex,
                                           vbCritical)
    End Try

    Return typFML_BatchCardPartsUsed
  End Function

  ''' <summary>
  ''' Identify if there is a Partial Used line in the Batch Card Parts Used table and populate the PartsUsed object
  ''' otherwise leave the ID = 0.
  ''' </summary>
  ''' <param name="typPartsUsed">The Parts Used Object</param>
  ''' <param name="typConnection">The connection object</param>
  ''' <returns>True if the ID was found</returns>
  Public Shared Function PopulateBatchCardPartID(ByVal typPartsUsed As cls_FML_BatchCardPartsUsed,
                                                 ByVal typConnection As clsConnectionVars) As Boolean
    Try
      Dim sSql As String = ""
      Dim ds As DataSet

      With typPartsUsed
        ' The lookup uses the same key fields as GetSQL_SaveBatchCardPartsUsed, so it finds the
        ' row that statement has just updated or inserted.
        sSql = "SELECT ID FROM FML_BatchCardPartsUsed WHERE "
        sSql &= " ProductID = " & .ProductID
        sSql &= " AND SerialBatch = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
        sSql &= " AND GradeID = " & .GradeID
        sSql &= "  AND BatchCardID =" & .BatchCardID
        If .UseByDate.Year > 1 Then sSql &= "   AND UseByDate = " & typConnection.dbcConnector.Date2SQL(.UseByDate) Else sSql &= "   AND UseByDate IS NULL "
        If .MfgDate.Year > 1 Then sSql &= "   AND MfgDate = " & typConnection.dbcConnector.Date2SQL(.MfgDate) Else sSql &= "   AND MfgDate IS NULL "
        sSql &= " AND MixName = " & typConnection.dbcConnector.Str2SQL(.MixName)
        sSql &= " AND IssueNo = " & .IssueNo
      End With
      ds = typConnection.dbcConnector.GetDataSet(sSql)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                               typConnection.dbcConnector.GetErrorException,
                                               vbCritical)
          Return False
        Case TrueFalseErrorType.True
          Return False
        Case TrueFalseErrorType.False
          ' When several rows match, the first row's ID is taken. The ID is set only in this
          ' branch, so any other result leaves it unchanged.
          typPartsUsed.ID = ds.Tables(0).Rows(0).Item("ID")
          Return True
      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex,
                                           vbCritical)
    End Try

    Return False
  End Function

#End Region

End Class
