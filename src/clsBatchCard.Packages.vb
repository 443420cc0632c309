' Shared batch card helpers for packaging and follow-up work. They build a SQL fragment giving
' each serial/batch's completed quantity not yet on undespatched packages, link packages and
' reserved package numbers to a batch card, void reservations still open, estimate run hours,
' match batch lines to formula lines, and update costs for a list of cards under record locks.
' Most methods build SQL by string concatenation and run it through typConnection.dbcConnector,
' with exceptions reported via typConnection.chlHandler.Err_Handler. PreAllocatePackages inserts
' FML_BatchCardPackage rows holding only BatchCardID and PackageNumberID. SaveBatchCardPackages
' replaces rows by PackageNumberID with ones that also carry PackageID, and
' VoidExtraPackageNumbers voids linked numbers still in Reserved status.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports StdGrid
Imports ICSGrid.ICSDevGrid
Imports AdvancedTextBox


Partial Public Class clsBatchCard
    Implements iGetDetails

    ''' <summary>
    ''' Builds a derived table of remaining quantity per SerialBatch and UseByDate, plus manufacture
    ''' day when enabled: completed quantity in base units minus quantity already on undespatched
    ''' packages linked to this batch card. When bExcludeJoin is False it is wrapped as INNER JOIN
    ''' (...) AS JoinTable with an ON clause against WMS_ProdWHBatchBin, so the caller's query must
    ''' already have that table in its FROM. On an exception it returns an EXEC LogCriticalError
    ''' statement instead.
    ''' </summary>
    Public Shared Function GetSQL_PackageExtraJoins(ByVal typBatchCard As cls_FML_BatchCard, ByVal lBinLocationID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bExcludeJoin As Boolean = False) As String
        Dim strSQL As String = ""
        Try
            ' -1 is emitted as PrincipalID and joined to WMS_ProdWHBatchBin.PrincipalID, so only
            ' bin rows with PrincipalID -1 can match.
            Dim lPrincipalID As Long = -1 ' No Principals
            ' The product's traceability rule decides whether manufacture dates take part in
            ' grouping and joining.
            Dim typTraceRule As cls_ProductTraceability = clsProductTraceability.GetProductTraceabilityRule(clsProduct.GetProduct(typConnection, typBatchCard.ProductID, False, True).TraceabilityID, typConnection)
            Dim bUseDateInJoins As Boolean
            If typTraceRule.ManufactureDateEnterable = True Then
                ' _typDefault is loaded with the BATCH_CARD defaults on first use only, and later
                ' calls reuse it.
                If _typDefault Is Nothing = True Then
                    _typDefault = New clsDefaultValueVar(typConnection, "BATCH_CARD")
                End If
                ' Dates are used when the POPULATE_MFG_DATE default equals the Yes value or the
                ' rule makes the date required. This is checked only when the date is enterable at
                ' all.
                If CLng(Val(_typDefault.GetValue("POPULATE_MFG_DATE", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Or typTraceRule.ManufactureDateRequired = True Then
                    bUseDateInJoins = True
                End If
            End If

            If bExcludeJoin = False Then
                strSQL &= "INNER JOIN ( " & vbNewLine
            End If
            strSQL &= " SELECT "
            ' ISNULL lets a batch with no package lines yet report its full completed quantity.
            strSQL &= "  ISNULL(CompleteLines.Quantity,0) - ISNULL(PackageLines.Quantity,0) AS Quantity " & vbNewLine
            strSQL &= ", CompleteLines.SerialBatch " & vbNewLine
            strSQL &= ", 0 AS GradeID " & vbNewLine
            strSQL &= ", CompleteLines.UseByDate "
            If bUseDateInJoins = True Then
                strSQL &= ", CompleteLines.MfgDate "
            End If
            ' Product, warehouse, principal and bin are written in as constants so the outer ON
            ' clause can match them to bin rows.
            strSQL &= ", " & typBatchCard.ProductID & " AS ProductID " & vbNewLine
            strSQL &= ", " & typBatchCard.WarehouseID & " AS WarehouseID " & vbNewLine
            strSQL &= ", " & lPrincipalID & " AS PrincipalID " & vbNewLine
            strSQL &= ", " & lBinLocationID & " AS BinLocationID " & vbNewLine
            strSQL &= " FROM "
            strSQL &= " ("
            strSQL &= "     SELECT "
            ' Each completion is converted to base units through its UOM's ConversionQty. For
            ' example, completions of 3 and 2 in a UOM with ConversionQty 12 sum to 60.
            strSQL &= "         SUM(FML_BatchCardCompletion.ActualQty * ProdAltUOM.ConversionQty) AS Quantity "
            strSQL &= "       , FML_BatchCardCompletion.SerialBatch " & vbNewLine
            strSQL &= "       , FML_BatchCardCompletion.UseByDate " & vbNewLine
            If bUseDateInJoins = True Then
                ' DATEADD/DATEDIFF drops the time part, so completions on the same day group into
                ' one row and can equal a package line's MfgDate.
                strSQL &= " , DATEADD(dd,DATEDIFF(dd,0,FML_BatchCardCompletion.CompletionDate),0) AS MfgDate " & vbNewLine
            End If
            strSQL &= "     FROM FML_BatchCardCompletion " & vbNewLine
            strSQL &= "     INNER JOIN ProdAltUOM ON ProdAltUOM.ProductID = FML_BatchCardCompletion.ProductID AND ProdAltUOM.UOMID = FML_BatchCardCompletion.UOMID " & vbNewLine
            strSQL &= "     WHERE BatchCardID = " & typBatchCard.ID
            ' Reversed completions and reversal entries are both left out of the completed total.
            strSQL &= "     AND IsReversed = 0 AND ReverseCompletionID = 0 " & vbNewLine
            strSQL &= "     GROUP BY SerialBatch, UseByDate "
            If bUseDateInJoins = True Then
                strSQL &= ", DATEADD(dd,DATEDIFF(dd,0,FML_BatchCardCompletion.CompletionDate),0) "
            End If
            If bUseDateInJoins = True Then
                strSQL &= " " & vbNewLine
            End If
            strSQL &= " ) AS CompleteLines " & vbNewLine
            strSQL &= " LEFT JOIN ( " & vbNewLine
            strSQL &= "        SELECT SUM(Quantity) AS Quantity " & vbNewLine
            strSQL &= "       , SerialBatch " & vbNewLine
            strSQL &= "       , UseByDate " & vbNewLine
            If bUseDateInJoins = True Then
                strSQL &= "       , MfgDate " & vbNewLine
            End If
            strSQL &= "       FROM WMS_PackageLine " & vbNewLine
            ' Only packages not yet despatched count as already packaged for the subtraction.
            strSQL &= "       INNER JOIN WMS_Package ON (WMS_Package.ID = WMS_PackageLine.PackageID AND WMS_Package.IsDespatched=0)" & vbNewLine
            strSQL &= "       INNER JOIN FML_BatchCardPackage ON FML_BatchCardPackage.PackageID = WMS_PackageLine.PackageID " & vbNewLine
            strSQL &= "       WHERE FML_BatchCardPackage.BatchCardID = " & typBatchCard.ID & vbNewLine
            strSQL &= "       GROUP BY WMS_PackageLine.SerialBatch, WMS_PackageLine.UseByDate "
            If bUseDateInJoins = True Then
                strSQL &= ", WMS_PackageLine.MfgDate "
            End If
            strSQL &= " ) AS PackageLines ON PackageLines.SerialBatch = CompleteLines.SerialBatch "
            ' UseByDate is matched null-safely, so two NULL dates count as the same batch.
            strSQL &= "  AND (PackageLines.UseByDate = CompleteLines.UseByDate OR (PackageLines.UseByDate IS NULL AND CompleteLines.UseByDate IS NULL)) " & vbNewLine
            If bUseDateInJoins = True Then
                ' A package line with a NULL MfgDate never matches here, so its quantity is not
                ' subtracted when dates are in use.
                strSQL &= " AND (PackageLines.MfgDate = CompleteLines.MfgDate AND PackageLines.MfgDate IS NOT NULL) " & vbNewLine
            End If
            ' Rows whose remainder is exactly zero are dropped. For example, completed 100 and
            ' packaged 100 gives no row, while packaged 120 gives a -20 row.
            strSQL &= "  WHERE ISNULL(CompleteLines.Quantity,0) - ISNULL(PackageLines.Quantity,0) <> 0 " & vbNewLine

            If bExcludeJoin = False Then
                ' The ON clause ties each remainder row to the bin row with the same product,
                ' principal, warehouse, bin and serial/batch.
                strSQL &= " ) AS JoinTable ON JoinTable.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
                strSQL &= " AND JoinTable.PrincipalID = WMS_ProdWHBatchBin.PrincipalID " & vbNewLine
                strSQL &= " AND JoinTable.WarehouseID = WMS_ProdWHBatchBin.WarehouseID " & vbNewLine
                strSQL &= " AND JoinTable.BinLocationID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
                strSQL &= " AND JoinTable.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
                strSQL &= " AND (JoinTable.UseByDate = WMS_ProdWHBatchBin.UseByDate OR (JoinTable.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) " & vbNewLine
                If bUseDateInJoins = True Then
                    strSQL &= " AND (JoinTable.MfgDate = WMS_ProdWHBatchBin.MfgDate AND WMS_ProdWHBatchBin.MfgDate IS NOT NULL) " & vbNewLine
                Else
                    ' Without dates, only bin rows whose MfgDate is NULL can join.
                    strSQL &= " AND WMS_ProdWHBatchBin.MfgDate IS NULL " & vbNewLine
                End If
            End If
        Catch ex As Exception
            ' The caller receives a statement that logs the method name instead of a join
            ' fragment.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' For each package, any FML_BatchCardPackage row with its PackageNumberID is deleted and a row
    ''' linking the batch card, package ID and number is inserted. Delete and insert go in one
    ''' ExecTransaction call. Processing stops at the first failure and returns False, but earlier
    ''' packages stay saved. An empty list or an exception returns False.
    ''' </summary>
    Public Shared Function SaveBatchCardPackages(ByVal lBatchCardID As Long, ByVal lstPackages As List(Of cls_WMS_Package), ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            For iPackage As Integer = 0 To lstPackages.Count - 1
                strSQL = "DELETE FROM FML_BatchCardPackage WHERE PackageNumberID = " & lstPackages(iPackage).PackageNumberID & vbNewLine
                strSQL &= "INSERT INTO FML_BatchCardPackage(BatchCardID, PackageID, PackageNumberID)"
                strSQL &= " VALUES(" & lBatchCardID & ", " & lstPackages(iPackage).ID & ", " & lstPackages(iPackage).PackageNumberID & ")"
                SaveBatchCardPackages = typConnection.dbcConnector.ExecTransaction(strSQL)
                If SaveBatchCardPackages = False Then Exit For
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' The lock type is found by the RECORD_LOCK_TYPE parameter with NumField1 105, the same lookup
    ''' UpdateBatchCardCosts uses when checking locks.
    ''' </summary>
    Public Shared Sub UnlockBatchCard(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars)
        Try
            clsRecordLock.UnLockRecord(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, 105, SearchParam_SortByTypes.ID), lBatchCardID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Returns hours as quantity divided by UnitsPerHour for the procedure's finished-product row.
    ''' For example, 500 units at 200 per hour gives 2.5. A positive decAlternativeQty replaces the
    ''' batch quantity. A missing batch card or procedure leaves through Exit Try and returns 0.
    ''' </summary>
    Public Shared Function GetBatchCardTimeDuration(ByVal typBatchCard As cls_FML_BatchCard, ByVal typConnection As clsConnectionVars, Optional ByVal decAlternativeQty As Decimal = 0) As Decimal
        Try
            If typBatchCard Is Nothing = True Then
                Exit Try
            End If
            Dim typProcedure As New cls_FML_Procedure
            typProcedure = clsProcedure.GetFML_Procedure(typBatchCard.ProcedureID, typConnection, True)
            If typProcedure Is Nothing = True Then
                Exit Try
            End If
            Dim typProcedureFinProduct As New cls_FML_ProcedureFinProduct
            ' The finished-product row is picked by both procedure ID and the batch card's product
            ' ID.
            typProcedureFinProduct = clsProcedureFinProduct.GetFML_ProcedureFinProduct(" WHERE [ProcedureID] = " & typProcedure.ID & " AND [ProductID] = " & typBatchCard.ProductID, typConnection)
            ' A missing row or zero rate returns 0 rather than dividing by zero.
            If typProcedureFinProduct Is Nothing = True OrElse typProcedureFinProduct.UnitsPerHour = 0 Then
                Return 0
            End If
            If decAlternativeQty > 0 Then
                Return decAlternativeQty / typProcedureFinProduct.UnitsPerHour
            Else
                Return typBatchCard.Quantity / typProcedureFinProduct.UnitsPerHour
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns the index of the first formula line that is neither top level nor a mix heading and
    ''' matches the batch line's product, UOM and parent mix name. It returns -1 when none match or
    ''' on an exception.
    ''' </summary>
    Public Shared Function GetFormulaLineNo(ByVal lstFormulaLines As List(Of cls_FML_FormulaLine), ByVal typBatchLine As cls_FML_BatchCardLine, ByVal typConnection As clsConnectionVars, Optional ByVal lFinProductID As Long = -1) As Integer
        GetFormulaLineNo = -1
        Try
            For iFormulaMix As Integer = 0 To lstFormulaLines.Count - 1
                With lstFormulaLines.Item(iFormulaMix)
                    If .TopLevel = 0 And .MixHeading = 0 Then
                        ' The parent mix name is cached on the formula line, so later calls on the
                        ' same list skip GetParentMixName. An empty result is looked up again on
                        ' each call.
                        If ._ParentMixName = "" Then
                            ._ParentMixName = GetParentMixName(lstFormulaLines(iFormulaMix), lstFormulaLines, typConnection)
                        End If
                        'If the product, uom and parent mixname all match
                        If .ProductID = typBatchLine.ProductID And .UOMID = typBatchLine.UOMID And ._ParentMixName = typBatchLine.MixName Then
                            ' Ordinary lines match on product, UOM and mix alone. Packaging or
                            ' pre-pack lines must also have ParentProductID equal to
                            ' lFinProductID, unless lFinProductID is negative.
                            If (.IsPackaging = 0 And .IsPrePack = 0) OrElse lFinProductID < 0 OrElse (.ParentProductID = lFinProductID) Then
                                Return iFormulaMix
                            End If
                        End If
                    End If
                End With
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Wraps a parts-used record as a temporary batch card line and reuses the line matcher.
    ''' lFinProductID is not passed, so packaging and pre-pack lines are not filtered by parent
    ''' product.
    ''' </summary>
    Public Shared Function GetFormulaLineNo(ByVal lstFormulaLines As List(Of cls_FML_FormulaLine), ByVal typBatchPartUsed As cls_FML_BatchCardPartsUsed, ByVal typConnection As clsConnectionVars) As Integer
        Try
            Dim typBatchCardLine As New cls_FML_BatchCardLine
            typBatchCardLine.ProductID = typBatchPartUsed.ProductID
            typBatchCardLine.MixName = typBatchPartUsed.MixName
            ' The parts-used UOMID refers to a ProdAltUOM record, so it is resolved to that
            ' record's UOMID before comparing with formula lines.
            typBatchCardLine.UOMID = clsProdAltUOM.GetProdAltUOM(typBatchPartUsed.UOMID, typConnection).UOMID
            Return GetFormulaLineNo(lstFormulaLines, typBatchCardLine, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return -1
    End Function
    Public Sub Abort(ByVal typConnection As clsConnectionVars)
        Try
            ' Sets _bAbort, which UpdateBatchCardCosts resets to False when it starts.
            _bAbort = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    'Alterations
    Public Sub UpdateBatchCardCosts(ByVal lstBatchCards As List(Of Long), ByVal typConnection As clsConnectionVars)
        ' Each batch card ID is loaded and checked for a lock. Locked cards are skipped and
        ' reported, and the rest get product costs updated and status set to Updated in their own
        ' transaction. Each card commits separately, so cards already done stay updated if a later
        ' one fails.
        Try
            Dim strSQL As String = ""
            'Record Lock Type for Batch Card
            Dim lRecordLockType As Long = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, 105, SearchParam_SortByTypes.ID)

            Dim typBatchCard As cls_FML_BatchCard
            Dim strLockError As String = ""
            Dim strMessage As String = ""
            Dim strLockedBy As String = ""
            Dim bOk As Boolean
            _bAbort = False
            'Loop through all the batches
            For iBatchCard As Integer = 0 To lstBatchCards.Count - 1
                typBatchCard = GetFML_BatchCard(lstBatchCards(iBatchCard), typConnection, False, True)
                ' The work centre is put on the batch card object before it is passed to
                ' UpdateProductCosts.
                typBatchCard.FMWorkCentre = clsFMWorkCentre.GetFML_FMWorkCentre(typBatchCard.FMWorkCentreID, typConnection, False)

                'Check for Lock/terminate before commiting a transaction.
                If clsRecordLock.CheckLock(lRecordLockType, lstBatchCards(iBatchCard), False, typConnection, strLockError) <> TrueFalseErrorType.False Then

                    'Show Locked Message.
                    If strLockedBy = "" Then
                        ' The locked-by template is fetched once and reused for every locked card.
                        strLockedBy = typConnection.chlHandler.GetMLMessage("stdLockedBy")
                    End If
                    ' Each locked card adds one line with its batch number and the lock error, all
                    ' shown together after the loop.
                    strMessage &= clsCommonFunctions.DoReplacements(strLockedBy, typConnection, typBatchCard.BatchNumber, strLockError) & vbNewLine
                Else
                    ' If a transaction cannot start, the method leaves at once, so the rest of the
                    ' cards are skipped and the collected lock messages are not shown.
                    If typConnection.dbcConnector.BeginTransaction() = False Then
                        typConnection.dbcConnector.RollbackTransaction()
                        Exit Sub
                    Else
                        bOk = True
                        If bOk = True Then
                            'Update product costs
                            bOk = UpdateProductCosts(typBatchCard, typConnection)
                        End If
                        If bOk = True Then
                            ' The status update also stamps the current server time and the acting
                            ' user.
                            strSQL = "UPDATE FML_BatchCard SET StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Updated, typConnection)
                            strSQL &= ", LastUpdated = GetDate(), LastUserID = " & typConnection.chlHandler.UserID
                            strSQL &= " WHERE ID = " & lstBatchCards(iBatchCard)
                            bOk = typConnection.dbcConnector.ExecTransaction(strSQL)
                        End If
                        If bOk = True Then
                            bOk = typConnection.dbcConnector.CommitTransaction()
                        End If
                        ' Any failed step rolls back only this card's work. The connector's
                        ' exception is shown if there is one, and the loop goes on to the next
                        ' card.
                        If bOk = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            If typConnection.dbcConnector.GetErrorException Is Nothing = False Then
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            End If
                        End If
                    End If
                End If
            Next iBatchCard

            If strMessage <> "" Then
                typConnection.chlHandler.MLMsg_Handler("stdRecordsLocked", MsgBoxStyle.Exclamation, strMessage)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Works out how many packages the batch needs, counting in its existing links, and reserves
    ''' that many package numbers against the batch card. Returns True when enough are already
    ''' linked or every reservation succeeds. Paths that use Exit Function return False.
    ''' </summary>
    Public Shared Function PreAllocatePackages(ByVal typBatchPickJob As cls_FML_BatchPickJob, ByVal typConnection As clsConnectionVars) As Boolean
        Dim decNumExistingPackages As Decimal
        Try
            Dim typBatchCard As cls_FML_BatchCard = typBatchPickJob._BatchCard
            Dim typDefaults As New clsDefaultValueVar(typConnection, "BATCH_CARD")
            Dim lMasteruomtype As Long
            Dim lMaxProdUOM As Long
            Dim typMaxProdAltUOM As New cls_ProdAltUOM
            Dim decPackages As Decimal
            Dim lstPackages As List(Of Long)
            Dim decProdQty As Decimal
            Dim typTargetProdAltUOM As New cls_ProdAltUOM
            Dim strSQL As String = ""
            Dim dstPackageNumberStatus As DataSet
            Dim lCustomerID As Long
            Dim decAdditionalPackPerc As Decimal


            ' Multiple-product batches return True with nothing reserved.
            If typBatchPickJob._BatchCard.MultipleProdFlag = YesNoType.Yes Then
                'THIS FUNCTION IS NOT YET SUPPORTED FOR MULTIPLE PRODUCT BATCHES
                Return True
            End If

            ' The master UOM type is the UOM_TYPE parameter with NumField1 1. Its UNIT_OF_MEASURE
            ' entry is the package unit, and the product's alternate UOM for it gives units per
            ' package.
            lMasteruomtype = typConnection.prmParameters.GetParamID("UOM_TYPE", SearchParam_Types.NumField1, 1, SearchParam_SortByTypes.ID)
            lMaxProdUOM = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", SearchParam_Types.NumField1, lMasteruomtype, SearchParam_SortByTypes.ID)
            'Get Max Prod UOM
            If lMaxProdUOM > 0 Then
                typMaxProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, typBatchCard.ProductID, lMaxProdUOM)
            End If
            'If no max prodaaltuom
            If lMaxProdUOM = 0 Or typMaxProdAltUOM.ConversionQty = 0 Then
                ' Without a package conversion quantity the division below cannot be done, so the
                ' user is warned and False is returned.
                typConnection.chlHandler.MLMsg_Handler("clsBatchCard_16", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            'Get product qty
            decProdQty = typBatchCard.Quantity

            'Convert to master uom
            If clsProduct.GetDefaultProductTargetAmount(-1, typBatchCard.ProductID, typTargetProdAltUOM, typConnection) Then
                If typTargetProdAltUOM.DeclaredWeight > 0 And typTargetProdAltUOM.TargetWeight > 0 Then
                    ' The quantity is scaled by target over declared weight. For example, 1000
                    ' with target 510 and declared 500 gives 1020.
                    decProdQty = decProdQty * (typTargetProdAltUOM.TargetWeight / typTargetProdAltUOM.DeclaredWeight)
                End If
            End If
            'Get master uom qty
            decProdQty = Mod_GlobalVariables.gcmlFunction.RoundNumber(clsUnitOfMeasure.GetStockOnHandUOMQty(typBatchCard.ProductID, typBatchCard.UOMID, decProdQty, typConnection), 6)
            'Convert the batch quantity to number of pallets required
            decPackages = decProdQty / typMaxProdAltUOM.ConversionQty

            'Get FML_PROD_ADDIT_PALLET_PERC - percentage set on the batch card default value as the additional
            'number of pallets required decPackages
            decAdditionalPackPerc = Mod_GlobalVariables.gcmlFunction.GetValue(typDefaults.GetValue("ADDIT_PALLET_PERC", clsDefaultValueVar.EnumReturnValue.DefaultValue), -1)
            If decAdditionalPackPerc <> 0 Then
                ' The ADDIT_PALLET_PERC default adds a percentage. For example, 10.2 plus 5% gives
                ' 10.71, which rounds up to 11 packages.
                decPackages = decPackages + (decPackages * (decAdditionalPackPerc / 100))
            End If

            'Check existing package numbers
            strSQL = "SELECT COUNT(*) AS NumPackages FROM FML_BatchCardPackage WHERE BatchCardID = " & typBatchCard.ID
            dstPackageNumberStatus = typConnection.dbcConnector.GetDataSet(strSQL)

            ' An empty result leaves the existing count at 0, and a query error is reported and
            ' returns False. Enough links already present returns True at once.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstPackageNumberStatus)
                Case TrueFalseErrorType.True
                    'Do nothing
                Case TrueFalseErrorType.False
                    decNumExistingPackages = Mod_GlobalVariables.gcmlFunction.GetValue(dstPackageNumberStatus.Tables(0).Rows(0).Item("NumPackages").ToString, -1)
                    If decNumExistingPackages >= Math.Ceiling(decPackages) Then
                        'We already have enough package numbers, return successful
                        Return True
                    End If
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
            End Select

            'Take away the number of existing packages from the number of packages required
            If decNumExistingPackages > 0 Then
                ' Existing links are subtracted before rounding. For example, 10.71 - 4 = 6.71
                ' means 7 new numbers are requested.
                decPackages = decPackages - decNumExistingPackages
            End If

            lCustomerID = clsProduct.GetProduct(typConnection, typBatchCard.ProductID, False, True).CustomerID

            'Get Package Numbers
            lstPackages = clsPackageNumber.GetPackageNumbers(typBatchCard.ProductID, -1, lCustomerID, CInt(Math.Ceiling(decPackages)), typConnection)
            ' Reservation goes ahead only if all the needed numbers came back for the product and
            ' its customer. Otherwise the user is warned and nothing is reserved.
            If Not lstPackages Is Nothing AndAlso lstPackages.Count >= Math.Ceiling(decPackages) Then
                For iPackage As Integer = 0 To lstPackages.Count - 1
                    'Reserve the Package Numbers
                    strSQL = clsPackageNumber.GetSQL_UpdatePackageNumberStatus(lstPackages(iPackage), ePackageNumberStatus.Reserved, typConnection)
                    'And add them to the list on the batch card
                    strSQL &= " INSERT INTO FML_BatchCardPackage(PackageNumberID, BatchCardID) "
                    ' Each number is set to Reserved and linked to the batch card in one statement
                    ' batch. A failure part way returns False and leaves earlier numbers reserved
                    ' and linked.
                    strSQL &= " VALUES(" & lstPackages(iPackage) & "," & typBatchCard.ID & ")"

                    If typConnection.dbcConnector.ExecTransaction(strSQL) = False Then
                        'Returning false if it can't execute
                        Return False
                    Else
                        ' The pick job's flag is set once at least one number has been reserved.
                        typBatchPickJob._PackageNumbersReserved = True
                    End If
                Next iPackage
                'Returning True if it can execute
                Return True
            Else
                typConnection.chlHandler.MLMsg_Handler("clsBatchCard_17", MsgBoxStyle.Exclamation)
                Exit Function
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets linked package numbers that are still Reserved to Void. Numbers in any other status are
    ''' left alone, and the FML_BatchCardPackage rows are kept. Returns the ExecTransaction result,
    ''' or False on an exception.
    ''' </summary>
    Public Shared Function VoidExtraPackageNumbers(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            'Void any existing reserved numbers. There should not be any reserved numbers here but just in case...
            strSQL = " UPDATE WMS_PackageNumber SET StatusID = " & clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Void, typConnection)
            strSQL &= " FROM FML_BatchCardPackage "
            strSQL &= " INNER JOIN WMS_PackageNumber ON WMS_PackageNumber.ID = FML_BatchCardPackage.PackageNumberID "
            strSQL &= " WHERE BatchCardID = " & lBatchCardID
            strSQL &= " AND WMS_PackageNumber.StatusID = " & clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Reserved, typConnection)
            VoidExtraPackageNumbers = typConnection.dbcConnector.ExecTransaction(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
End Class
