' Computes how much of each component a production batch card needs by scaling formula lines from
' the formula's base quantity to the batch quantity and adding wastage percentages. When the
' finished product has a default target amount, it switches to "ideal batching", where quantities
' come from declared and target weights. GetProductPartsList fills a parts DataView by filtering
' it and a wastage DataView once per line, then either creating a row or adding to an existing
' one. GetFormulaLineQty prices a single line, and GetFinishedProductQty runs it backwards from a
' component quantity to a finished quantity. The RowFilter of each passed DataView is shared state
' that these methods overwrite. Two status checks query the database and answer True whenever the
' query fails.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports System.Data.SqlClient
Imports DBConnector
Imports icsSync
Imports SystemPublicInterface.clsPublicInterface
Imports ManageParameters

Partial Public Class clsBatchCard
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Adds one row to dtvParts for each qualifying formula line, keyed by product, UOM, prepack
    ''' and packaging flags and parent mix name, for decPassedQuantity of the batch. If a matching
    ''' row already exists, StdQuantity is increased, so repeated calls keep adding. With bForPick
    ''' set, non-inventory lines are skipped. With bExcludeConsumables set, lines flagged consumable
    ''' are skipped. Errors go to the handler and are not rethrown.
    ''' </summary>
    Public Shared Sub GetProductPartsList(ByVal typBatchCard As cls_FML_BatchCard, ByVal typProdAltUOM As cls_ProdAltUOM, ByVal dtvParts As DataView, ByVal decPassedQuantity As Decimal, ByVal dtvWastage As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal bForPick As Boolean = False, Optional ByVal bExcludeConsumables As Boolean = False)
        Try
            Dim filter As String = ""
            Dim typLine As cls_FML_FormulaLine
            Dim drNew, drPart As DataRow
            Dim dcmQty As Decimal
            Dim ParentProdID As Long = -1
            Dim typPickProdAltUOM As cls_ProdAltUOM = New cls_ProdAltUOM
            Dim decFormulaQty As Decimal
            Dim decPackagingQty As Decimal
            Dim decFIXEDQty As Decimal
            Dim decBaseQty As Decimal
            ' The target quantity is the passed quantity unless ideal batching rescales it below.
            Dim decTargetQty As Decimal = decPassedQuantity
            Dim decQtyCompleted As Decimal
            Dim typVarianceSOUOM As cls_ProdAltUOM
            Dim decVarianceQty As Decimal
            Dim decActualQty As Decimal
            Dim decNewQty As Decimal
            Dim decDeclaredAmount As Decimal
            Dim bIsConsumable As Boolean
            Dim bNeedsIdealBatching As Boolean

            ' A zero quantity leaves dtvParts untouched and avoids the later division by
            ' decPassedQuantity when computing decFIXEDQty.
            If decPassedQuantity = 0 Then Exit Sub

            ' The target is scaled by DeclaredWeight/TargetWeight. For example, 100 passed with
            ' declared 500 and target 510 gives 100 × 500/510 ≈ 98.04.
            If clsProduct.GetDefaultProductTargetAmount(ParentProdID, typBatchCard.ProductID, typPickProdAltUOM, typConnection) Then
                bNeedsIdealBatching = True
                decTargetQty = decPassedQuantity * (typPickProdAltUOM.DeclaredWeight / typPickProdAltUOM.TargetWeight)
            End If

            decBaseQty = typBatchCard.Formula.BaseQty

            ' Multiplier per formula base unit: a target of 250 over a base of 100 gives 2.5, so a
            ' line of 4 becomes 10. With a base of 0 or less the multiplier stays 0, and
            ' non-packaging lines come out as zero.
            If decBaseQty > 0 Then decFormulaQty = decTargetQty / decBaseQty

            ' decFIXEDQty is the previously completed quantity, converted from the card's UOM to
            ' the formula's UOM, per unit of the passed quantity. For example, 50 completed
            ' against 200 passed gives 0.25. It only reaches newly created rows, through
            ' PopulatePartsLine.
            If typBatchCard.QtyCompleted > 0 Then
                decQtyCompleted = typBatchCard._OldQtyCompleted
                decQtyCompleted = clsUnitOfMeasure.GetUnitOfMeasureQty(typBatchCard.UOMID, typBatchCard.Formula.UOMID, typBatchCard.ProductID, decQtyCompleted, typConnection)
                decFIXEDQty = decQtyCompleted / decPassedQuantity
            End If

            For i = 0 To typBatchCard.Formula.FormulaLines.Count - 1
                typLine = typBatchCard.Formula.FormulaLines(i)

                ' Wastage and the declared target amount are used only when exactly one row
                ' matches the finished product, component and formula line; otherwise both are
                ' zero.
                filter = " FinishedProductID = " & typBatchCard.ProductID
                filter &= " AND ProductID = " & typLine.ProductID
                filter &= " AND FormulaLineID = " & typLine.ID
                dtvWastage.RowFilter = filter
                If dtvWastage.Count = 1 Then
                    typLine._Wastage = dtvWastage(0)("Wastage")
                    decDeclaredAmount = dtvWastage(0)("TargetAmount")
                Else
                    typLine._Wastage = 0
                    decDeclaredAmount = 0
                End If

                ' VB's And binds tighter than Or. So this reads as (not top level, not an added
                ' formula, not a mix heading, not packaging, not prepack) Or the parent product is
                ' the batch product. Packaging and prepack lines therefore qualify only through
                ' the second test.
                If typLine.TopLevel = False _
                    And typLine._IsAddedFormula = False _
                    And typLine.MixHeading = YesNoType.No _
                    And typLine.IsPackaging = False _
                    And typLine.IsPrePack = False _
                    Or typLine.ParentProductID = typBatchCard.ProductID Then
                    ' The parent mix name is part of the parts key, so the same component under
                    ' two mixes gets two rows.
                    typLine._ParentMixName = GetParentMixName(typLine, typBatchCard.Formula.FormulaLines, typConnection)

                    ' Narrows dtvParts to the row for this key; a count of 0 later means a new row
                    ' is needed. The mix name goes through Str2RowFilter before it enters the
                    ' filter expression.
                    filter = "ProductID = " & typLine.ProductID
                    filter &= " AND UOMID = " & typLine.UOMID
                    filter &= " AND IsPrePack = " & typLine.IsPrePack
                    filter &= " AND IsPackaging = " & typLine.IsPackaging
                    filter &= " AND MixName = " & typConnection.dbcConnector.Str2RowFilter(typLine._ParentMixName)
                    dtvParts.RowFilter = filter

                    ' Packaging and prepack lines scale by finished units, not by the formula
                    ' base. decPackagingQty is worked out on the first such line and reused for
                    ' the rest. If the passed quantity differs from FormulaQty, it is prorated:
                    ' passed 500 of 1000, Quantity 20 and conversion 12 give 0.5 × 20 × 12 = 120.
                    If typLine.IsPackaging = YesNoType.Yes Or typLine.IsPrePack = YesNoType.Yes Then
                        If decPackagingQty = 0 Then
                            If decPassedQuantity = typBatchCard.FormulaQty Then
                                decPackagingQty = typBatchCard.Quantity * typProdAltUOM.ConversionQty
                            Else
                                decPackagingQty = CDec(decPassedQuantity / typBatchCard.FormulaQty) * typBatchCard.Quantity * typProdAltUOM.ConversionQty
                            End If
                        End If
                        dcmQty = typLine.Quantity * decPackagingQty
                        ' Wastage is a percentage: 120 with 5% becomes 126.
                        If typLine._Wastage > 0 Then dcmQty += dcmQty * (typLine._Wastage / 100)

                        ' The product group ID is cached on the line, with -1 meaning not fetched
                        ' yet.
                        If typLine._ProductGroupID = -1 Then typLine._ProductGroupID = clsProduct.GetProductGroupID(typLine.ProductID, typConnection)

                        ' The line counts as consumable when its product group's FlagField5 is 1.
                        bIsConsumable = Val(clsParamVar.GetValue(typConnection, "PRODUCT_GROUP", ReturnTypes.ID, typLine._ProductGroupID, ReturnTypes.FlagField5, False, False)) = 1
                    Else
                        bIsConsumable = False
                        ' The ideal quantity is the line's declared amount over the product's
                        ' declared weight, times the base quantity, times the multiplier. For
                        ' example, 20/500 × 100 × 2.5 = 10. The result is then converted from the
                        ' formula's UOM to the line's UOM.
                        If bNeedsIdealBatching Then
                            dcmQty = ((CDec(decDeclaredAmount) / typPickProdAltUOM.DeclaredWeight) * decBaseQty) * decFormulaQty

                            dcmQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typBatchCard.Formula.UOMID, typLine.UOMID, typLine.ProductID, dcmQty, typConnection)
                        Else
                            dcmQty = typLine.Quantity * decFormulaQty
                        End If
                        If typLine._Wastage > 0 Then dcmQty += dcmQty * (typLine._Wastage / 100)
                    End If

                    ' Values above 10 keep 3 decimals and smaller ones keep 4, so 12.34567 becomes
                    ' 12.346 and 0.123456 becomes 0.1235.
                    If dcmQty > 10 Then
                        dcmQty = gcmlFunction.RoundNumber(dcmQty, 3)
                    Else
                        dcmQty = gcmlFunction.RoundNumber(dcmQty, 4)
                    End If

                    ' The stock-on-hand conversion is cached on the line, with -1 meaning unset.
                    ' It is 1 when the line's UOM is the stock UOM, otherwise the alternate UOM's
                    ' ConversionQty. It feeds SOHStdQuantity.
                    If typLine._SOHConversionQty = -1 Then
                        If typLine.UOMID = typLine._SOH_UOMID Then
                            typLine._SOHConversionQty = 1
                        Else
                            typVarianceSOUOM = clsProdAltUOM.GetProdAltUOM(typConnection, ParentProdID, typLine.ProductID, typLine.UOMID)
                            typLine._SOHConversionQty = typVarianceSOUOM.ConversionQty
                        End If
                    End If

                    ' Non-inventory lines are kept unless the list is for picking. Consumable
                    ' lines are dropped only when exclusion is requested.
                    If typLine._NonInventory = YesNoType.No Or bForPick = False Then
                        If (bExcludeConsumables = True And bIsConsumable = True) = False Then
                            ' PopulatePartsLine fills the new row from the line, quantity and
                            ' fixed ratio. Packaging and prepack rows get an empty TargetAmount
                            ' display.
                            If dtvParts.Count = 0 Then
                                drNew = dtvParts.Table.NewRow
                                clsBatchCardLine.PopulatePartsLine(drNew, typLine, dcmQty, decFIXEDQty, typConnection)
                                drNew("Wastage") = typLine._Wastage

                                If typLine.IsPackaging = False And typLine.IsPrePack = False Then
                                    drNew("TargetAmount") = clsProduct.CreateTargetAmountDisplayValue(decDeclaredAmount, typConnection)
                                Else
                                    drNew("TargetAmount") = ""
                                End If

                                dtvParts.Table.Rows.Add(drNew)
                            Else
                                ' Adds to the standard quantity and recomputes VarianceQty as
                                ' actual minus the new standard. SOHStdQuantity grows by the
                                ' converted amount, while Wastage and MixName take this line's
                                ' values.
                                dtvParts(0)("StdQuantity") += dcmQty
                                decActualQty = gcmlFunction.GetValue(dtvParts(0)("ActualQuantity").ToString, ReturnTypes.Code)
                                dtvParts(0)("VarianceQty") = decActualQty - dtvParts(0)("StdQuantity")
                                dtvParts(0)("SOHStdQuantity") += dcmQty * typLine._SOHConversionQty

                                dtvParts(0)("Wastage") = typLine._Wastage
                                dtvParts(0)("MixName") = typLine._ParentMixName

                                If typLine.IsPackaging = False And typLine.IsPrePack = False Then
                                    dtvParts(0)("TargetAmount") = clsProduct.CreateTargetAmountDisplayValue(decDeclaredAmount, typConnection)
                                Else
                                    dtvParts(0)("TargetAmount") = ""
                                End If
                            End If
                        End If
                    End If
                End If
            Next i

            ' Clears both filters so callers see every row. The copy that follows also touches
            ' rows added by earlier calls.
            dtvParts.RowFilter = ""
            dtvWastage.RowFilter = ""

            ' When a Quantity column exists, Quantity and SOHQuantity are reset to the standard
            ' values on every row, replacing what was there.
            If dtvParts.Table.Columns.Contains("Quantity") = True Then
                For i = 0 To dtvParts.Count - 1
                    dtvParts(i)("Quantity") = dtvParts(i)("StdQuantity")
                    dtvParts(i)("SOHQuantity") = dtvParts(i)("SOHStdQuantity")
                Next i
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the MixName of the formula line whose ID equals this line's ParentID. A line with no
    ''' parent (ParentID ≤ 0) gets the packaging translation ID instead. The result is an empty
    ''' string when the parent isn't in the list or an error occurs.
    ''' </summary>
    Public Shared Function GetParentMixName(ByVal typProcess As cls_FML_FormulaLine, lstFormulalines As List(Of cls_FML_FormulaLine), ByVal typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""
        Try
            ' _sPackaging is a shared field fetched from the TRANSLATIONS parameters only while it
            ' is empty, then reused by every call.
            If _sPackaging = "" Then _sPackaging = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.ID, "Packaging", SearchParam_SortByTypes.Code)

            If typProcess.ParentID <= 0 Then
                Return _sPackaging
            Else
                For f = 0 To lstFormulalines.Count - 1
                    If lstFormulalines(f).ID = typProcess.ParentID Then
                        strReturn = lstFormulalines(f).MixName
                        Exit For
                    End If
                Next f
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function
#Region "Extra Materials"
    ''' <summary>
    ''' Merges the card's extra materials into dtvParts under the mix name "Extra", keyed by product
    ''' and UOM. A repeated product/UOM adds to the existing row, and Quantity always mirrors
    ''' StdQuantity.
    ''' </summary>
    Private Shared Sub AddExtraMaterials(ByVal typBatchCard As cls_FML_BatchCard, ByVal dtvParts As DataView, ByVal typConnection As clsConnectionVars)
        Try
            Dim strFilter As String = ""
            For i = 0 To typBatchCard.BatchCardMaterials.Count - 1
                Dim typMaterial As cls_FML_BatchCardMaterial = typBatchCard.BatchCardMaterials(i)

                strFilter = "ProductID = " & typMaterial.ProductID
                strFilter &= " AND UOMID = " & typMaterial.UOMID
                strFilter &= " AND MixName = " & typConnection.dbcConnector.Str2RowFilter("Extra")
                dtvParts.RowFilter = strFilter

                If dtvParts.Count = 0 Then
                    Dim dr As DataRow
                    dr = dtvParts.Table.NewRow
                    dr("ProductID") = typMaterial.ProductID
                    dr("ProductCode") = typMaterial._ProductCode
                    dr("ProductDesc") = typMaterial._ProductDesc
                    dr("UOMID") = typMaterial.UOMID
                    dr("UOMCode") = typMaterial._UOMCode
                    dr("UOMDesc") = typMaterial._UOMDesc
                    dr("NonInventory") = typMaterial._NonInventory
                    dr("DGClassDesc") = typMaterial._DGClassDesc
                    dr("UNIDNumber") = typMaterial._UNIDNumber
                    dr("EPGNumber") = typMaterial._EPGNumber
                    dr("PackGroupDesc") = typMaterial._PackGroupDesc
                    dr("HazChem") = typMaterial._HazChem
                    dr("TraceabilityID") = typMaterial._TraceabilityID
                    dr("ProductShortDesc") = typMaterial._ProductShortDesc
                    dr("StdQuantity") += typMaterial.Quantity
                    dr("Quantity") = dr("StdQuantity")
                    dr("MixName") = "Extra"

                    dtvParts.Table.Rows.Add(dr)
                Else
                    dtvParts(0)("StdQuantity") += typMaterial.Quantity
                    dtvParts(0)("Quantity") = dtvParts(0)("StdQuantity")
                End If
            Next i

            ' Clears the filter so later readers see all parts rows.
            dtvParts.RowFilter = ""
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Returns one line's required quantity. decFormulaQty is the batch in formula units,
    ''' decBaseQty is the formula base, and decFinProductQty counts finished units for packaging. A
    ''' non-zero ConversionQty on typTargetAmountUOM enables ideal mode. bIdealQty drops wastage and
    ''' subtracts WIP declared weights. The call writes _Wastage and _dTargetAmount onto the line
    ''' and leaves dtvWastage filtered. On error it returns 0.
    ''' </summary>
    Public Shared Function GetFormulaLineQty( _
            ByVal decBaseQty As Decimal, _
            ByVal decFormulaQty As Decimal, _
            ByVal decFinProductQty As Decimal, _
            ByVal typTargetAmountUOM As cls_ProdAltUOM, _
            ByVal dtvWastage As DataView, _
            ByVal lFinProductID As Long, _
            ByVal typProcess As cls_FML_FormulaLine, _
            ByVal typConnection As clsConnectionVars, _
            Optional ByVal iRoundDecimals As Integer = -1, _
            Optional ByVal bIdealQty As Boolean = False, _
            Optional ByVal typFormula As cls_FML_Formula = Nothing _
        ) As Decimal
        Try
            Dim decLineQty As Decimal
            Dim decFormulaUnityQuantity As Decimal
            Dim filter As String = ""
            Dim decQty As Decimal
            Dim bIsIdeal As Boolean
            ' Any non-zero ConversionQty converts implicitly to True.
            If typTargetAmountUOM.ConversionQty Then bIsIdeal = True
            filter = " FinishedProductID = " & lFinProductID
            filter &= " AND ProductID = " & typProcess.ProductID
            ' Added-formula lines take their wastage key and quantity from the original line.
            If typProcess._IsAddedFormula Then
                filter &= " AND FormulaLineID = " & typProcess._OrigID
                decQty = typProcess._OrigQuantity
            Else
                filter &= " AND FormulaLineID = " & typProcess.ID
                decQty = typProcess.Quantity
            End If

            dtvWastage.RowFilter = filter
            ' The first matching wastage row is used even if several match.
            If dtvWastage.Count > 0 Then
                typProcess._Wastage = dtvWastage(0)("Wastage")
                typProcess._dTargetAmount = dtvWastage(0)("TargetAmount")
            Else
                typProcess._Wastage = 0
                typProcess._dTargetAmount = 0
            End If

            ' Packaging uses a per-unit quantity times finished units: 2 × 50 = 100, or 105 with
            ' 5% wastage.
            If typProcess.IsPackaging = YesNoType.Yes Or typProcess.IsPrePack = YesNoType.Yes Then
                decLineQty = decQty * decFinProductQty
                If typProcess._Wastage > 0 And bIdealQty = False Then decLineQty += decLineQty * (typProcess._Wastage / 100)
            Else
                If bIsIdeal Then
                    ' Same DeclaredWeight/TargetWeight scaling as the parts list.
                    decFormulaQty = decFormulaQty * (typTargetAmountUOM.DeclaredWeight / typTargetAmountUOM.TargetWeight)

                    If bIdealQty Then
                        'ignore wip if necessary
                        decFormulaQty -= GetTotalWIPDeclaredWeights(lFinProductID, decFinProductQty, typFormula, dtvWastage, typConnection)
                    End If
                End If

                ' A zero base leaves the unity quantity at 0, so the line is zero.
                If decBaseQty <> 0 Then
                    decFormulaUnityQuantity = decFormulaQty / decBaseQty
                End If


                ' Ideal mode without bIdealQty prices by declared target amount. The formula is
                ' fetched only when none was passed, because only its UOM is needed for the
                ' conversion.
                If bIsIdeal And bIdealQty = False Then
                    decLineQty = ((CDec(typProcess._dTargetAmount) / typTargetAmountUOM.DeclaredWeight) * decBaseQty) * decFormulaUnityQuantity
                    If typFormula Is Nothing Then typFormula = clsFormula.GetFML_Formula(typProcess.FormulaID, typConnection, False, True)
                    decLineQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typFormula.UOMID, typProcess.UOMID, typProcess.ProductID, decLineQty, typConnection)
                Else
                    decLineQty = decQty * decFormulaUnityQuantity
                End If

                ' When bIdealQty is set, this path carries no wastage.
                If typProcess._Wastage > 0 And bIdealQty = False Then decLineQty += decLineQty * (typProcess._Wastage / 100)
            End If

            ' A non-negative iRoundDecimals overrides the 3/4-decimal rule.
            If iRoundDecimals >= 0 Then
                decLineQty = gcmlFunction.RoundNumber(decLineQty, iRoundDecimals)
            ElseIf decLineQty > 10 Then
                decLineQty = gcmlFunction.RoundNumber(decLineQty, 3)
            Else
                decLineQty = gcmlFunction.RoundNumber(decLineQty, 4)
            End If
            Return decLineQty
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Returns how much of a child product the parent card's FormulaQty needs, including wastage.
    ''' Any matching entry in lstNewBCQty replaces the computed value.
    ''' </summary>
    Public Shared Function GetChildTotalBatchQty(ByVal typParentBatchCard As cls_FML_BatchCard, ByVal lChildProductID As Long, ByVal lChildFormulaID As Long, ByVal typConnection As clsConnectionVars, Optional lstNewBCQty As List(Of clsForceBatchQty) = Nothing) As Decimal
        Dim decTotalBatchQty As Decimal = 0
        Try
            Dim lParentProdID As Long = -1
            Dim typPickProdAltUOM As cls_ProdAltUOM = New cls_ProdAltUOM
            Dim strFilter As String = ""
            Dim decFormulaQty As Decimal = typParentBatchCard.FormulaQty
            Dim dtvWastage As DataView = clsFML_Wastage.GetFML_WastageLinesForFormula_Cached(typParentBatchCard.FormulaID, typConnection)
            Dim bIsIdeal As Boolean
            Dim decDeclaredAmount As Decimal
            If clsProduct.GetDefaultProductTargetAmount(lParentProdID, typParentBatchCard.ProductID, typPickProdAltUOM, typConnection) Then
                bIsIdeal = True
                'Ensures only target for Parent product is used. this will exclude packaging
                decFormulaQty = decFormulaQty * (typPickProdAltUOM.DeclaredWeight / typPickProdAltUOM.TargetWeight)
            End If

            Dim decBaseQty As Decimal = typParentBatchCard.Formula.BaseQty
            ' A zero BaseQty makes this Decimal division throw. The handler reports it and 0 is
            ' returned.
            Dim decFormulaUnityQuantity As Decimal = decFormulaQty / decBaseQty

            strFilter = " FinishedProductID = " & typParentBatchCard.ProductID
            strFilter &= " AND ProductID = " & lChildProductID
            ' FormulaLineID > 0 restricts the lookup to line-specific rows; only exactly one match
            ' is used.
            strFilter &= " AND FormulaLineID > 0 "

            dtvWastage.RowFilter = strFilter
            Dim decWastage As Decimal
            If dtvWastage.Count = 1 Then
                decWastage = dtvWastage(0)("Wastage")
                decDeclaredAmount = dtvWastage(0)("TargetAmount")
            Else
                decWastage = 0
                decDeclaredAmount = 0
            End If

            ' Takes the quantity of the first formula line for the child product. If there is
            ' none, First throws and 0 is returned.
            decFormulaQty = decFormulaUnityQuantity * (From fl In typParentBatchCard.Formula.FormulaLines Where fl.ProductID = lChildProductID).First.Quantity
            ' Ideal pricing applies only when a declared amount exists; otherwise the plain scaled
            ' quantity is used.
            If bIsIdeal AndAlso decDeclaredAmount <> 0 Then
                decTotalBatchQty = ((CDec(decDeclaredAmount) / typPickProdAltUOM.DeclaredWeight) * decBaseQty) * decFormulaUnityQuantity
            Else
                decTotalBatchQty = decFormulaQty
            End If
            If decWastage > 0 Then decTotalBatchQty += decTotalBatchQty * (decWastage / 100)

            ' When several forced entries match the child, the last one wins, and it replaces the
            ' wastage-inclusive total.
            If Not lstNewBCQty Is Nothing AndAlso lstNewBCQty.Count > 0 Then
                For Each typForcedQty In lstNewBCQty
                    If typForcedQty.ProductID = lChildProductID Then
                        decTotalBatchQty = typForcedQty.NewQTY
                    End If
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return decTotalBatchQty
    End Function
    ''' <summary>
    ''' Gets the declared weights of the WIP lines as processing.  For each batching point the process is the WIP yield.
    ''' This value is used if the ideal target amount has been set for this product. As the quantity required will only
    ''' be the amount required less the amount of wip already added.
    ''' </summary>
    Private Shared Function GetTotalWIPDeclaredWeights(ByVal lFinProductID As Long, ByVal decFinProductQty As Decimal, ByVal typFormula As cls_FML_Formula, ByVal dtvWastage As DataView, ByVal typConnection As clsConnectionVars) As Decimal
        Dim decTotalDeclaredWeight As Decimal
        Try
            Dim decProcessLineQty As Decimal
            Dim typPickProdAltUOM As cls_ProdAltUOM = New cls_ProdAltUOM
            ' Scans every line of the formula and sums WIP declared weight for the finished
            ' product.
            For i = 0 To typFormula.FormulaLines.Count - 1
                Dim typLine As cls_FML_FormulaLine
                typLine = typFormula.FormulaLines(i)

                ' Only prepack lines whose parent product is the finished product count.
                If typLine.IsPrePack = YesNoType.Yes And typLine.ParentProductID = lFinProductID Then
                    ' A default target amount stores the declared weight and target UOM on the
                    ' line. Without one, values already on the line are used.
                    If clsProduct.GetDefaultProductTargetAmount(-1, typLine.ProductID, typPickProdAltUOM, typConnection) Then
                        typLine._dDeclaredAmount = typPickProdAltUOM.DeclaredWeight
                        typLine._lTargetUOMID = typPickProdAltUOM.UOMID
                    End If

                    If typLine._dDeclaredAmount > 0 Then
                        ' The line quantity is converted to the target UOM, times finished units,
                        ' times declared weight. For example, 2 per unit × 50 units × 0.5 = 50.
                        decProcessLineQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typLine.UOMID, typLine._lTargetUOMID, typLine.ProductID, typLine.Quantity, typConnection)
                        decProcessLineQty = decProcessLineQty * decFinProductQty

                        decTotalDeclaredWeight += decProcessLineQty * typLine._dDeclaredAmount
                    End If
                End If
            Next i
            Return decTotalDeclaredWeight
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs GetFormulaLineQty backwards: it prices the line for a reference of 1000 finished units,
    ''' then scales. For example, a line of 250 per 1000 means 75 of the component gives 300. It
    ''' returns 0 when the line quantity isn't positive or an error occurs. typFormula is read
    ''' directly, so callers pass it.
    ''' </summary>
    Public Shared Function GetFinishedProductQty(ByVal decProductQty As Decimal, ByVal lFinProductID As Long, ByVal typTargetUOM As cls_ProdAltUOM, ByVal dtvWastage As DataView, ByVal typProcess As cls_FML_FormulaLine, ByVal bIdealQty As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal typFormula As cls_FML_Formula = Nothing) As Decimal
        Dim decQty As Decimal
        Try

            ' 1000 stock units converted to the formula's UOM serve as the batch quantity; 1000
            ' also stands as the finished-unit count.
            Dim decBaseQty As Decimal = clsUnitOfMeasure.GetFromStockOnHandUOMQty(lFinProductID, typFormula.UOMID, 1000, typConnection)
            Dim decLineQty As Decimal = GetFormulaLineQty(typFormula.BaseQty, decBaseQty, 1000, typTargetUOM, dtvWastage, lFinProductID, typProcess, typConnection, , bIdealQty, typFormula)
            If decLineQty > 0 Then
                decQty = (decProductQty / decLineQty) * 1000
                If decQty > 10 Then
                    decQty = gcmlFunction.RoundNumber(decQty, 3)
                Else
                    decQty = gcmlFunction.RoundNumber(decQty, 4)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return decQty
    End Function

    ''' <summary>
    ''' Returns True when a putaway for the card has the actioned status. Query errors and
    ''' exceptions also return True, so callers treat failure as "in putaway".
    ''' </summary>
    Public Shared Function IsBatchCardInPutaway(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT TOP 1 ID FROM WMS_PutAway WHERE BatchCardID = " & lBatchCardID
            ' The actioned status ID is resolved through clsParamVar from the PUT_AWAY_STATUS
            ' parameters.
            strSQL &= " AND StatusID = " & clsParamVar.GetID(typConnection, "PUT_AWAY_STATUS", ePutawayStatus.Actioned, ReturnTypes.NumField1, False)

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' DatasetIsEmpty returning False means a row was found.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return True
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns True when the card's status is Proposed or ForecastProposed. As with the putaway
    ''' check, errors also return True.
    ''' </summary>
    Public Shared Function IsBatchCardProposed(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT TOP 1 ID FROM FML_BatchCard WHERE ID = " & lBatchCardID
            ' Both status IDs are looked up at call time and joined into an IN list.
            strSQL &= " AND StatusID IN (" & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Proposed, typConnection, ReturnTypes.ID)
            strSQL &= "," & clsBatchCardStatusVar.GetValue(eBatchCardStatus.ForecastProposed, typConnection, ReturnTypes.ID) & ")"

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return True
        End Try

        Return True
    End Function
End Class
