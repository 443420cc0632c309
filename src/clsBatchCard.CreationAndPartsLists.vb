Imports DBConnector
Imports CentralHandlerLibrary
Imports ClientSpecificInterface
Imports AdvancedTextBox
Imports ICSComms
Imports System.Collections.Generic
Imports Newtonsoft.Json

Imports CentralGlobals

Imports DevExpress.XtraGrid.Views.BandedGrid

Partial Public Class clsBatchCard
    Implements iGetDetails

#Region "Insert"

    ''' <summary>
    ''' Creates Intermediate BatchCard records by adding the required amount of components.
    ''' </summary>
    ''' <param name="typFormulaLine"></param>
    ''' <param name="typParentBatch"></param>
    ''' <param name="bCreateSubLevels"></param>
    ''' <param name="lstUseFormWorkCentres">A list of all FMWorkCentres. This avoids multiple "get" calls being performed on the Database.</param>
    ''' <param name="typConnection"></param>
    ''' <param name="lstExtraMasterBatchIDs">A list of all additional Master Batch IDs created by this function. This avoids multiple "get" calls being performed on the Database.</param>
    ''' <param name="lTopMostMasterBatchID">The top most Master Batch ID. If 0 then it is the top Master Batch being created</param>
    ''' <param name="lTopMostBatchCardID">The top most BatchCard record ID. Only valid if not creating the top level.</param>
    ''' <param name="prgProgress">Caller's progress bar to update</param>
    ''' <param name="lblProgress">Caller's progress label to update</param>
    ''' <returns>True if successful, False otherwise</returns>
    ''' <remarks></remarks>
    Private Shared Function CreateBatchCard(ByVal typFormulaLine As cls_FML_FormulaLine, _
                                            ByVal typParentBatch As cls_FML_BatchCard, _
                                            ByVal bCreateSubLevels As Boolean, _
                                            ByVal dtvWastage As DataView, _
                                            ByVal lstUseFormWorkCentres As List(Of cls_FML_FMWorkCentre), _
                                            ByVal typConnection As clsConnectionVars, _
                                            Optional ByVal lstExtraMasterBatchIDs As List(Of Long) = Nothing, _
                                            Optional ByVal lTopMostMasterBatchID As Long = 0, _
                                            Optional ByVal lTopMostBatchCardID As Long = 0, _
                                            Optional ByRef prgProgress As System.Windows.Forms.ProgressBar = Nothing, _
                                            Optional ByRef lblProgress As System.Windows.Forms.Label = Nothing) As Boolean

        'Declare variables
        Dim bSuccess As Boolean
        Dim fmwcFMWorkCentre As New cls_FML_FMWorkCentre
        Dim lFMWorkCentreID As Long
        Dim decInputQty As Decimal
        Dim decQuantity As Decimal
        Dim lBaseUOM_ID As Long = -1
        Dim typProdAltUOM As cls_ProdAltUOM
        Dim decWorkcentresCap As Decimal
        Dim typProduct As cls_Product
        Dim decMultiplier As Decimal
        Dim lNumFormulas As Integer
        Dim typProcedure As cls_FML_Procedure
        Dim lProgressMultiplier As Integer

        Try
            Dim typChildBatchCard As New cls_FML_BatchCard

            'Get the next level Worcentre
            If lstUseFormWorkCentres IsNot Nothing Then
                ' The cached list avoids a database read. A work centre that is not found leaves
                ' the ID at 0 and falls back to the database below.
                fmwcFMWorkCentre = clsFMWorkCentre.GetFMWCListItem(typFormulaLine.OtherFormulaID, lstUseFormWorkCentres, typConnection)
                If fmwcFMWorkCentre IsNot Nothing Then
                    lFMWorkCentreID = fmwcFMWorkCentre.ID
                End If
            End If
            If lFMWorkCentreID = 0 Then
                lFMWorkCentreID = clsFMWorkCentre.GetFMWorkCentreID(typFormulaLine.OtherFormulaID, typConnection)
                fmwcFMWorkCentre = clsFMWorkCentre.GetFML_FMWorkCentre(lFMWorkCentreID, typConnection, False)
            End If

            'Check that there is a Workcentre on the Intermediate Formula
            If lFMWorkCentreID = 0 Then
                ' Nothing has been inserted yet, so returning here leaves no partial records.
                Dim frmDet As New clsFormula
                Dim sFormCode As String = ""
                frmDet.GetDetails(typFormulaLine.OtherFormulaID, sFormCode, "", "", "", 1, typConnection.chlHandler)
                typConnection.chlHandler.MLMsg_Handler("clsBatchCard_4", vbExclamation, sFormCode)
                Return False
            End If

            'Get the Workcentre's Capacity and convert to KG
            ' - Get the Workcentre
            decWorkcentresCap = clsUnitOfMeasure.GetUnitOfMeasureQty(fmwcFMWorkCentre.CapacityUOMID, typFormulaLine.UOMID, typFormulaLine.ProductID, fmwcFMWorkCentre.MaxQuantity, typConnection)

            typProduct = clsProduct.GetProduct(typConnection, typFormulaLine.ProductID, False, True)

            'Get the conversion qty for the base uom for the product to distinguish base uom or different uom
            typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lBaseUOM_ID, typFormulaLine.ProductID, typFormulaLine.UOMID)

            'Get the base Procedure for the Intermediate Product Formula
            typProcedure = clsProcedure.GetFML_Procedure_Cached("WHERE FormulaID = " & CStr(typFormulaLine.OtherFormulaID) & " AND DefaultEntry = " & CStr(DBConnector.YesNoType.Yes), typConnection)

            ' The formula line quantity is the total to be produced across all batches of this
            ' intermediate product.
            decMultiplier = typFormulaLine.Quantity
            decInputQty = decMultiplier

            'If the Workcentre's Min is set to the Workcends Max
            'Then ignore the Workcentres capacity and just create a cls_FML_BatchCard record for each mutlplier
            If fmwcFMWorkCentre.MinQuantity = fmwcFMWorkCentre.MaxQuantity And fmwcFMWorkCentre.MinQuantity > 0 Then
                ' Fixed-size work centre: every batch is made at full capacity, so the total can
                ' exceed the input. For example, 280 at a capacity of 100 gives 2 whole batches.
                ' The remainder is 80, which is more than 0.1, so 3 batches of 100 are made.
                ' If the converted capacity is 0, the Decimal division throws and the catch
                ' returns False.
                lNumFormulas = CInt(Int(decInputQty / decWorkcentresCap))
                'Calculate if there is any remainder
                Dim decRemainder As Decimal
                decRemainder = decInputQty Mod decWorkcentresCap
                ' A remainder of 0.1 or less is absorbed without an extra batch.
                If decRemainder > 0.1 Then lNumFormulas = lNumFormulas + 1

                decQuantity = decWorkcentresCap

                'Exceeds the workcentres maximum cap
            ElseIf decInputQty > fmwcFMWorkCentre.MaxQuantity And fmwcFMWorkCentre.MaxQuantity > 0 Then

                ' Over the maximum, the input is spread evenly, and the count is rounded up
                ' whenever rounding went down. For example, 230 at a capacity of 100 gives 2.3,
                ' which rounds to 2; 2 is less than 2.3, so 3 batches are made, each 76.667 after
                ' rounding.
                lNumFormulas = CInt(gcmlFunction.RoundNumber(decInputQty / decWorkcentresCap, 0))
                If lNumFormulas < decInputQty / decWorkcentresCap Then lNumFormulas += 1
                decQuantity = decInputQty / lNumFormulas

                'Just one batch under the workcentres Maximum
            Else
                ' A MaxQuantity of 0 means no limit, so one batch takes the whole input quantity.
                lNumFormulas = 1
                decQuantity = decInputQty
            End If

            ' Quantities over 10 keep 3 decimal places and smaller ones keep 4. The rounded
            ' quantity times the count can differ slightly from the input, e.g. 3 × 76.667 =
            ' 230.001.
            If decQuantity > 10 Then
                decQuantity = gcmlFunction.RoundNumber(decQuantity, 3)
            Else
                decQuantity = gcmlFunction.RoundNumber(decQuantity, 4)
            End If

            'Create a Master Batch record if we are going to duplicate this Intermediate Product
            Dim typMasterBatch As New cls_FML_MasterBatch
            ' A Master Batch is only inserted when the quantity is split. With one batch, the
            ' child gets the ID of a new, uninserted cls_FML_MasterBatch.
            If lNumFormulas > 1 Then
                typMasterBatch.ProductID = typFormulaLine.ProductID
                typMasterBatch.FormulaID = typFormulaLine.OtherFormulaID
                typMasterBatch.FMWorkCentreID = fmwcFMWorkCentre.ID
                typMasterBatch.ScheduleStartDate = Now
                typMasterBatch.Quantity = CDbl(decInputQty)
                typMasterBatch.ProcedureID = typProcedure.ID
                typMasterBatch.UOMID = typFormulaLine.UOMID
                '15515 - If the selected Batch Card is a forecast then the dependent batches will also be forecasts. 
                '16447 - Other Forecast statuses are also dependent.
                If typParentBatch.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection) Then
                    typMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Forecast)
                ElseIf typParentBatch.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.ForecastProposed, typConnection) Then
                    typMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.ProposedForecast)
                ElseIf Not lstExtraMasterBatchIDs Is Nothing Then
                    'Fault 11127 - set status
                    typMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.InProgress)
                Else
                    typMasterBatch.StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Scheduled)
                End If

                ' The Master Batch is inserted with no lines; the batch cards are linked to it
                ' afterwards through MasterBatchID.
                typMasterBatch.BatchLines = New cls_FML_BatchCard() {}

                'Insert new MasterBatch line
                bSuccess = clsMasterBatch.InsertFML_MasterBatch(typMasterBatch, lstUseFormWorkCentres, typConnection, , lstExtraMasterBatchIDs, lTopMostMasterBatchID)

                'Fault 11127
                If Not lstExtraMasterBatchIDs Is Nothing Then
                    ' This relies on the insert setting typMasterBatch.ID. The ID is added before
                    ' bSuccess is checked.
                    lstExtraMasterBatchIDs.Add(typMasterBatch.ID)
                End If

                If Not bSuccess Then Return bSuccess
            End If

            'Add some additional fields to the BatchCard record
            dtvWastage = clsFML_Wastage.GetFML_WastageLinesForFormula_Cached(typFormulaLine.OtherFormulaID, typConnection)

            'Set the progress bar
            If Not prgProgress Is Nothing Then
                ' A Maximum of 1 is taken as a bar not yet set up, so only the first call resets
                ' it. Nested calls keep the existing range.
                If prgProgress.Maximum = 1 Then
                    prgProgress.Maximum = lNumFormulas
                    prgProgress.Value = 0
                    prgProgress.Minimum = 0
                    ' The bar is updated every Nth batch so that there are about 50 updates at
                    ' most. For example, 120 batches gives CInt(2.4) = 2, so the bar moves every
                    ' 2nd batch.
                    If lNumFormulas > 50 Then lProgressMultiplier = CInt(lNumFormulas / 50) Else lProgressMultiplier = 1
                Else
                    If lNumFormulas > 50 Then lProgressMultiplier = CInt(lNumFormulas / 50) Else lProgressMultiplier = 1
                End If
            End If

            If Not lblProgress Is Nothing AndAlso Not lblProgress.Visible Then
                lblProgress.Visible = True
                lblProgress.Text = "Creating batches..."
                lblProgress.Invalidate()
                lblProgress.Update()
            End If
            For iCount As Integer = 1 To lNumFormulas
                'Populate the Batch Header information
                typChildBatchCard = PopulateBatchHeader(typFormulaLine, typParentBatch, fmwcFMWorkCentre, decQuantity, typProdAltUOM, typProcedure, typProduct, dtvWastage, typConnection)
                If typChildBatchCard Is Nothing Then Return False
                'Set the MasterBatchID
                typChildBatchCard.MasterBatchID = typMasterBatch.ID
                ' Every batch at the same level shares one number, made of the top-level original
                ' batch number followed by "-" and the child level.
                typChildBatchCard.BatchNumber = typParentBatch._OrigBatchNumber & "-" & typChildBatchCard._ChildLevel
                'Insert the BatchCard record
                bSuccess = InsertFML_BatchCard(typChildBatchCard, lstUseFormWorkCentres, typConnection, , , , lTopMostBatchCardID)
                If Not bSuccess Then Return bSuccess
                If bCreateSubLevels Then
                    'Create sub batchcard lines
                    bSuccess = CreateSubBatchCards(typChildBatchCard, True, lstUseFormWorkCentres, lTopMostMasterBatchID, typChildBatchCard.TopMostBatchCardID, typConnection, lstExtraMasterBatchIDs, prgProgress, lblProgress)
                    If Not bSuccess Then Return bSuccess
                End If

                'Update the progress bar (Fault 16992)
                If Not prgProgress Is Nothing AndAlso lNumFormulas > 1 AndAlso iCount Mod lProgressMultiplier = 0 Then
                    prgProgress.Maximum = lNumFormulas
                    prgProgress.Value = iCount
                    prgProgress.Invalidate()
                    prgProgress.Update()
                End If
            Next iCount

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Fill some of the BatchCard header values with the correct parent, workcentre, etc
    ''' </summary>
    ''' <param name="typFormulaLine"></param>
    ''' <param name="typParentBatch"></param>
    ''' <param name="typFMWorkCentre"></param>
    ''' <param name="decQuantity"></param>
    ''' <param name="typProductUOM"></param>
    ''' <param name="typProcedure"></param>
    ''' <param name="typProduct"></param>
    ''' <param name="dtvWastage"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PopulateBatchHeader( _
                                     ByVal typFormulaLine As cls_FML_FormulaLine, _
                                     ByVal typParentBatch As cls_FML_BatchCard, _
                                     ByVal typFMWorkCentre As cls_FML_FMWorkCentre, _
                                     ByVal decQuantity As Decimal, _
                                     ByVal typProductUOM As cls_ProdAltUOM, _
                                     ByVal typProcedure As cls_FML_Procedure, _
                                     ByVal typProduct As cls_Product, _
                                     ByVal dtvWastage As DataView, _
                                     ByVal typConnection As clsConnectionVars) As cls_FML_BatchCard

        'Give the Batch Header record default values
        Dim typBatchCard As New cls_FML_BatchCard

        ' On error Nothing is returned instead of a partly filled card.
        Try
            typBatchCard.FormulaID = typFormulaLine.OtherFormulaID
            typBatchCard.ProcedureID = typProcedure.ID
            typBatchCard.FMWorkCentreID = typFMWorkCentre.ID
            typBatchCard.FMWorkCentre = typFMWorkCentre
            typBatchCard.EnteredDate = Now
            typBatchCard.EnteredByID = typConnection.chlHandler.UserID
            typBatchCard.ScheduledDate = typParentBatch.ScheduledDate
            typBatchCard.ScheduledEndDate = typParentBatch.ScheduledEndDate
            typBatchCard.Quantity = decQuantity
            typBatchCard.UOMID = typProductUOM.UOMID
            typBatchCard.Active = YesNoType.Yes
            typBatchCard.LastUpdated = Now
            typBatchCard.LastUserID = typConnection.chlHandler.UserID

            '15515 - If the Parent batch is a forecast then dependent batches will also be forecasts.
            '16447 - Other forecasts statuses are also dependent.
            If typParentBatch.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection) Then
                typBatchCard.StatusID = typParentBatch.StatusID
            ElseIf typParentBatch.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Proposed, typConnection) Then
                typBatchCard.StatusID = typParentBatch.StatusID
            ElseIf typParentBatch.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.ForecastProposed, typConnection) Then
                typBatchCard.StatusID = typParentBatch.StatusID
            Else
                typBatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)
            End If

            ' A components warehouse on the work centre takes priority over the procedure's
            ' warehouse.
            If typFMWorkCentre._WorkCentre.ComponentsWhsID > 0 Then
                typBatchCard.WarehouseID = typFMWorkCentre._WorkCentre.ComponentsWhsID
            Else
                typBatchCard.WarehouseID = typProcedure.WarehouseID
            End If

            typBatchCard.ProductID = typFormulaLine.ProductID
            'Convert the multiplier quantity (which is in the base Product UOM - KGs) to the base UOM of the Intermediate Products Formula
            If typProductUOM.UOMID = typProcedure.Formula.UOMID Then
                typBatchCard.FormulaQty = decQuantity
            Else
                typBatchCard.FormulaQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typProductUOM.UOMID, typProcedure.Formula.UOMID, typFormulaLine.ProductID, decQuantity, typConnection)
                typBatchCard.FormulaQty = gcmlFunction.RoundNumber(typBatchCard.FormulaQty, 2)
            End If
            typBatchCard._dicProdWH = typParentBatch._dicProdWH    'Fault 18161
            typBatchCard._UseExistingStock = typParentBatch._UseExistingStock 'Fault 10766
            typBatchCard.ParentBatchCardID = typParentBatch.ID

            'Set the child level to one higher than the parents
            If typParentBatch._ChildLevel >= 1 Then
                typBatchCard._OrigBatchNumber = typParentBatch._OrigBatchNumber         'Fault 16833
            Else
                typBatchCard._OrigBatchNumber = typParentBatch.BatchNumber
            End If

            typBatchCard._ChildLevel = typParentBatch._ChildLevel + 1

            typBatchCard.FMWorkCentre = typFMWorkCentre

            typBatchCard.Formula = typProcedure.Formula
            typBatchCard.Procedure = typProcedure

            typBatchCard.TargetAmount = CDec(typProductUOM.TargetWeight)
            typBatchCard.TargetUOMID = typProductUOM.UOMID

            'Populate the batchcard lines record
            PopulateBatchCardLines(typBatchCard, typProductUOM, dtvWastage, typConnection)

            typBatchCard.BatchProcLines = GetBatchCardProcLines(typProcedure.ID, typConnection)

            'Initialise additional screen variables
            typBatchCard.BatchCardMaterials = New cls_FML_BatchCardMaterial() {}

            'Populate the default Completion details
            PopulateCompletionLines(typBatchCard, typProductUOM, typProduct, typConnection)

            typBatchCard._ProdAltUOMID = typProductUOM.ID
            typBatchCard._UOMCode = typProductUOM._UOM_Code

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return Nothing
        End Try

        Return typBatchCard

    End Function

