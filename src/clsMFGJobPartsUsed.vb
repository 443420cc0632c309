' Builds the SQL for job parts-used rows and posts the stock movements those rows imply when a
' manufacturing job is saved or completed. SaveJobPartsUsed is the entry point. It upserts each
' completion part through GetSQL_SavePartsUsed. AutoPickExtraNeeded then issues stock for any gap
' between used and picked quantities. When the whole job quantity is complete, PutBackExcess
' returns over-picked stock from the WIP bin to the product's default bin. AutoPickExtraNeeded
' asks fncGetBin for a source bin one pass at a time, and the two share the pick quantity, the
' chosen bin and cached bin ranges and bin stock through class fields. Errors go to the handler
' and come back as an empty string, a blank object or False rather than as an exception.
Imports ICS.Connector
Imports DBConnector

''' <summary>
''' The bin-search fields below are working state for AutoPickExtraNeeded and fncGetBin, and they
''' are overwritten for every part processed.
''' </summary>
Public Class clsMFGJobPartsUsed

    ''' <summary>
    ''' Quantity to post in the current pass. AutoPickExtraNeeded sets it before calling fncGetBin,
    ''' which may lower it to what the chosen bin holds, and the caller then posts exactly this
    ''' amount.
    ''' </summary>
    Private _dPickQty As Decimal = 0
    ''' <summary>
    ''' Bin chosen for the current pass. It is replaced by the product's default bin when the search
    ''' gives nothing usable.
    ''' </summary>
    Private _lBinLocationID As Long = 0
    ''' <summary>
    ''' Bin code ranges to search, in ranking order, with columns BinFr, BinTo, Ranking and SRC. SRC
    ''' records where the range came from: WC, GEN, DFT or ZZZ.
    ''' </summary>
    Private _dtsBinsPriority As DataSet
    ''' <summary>
    ''' Batch-bin rows found inside those ranges, with ID, BinLocationID, AvailQty (stock on hand
    ''' minus reserved), BinFr and SRC.
    ''' </summary>
    Private _dtsBinsQty As DataSet
    ''' <summary>
    ''' Cursor into _dtsBinsQty. AutoPickExtraNeeded sets it to -1 for each part, and any value of
    ''' zero or below makes fncGetBin rebuild both datasets.
    ''' </summary>
    Private _iBinCount As Integer = 0
    ''' <summary>
    ''' Running total of available quantity across the listed batch bins. The cursor walk in
    ''' fncGetBin swaps cached figures for live ones as it goes.
    ''' </summary>
    Private _dTotQtyInBins As Decimal = 0
    ''' <summary>
    ''' Part of the available total that lies in bins from work-centre ranges.
    ''' </summary>
    Private _dTotQtyInWCBins As Decimal = 0

    'Handler library variables
    Private _chlHandler As CentralHandlerLibrary.Handler
    Private _dbcConnector As DBConnector.iDatabaseInterface
    Private _prmParam As New ManageParameters.clsManageParameters
    Private _mlpProcessor As Multilingual.Processor
    Private _typConnectionVars As clsConnectionVars

    ''' <summary>
    ''' Takes the shared services from the connection object, so the New instance given to _prmParam
    ''' above is replaced here.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        _typConnectionVars = typConnection
        _chlHandler = typConnection.chlHandler
        _dbcConnector = typConnection.dbcConnector
        _prmParam = typConnection.prmParameters
        _mlpProcessor = typConnection.mlpProcessor
    End Sub

    ''' <summary>
    ''' Populate the PartsUsed structure object with data passed in.
    ''' </summary>
    ''' <param name="dtvView">The dataview containing the data to add to the structure
    ''' object.  This dataview should be created by the SELECT functions below 
    ''' (clsMFGJobPartsUsed::GetSQL_MFG_JobPartsUsed and clsMFGJobPartsUsed::GetJobPartsUsed).</param>
    ''' <param name="lRow">An optional parameter (defaults to zero) indicating the row of the 
    ''' data to process.</param>
    ''' <returns>A structure object containing the data passed in.</returns>
    Public Function Populate_MFG_JobPartsUsed(ByVal dtvView As DataView, Optional ByVal lRow As Long = 0) As cls_MFG_JobPartsUsed

        Dim typMFG_JobPartsUsed As New cls_MFG_JobPartsUsed
        Dim typProduct As New cls_Product

        Try

            ' A missing view or table is reported with whatever error the connector last stored,
            ' and a blank object is returned.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return typMFG_JobPartsUsed
            End If

            ' A row index at or past the end returns the blank object without reporting an error.
            If dtvView.Count <= lRow Then Return typMFG_JobPartsUsed
            Dim drwView As DataRowView = dtvView.Item(CInt(lRow))

            'Get the values and convert where necessary
            typMFG_JobPartsUsed.ID = drwView.Item("ID")
            typMFG_JobPartsUsed.JobID = drwView.Item("JobID")
            typMFG_JobPartsUsed.ProductID = drwView.Item("ProductID")
            typMFG_JobPartsUsed.UOMID = drwView.Item("UOMID")
            typMFG_JobPartsUsed.SerialBatch = drwView.Item("SerialBatch").ToString
            typMFG_JobPartsUsed.GradeID = drwView.Item("GradeID")
            ' Null dates keep the DateTime default, whose year is 1. The update and save builders
            ' treat year 1 as no date and match NULL for it.
            If Not IsDBNull(drwView.Item("UseByDate")) Then typMFG_JobPartsUsed.UseByDate = drwView.Item("UseByDate")
            If Not IsDBNull(drwView.Item("MfgDate")) Then typMFG_JobPartsUsed.MfgDate = drwView.Item("MfgDate")
            typMFG_JobPartsUsed.PickedQty = drwView.Item("PickedQty")
            typMFG_JobPartsUsed.UsedQty = drwView.Item("UsedQty")
            ' WorkCentreID is optional, so views from other queries still populate, and the field
            ' keeps its default when the column is absent. ToTable copies the view into a new
            ' table just to read its columns.
            If dtvView.ToTable.Columns.Contains("WorkCentreID") Then
                typMFG_JobPartsUsed.WorkCentreID = drwView.Item("WorkCentreID")
            End If
            ' When the view has no _NonInventoryItem column, the product is loaded to read the
            ' flag, which costs one lookup per row. Both posting methods use this flag to skip
            ' non-stock items.
            If Not dtvView.ToTable.Columns.Contains("_NonInventoryItem") Then
                typProduct = clsProduct.GetProduct(_typConnectionVars, typMFG_JobPartsUsed.ProductID, False, True)
                typMFG_JobPartsUsed._NonInventoryItem = typProduct.NonInventoryItem
            Else
                typMFG_JobPartsUsed._NonInventoryItem = drwView.Item("_NonInventoryItem")
            End If

        Catch objException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMFG_JobPartsUsed

    End Function

    ''' <summary>
    ''' Build the INSERT statement for the MFG_JobPartsUsed table.
    ''' </summary>
    ''' <returns>A String containing the INSERT statement.</returns>
    Public Function GetSQL_Insert_MFG_JobPartsUsed(ByVal typMFG_JobPartsUsed As cls_MFG_JobPartsUsed) As String
        Dim typMFGJobPartsUsed As cls_MFG_JobPartsUsed
        Dim strSQL As String = ""

        Try
            typMFGJobPartsUsed = typMFG_JobPartsUsed

            ' Builds a single-row INSERT. ID is not in the column list, so this statement does not
            ' set it.
            strSQL = " INSERT INTO [MFG_JobPartsUsed] "
            strSQL &= " ( "

            strSQL &= "  [JobID] "
            strSQL &= ", [ProductID] "
            strSQL &= ", [UOMID] "
            strSQL &= ", [SerialBatch] "
            strSQL &= ", [GradeID] "
            strSQL &= ", [UseByDate] "
            strSQL &= ", [MfgDate] "
            strSQL &= ", [PickedQty] "
            strSQL &= ", [UsedQty] "
            strSQL &= ", [WorkCentreID] "

            strSQL &= " ) "
            strSQL &= " VALUES "
            strSQL &= " ( "

            ' Numeric IDs are written unquoted, while text and dates go through the connector's
            ' Str2SQL and Date2SQL helpers.
            strSQL &= "  " & typMFGJobPartsUsed.JobID
            strSQL &= ", " & typMFGJobPartsUsed.ProductID
            strSQL &= ", " & typMFGJobPartsUsed.UOMID
            strSQL &= ", " & _dbcConnector.Str2SQL(typMFGJobPartsUsed.SerialBatch)
            strSQL &= ", " & typMFGJobPartsUsed.GradeID
            strSQL &= ", " & _dbcConnector.Date2SQL(typMFGJobPartsUsed.UseByDate)
            strSQL &= ", " & _dbcConnector.Date2SQL(typMFGJobPartsUsed.MfgDate)
            ' Quantities use the invariant culture so the decimal separator is a point under any
            ' regional setting; 2.5 is written as "2.5", never "2,5".
            strSQL &= ", " & typMFGJobPartsUsed.PickedQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL &= ", " & typMFGJobPartsUsed.UsedQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' WorkCentreID is written as it stands, so a part with no work centre stores 0.
            strSQL &= ", " & typMFGJobPartsUsed.WorkCentreID

            strSQL &= " ) "


        Catch objException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Build the UPDATE statements for the MFG_JobPartsUsed table.
    ''' Only fields that can be changed are used here.
    ''' </summary>
    ''' <returns>A String containing the UPDATE statements.</returns>
    Public Function GetSQL_Update_MFG_JobPartsUsed(ByVal typMFG_JobPartsUsed As cls_MFG_JobPartsUsed) As String
        Dim typMFGJobPartsUsed As cls_MFG_JobPartsUsed
        Dim strSQL As String = ""

        Try
            typMFGJobPartsUsed = typMFG_JobPartsUsed

            strSQL = " UPDATE [MFG_JobPartsUsed] "
            strSQL &= " SET "
            ' Quantities are added to the stored values, not assigned, so the incoming object
            ' carries increments. A row holding PickedQty 5 that is updated with PickedQty 2 ends
            ' at 7.
            strSQL &= "  [PickedQty] = [PickedQty] + " & typMFGJobPartsUsed.PickedQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL &= ", [UsedQty] = [UsedQty] + " & typMFGJobPartsUsed.UsedQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL &= " WHERE "
            ' The row is found by the same six-field key that GetSQL_SavePartsUsed tests, so the
            ' UPDATE reaches the row whose existence was checked.
            strSQL &= "   ProductID = " & typMFGJobPartsUsed.ProductID
            strSQL &= "   AND SerialBatch = " & _dbcConnector.Str2SQL(typMFGJobPartsUsed.SerialBatch)
            strSQL &= "   AND GradeID = " & typMFGJobPartsUsed.GradeID
            strSQL &= "   AND JobID =" & typMFGJobPartsUsed.JobID
            ' A year of 1 is the DateTime default left by Populate_MFG_JobPartsUsed for a null
            ' date. It is matched with IS NULL because an equality test never matches a NULL
            ' column.
            If typMFGJobPartsUsed.UseByDate.Year > 1 Then
                strSQL &= "   AND UseByDate = " & _dbcConnector.Date2SQL(typMFGJobPartsUsed.UseByDate)
            Else
                strSQL &= "   AND UseByDate IS NULL "
            End If
            If typMFGJobPartsUsed.MfgDate.Year > 1 Then
                strSQL &= "   AND MfgDate = " & _dbcConnector.Date2SQL(typMFGJobPartsUsed.MfgDate)
            Else
                strSQL &= "   AND MfgDate IS NULL "
            End If


        Catch objException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Updates the job parts used field.  It will create a new entry if none already exists.
    ''' </summary>
    ''' <param name="typPartsUsed">The part used that we want to save.</param>
    ''' <returns>A String containing the update/insert statement.</returns>
    Public Function GetSQL_SavePartsUsed(ByVal typPartsUsed As cls_MFG_JobPartsUsed) As String
        Dim strSQL As String = ""

        Try
            With typPartsUsed
                ' Produces one T-SQL batch. IF EXISTS on the matching key runs the UPDATE, which
                ' adds the quantities; otherwise the INSERT runs, which starts the row from them.
                strSQL = "IF EXISTS(SELECT ID FROM MFG_JobPartsUsed WHERE "
                strSQL &= " ProductID = " & .ProductID
                strSQL &= " AND SerialBatch = " & _dbcConnector.Str2SQL(.SerialBatch)
                strSQL &= " AND GradeID = " & .GradeID
                strSQL &= "  AND JobID =" & .JobID
                ' These WHERE terms must stay identical to those in
                ' GetSQL_Update_MFG_JobPartsUsed, or the EXISTS test and the UPDATE could pick
                ' different rows.
                If .UseByDate.Year > 1 Then
                    strSQL &= "   AND UseByDate = " & _dbcConnector.Date2SQL(.UseByDate)
                Else
                    strSQL &= "   AND UseByDate IS NULL "
                End If
                If .MfgDate.Year > 1 Then
                    strSQL &= "   AND MfgDate = " & _dbcConnector.Date2SQL(.MfgDate)
                Else
                    strSQL &= "   AND MfgDate IS NULL "
                End If
                strSQL &= ")"
            End With
            ' The UPDATE and INSERT are wrapped in BEGIN and END blocks, each on its own lines, so
            ' every branch holds exactly one statement.
            strSQL &= " BEGIN " & vbNewLine & GetSQL_Update_MFG_JobPartsUsed(typPartsUsed) & vbNewLine & " END " & vbNewLine
            strSQL &= " ELSE " & vbNewLine & " BEGIN " & vbNewLine & GetSQL_Insert_MFG_JobPartsUsed(typPartsUsed) & vbNewLine & " END " & vbNewLine

        Catch objException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Build the DELETE statement for the MFG_JobPartsUsed table.
    ''' </summary>
    ''' <returns>A String containing the DELETE statement.</returns>
    Public Function GetSQL_Delete_MFG_JobPartsUsed(ByVal typMFG_JobPartsUsed As cls_MFG_JobPartsUsed) As String
        Dim strSQL As String = ""
        Try

            ' Deletes by the ID column alone, so the object must carry the ID, as
            ' Populate_MFG_JobPartsUsed sets it.
            strSQL = " DELETE [MFG_JobPartsUsed] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typMFG_JobPartsUsed.ID

        Catch objException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Build the SELECT statement for the MFG_JobPartsUsed table.
    ''' </summary>
    ''' <returns>A String containing the SELECT statement.</returns>
    Public Function GetSQL_MFG_JobPartsUsed(Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try

            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [JobID] "
            strSQL &= ", [ProductID] "
            strSQL &= ", [UOMID] "
            strSQL &= ", [SerialBatch] "
            strSQL &= ", [GradeID] "
            strSQL &= ", [UseByDate] "
            strSQL &= ", [MfgDate] "
            strSQL &= ", [PickedQty] "
            strSQL &= ", [UsedQty] "
            strSQL &= ", [WorkCentreID] "
            strSQL &= " FROM [MFG_JobPartsUsed] "
            ' sCondition is appended verbatim with no separator, so it must begin with a space and
            ' its own keyword, as in " WHERE JobID = 12".
            strSQL &= sCondition

        Catch objException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Retrieve the job parts used for the provided job.
    ''' </summary>
    ''' <param name="lJobID">The ID of the job for which we're retrieving job parts.</param>
    ''' <returns>A dataset containing the job parts used for the provided ID.</returns>
    Public Function GetJobPartsUsed(ByVal lJobID As Long) As DataSet
        Dim dstJobPartsUsed As New DataSet
        Try

            Dim strSQL As String = ""
            ' The job ID is a Long, so it is concatenated unquoted into the condition.
            strSQL = GetSQL_MFG_JobPartsUsed(" WHERE JobID = " & lJobID)
            dstJobPartsUsed = _dbcConnector.GetDataSet(strSQL)
            ' Only the Error outcome is reported, and an empty result comes back as an empty
            ' dataset. The stored error is cleared after reporting so a later check does not
            ' report it again.
            If _dbcConnector.DatasetIsEmpty(dstJobPartsUsed) = DBConnector.TrueFalseErrorType.Error Then
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                _dbcConnector.ClearErrorException()
            End If

        Catch objException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return dstJobPartsUsed
    End Function

    ''' <summary>
    ''' Saves the job's completion parts, then posts stock for shortfalls and, on full completion,
    ''' returns the excess. It returns True only when every step it ran succeeded.
    ''' </summary>
    Public Function SaveJobPartsUsed(ByVal typMFGJob As cls_MFG_Job, ByVal bIsComplete As Boolean, bAllowNegative As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean
        Dim strSQL As String = ""

        Try
            ' Reset here and again in AutoPickExtraNeeded, which may set it True to leave out WIP
            ' postings.
            typMFGJob._bSkipWIPBin = False
            ' With no parts to save, the result starts True so the shortfall and put-back steps
            ' still run for rows saved earlier.
            If typMFGJob.CompletionPartsUsed.Count = 0 Then
                bResult = True
            End If
            For iLoop As Integer = 0 To typMFGJob.CompletionPartsUsed.Count - 1
                ' Each part is stamped with this job's ID before its SQL is built, since JobID is
                ' part of the match key.
                typMFGJob.CompletionPartsUsed(iLoop).JobID = typMFGJob.ID
                strSQL = GetSQL_SavePartsUsed(typMFGJob.CompletionPartsUsed(iLoop))
                ' Each part runs in its own ExecTransaction call. The first failure returns False,
                ' and parts executed before it are not undone here.
                bResult = _dbcConnector.ExecTransaction(strSQL)
                If bResult = False Then
                    Return False
                End If
            Next
            If bResult Then
                bResult = AutoPickExtraNeeded(typMFGJob, bAllowNegative, typConnection, bIsComplete)
            End If
            ' Excess is put back only when the job is being completed and CompletedQuantity equals
            ' Quantity. A partial completion keeps over-picked quantities on the rows for a later
            ' completion.
            If bResult And bIsComplete And typMFGJob.CompletedQuantity = typMFGJob.Quantity Then
                bResult = PutBackExcess(typMFGJob, typConnection)
            End If
            Return bResult
        Catch objException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Posts stock movements for rows whose picked quantity differs from their used quantity. For a
    ''' shortfall it takes stock from bins chosen by fncGetBin and, unless WIP is skipped, books the
    ''' same quantity into the warehouse's WIP bin. A row with negative UsedQty is posted once, in
    ''' the opposite direction. It returns True when there is nothing to post.
    ''' </summary>
    Private Function AutoPickExtraNeeded(ByVal typMfgJob As cls_MFG_Job, bAllowNegative As Boolean, ByVal typConnection As clsConnectionVars, bIsComplete As Boolean) As Boolean
        Dim bResult As Boolean
        Dim strSQL As String = ""
        Dim dsJobParts As DataSet
        Dim DrvJobParts As DataView
        Dim typStockTransactions As New List(Of cls_WMS_StockTransaction)

        Try
            Dim typStockTransaction As cls_WMS_StockTransaction
            Dim iRowLoop As Integer
            Dim childID As Long = -1
            Dim typJobPartUsed As cls_MFG_JobPartsUsed
            Dim typOrgWh As cls_WMS_Warehouse
            Dim dPickQty As Decimal = 0
            Dim lWorkCentreID As Long = 0
            Dim iMissing As Integer = 0
            Dim defVar As New clsDefaultValueVar(typConnection, "MFG_JOB")
            Dim bDoWIP As Boolean = False
            ' The MFG_JOB default SKIP_WIP_BIN_TRANSACTION is compared with the Yes ID. When they
            ' match and the job is being completed, the WIP leg is dropped if no part row for the
            ' job has a non-zero PickedQty.
            If Val(defVar.GetValue("SKIP_WIP_BIN_TRANSACTION", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then bDoWIP = True
            typMfgJob._bSkipWIPBin = False
            If bDoWIP Then
                If bIsComplete Then
                    ' A count of 0 rows with PickedQty <> 0 means nothing was picked for this job
                    ' before completion, which is the case that sets _bSkipWIPBin.
                    strSQL = "SELECT isnull(COUNT(ID),0) FROM MFG_JobPartsUsed WHERE JobID = " & typMfgJob.ID & " AND " & " PickedQty <> 0"
                    dsJobParts = _dbcConnector.GetDataSet(strSQL)
                    If _dbcConnector.DatasetIsEmpty(dsJobParts) = False Then
                        If dsJobParts.Tables(0).Rows(0).Item(0) = 0 Then
                            typMfgJob._bSkipWIPBin = True
                        End If
                    End If
                End If
            End If

            ' Rows with any difference are read, but an over-picked row with non-negative UsedQty
            ' gets a negative pick quantity, so the loop below posts nothing for it.
            strSQL = GetSQL_MFG_JobPartsUsed(" WHERE JobID = " & typMfgJob.ID & " AND " & " PickedQty - UsedQty <> 0")
            dsJobParts = _dbcConnector.GetDataSet(strSQL)
            Select Case _dbcConnector.DatasetIsEmpty(dsJobParts)
                Case DBConnector.TrueFalseErrorType.True
                    'return, no parts need auto-picking
                    Return True
                Case DBConnector.TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select
            ' typOrgWh supplies the WIP bin for the second leg of each transaction pair.
            DrvJobParts = New DataView(dsJobParts.Tables(0))
            typOrgWh = clsWarehouse.GetWarehouse(typConnection, typMfgJob.WarehouseID, True, False)
            For iRowLoop = 0 To DrvJobParts.Count - 1
                typJobPartUsed = Populate_MFG_JobPartsUsed(DrvJobParts, iRowLoop)
                ' Non-inventory items carry no stock, so no transactions are built for them.
                If typJobPartUsed._NonInventoryItem = DBConnector.YesNoType.Yes Then Continue For
                ' childID stays -1 and is used as the principal for both this lookup and every
                ' transaction built below.
                Dim typWhInv As cls_WMS_ProdWH = clsProductWarehouse.GetWMS_ProdWH(typMfgJob.WarehouseID, childID, typJobPartUsed.ProductID, typConnection)
                ' -1 makes fncGetBin rebuild its bin lists for this product on the first pass.
                _iBinCount = -1
                ' Positive when short-picked: UsedQty 10 with PickedQty 6 gives 4 to pick.
                dPickQty = (typJobPartUsed.UsedQty - typJobPartUsed.PickedQty)
                Dim bItsNegative As Boolean = False
                ' A negative UsedQty gives a negative amount, and the flag lets the loop run once
                ' to post it. For example, UsedQty -3 with PickedQty 0 posts +3 to the chosen bin
                ' and -3 to WIP.
                If typJobPartUsed.UsedQty < 0 Then
                    bItsNegative = True
                End If
                iMissing = 0
                ' Each pass posts _dPickQty, which fncGetBin may cap at one bin's stock, so a
                ' shortfall can be spread over several bins. Needing 10 with 4 in the first bin
                ' posts 4 and then searches again for the remaining 6.
                Do While dPickQty > 0 Or bItsNegative
                    _dPickQty = dPickQty
                    lWorkCentreID = typMfgJob.WorkCentreID
                    ' A work centre on the row overrides the job's work centre when it is set.
                    If typJobPartUsed.WorkCentreID > 0 Then lWorkCentreID = typJobPartUsed.WorkCentreID

                    _lBinLocationID = fncGetBin(typJobPartUsed.ProductID, typMfgJob.WarehouseID, lWorkCentreID, typWhInv.UseDefaultBinOnly = DBConnector.YesNoType.Yes)
                    ' Counts the passes for this part so that the search cannot repeat without
                    ' end.
                    iMissing += 1
                    ' When no bin is found or more than 25 passes have run, the product's default
                    ' bin takes the whole remaining quantity. This empties dPickQty, which ends
                    ' the loop.
                    If _lBinLocationID <= 0 Or iMissing > 25 Then 'ok to pick qty, no stock or deemed enough
                        _lBinLocationID = typWhInv.BinLocationID
                        _dPickQty = dPickQty
                    End If
                    ' First leg: stock leaves the chosen bin, hence the negated quantity.
                    typStockTransaction = New cls_WMS_StockTransaction

                    typStockTransaction.PrincipalID = childID
                    typStockTransaction.ProductID = typJobPartUsed.ProductID
                    typStockTransaction.WarehouseID = typMfgJob.WarehouseID
                    typStockTransaction.BinLocationID = _lBinLocationID
                    typStockTransaction.Serial_Batch = typJobPartUsed.SerialBatch
                    typStockTransaction.GradeID = typJobPartUsed.GradeID
                    ' Qty and TransactionQty are negative for a normal pick and positive for a
                    ' negative UsedQty.
                    typStockTransaction.Qty = _dPickQty * -1
                    typStockTransaction.TransactionDate = Now
                    typStockTransaction.TransactionType = StockTransType.MFGJOBCOMPLETION
                    typStockTransaction.ReferenceID = typMfgJob.ID
                    typStockTransaction.Reference = ""
                    typStockTransaction.UserID = _chlHandler.UserID
                    typStockTransaction.UOMID = typJobPartUsed.UOMID
                    typStockTransaction.TransactionQty = _dPickQty * -1
                    typStockTransaction.DocumentDate = typMfgJob.DateCompleted
                    typStockTransaction.UseByDate = typJobPartUsed.UseByDate
                    typStockTransaction.MfgDate = typJobPartUsed.MfgDate
                    typStockTransaction._IsWIPLocation = False
                    typStockTransactions.Add(typStockTransaction)
                    ' The second leg is a copy with the sign flipped and the bin set to the
                    ' warehouse WIP bin, so the pair moves stock within the warehouse without
                    ' changing its total.
                    If typMfgJob._bSkipWIPBin = False Then
                        typStockTransaction = typStockTransaction.Clone(typConnection)
                        typStockTransaction.Qty *= -1
                        typStockTransaction.TransactionQty *= -1
                        typStockTransaction.BinLocationID = typOrgWh.WIPBinLocationID
                        typStockTransaction._IsWIPLocation = True
                        typStockTransactions.Add(typStockTransaction)
                    End If
                    ' For a negative amount this subtracts a negative number, and the Exit Do
                    ' below stops after the single pass.
                    dPickQty -= _dPickQty
                    If bItsNegative Then Exit Do
                Loop
            Next

            ' Every selected row was over-picked or non-inventory, so nothing is written.
            If typStockTransactions.Count = 0 Then
                Return True
            End If

            ' Transactions are saved first, and stock levels are updated only if that succeeds.
            ' Negative stock is allowed according to bAllowNegative.
            strSQL = clsStockTransaction.SaveStocktransactions(typStockTransactions, typConnection)
            bResult = _dbcConnector.ExecTransaction(strSQL)
            If bResult Then
                bResult = clsProductWarehouseBatchBin.UpdateStockLevels(typStockTransactions, typConnection, bAllowNegative, False)
            End If
            If bResult Then
                ' Short-picked rows and rows with negative UsedQty are levelled. Other over-picked
                ' rows keep their excess so PutBackExcess can return it.
                strSQL = "UPDATE MFG_JobPartsUsed SET PickedQty = UsedQty WHERE JobID = " & typMfgJob.ID
                ' The condition matches the row kinds the loop posted for, so those rows no longer
                ' show a difference on the next save.
                strSQL &= " AND (PickedQty - UsedQty < 0 OR UsedQty < 0) "
                bResult = _dbcConnector.ExecTransaction(strSQL)
            End If
        Catch objException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try
        Return bResult

    End Function
    ''' <summary>
    ''' Chooses the bin to draw a product from for the current pass. It falls back from the work
    ''' centre's bin ranges to the product-warehouse ranges, then the default bin, then a catch-all
    ''' range. A rebuild lists the in-range, unexpired batch bins and may return one at once.
    ''' Otherwise it walks that list from _iBinCount, rechecks live stock and lowers _dPickQty to
    ''' the chosen bin's stock. A return of 0 makes the caller use the product's default bin.
    ''' </summary>
    Private Function fncGetBin(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal lWorkCentreID As Long, bDefaultBinOnly As Boolean) As Long

        Dim lProdWHBatchBinID As Long = 0
        Dim strBinFrom As String = ""
        Dim strBinTo As String = ""
        Dim strSQL As String = ""
        Dim ilastRow As Integer = 0
        Dim iRowLoop As Integer = 0
        Dim iTblRowID As Integer = 0
        Dim dsData As DataSet
        Dim dAvlQty As Decimal = 0
        Dim strSrc As String = ""
        Dim lWcBin As Long = 0
        Dim lGenBin As Long = 0
        Dim lBestWCBin As Long = 0
        Dim lGenzBin As Long = 0
        Try
            ' The lists are rebuilt when the cursor is zero or below, which includes the first
            ' pass for each product because the caller sets it to -1.
            If _iBinCount <= 0 Then
                Try
                    ' Existing datasets are emptied rather than replaced, and any failure while
                    ' clearing is ignored.
                    If _dtsBinsPriority IsNot Nothing Then _dtsBinsPriority.Clear()
                    If _dtsBinsQty IsNot Nothing Then _dtsBinsQty.Clear()
                Catch objEx As Exception

                End Try
                _iBinCount = -1
                _dTotQtyInBins = 0
                _dTotQtyInWCBins = 0
                'Get the bins from the Work center bins
                If lWorkCentreID > 0 Then
                    ' Work-centre ranges defined for warehouse 0 apply as well as those for this
                    ' warehouse, ordered by Ranking and then by codes.
                    strSrc = "WC"
                    strSQL = "SELECT BIN1.Code BinFr, BIN2.Code BinTo, Ranking, '" & strSrc & "' as SRC"
                    strSQL &= " FROM MFG_WorkCentreBins  WCB "
                    strSQL &= " left join WMS_BinLocation BIN1 on Bin1.ID = WCB.BinLocationFromID"
                    strSQL &= " left join WMS_BinLocation BIN2 on Bin2.ID = WCB.BinLocationToID "
                    strSQL &= " Where (WCB.WarehouseID = 0 "
                    If lWarehouseID > 0 Then
                        strSQL &= "or WCB.warehouseID = " & lWarehouseID
                    End If
                    strSQL &= ")"
                    strSQL &= " AND WCB.WorkCentreID = " & lWorkCentreID
                    strSQL &= " Order By WCB.Ranking, BIN1.Code, BIN2.CODE "
                    _dtsBinsPriority = _dbcConnector.GetDataSet(strSQL)
                    ' The last row's Ranking is kept in iTblRowID so rows added later get rankings
                    ' after the work-centre ones.
                    If _dbcConnector.DatasetIsEmpty(_dtsBinsPriority) = DBConnector.TrueFalseErrorType.False Then
                        ilastRow = _dtsBinsPriority.Tables(0).Rows.Count - 1
                        iTblRowID = _dtsBinsPriority.Tables(0).Rows(ilastRow).Item("Ranking")
                    End If
                End If
                ' Product-warehouse ranges are used when there is no work centre or when it has no
                ' bin ranges.
                If _dbcConnector.DatasetIsEmpty(_dtsBinsPriority) = DBConnector.TrueFalseErrorType.True _
                    Or lWorkCentreID <= 0 Then
                    'no workcentre used, or no bins for workcentre
                    strSrc = "GEN"
                    'Get the bins from the Product Warehouse Bins
                    strSQL = "SELECT BIN1.Code BinFr, BIN2.Code BinTo, WHB.Ranking, '" & strSrc & "' as SRC"
                    strSQL &= " FROM WMS_ProdWHBinRange  WHB "
                    strSQL &= " left join WMS_BinLocation BIN1 on Bin1.ID = WHB.BinLocationFromID"
                    strSQL &= " left join WMS_BinLocation BIN2 on Bin2.ID = WHB.BinLocationToID "
                    strSQL &= " left join WMS_ProdWH PWH on WHB.ProductWarehouseID = PWH.ID "
                    strSQL &= " Where PWH.WarehouseID = " & lWarehouseID
                    strSQL &= " AND PWH.ProductID = " & lProductID
                    strSQL &= " Order By WHB.Ranking, BIN1.Code, BIN2.CODE  "
                    dsData = _dbcConnector.GetDataSet(strSQL)
                    ' If ranges are already listed, the product ranges are appended with rankings
                    ' continuing from iTblRowID. Otherwise the product result becomes the range
                    ' list.
                    If _dbcConnector.DatasetIsEmpty(_dtsBinsPriority) = DBConnector.TrueFalseErrorType.False AndAlso
                        _dbcConnector.DatasetIsEmpty(dsData) = DBConnector.TrueFalseErrorType.False Then
                        For iRowLoop = 0 To dsData.Tables(0).Rows.Count - 1

                            strBinFrom = dsData.Tables(0).Rows(iRowLoop).Item("BinFr")
                            strBinTo = dsData.Tables(0).Rows(iRowLoop).Item("BinTo")

                            iTblRowID += 1
                            _dtsBinsPriority.Tables(0).Rows.Add(New Object() {strBinFrom, strBinTo, iTblRowID, strSrc})

                        Next
                    End If
                    If _dtsBinsPriority Is Nothing OrElse (_dbcConnector.DatasetIsEmpty(_dtsBinsPriority) = DBConnector.TrueFalseErrorType.True AndAlso
                        _dbcConnector.DatasetIsEmpty(dsData) = DBConnector.TrueFalseErrorType.False) Then
                        _dtsBinsPriority = dsData
                    End If
                End If
                Try
                    ' A product set to use its default bin only drops all ranges, which sends it
                    ' on to the default-bin step.
                    If bDefaultBinOnly And _dbcConnector.DatasetIsEmpty(_dtsBinsPriority) = DBConnector.TrueFalseErrorType.False Then
                        _dtsBinsPriority.Tables(0).Rows.Clear()
                    End If
                Catch objEx As Exception

                End Try
                iRowLoop = 0
                If _dbcConnector.DatasetIsEmpty(_dtsBinsPriority) = DBConnector.TrueFalseErrorType.False Then
                    iRowLoop = _dtsBinsPriority.Tables(0).Rows.Count
                End If
                If iRowLoop = 0 Then
                    'No bins - check and assign strBinFrom and strBinTo for the Product default bin
                    strSrc = "DFT"
                    ' The default bin becomes a range whose start and end are the same code, so
                    ' the stock query below matches just that bin.
                    strSQL = "SELECT BIN1.Code as BinFr, BIN1.Code as BinTo, '1' as Ranking , '" & strSrc & "' as SRC"
                    strSQL &= " FROM WMS_ProdWH  WHB "
                    strSQL &= " join WMS_BinLocation BIN1 on Bin1.ID = WHB.BinLocationID"
                    strSQL &= " Where WHB.warehouseID = " & lWarehouseID & " AND WHB.BinLOcationID > 0"
                    strSQL &= " AND WHB.ProductID = " & lProductID
                    strSQL &= " Order By BIN1.Code "
                    dsData = _dbcConnector.GetDataSet(strSQL)
                    If _dbcConnector.DatasetIsEmpty(dsData) = DBConnector.TrueFalseErrorType.False Then
                        For iRowLoop = 0 To dsData.Tables(0).Rows.Count - 1

                            strBinFrom = dsData.Tables(0).Rows(iRowLoop).Item("BinFr")
                            strBinTo = strBinFrom

                            iTblRowID += 1
                            _dtsBinsPriority.Tables(0).Rows.Add(New Object() {strBinFrom, strBinTo, iTblRowID, strSrc})

                        Next
                    End If
                End If
                iRowLoop = 0
                If _dbcConnector.DatasetIsEmpty(_dtsBinsPriority) = DBConnector.TrueFalseErrorType.False Then
                    iRowLoop = _dtsBinsPriority.Tables(0).Rows.Count
                End If
                Try
                    If iRowLoop = 0 Then
                        'no bins - use a range covering all bin codes
                        strBinFrom = " "
                        strBinTo = "ZZZZZZZZZZZZZ"
                        iTblRowID += 1
                        strSrc = "ZZZ"
                        Dim DT As New DataTable
                        _dtsBinsPriority.Tables.Add(DT)
                        _dtsBinsPriority.Tables(0).Rows.Add(New Object() {strBinFrom, strBinTo, iTblRowID, strSrc})

                    End If
                Catch objEx As Exception

                End Try
                Try
                    If _dtsBinsQty IsNot Nothing Then _dtsBinsQty.Clear()
                Catch objEx As Exception

                End Try
                _dTotQtyInBins = 0
                _dTotQtyInWCBins = 0
                lBestWCBin = 0
                lGenBin = 0
                lWcBin = 0
                lGenzBin = 0
                ' For each range, the query reads batch bins whose codes lie between BinFr and
                ' BinTo inclusive, leaving out batches whose use-by date is before today. Ordering
                ' by code, batch, use-by date and ID fixes the order the cursor walk follows.
                For iRowLoop = 0 To _dtsBinsPriority.Tables(0).Rows.Count - 1
                    strBinFrom = _dtsBinsPriority.Tables(0).Rows(iRowLoop).Item("BinFr")
                    strBinTo = _dtsBinsPriority.Tables(0).Rows(iRowLoop).Item("BinTo")
                    strSrc = _dtsBinsPriority.Tables(0).Rows(iRowLoop).Item("SRC")
                    strSQL = "SELECT WHB.ID, WHB.BinLocationID, SohQty - ReservedQty AS AvailQty, BIN1.Code AS BinFr, '" & strSrc & "' AS SRC "
                    strSQL &= " FROM WMS_ProdWHBatchBin  WHB "
                    strSQL &= " left join WMS_BinLocation BIN1 on Bin1.ID = WHB.BinLocationID"
                    strSQL &= " Where WHB.warehouseID = " & lWarehouseID
                    strSQL &= " AND WHB.ProductID = " & lProductID
                    ' Single quotes in bin codes are doubled so the codes stay inside the SQL
                    ' string literals.
                    strSQL &= " AND Bin1.CODE >= '" & Replace(strBinFrom, "'", "''") & "'"
                    strSQL &= " AND Bin1.CODE <= '" & Replace(strBinTo, "'", "''") & "'"
                    strSQL &= " AND (UseByDate is NULL or UseByDate >= '" & Format(Date.Today, "yyyy/MM/dd") & "')"
                    strSQL &= " Order By BIN1.Code, Serial_Batch, useByDate, WHB.ID   "
                    dsData = _dbcConnector.GetDataSet(strSQL)
                    ' The first range's result becomes _dtsBinsQty itself. Rows from later ranges
                    ' are appended to it and added to the running totals.
                    If _dbcConnector.DatasetIsEmpty(_dtsBinsQty) = DBConnector.TrueFalseErrorType.False Then
                        For iTblRowID = 0 To dsData.Tables(0).Rows.Count - 1

                            lProdWHBatchBinID = dsData.Tables(0).Rows(iTblRowID).Item("ID")
                            lWcBin = dsData.Tables(0).Rows(iTblRowID).Item("BinLocationID")
                            dAvlQty = dsData.Tables(0).Rows(iTblRowID).Item("AvailQty")
                            strBinFrom = dsData.Tables(0).Rows(iTblRowID).Item("BinFr")
                            strSrc = dsData.Tables(0).Rows(iTblRowID).Item("SRC")
                            _dtsBinsQty.Tables(0).Rows.Add(New Object() {lProdWHBatchBinID, lWcBin, dAvlQty, strBinFrom, strSrc})
                            _dTotQtyInBins += dAvlQty
                            If dAvlQty > 0 And lGenzBin = 0 Then
                                lGenzBin = lWcBin
                            End If
                            If lGenzBin = 0 Then
                                lGenzBin = lWcBin
                            End If
                            ' Rows from work-centre ranges also feed lGenBin, the first
                            ' work-centre bin seen, and lBestWCBin, which is returned ahead of it
                            ' when set.
                            If strSrc = "WC" Then
                                _dTotQtyInWCBins += dAvlQty
                                If dAvlQty >= _dTotQtyInWCBins Then
                                    lBestWCBin = lWcBin
                                End If
                                If lGenBin = 0 Then
                                    lGenBin = lWcBin
                                End If
                            End If
                        Next
                    Else
                        _dtsBinsQty = dsData
                    End If
                Next
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' A bin chosen during a rebuild is returned at once: a work-centre bin first, otherwise
        ' lGenzBin. _dPickQty is not lowered on this path, so the caller posts the whole remaining
        ' quantity to that bin.
        If lGenBin > 0 Then
            If lBestWCBin > 0 Then
                Return lBestWCBin
            Else
                Return lGenBin
            End If
        End If
        If lGenzBin > 0 Then
            Return lGenzBin
        End If
        ' Reached on calls that skip the rebuild, where these locals stay 0, or when the rebuild
        ' found no bin to return.
        Dim lReturnBinID As Long = 0
        ' Moves the cursor to the next batch-bin row; straight after a rebuild it goes from -1 to
        ' 0, the first row.
        _iBinCount += 1
        'By this point, we have checked all the bins in dbs.Tables(0), but they have no stock.
        Try
            Dim strFirstBin As String
            Dim dsBin As DataSet

            'In restricted warehouses putting new bins into the first bin breaks
            'the bin ranges. So we find the first bin in warehouse and get the Min(Code) ID>= from that.
            'Of course the elephant in the room with this and with fncGetBin is that if you have restricted warehouses
            'you are using the system incorrectly by not scanning bins (you should use for this purpose multiple warehouses)
            Try
                ' With no batch-bin rows at all, the result is the first bin location in the
                ' warehouse whose code is at or after the first range's start code, or 0 if there
                ' is none.
                If _dbcConnector.DatasetIsEmpty(_dtsBinsQty) = DBConnector.TrueFalseErrorType.True Then
                    strFirstBin = _dtsBinsPriority.Tables(0).Rows(0).Item("BinFr")
                    strSQL = "SELECT TOP 1 ID FROM WMS_BinLocation "
                    strSQL &= " WHERE CODE >= " & _dbcConnector.Str2SQL(strFirstBin) & " AND WarehouseID = " & lWarehouseID
                    strSQL &= " Order BY CODE"
                    dsBin = _dbcConnector.GetDataSet(strSQL)
                    Select Case _dbcConnector.DatasetIsEmpty(dsBin)
                        Case DBConnector.TrueFalseErrorType.Error
                            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Case DBConnector.TrueFalseErrorType.False
                            lReturnBinID = dsBin.Tables(0).Rows(0).Item("ID")
                    End Select
                    Return lReturnBinID
                End If
            Catch objEx As Exception
                Return lReturnBinID
            End Try

            Do While _iBinCount <= _dtsBinsQty.Tables(0).Rows.Count - 1
                lProdWHBatchBinID = _dtsBinsQty.Tables(0).Rows(_iBinCount).Item("ID")
                lReturnBinID = _dtsBinsQty.Tables(0).Rows(_iBinCount).Item("BinLocationID")
                dAvlQty = _dtsBinsQty.Tables(0).Rows(_iBinCount).Item("AvailQty")
                strBinFrom = _dtsBinsQty.Tables(0).Rows(_iBinCount).Item("BinFr")
                ' The cached quantity is swapped for a fresh read of stock on hand minus reserved.
                ' This shows stock used by earlier passes and keeps _dTotQtyInBins current.
                _dTotQtyInBins -= dAvlQty
                strSQL = "Select SohQty - ReservedQty AvlQ "
                strSQL &= " FROM WMS_ProdWHBatchBin  WHERE ID = " & lProdWHBatchBinID
                dsData = _dbcConnector.GetDataSet(strSQL)
                If _dbcConnector.DatasetIsEmpty(dsData) = DBConnector.TrueFalseErrorType.False Then
                    dAvlQty = dsData.Tables(0).Rows(0).Item(0)
                Else
                    dAvlQty = 0
                End If
                _dTotQtyInBins += dAvlQty
                ' A row without positive stock is skipped by advancing the cursor.
                If dAvlQty > 0 Then
                    ' The pick is capped at this bin's stock unless the bin holds all stock left
                    ' in the list. Needing 10 from a bin with 4 while the list totals 12 sets
                    ' _dPickQty to 4. If the bin is the list's only stock, the full 10 stays.
                    If dAvlQty <> _dTotQtyInBins AndAlso dAvlQty < _dPickQty Then
                        _dPickQty = dAvlQty
                    End If
                    ' The cursor stays on this row, and the increment before the walk moves a
                    ' later call on to the next row.
                    Return lReturnBinID
                End If
                _iBinCount += 1
            Loop
            'dealt with all the bins in the dbs.Tables(0) resultset
            lReturnBinID = 0
            ' When every row has been tried without stock, the first listed batch bin is returned
            ' with the pick quantity unchanged.
            If _dbcConnector.DatasetIsEmpty(_dtsBinsQty) = DBConnector.TrueFalseErrorType.False Then
                lReturnBinID = _dtsBinsQty.Tables(0).Rows(0).Item("BinLocationID")
            Else
                ' Without batch-bin rows, the search looks for the first warehouse bin at or after
                ' the first range's start code.
                strFirstBin = _dtsBinsPriority.Tables(0).Rows(0).Item("BinFr")
                strSQL = "SELECT TOP 1 ID FROM WMS_BinLocation "
                strSQL &= " WHERE CODE >= '" & Replace(strFirstBin, "'", "''") & "' AND WarehouseID = " & lWarehouseID
                strSQL &= " Order BY CODE"
                dsBin = _dbcConnector.GetDataSet(strSQL)
                If _dbcConnector.DatasetIsEmpty(dsBin) = DBConnector.TrueFalseErrorType.False Then
                    lReturnBinID = dsBin.Tables(0).Rows(0).Item("BinLocationID")
                End If
            End If

            Return lReturnBinID

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return lReturnBinID
    End Function
    ''' <summary>
    ''' Returns over-picked stock once the job is fully complete. For each row where PickedQty
    ''' exceeds a non-negative UsedQty, it posts the excess out of the warehouse WIP bin and into
    ''' the product's default bin. It then sets PickedQty to UsedQty for every row of the job.
    ''' </summary>
    Private Function PutBackExcess(ByVal typMfgJob As cls_MFG_Job, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean
        Dim strSQL As String = ""
        Dim dsJobParts As DataSet
        Dim DrvJobParts As DataView
        Dim typStockTransactions As New List(Of cls_WMS_StockTransaction)

        Try
            Dim typStockTransaction As cls_WMS_StockTransaction
            Dim iRowLoop As Integer
            Dim childID As Long = -1
            Dim typJobPartUsed As cls_MFG_JobPartsUsed
            Dim typOrgWh As cls_WMS_Warehouse
            ' The UsedQty >= 0 test leaves out rows with negative usage, which AutoPickExtraNeeded
            ' posts and levels itself.
            strSQL = GetSQL_MFG_JobPartsUsed(" WHERE JobID = " & typMfgJob.ID & " AND " & " PickedQty - UsedQty > 0 AND UsedQty >= 0")
            dsJobParts = _dbcConnector.GetDataSet(strSQL)
            Select Case _dbcConnector.DatasetIsEmpty(dsJobParts)
                Case DBConnector.TrueFalseErrorType.True
                    'return, no excess parts to put back
                    Return True
                Case DBConnector.TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select
            DrvJobParts = New DataView(dsJobParts.Tables(0))

            typOrgWh = clsWarehouse.GetWarehouse(typConnection, typMfgJob.WarehouseID, True, False)
            For iRowLoop = 0 To DrvJobParts.Count - 1
                typJobPartUsed = Populate_MFG_JobPartsUsed(DrvJobParts, iRowLoop)
                ' Non-inventory rows get no transactions, but the levelling update below still
                ' covers them.
                If typJobPartUsed._NonInventoryItem = DBConnector.YesNoType.Yes Then Continue For
                Dim typWhInv As cls_WMS_ProdWH = clsProductWarehouse.GetWMS_ProdWH(typMfgJob.WarehouseID, childID, typJobPartUsed.ProductID, typConnection)
                typStockTransaction = New cls_WMS_StockTransaction

                typStockTransaction.PrincipalID = childID
                typStockTransaction.ProductID = typJobPartUsed.ProductID
                typStockTransaction.WarehouseID = typMfgJob.WarehouseID
                typStockTransaction.BinLocationID = typOrgWh.WIPBinLocationID
                typStockTransaction.Serial_Batch = typJobPartUsed.SerialBatch
                typStockTransaction.GradeID = typJobPartUsed.GradeID
                ' With 12 picked and 10 used, the excess of 2 gives Qty -2 out of the WIP bin.
                typStockTransaction.Qty = (typJobPartUsed.PickedQty - typJobPartUsed.UsedQty) * -1
                typStockTransaction.TransactionDate = Now
                typStockTransaction.TransactionType = StockTransType.MFGJOBCOMPLETION
                typStockTransaction.ReferenceID = typMfgJob.ID
                typStockTransaction.Reference = ""
                typStockTransaction.UserID = _chlHandler.UserID
                typStockTransaction.UOMID = typJobPartUsed.UOMID
                typStockTransaction.TransactionQty = (typJobPartUsed.PickedQty - typJobPartUsed.UsedQty) * -1
                typStockTransaction.DocumentDate = typMfgJob.DateCompleted
                typStockTransaction.UseByDate = typJobPartUsed.UseByDate
                typStockTransaction.MfgDate = typJobPartUsed.MfgDate
                typStockTransaction._IsWIPLocation = True
                typStockTransactions.Add(typStockTransaction)

                ' Mirror leg: the same 2 go into the default bin from the product-warehouse
                ' record, so the pair moves stock within the warehouse without changing its total.
                typStockTransaction = typStockTransaction.Clone(typConnection)
                typStockTransaction.BinLocationID = typWhInv.BinLocationID
                typStockTransaction.Qty *= -1
                typStockTransaction.TransactionQty *= -1
                typStockTransaction._IsWIPLocation = False
                typStockTransactions.Add(typStockTransaction)

            Next

            ' Starts True so that, when every row was non-inventory and no transactions exist, the
            ' levelling update still runs.
            bResult = True
            If typStockTransactions.Count > 0 Then
                strSQL = clsStockTransaction.SaveStocktransactions(typStockTransactions, typConnection)
                bResult = _dbcConnector.ExecTransaction(strSQL)

                If bResult Then
                    ' Passes False where AutoPickExtraNeeded passes bAllowNegative.
                    bResult = clsProductWarehouseBatchBin.UpdateStockLevels(typStockTransactions, typConnection, False, False)
                End If
            End If
            If bResult Then
                ' Levels every row of the job, not just those posted here, so a later save sees no
                ' difference left to post.
                strSQL = "UPDATE MFG_JobPartsUsed SET PickedQty = UsedQty WHERE JobID = " & typMfgJob.ID
                bResult = _dbcConnector.ExecTransaction(strSQL)
            End If
        Catch objException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try
        Return bResult

    End Function

End Class
