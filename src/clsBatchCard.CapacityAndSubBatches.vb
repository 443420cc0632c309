' Updates print tracking on batch card rows, builds the empty dataset used by the serial and batch
' grids, and walks a batch card's formula tree to check work-centre capacity or to create
' sub-batch cards. CheckCapacityAllBatchCards is the entry point for the check: it calls
' CheckCapacitySubBatchCards, which scales every made-item line by the card's quantity, target
' weight, wastage and usable stock, and hands each line to CheckCapacityBatchCard. That method
' sizes a simulated sub-batch card, records breaches through CheckCapacityFMWorkCentre, and
' recurses into the next level. CreateSubBatchCards repeats the same line scaling but passes each
' line to CreateBatchCard, and it also accepts forced quantities. The card's _dicProdWH stock
' dictionary is shared state: each line that draws on stock reduces it.
Imports DBConnector.DBConnector
Imports DBStructure.Mod_GlobalVariables
Imports System.Data.SqlClient
Imports ManageParameters.ManageParameters
Imports AdvancedTextBox
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.XtraEditors.Filtering.Templates

Partial Public Class clsBatchCard
    Implements iGetDetails


#Region "OtherProcedures"
    ''' <summary>
    ''' Stores the printed version number and the issue date on one FML_BatchCard row, matched by
    ''' ID.
    ''' </summary>
    Public Shared Sub UpdatePrintVersion(lBatchCardID As Long, iVersion As Integer, dteIssuedDate As Date, ByVal typConnection As clsConnectionVars)
        Try

            Dim sSQL As String = ""

            ' The SQL is built by string concatenation, and the date is formatted by the
            ' connector's Date2SQL so the database can read it.
            sSQL = "UPDATE FML_BatchCard SET PrintVersion = " & iVersion
            sSQL = sSQL & ", IssuedDate =  " & typConnection.dbcConnector.Date2SQL(dteIssuedDate)
            sSQL = sSQL & " WHERE ID = " & lBatchCardID
            typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            ' Errors are reported through the shared handler and are not thrown, so the caller
            ' does not learn that the update failed.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Sets CompletedPrintFlag to 1 on the batch card row with the given ID. The SQL does not use
    ''' iVersion.
    ''' </summary>
    Public Shared Sub UpdateCompletedPrintFlagVersion(lBatchCardID As Long, iVersion As Integer, ByVal typConnection As clsConnectionVars)
        Try

            Dim sSQL As String = ""

            sSQL = "UPDATE FML_BatchCard SET CompletedPrintFlag = 1"
            sSQL = sSQL & " WHERE ID = " & lBatchCardID
            typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds an empty two-table DataSet for the serial and batch grids. If building fails, the
    ''' error is reported and the function returns Nothing.
    ''' </summary>
    Public Shared Function InitialisBatchSerialDataset(ByVal typConnection As clsConnectionVars) As DataSet

        Try
            Dim dstSerialBatch As New DataSet
            ' The first table is named "Table". It holds the product lines, with traceability,
            ' grade, bin, UOM and conversion quantities.
            Dim dtSerialGrid As New DataTable("Table")
            ' "Batches" holds one row for each serial or batch number of a product, keyed by
            ' ProductID.
            Dim dtBatchesGrid As New DataTable("Batches")

            dstSerialBatch.Tables.Add(dtSerialGrid)
            dstSerialBatch.Tables.Add(dtBatchesGrid)

            With dtSerialGrid
                .Columns.Add(New DataColumn("ID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("ProductID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("ProductCode", GetType(System.String)))
                .Columns.Add(New DataColumn("ProductDesc", GetType(System.String)))
                .Columns.Add(New DataColumn("TraceabilityID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("Qty", GetType(System.Decimal)))
                .Columns.Add(New DataColumn("UseByDate", GetType(System.DateTime)))
                .Columns.Add(New DataColumn("MfgDate", GetType(System.DateTime)))
                .Columns.Add(New DataColumn("GradeID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("GradeCode", GetType(System.String)))
                .Columns.Add(New DataColumn("BinLocationID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("BinLocationCode", GetType(System.String)))
                .Columns.Add(New DataColumn("UOMID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("UOMCode", GetType(System.String)))
                .Columns.Add(New DataColumn("NonYieldFlag", GetType(System.Int32)))
                .Columns.Add(New DataColumn("SOHConvQty", GetType(System.Decimal)))
                .Columns.Add(New DataColumn("BaseUOMConvQty", GetType(System.Decimal)))
                .Columns.Add(New DataColumn("AvailQty", GetType(System.Decimal)))
                .Columns.Add(New DataColumn("NonInventory", GetType(System.Int32)))
            End With

            With dtBatchesGrid
                .Columns.Add(New DataColumn("ID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("ProductID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("SerialBatch", GetType(System.String)))
                .Columns.Add(New DataColumn("ActualSerialBatch", GetType(System.String)))
                .Columns.Add(New DataColumn("Qty", GetType(System.Decimal)))
                .Columns.Add(New DataColumn("UseByDate", GetType(System.DateTime)))
                .Columns.Add(New DataColumn("MfgDate", GetType(System.DateTime)))
                .Columns.Add(New DataColumn("GradeID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("GradeCode", GetType(System.String)))
                .Columns.Add(New DataColumn("BinLocationID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("BinLocationCode", GetType(System.String)))
                .Columns.Add(New DataColumn("AvailQty", GetType(System.Decimal)))
                .Columns.Add(New DataColumn("NonYieldFlag", GetType(System.Int32)))
            End With
            ' SetDefault runs on the default table and then by name on "Batches", so both tables
            ' get the same treatment.
            gcmlFunction.SetDefault(dstSerialBatch)
            gcmlFunction.SetDefault(dstSerialBatch, "Batches")

            Return dstSerialBatch
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ' CheckCapacity of work centre
    Private Shared Function CheckCapacityFMWorkCentre(typParentBatchCard As cls_FML_BatchCard, lThisProductID As Long, lThisUOMID As Long, typFMWC As cls_FML_FMWorkCentre, decBatchQuantity As Decimal, dtvParentWastage As DataView, ByRef lstCapacityBreach As List(Of clsCapacityBreach), ByVal typConnection As clsConnectionVars) As Boolean
        ' Tests one card's quantity against its work centre's minimum and maximum. Any breach is
        ' added to lstCapacityBreach together with the scaled quantities and the multiplier that
        ' would satisfy the limit. It returns False when a breach is found; callers also read the
        ' breach list.
        Try
            Dim sError As String = ""
            Dim typCapacityBreach As New clsCapacityBreach
            ' The code of the capacity UOM, used only to fill in the breach messages.
            Dim sUOMWC As String = clsParamVar.GetValue(typConnection, "UNIT_OF_MEASURE", ManageParameters.ReturnTypes.ID, typFMWC.CapacityUOMID, ManageParameters.ReturnTypes.Code)
            Dim decWastage As Decimal = 0
            ' Capacity is judged on the card's formula quantity plus wastage (for a sub-batch,
            ' the simulated sub-batch card). decBatchQuantity is only recorded as OrigQty.
            Dim decTotalBatchQty As Decimal = typParentBatchCard.FormulaQty


            ' Both UOM fields take the line's UOM. The breach keeps the requested quantity, while
            ' the tests below use the card's formula quantity.
            typCapacityBreach.OrigQty = decBatchQuantity
            typCapacityBreach.BatchUOMID = lThisUOMID
            typCapacityBreach.ProductUOMID = lThisUOMID
            typCapacityBreach.ProductID = lThisProductID
            typCapacityBreach.typFMWC = typFMWC
            typCapacityBreach.BatchMultiplier = 1

            ' Wastage is added only when the work centre has a minimum or a maximum. With no
            ' limits, no test below can fire.
            If typFMWC.MinQuantity > 0 Or typFMWC.MaxQuantity > 0 Then

                ' This looks up wastage by ProductID alone. Only the first matching row is used.
                dtvParentWastage.RowFilter = " ProductID = " & typCapacityBreach.ProductID

                If dtvParentWastage.Count > 0 Then
                    decWastage = dtvParentWastage.Item(0)("Wastage")
                End If

                ' The filter is cleared because the caller reuses the same view and filters it
                ' again for its own lookups.
                dtvParentWastage.RowFilter = ""


                ' For example, a formula quantity of 200 with 5% wastage gives 200 × 105 / 100 =
                ' 210.
                decTotalBatchQty = decTotalBatchQty * ((100 + decWastage) / 100)
            End If


            ' When the minimum equals the maximum, the work centre runs only fixed-size batches,
            ' so the quantity must be a whole multiple of that size. A difference of 0.1 or more
            ' from a multiple counts as a breach.
            If typFMWC.MinQuantity = typFMWC.MaxQuantity And typFMWC.MinQuantity > 0 Then
                If clsBatchPlanning.GetMultipleOfDifference(decTotalBatchQty, typFMWC.MinQuantity, typConnection) >= 0.1 Then
                    Dim typThisLine As New cls_FML_FormulaLine
                    sError = typConnection.chlHandler.GetMLMessage("clsBatchCard_12", {typFMWC._WorkCentre.Code, typConnection.mlpProcessor.FormatNumber(typFMWC.MinQuantity, "Round_3"), sUOMWC, typConnection.mlpProcessor.FormatNumber(decTotalBatchQty, "Round_3")})

                    typCapacityBreach.ScaledQty = typFMWC.MinQuantity
                    typCapacityBreach.ErrorMessage = sError
                    ' The card's own quantity is rescaled in the same ratio. For example, Quantity
                    ' 420 with a total of 210 and a fixed size of 100 gives 420 / 210 × 100 = 200.
                    typCapacityBreach.BatchScaledQty = typParentBatchCard.Quantity / decTotalBatchQty * typCapacityBreach.ScaledQty
                    ' This is the number of fixed-size runs needed to cover the total. For
                    ' example, 210 against 100 gives Floor(2.1) + 1 = 3.
                    typCapacityBreach.BatchMultiplier = Math.Floor(decTotalBatchQty / typFMWC.MinQuantity) + 1
                    lstCapacityBreach.Add(typCapacityBreach)

                    Return False
                End If

            Else

                ' Otherwise only the minimum is tested, against the total rounded to 2 decimals.
                ' For example, a total of 30 against a minimum of 50 is a breach.
                If typFMWC.MinQuantity > 0 AndAlso gcmlFunction.RoundNumber(decTotalBatchQty, 2) < typFMWC.MinQuantity Then

                    sError = typConnection.chlHandler.GetMLMessage("clsBatchCard_13", {typFMWC._WorkCentre.Code, typConnection.mlpProcessor.FormatNumber(typFMWC.MinQuantity, "Round_3"), sUOMWC, typConnection.mlpProcessor.FormatNumber(decTotalBatchQty, "Round_3")})

                    typCapacityBreach.ScaledQty = typFMWC.MinQuantity
                    ' With a total of 30, a minimum of 50 and Quantity 60, this gives 60 / 30 × 50
                    ' = 100. The multiplier is Floor(30 / 50) + 1 = 1.
                    typCapacityBreach.BatchScaledQty = typParentBatchCard.Quantity / decTotalBatchQty * typCapacityBreach.ScaledQty
                    typCapacityBreach.ErrorMessage = sError
                    typCapacityBreach.BatchMultiplier = Math.Floor(decTotalBatchQty / typFMWC.MinQuantity) + 1
                    lstCapacityBreach.Add(typCapacityBreach)
                    Return False
                End If
            End If

            ' sError is only set on paths that have already returned, so this check acts as a
            ' final guard.
            If sError <> "" Then
                Return False
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Entry point for the capacity check. It first walks the sub-batch tree, then checks the
    ''' card's own work centre. The returned bPass reflects only the sub-batch walk; breaches at the
    ''' top level appear only in lstCapacityBreach.
    ''' </summary>
    Public Shared Function CheckCapacityAllBatchCards(typFML_BatchCard As cls_FML_BatchCard, ByRef lstCapacityBreach As List(Of clsCapacityBreach), ByRef lstMBFormWorkCentres As List(Of cls_FML_FMWorkCentre), typConnection As clsConnectionVars) As Boolean
        Try


            Dim bPass As Boolean = True
            Dim typThisFMWC As New cls_FML_FMWorkCentre
            ' All levels are checked only when the card both creates sub-batches and asks for all
            ' levels. Otherwise only the first level of made items is checked.
            If typFML_BatchCard._CreateSubBatches Then
                bPass = CheckCapacitySubBatchCards(typFML_BatchCard, typFML_BatchCard._CreateAllLevels, lstCapacityBreach, lstMBFormWorkCentres, typConnection)
            Else
                bPass = CheckCapacitySubBatchCards(typFML_BatchCard, False, lstCapacityBreach, lstMBFormWorkCentres, typConnection)
            End If

            ' The card's own work centre comes from the shared list, which is keyed by formula.
            typThisFMWC = clsFMWorkCentre.GetFMWCListItem(typFML_BatchCard.FormulaID, lstMBFormWorkCentres, typConnection)

            Dim dtvParentFormulaWastage As DataView = clsFML_Wastage.GetFML_WastageLinesForFormula_Cached(typFML_BatchCard.FormulaID, typConnection)

            ' The top card is checked with its own Quantity recorded as OrigQty, and wastage is
            ' read from the parent formula's lines.
            CheckCapacityFMWorkCentre(typFML_BatchCard, typFML_BatchCard.ProductID, typFML_BatchCard.UOMID, typThisFMWC, typFML_BatchCard.Quantity, dtvParentFormulaWastage, lstCapacityBreach, typConnection)

            ' The sub-batch walk drew down the stock held in this dictionary. Clearing it makes
            ' any later pass reload stock levels from the warehouse.
            typFML_BatchCard._dicProdWH.Clear()

            Return bPass
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sizes one simulated sub-batch card for a made-item line. The line is split across the work
    ''' centre's capacity, the simulated card is checked against that capacity, and the check then
    ''' recurses into the sub-formula's own made items. It returns False if no work centre is set up
    ''' for the sub-formula or if a deeper check fails.
    ''' </summary>
    Private Shared Function CheckCapacityBatchCard(typFormulaLine As cls_FML_FormulaLine, typParentBatch As cls_FML_BatchCard, bCreateSubLevels As Boolean, dtvWastage As DataView, ByRef lstCapacityBreach As List(Of clsCapacityBreach), ByRef lstMBFormWorkCentres As List(Of cls_FML_FMWorkCentre), ByVal typConnection As clsConnectionVars) As Boolean

        Dim bPass As Boolean = True

        Try

            Dim typThisNewBatchCard As New cls_FML_BatchCard
            Dim decThisQty As Decimal
            Dim typThisFMWC As cls_FML_FMWorkCentre
            Dim typProdAltUOM As cls_ProdAltUOM
            Dim lGoesToWHID As Long = -1
            Dim typMasterBatch As New cls_FML_MasterBatch
            Dim decWastage As Decimal = 0
            ' The work centre is searched first in the list passed down the recursion.
            typThisFMWC = clsFMWorkCentre.GetFMWCListItem(typFormulaLine.OtherFormulaID, lstMBFormWorkCentres, typConnection)
            Dim typProduct As cls_Product
            Dim iNumberBatchCards As Integer
            Dim typProcedure As cls_FML_Procedure
            Dim decMaxQty As Decimal

            ' If the work centre is not in the list, it is looked up by formula. An ID of 0 means
            ' none is configured: the user is told the formula code and the check stops.
            If typThisFMWC Is Nothing Then
                Dim lFMWorkCentreID As Long = clsFMWorkCentre.GetFMWorkCentreID(typFormulaLine.OtherFormulaID, typConnection)
                If lFMWorkCentreID = 0 Then
                    Dim typFormula As New clsFormula
                    Dim sFormulaCode As String = ""
                    Dim sFormulaDesc As String = ""
                    typFormula.GetDetails(typFormulaLine.OtherFormulaID, sFormulaCode, sFormulaDesc, "", "", eSearchField.ID, typConnection.chlHandler)
                    typConnection.chlHandler.MLMsg_Handler("clsBatchCard_4", MsgBoxStyle.Exclamation, {sFormulaCode})
                    Return False
                End If
                typThisFMWC = clsFMWorkCentre.GetFML_FMWorkCentre(lFMWorkCentreID, typConnection, True)
            End If

            ' The maximum is converted from the capacity UOM into the line's UOM so it can divide
            ' the line quantity. The branch tests below still compare the raw MaxQuantity and
            ' MinQuantity in the capacity UOM.
            decMaxQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typThisFMWC.CapacityUOMID, typFormulaLine.UOMID, typFormulaLine.ProductID, typThisFMWC.MaxQuantity, typConnection)
            typProduct = clsProduct.GetProduct(typConnection, typFormulaLine.ProductID, False, True)
            typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lGoesToWHID, typFormulaLine.ProductID, typFormulaLine.UOMID)
            ' The sub-formula's default procedure is passed to the simulated card header.
            typProcedure = clsProcedure.GetFML_Procedure_Cached("WHERE FormulaID = " & typFormulaLine.OtherFormulaID & " AND DefaultEntry = " & 1, typConnection, False)

            decThisQty = typFormulaLine.Quantity

            ' For a fixed-size work centre, wastage is first removed from the line quantity. For
            ' example, 525 with 5% wastage gives 525 × 100 / 105 = 500. With a converted maximum
            ' of 120: Int(500 / 120) = 4, and the remainder of 20 adds a fifth card, each card set
            ' to 120.
            If typThisFMWC.MaxQuantity = typThisFMWC.MinQuantity And typThisFMWC.MaxQuantity > 0 Then
                dtvWastage.RowFilter = " ProductID = " & typFormulaLine.ProductID
                If dtvWastage.Count > 0 Then
                    decWastage = dtvWastage.Item(0)("Wastage")
                End If
                dtvWastage.RowFilter = ""

                decThisQty = decThisQty * 100 / (100 + decWastage)
                ' Each fixed-size card is set to the full maximum: one card for each whole
                ' maximum, and a remainder above 0.1 in the line's UOM adds one more card.
                iNumberBatchCards = Int(decThisQty / decMaxQty)
                If decThisQty Mod decMaxQty > 0.1 Then
                    iNumberBatchCards = iNumberBatchCards + 1
                End If
                decThisQty = decMaxQty
            ElseIf decThisQty > typThisFMWC.MaxQuantity And typThisFMWC.MaxQuantity > 0 Then
                ' Adding one whenever the rounded count is below the exact ratio gives a ceiling.
                ' For example, 250 / 100 = 2.5 leads to 3 cards of 83.333. An exact 200 / 100
                ' gives 2 cards of 100.
                iNumberBatchCards = gcmlFunction.RoundNumber(decThisQty / decMaxQty, 0)
                If iNumberBatchCards < decThisQty / decMaxQty Then
                    iNumberBatchCards = iNumberBatchCards + 1
                End If
                decThisQty = decThisQty / iNumberBatchCards
            Else
                iNumberBatchCards = 1
            End If

            ' The first header uses the parent's wastage view and the unrounded quantity. It
            ' serves only the capacity check on the next line.
            typThisNewBatchCard = PopulateBatchHeader(typFormulaLine, typParentBatch, typThisFMWC, decThisQty, typProdAltUOM, typProcedure, typProduct, dtvWastage, typConnection)
            If typThisNewBatchCard Is Nothing Then Return False

            ' Breaches for this level are collected here. The return value is not used, so the
            ' walk continues into deeper levels.
            CheckCapacityFMWorkCentre(typThisNewBatchCard, typFormulaLine.ProductID, typFormulaLine.UOMID, typThisFMWC, decThisQty, dtvWastage, lstCapacityBreach, typConnection)

            ' Rounding keeps 3 decimals above 10 and 4 at or below. For example, 83.33333 becomes
            ' 83.333 and 2.123456 becomes 2.1235.
            If decThisQty > 10 Then
                decThisQty = gcmlFunction.RoundNumber(decThisQty, 3)
            Else
                decThisQty = gcmlFunction.RoundNumber(decThisQty, 4)
            End If

            ' The card is rebuilt from the sub-formula's wastage lines and the rounded quantity.
            ' The recursion below uses this second card.
            dtvWastage = clsFML_Wastage.GetFML_WastageLinesForFormula_Cached(typFormulaLine.OtherFormulaID, typConnection)
            typThisNewBatchCard = PopulateBatchHeader(typFormulaLine, typParentBatch, typThisFMWC, decThisQty, typProdAltUOM, typProcedure, typProduct, dtvWastage, typConnection)
            If typThisNewBatchCard Is Nothing Then Return False

            ' The new card's own flags decide whether its sub-batches are checked.
            If typThisNewBatchCard._CreateSubBatches Then
                bPass = CheckCapacitySubBatchCards(typThisNewBatchCard, typThisNewBatchCard._CreateAllLevels, lstCapacityBreach, lstMBFormWorkCentres, typConnection)
            End If

            ' A parent that asked for all levels forces the check again with all levels. If both
            ' conditions hold, the result of this second call replaces the first.
            If bCreateSubLevels Then
                bPass = CheckCapacitySubBatchCards(typThisNewBatchCard, True, lstCapacityBreach, lstMBFormWorkCentres, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return bPass
    End Function

    ''' <summary>
    ''' For each line of the card's formula that is made from another formula, this works out the
    ''' quantity needed for this card and passes it to CheckCapacityBatchCard. It stops at the first
    ''' line whose check fails.
    ''' </summary>
    Private Shared Function CheckCapacitySubBatchCards(typBatchCard As cls_FML_BatchCard, bCheckAllLevels As Boolean, ByRef lstCapacityBreach As List(Of clsCapacityBreach), ByRef lstMBFormWorkCentres As List(Of cls_FML_FMWorkCentre), ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim bPass As Boolean = True
            Dim decBaseQty As Decimal
            Dim decMultiplier As Decimal
            Dim dtvWastage As DataView
            Dim sFilter As String = ""
            Dim decThisWastageValue As Decimal
            Dim typFormulaLine As cls_FML_FormulaLine
            Dim decTargetAmount As Decimal
            Dim decParentTargetAmount As Decimal
            Dim bProductTargetWeight As Boolean
            Dim typProdAltUOM As New cls_ProdAltUOM
            Dim lGoesToWHID As Long = -1

            ' The card's formula quantity drives the scaling of every line.
            decParentTargetAmount = typBatchCard.FormulaQty
            dtvWastage = clsFML_Wastage.GetFML_WastageLinesForFormula_Cached(typBatchCard.FormulaID, typConnection)

            'Get prod UOM target amount from Products UOM screen Product information tab
            If clsProduct.GetDefaultProductTargetAmount(lGoesToWHID, typBatchCard.ProductID, typProdAltUOM, typConnection) = True Then
                bProductTargetWeight = True
                ' If the product defines a target weight, the quantity is rescaled by declared
                ' over target weight. For example, 1000 × 500 / 510 ≈ 980.39. Dividing by a
                ' BaseQty of 100 then gives a multiplier of about 9.8039.
                decParentTargetAmount = decParentTargetAmount * (typProdAltUOM.DeclaredWeight / typProdAltUOM.TargetWeight)
            End If

            decBaseQty = typBatchCard.Formula.BaseQty
            decMultiplier = decParentTargetAmount / decBaseQty
            For iLine As Integer = 0 To typBatchCard.Formula.FormulaLines.Count - 1
                With typBatchCard.Formula.FormulaLines(iLine)

                    ' A made item with no linked formula takes its product's formula. It gets -1
                    ' when the product has none, so the lookup is not repeated on later passes and
                    ' the line fails the > 0 test below. This changes the card's own formula line.
                    If ._IsAddedFormula = False And ._IsMakeItem = True And .OtherFormulaID = 0 Then
                        Dim lMakeItemFormulaID As Long = clsProduct.GetProduct(typConnection, .ProductID).FormulaID
                        If lMakeItemFormulaID > 0 Then
                            .OtherFormulaID = lMakeItemFormulaID
                        Else
                            .OtherFormulaID = -1
                        End If
                    End If

                    If .OtherFormulaID > 0 And ._IsAddedFormula = False Then

                        ' The line is cloned so the scaling below does not alter the card's
                        ' formula.
                        typFormulaLine = .Clone(typConnection)
                        sFilter = " FinishedProductID = " & typBatchCard.ProductID & " AND ProductID = " & typFormulaLine.ProductID
                        sFilter = sFilter & " AND FormulaLineID > 0 "
                        dtvWastage.RowFilter = sFilter

                        ' Wastage and the target amount are used only when exactly one row
                        ' matches. Zero or several matching rows mean neither is applied.
                        If dtvWastage.Count = 1 Then
                            decThisWastageValue = dtvWastage.Item(0)("Wastage")
                            decTargetAmount = dtvWastage.Item(0)("TargetAmount")
                        Else
                            decThisWastageValue = 0
                            decTargetAmount = 0
                        End If

                        ' Pre-pack and packaging lines are per unit of the card. Their original
                        ' quantity is multiplied by the card quantity expressed in its
                        ' stock-on-hand UOM.
                        If typFormulaLine.IsPrePack = DBConnector.YesNoType.Yes OrElse typFormulaLine.IsPackaging = DBConnector.YesNoType.Yes Then
                            With typBatchCard
                                typFormulaLine.Quantity = typFormulaLine._OrigQuantity * clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductID, .UOMID, .Quantity, typConnection)
                            End With
                        ElseIf bProductTargetWeight = True AndAlso decTargetAmount <> 0 Then
                            'this wastage is fromt he Fwasttage grid on the batch card screen (as this is how it calculates when recalc button is pushed)
                            If typFormulaLine.Quantity = typFormulaLine._OrigQuantity Then typFormulaLine.Quantity = (decTargetAmount / typProdAltUOM.DeclaredWeight) * decBaseQty * decMultiplier
                        Else
                            'this wastage is fromt he Fwasttage grid on the batch card screen (as this is how it calculates when recalc button is pushed)
                            If typFormulaLine.Quantity = typFormulaLine._OrigQuantity Then typFormulaLine.Quantity = typFormulaLine.Quantity * decMultiplier
                        End If

                        'this wastage is on the formula line and is included in the qty of the formula line
                        If decThisWastageValue > 0 Then typFormulaLine.Quantity += ((decThisWastageValue / 100) * typFormulaLine.Quantity)

                        ' When the card uses existing stock, stock on hand is converted to the
                        ' line's UOM and used first. For example, a need of 50 against stock of 30
                        ' leaves 20 to make, and the stored stock drops to 0.
                        If typBatchCard._UseExistingStock Then
                            Dim decSOHQty As Decimal
                            ' Each product's stock is loaded once per card. Later lines for the
                            ' same product draw on what earlier lines left.
                            If Not typBatchCard._dicProdWH.ContainsKey(.ProductID) Then
                                typBatchCard._dicProdWH.Add(.ProductID, clsProductWarehouse.GetWMS_ProdWH(typBatchCard.WarehouseID, lGoesToWHID, .ProductID, typConnection))
                            End If
                            decSOHQty = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductID, .UOMID, typFormulaLine.Quantity, typConnection)
                            If typBatchCard._dicProdWH(.ProductID).SOHQty > 0 Then
                                Dim decUseStockAmount As Decimal = Math.Min(decSOHQty, typBatchCard._dicProdWH(.ProductID).SOHQty)
                                Dim decNewQty As Decimal = decSOHQty - decUseStockAmount
                                typBatchCard._dicProdWH(.ProductID).SOHQty -= decUseStockAmount
                                typFormulaLine.Quantity = clsUnitOfMeasure.GetFromStockOnHandUOMQty(.ProductID, .UOMID, decNewQty, typConnection)
                            End If
                        End If

                        ' Lines covered entirely by stock, or with no quantity, need no sub-batch
                        ' and are skipped.
                        If typFormulaLine.Quantity > 0 Then
                            bPass = CheckCapacityBatchCard(typFormulaLine, typBatchCard, bCheckAllLevels, dtvWastage, lstCapacityBreach, lstMBFormWorkCentres, typConnection)
                        End If

                        ' One failing line ends the walk, and its False is returned.
                        If Not bPass Then Return False
                    End If
                End With
            Next

            Return (True)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the sub-batch cards for each made-item line of the card. The scaling is the same as
    ''' in CheckCapacitySubBatchCards, so the two must stay in step. Created cards are tied to the
    ''' top-most master batch and batch card IDs, and progress can be shown on the optional
    ''' controls.
    ''' </summary>
    Private Shared Function CreateSubBatchCards(typBatchCard As cls_FML_BatchCard, bCreateAllLevels As Boolean, lstUseFormWorkCentres As List(Of cls_FML_FMWorkCentre), lTopMostMasterBatchID As Long, lTopMostBatchCardID As Long, ByVal typConnection As clsConnectionVars, Optional lstExtraMasterBatchIDs As List(Of Long) = Nothing, Optional ByRef prgProgress As ProgressBar = Nothing, Optional ByRef lblProgress As Label = Nothing, Optional lstNewBCQty As List(Of clsForceBatchQty) = Nothing) As Boolean

        Try

            Dim bPass As Boolean = True
            Dim decBaseQty As Decimal
            Dim decMultiplier As Decimal
            Dim dtvWastage As DataView
            Dim sFilter As String = ""
            Dim decThisWastageValue As Decimal
            Dim typFormulaLine As cls_FML_FormulaLine
            Dim decTargetAmount As Decimal
            Dim decParentTargetAmount As Decimal
            Dim bProductTargetWeight As Boolean
            Dim typProdAltUOM As New cls_ProdAltUOM
            Dim lGoesToWHID As Long = -1

            ' Same target-weight and multiplier derivation as in the capacity check.
            decParentTargetAmount = typBatchCard.FormulaQty
            dtvWastage = clsFML_Wastage.GetFML_WastageLinesForFormula_Cached(typBatchCard.FormulaID, typConnection)

            'Get prod UOM target amount from Products UOM screen Product information tab
            If clsProduct.GetDefaultProductTargetAmount(lGoesToWHID, typBatchCard.ProductID, typProdAltUOM, typConnection) = True Then
                bProductTargetWeight = True
                decParentTargetAmount = decParentTargetAmount * (typProdAltUOM.DeclaredWeight / typProdAltUOM.TargetWeight)
            End If

            decBaseQty = typBatchCard.Formula.BaseQty
            decMultiplier = decParentTargetAmount / decBaseQty
            For iLine As Integer = 0 To typBatchCard.Formula.FormulaLines.Count - 1
                With typBatchCard.Formula.FormulaLines(iLine)

                    ' The formula link is resolved the same way as in the capacity check. A value
                    ' of -1 marks a made item without a formula.
                    If ._IsAddedFormula = False And ._IsMakeItem = True And .OtherFormulaID = 0 Then
                        Dim lMakeItemFormulaID As Long = clsProduct.GetProduct(typConnection, .ProductID).FormulaID
                        If lMakeItemFormulaID > 0 Then
                            .OtherFormulaID = lMakeItemFormulaID
                        Else
                            .OtherFormulaID = -1
                        End If
                    End If

                    If .OtherFormulaID > 0 And ._IsAddedFormula = False Then

                        ' The line is cloned so the card's formula line keeps its original
                        ' quantity.
                        typFormulaLine = .Clone(typConnection)
                        sFilter = " FinishedProductID = " & typBatchCard.ProductID & " AND ProductID = " & typFormulaLine.ProductID
                        sFilter = sFilter & " AND FormulaLineID > 0 "
                        dtvWastage.RowFilter = sFilter

                        ' Exactly one matching wastage row is needed. Otherwise no wastage and no
                        ' target amount are applied.
                        If dtvWastage.Count = 1 Then
                            decThisWastageValue = dtvWastage.Item(0)("Wastage")
                            decTargetAmount = dtvWastage.Item(0)("TargetAmount")
                        Else
                            decThisWastageValue = 0
                            decTargetAmount = 0
                        End If

                        If typFormulaLine.IsPrePack = DBConnector.YesNoType.Yes OrElse typFormulaLine.IsPackaging = DBConnector.YesNoType.Yes Then
                            With typBatchCard
                                typFormulaLine.Quantity = typFormulaLine._OrigQuantity * clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductID, .UOMID, .Quantity, typConnection)
                            End With
                        ElseIf bProductTargetWeight = True AndAlso decTargetAmount <> 0 Then
                            'this wastage is fromt he Fwasttage grid on the batch card screen (as this is how it calculates when recalc button is pushed)
                            If typFormulaLine.Quantity = typFormulaLine._OrigQuantity Then typFormulaLine.Quantity = (decTargetAmount / typProdAltUOM.DeclaredWeight) * decBaseQty * decMultiplier
                        Else
                            'this wastage is fromt he Fwasttage grid on the batch card screen (as this is how it calculates when recalc button is pushed)
                            If typFormulaLine.Quantity = typFormulaLine._OrigQuantity Then typFormulaLine.Quantity = typFormulaLine.Quantity * decMultiplier
                        End If

                        'this wastage is on the formula line and is included in the qty of the formula line
                        If decThisWastageValue > 0 Then typFormulaLine.Quantity += ((decThisWastageValue / 100) * typFormulaLine.Quantity)

                        ' A forced quantity replaces the computed one after wastage and before
                        ' stock is used. If several entries match the product, the last one wins.
                        If lstNewBCQty IsNot Nothing AndAlso lstNewBCQty.Count > 0 Then
                            For Each typForceBatchQty As clsForceBatchQty In lstNewBCQty
                                If typForceBatchQty.ProductID = typFormulaLine.ProductID Then
                                    typFormulaLine.Quantity = typForceBatchQty.NewQTY
                                End If
                            Next
                        End If

                        ' Here the need is converted before the stock is loaded. The result
                        ' matches the capacity check because the conversion does not read the
                        ' dictionary.
                        If typBatchCard._UseExistingStock Then
                            Dim decSOHQty As Decimal = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductID, .UOMID, typFormulaLine.Quantity, typConnection)
                            If Not typBatchCard._dicProdWH.ContainsKey(.ProductID) Then
                                typBatchCard._dicProdWH.Add(.ProductID, clsProductWarehouse.GetWMS_ProdWH(typBatchCard.WarehouseID, lGoesToWHID, .ProductID, typConnection))
                            End If
                            If typBatchCard._dicProdWH(.ProductID).SOHQty > 0 Then
                                Dim decUseStockAmount As Decimal = Math.Min(decSOHQty, typBatchCard._dicProdWH(.ProductID).SOHQty)
                                Dim decNewQty As Decimal = decSOHQty - decUseStockAmount
                                typBatchCard._dicProdWH(.ProductID).SOHQty -= decUseStockAmount
                                typFormulaLine.Quantity = clsUnitOfMeasure.GetFromStockOnHandUOMQty(.ProductID, .UOMID, decNewQty, typConnection)
                            End If
                        End If

                        ' Only lines still needing a positive quantity create a card. The top-most
                        ' IDs and the progress controls are passed on to CreateBatchCard.
                        If typFormulaLine.Quantity > 0 Then
                            bPass = CreateBatchCard(typFormulaLine, typBatchCard, bCreateAllLevels, dtvWastage, lstUseFormWorkCentres, typConnection, lstExtraMasterBatchIDs, lTopMostMasterBatchID, lTopMostBatchCardID, prgProgress, lblProgress)
                        End If

                        ' Creation stops at the first line that fails. Cards already created for
                        ' earlier lines are not undone by this loop.
                        If Not bPass Then Return False
                    End If
                End With
            Next

            Return (True)

        Catch ex As Exception
            ' Exceptions are reported and turned into False, the same result a failed line gives.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region


End Class