#End Region

#Region "Populate Batch Card Lines"

    ''' <summary>
    ''' Get all the Parts for the requested batchcard and build a new BatchCardLine array with them.
    ''' All quantitities are now in base Unit.
    ''' </summary>
    ''' <param name="typBatchCard"></param>
    ''' <param name="typProdAltUOM"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Private Shared Sub PopulateBatchCardLines(ByVal typBatchCard As cls_FML_BatchCard, _
                                              ByVal typProdAltUOM As cls_ProdAltUOM, _
                                              ByVal dtvWastage As DataView, _
                                              ByVal typConnection As clsConnectionVars)

        Try
            Dim dtvBatchCardLines As DataView
            Dim decQty As Decimal
            Dim decFormulaBaseQty As Decimal

            dtvBatchCardLines = clsBatchCardLine.InitialisePartsDataview(typConnection)

            decQty = typBatchCard.FormulaQty
            decFormulaBaseQty = typBatchCard.Formula.BaseQty

            decQty /= decFormulaBaseQty

            dtvBatchCardLines = clsBatchCardLine.InitialisePartsDataview(typConnection)

            'Populate the dataview with the parts details
            GetPartsList(typBatchCard, typProdAltUOM, dtvBatchCardLines, typBatchCard.FormulaQty, dtvWastage, typConnection)

            'Set up the Parts details in the batchcard array
            typBatchCard.BatchLines = New cls_FML_BatchCardLine(dtvBatchCardLines.Count - 1) {}
            ' With no parts, the array above has an upper bound of -1 and is empty, so this loop
            ' does not run.
            For iCount As Integer = 0 To dtvBatchCardLines.Count - 1
                Dim typLine As cls_FML_BatchCardLine
                typLine = clsBatchCardLine.Populate_FML_BatchCardLine(dtvBatchCardLines, typConnection, iCount)
                typBatchCard.BatchLines(iCount) = typLine
            Next iCount
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Populate the Completion/output lines record with the default product
    ''' </summary>
    ''' <param name="typBatchCard"></param>
    ''' <param name="typProdAltUOM"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Private Shared Sub PopulateCompletionLines(ByVal typBatchCard As cls_FML_BatchCard, _
                                               ByVal typProdAltUOM As cls_ProdAltUOM, _
                                               ByVal typProduct As cls_Product, _
                                               ByVal typConnection As clsConnectionVars)

        Try
            'Default the output line to have the parent product (this will be the only output record for Intermediate Products)

            ReDim typBatchCard.CompletionLines(0)
            ' Any existing completion lines are replaced by exactly one output line.
            typBatchCard.CompletionLines(0) = New cls_FML_BatchCardCompletion

            With typBatchCard.CompletionLines(0)
                .ProductID = typBatchCard.ProductID
                .WarehouseID = typBatchCard.WarehouseID
                .CompletionDate = typBatchCard.ScheduledDate
                .UOMID = typBatchCard.UOMID
                .EstimatedQty = typBatchCard.Quantity

                ' The stock-on-hand unit is the given alternate UOM record itself, hence a
                ' conversion factor of 1.
                ._SOHConvQty = 1
                ._SOH_UOMID = typProdAltUOM.ID
                ._BaseUOMConvQty = typProdAltUOM.ConversionQty
                ._TraceabilityID = typProduct.TraceabilityID
                ._ProductCode = typProduct.Code
                ._ProductDesc = typProduct.LongDescription
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Return an array of procedure lines for the requested Procedure record.
    ''' </summary>
    ''' <param name="lProcedureID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetBatchCardProcLines(ByVal lProcedureID As Long, _
                                              ByVal typConnection As clsConnectionVars) As cls_FML_BatchCardProcLine()

        ' An empty array is returned when the procedure has no lines or an error occurs.
        Dim aryProcLines() As cls_FML_BatchCardProcLine = {}
        Dim dtvProcLines As DataView

        Try

            'Get the blank array structure
            dtvProcLines = clsBatchCardProcLine.GetBatchCardLines(0, typConnection)

            dtvProcLines.Table.Rows.Clear()


            'Retrieve the Procedure Instructions for this product
            Dim dtvProcList As DataView = clsProcedureLine.GetProcedureLines_Cached(lProcedureID, typConnection)
            'Fault 10371
            'Merge in the Procedure info and ensure any DataTable fields are correctly configured
            dtvProcLines.Table.DataSet.Merge(dtvProcList.Table.DataSet)

            'Fault 10371
            'Ensure the OrigQuantity field is correctly set
            For lCount As Integer = 0 To dtvProcLines.Count - 1
                ' OrigQuantity keeps the procedure's own quantity as the baseline, so later edits
                ' to Quantity can be compared against it.
                dtvProcLines.Item(lCount).Item("OrigQuantity") = dtvProcLines.Item(lCount).Item("Quantity")
            Next lCount
            ' Marks the merged rows and the OrigQuantity edits as unchanged.
            dtvProcLines.Table.AcceptChanges()

            'Set up the Procedure details in the batchcard array
            ReDim aryProcLines(dtvProcLines.Count - 1)
            For iCount As Integer = 0 To dtvProcLines.Count - 1
                aryProcLines(iCount) = clsBatchCardProcLine.Populate_FML_BatchCardProcLine(dtvProcLines, typConnection, iCount)
            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return aryProcLines

    End Function

#End Region

#Region "Get Parent Information"

    ''' <summary>
    ''' Recurses up the hierarchy of BatchCard records to find the top level BatchCard record. 
    ''' </summary>
    ''' <param name="lParentBatchID"></param>
    ''' <param name="iLevel"></param>
    ''' <param name="sTopLevelBatchNum"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Shared Sub GetParentDetails(ByVal lParentBatchID As Long, _
                                       ByRef iLevel As Integer, _
                                       ByRef sTopLevelBatchNum As String, _
                                       ByVal typConnection As clsConnectionVars)

        Dim sSelect As String = ""
        Dim lNextParentID As Long
        Dim lCurrentParentID As Long
        Dim dsBatch As DataSet

        Try

            'Loop until we break out when there is no parent batchcard ID
            lCurrentParentID = lParentBatchID
            ' The chain must end at a record whose ParentBatchCardID is 0; this loop has no depth
            ' limit.
            Do While lCurrentParentID > 0

                ' iLevel is ByRef and is never reset, so the result is the caller's starting value
                ' plus the number of records walked. For example, starting at 0 with two records
                ' in the chain gives 2. It is incremented even when the lookup then fails.
                iLevel += 1

                'Get the current records information
                sSelect = "SELECT ParentBatchCardID, BatchNumber FROM FML_BatchCard WHERE ID = " & lCurrentParentID
                dsBatch = typConnection.dbcConnector.GetDataSet(sSelect)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsBatch)
                    Case DBConnector.TrueFalseErrorType.True
                        ' On a missing record the routine exits with sTopLevelBatchNum unchanged.
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, String.Format("Could not find a valid parent record for ParentBatchID {0}", lParentBatchID), vbCritical)
                        Exit Sub
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                        Exit Sub
                    Case DBConnector.TrueFalseErrorType.False
                        'Get parent BatchCard record
                        lNextParentID = CLng(dsBatch.Tables(0).Rows(0).Item("ParentBatchCardID"))
                        lCurrentParentID = lNextParentID
                        If lNextParentID = 0 Then
                            'Found the top level Batch Card record, retrieve the BatchNumber
                            sTopLevelBatchNum = dsBatch.Tables(0).Rows(0).Item("BatchNumber").ToString
                        End If
                End Select
            Loop

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Sub

#End Region

#Region "Find all Parts for the requested Product Instance in a Batch Card"

    Public Shared Function GetPickJobPartsList(ByVal typBatchCard As cls_FML_BatchCard, _
                                               ByVal bOutstanding As Boolean, _
                                               ByVal decPickQty As Decimal, _
                                               ByVal dtvWastage As DataView, _
                                               ByVal bExcludeConsumables As Boolean, _
                                               ByVal typConnection As clsConnectionVars, _
                                               Optional ByVal dicFinishedProds As Dictionary(Of Long, cls_PickProduct) = Nothing) As DataView
        'Returns a list of all Parts List items 
        Dim dtvParts As New DataView

        Try
            Dim decPartQty As Decimal
            Dim dtvOutstanding As DataView
            Dim dsPartsUsed As DataSet

            ' An empty dictionary sends GetPartsList down the single-product path that uses the
            ' batch card's own ProductID.
            If dicFinishedProds Is Nothing Then
                dicFinishedProds = New Dictionary(Of Long, cls_PickProduct)
            End If

            'Convert to Formulation UOM
            Dim typProdAltUOM As cls_ProdAltUOM
            typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, typBatchCard.ProductID, typBatchCard.UOMID)

            If bOutstanding Then
                'Fault 11764
                ' - bOutstanding is not respected at all in this routine.
                ' - All parts list related information is always returned, whether the bOutstanding flag is set or not.
                ' - The messages issued in this routine are misleading and not useful, so they will be removed.

                'This will retrieve all the parts we need to pick things up
                decPickQty = typBatchCard.FormulaQty
                decPartQty = CDec(typBatchCard.Quantity - typBatchCard.PickedQty)
            Else
                ' The pick quantity is only converted when an alternate UOM record was found (ID >
                ' 0). Otherwise it is used as passed, as if already in the formula UOM.
                If typProdAltUOM.ID > 0 Then
                    'Convert the passed pick quantity to Multiplier Qty (the passed quantity is in the ****BatchCard**** UOM)
                    decPickQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typProdAltUOM.UOMID, typBatchCard.Formula.UOMID, typBatchCard.ProductID, decPickQty, typConnection)
                End If
            End If

            'Get the full Parts List for the Batch Card
            'Initialise a dataview
            dtvOutstanding = clsBatchCardLine.InitialisePartsDataview(typConnection)

            'Populate the dataview with the parts details
            GetPartsList(typBatchCard, typProdAltUOM, dtvOutstanding, typBatchCard.FormulaQty, dtvWastage, typConnection, True, bExcludeConsumables, dicFinishedProds)

            'Inlude any extra materials so that we can track the QtyInStock.
            AddExtraMaterials(typBatchCard, dtvOutstanding, typConnection)

            'Set the outstanding quantity for the Parts List
            For iCount As Integer = 0 To dtvOutstanding.Count - 1
                ' OutstandingQty starts at the full required quantity and is reduced below by what
                ' has already been picked.
                dtvOutstanding.Item(iCount).Item("OutstandingQty") = dtvOutstanding.Item(iCount).Item("Quantity")
            Next iCount

            'Get all the Parts required and apply any Pick quantities already done
            dsPartsUsed = clsBatchCardPartsUsed.GetFML_BatchCardPartsUsed(typBatchCard.ID, typConnection)

            If typConnection.dbcConnector.DatasetIsEmpty(dsPartsUsed) Then
            Else
                'Populate all items with any information on the Parts List
                For iParts As Integer = 0 To dsPartsUsed.Tables(0).Rows.Count - 1
                    Dim drRecord As DataRow = dsPartsUsed.Tables(0).Rows(iParts)
                    ' Picks are matched on both ProductID and MixName, and only the first matching
                    ' row is reduced. The same product in two mixes is tracked separately.
                    dtvOutstanding.RowFilter = "ProductID = " & drRecord.Item("ProductID") & " AND MixName = " & typConnection.dbcConnector.Str2RowFilter(drRecord.Item("MixName").ToString)
                    If dtvOutstanding.Count > 0 Then
                        If Val(dtvOutstanding.Item(0).Item("SOHConvQty").ToString) > 0 Then
                            ' Picked quantities are divided by SOHConvQty to get the parts-list
                            ' unit, rounded to 6 places. For example, 50 picked with SOHConvQty 25
                            ' deducts 2. When SOHConvQty is 0 or missing, PickedQty is deducted as
                            ' it is.
                            dtvOutstanding.Item(0).Item("OutstandingQty") -= gcmlFunction.RoundNumber(CDec(drRecord.Item("PickedQty")) / CDec(dtvOutstanding.Item(0).Item("SOHConvQty")), 6)
                        Else
                            dtvOutstanding.Item(0).Item("OutstandingQty") -= drRecord.Item("PickedQty")
                        End If

                        'Check to see if all parts have been picked and correct the value
                        If dtvOutstanding.Item(0).Item("OutstandingQty") < 0 Then
                            dtvOutstanding.Item(0).Item("OutstandingQty") = 0
                        End If

                    End If
                Next
            End If
            dtvOutstanding.Table.AcceptChanges()

            ' Outstanding mode returns the outstanding view itself, with Quantity replaced by
            ' OutstandingQty.
            If bOutstanding Then
                'Outstanding qty - populate parts with unpicked parts
                dtvParts = dtvOutstanding
                PopulateQtyFromOutstanding(dtvParts, typConnection)
            Else
                ' Passed Quantity - 
                ' Find the parts list with the unpicked parts, then make the required adjustments to return a Parts List dv
                ' dtvOutstanding is the parts list with unpicked parts
                ' dtvParts is the parts list with the new decPickQty passed in
                dtvParts = clsBatchCardLine.InitialisePartsDataview(typConnection)

                'Populate the dataview with the parts details
                GetPartsList(typBatchCard, typProdAltUOM, dtvParts, decPickQty, dtvWastage, typConnection, True, bExcludeConsumables, dicFinishedProds)
                dtvParts.RowFilter = ""
                dtvParts.Table.AcceptChanges()

                'GetPartsList will return a quantity for all parts regardless of what has already been picked.
                'adjust if there is nothing left to Pick
                For iCount As Integer = 0 To dtvParts.Count - 1
                    ' This lookup matches on ProductID only and uses the first row, unlike the
                    ' parts-used loop, which also matches MixName.
                    dtvOutstanding.RowFilter = "ProductID = " & dtvParts.Item(iCount).Item("ProductID")
                    If dtvOutstanding.Count > 0 Then
                        'Work out the quantities. i.e. if the outstanding pick qty is 10 and they want to scan 20. Then scan in the outstanding.
                        If dtvOutstanding.Item(0).Item("OutstandingQty") = 0 Then
                            'The outstanding quantity has been satisfied so remove from the view
                            dtvParts.Item(iCount).Item("Delete") = YesNoType.Yes

                        Else
                            'Check if we can use all the parts for this product
                            If Not bOutstanding Then
                                If dtvParts.Item(iCount).Item("Quantity") > dtvOutstanding.Item(0).Item("OutstandingQty") Then
                                    'We cannot use all the parts for this product.
                                    dtvParts.Item(iCount).Item("Quantity") = dtvOutstanding.Item(0).Item("OutstandingQty")
                                ElseIf dtvParts.Item(iCount).Item("Quantity") = 0 Then
                                    dtvParts.Item(iCount).Item("Quantity") = dtvOutstanding.Item(0).Item("OutstandingQty")
                                End If
                            End If
                        End If
                    End If
                Next iCount  'For the passed pick qty
            End If
        Catch ex As Exception
            ' On error the caller gets whatever dtvParts holds at that point, which may be the
            ' empty view it was declared with.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return dtvParts

    End Function

    Private Shared Sub PopulateQtyFromOutstanding(ByVal dtvOutStanding As DataView, _
                                                  ByVal typConnection As clsConnectionVars)

        Try
            ' The same view may still carry a RowFilter from the parts-used loop. Without clearing
            ' it, only the last filtered row would be adjusted and the rest would keep their full
            ' quantities.
            dtvOutStanding.RowFilter = ""
            For iRow As Integer = 0 To dtvOutStanding.Count - 1
                If dtvOutStanding(iRow)("Quantity") = 0 Then
                    dtvOutStanding.Item(iRow).Item("Delete") = YesNoType.Yes
                Else
                    dtvOutStanding(iRow)("Quantity") = dtvOutStanding(iRow)("OutstandingQty")
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Initialises and populates the dataview with all the requested BatchCard's Parts information. Changed to use base Unit.
    ''' </summary>
    ''' <param name="typBatchCard">The Batch Card to retrieve</param>
    ''' <param name="typProdAltUOM">A alternate UOM which is used to set the dtvParts quantity and UOM</param>
    ''' <param name="dtvParts">The dataview to load the parts information into</param>
    ''' <param name="decPassedQuantity">The quantity to be filled in the dtvParts's quantity column.</param>
    ''' <param name="typConnection">The connection</param>
    ''' <remarks></remarks>
    Public Shared Sub GetPartsList(ByVal typBatchCard As cls_FML_BatchCard, _
                                   ByVal typProdAltUOM As cls_ProdAltUOM, _
                                   ByVal dtvParts As DataView, _
                                   ByVal decPassedQuantity As Decimal, _
                                   ByVal dtvWastage As DataView, _
                                   ByVal typConnection As clsConnectionVars, _
                                   Optional ByVal bForPick As Boolean = False, _
                                   Optional ByVal bExcludeConsumables As Boolean = False, _
                                   Optional ByVal dicFinishProducts As Dictionary(Of Long, cls_PickProduct) = Nothing)

        Try
            ' A zero quantity leaves dtvParts exactly as passed, so callers get an empty view
            ' back, and PopulateBatchCardLines then builds an empty BatchLines array.
            If decPassedQuantity = 0 Then Exit Sub

            Dim decSOHInMultiplierUOM As Decimal

            If dicFinishProducts Is Nothing OrElse dicFinishProducts.Count = 0 Then
                GetProductPartsList(typBatchCard, typProdAltUOM, dtvParts, decPassedQuantity, dtvWastage, typConnection, bForPick, bExcludeConsumables)
            Else
                For Each lFinProdID As Long In dicFinishProducts.Keys
                    ' With finished products, each product's stock-on-hand quantity, converted to
                    ' the formula UOM, is used as the quantity. decPassedQuantity then only has to
                    ' be non-zero to get past the check above.
                    decSOHInMultiplierUOM = clsUnitOfMeasure.GetFromStockOnHandUOMQty(lFinProdID, typBatchCard.Formula.UOMID, dicFinishProducts(lFinProdID).SOHQuantity, typConnection)
                    ' ProductID is overwritten for each finished product because
                    ' GetProductPartsList reads the product from the batch card rather than from a
                    ' parameter.
                    typBatchCard.ProductID = lFinProdID
                    typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, lFinProdID, typBatchCard.UOMID)
                    GetProductPartsList(typBatchCard, typProdAltUOM, dtvParts, decSOHInMultiplierUOM, dtvWastage, typConnection, bForPick, bExcludeConsumables)
                Next

                ' ProductID is not put back to its value before the loop; it is left at 0, so a
                ' caller that reuses typBatchCard after passing a non-empty dictionary sees
                ' ProductID 0.
                typBatchCard.ProductID = 0
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Sub

#End Region

End Class
