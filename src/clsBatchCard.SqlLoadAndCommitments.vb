' Builds the SQL text for reading, updating and deleting FML_BatchCard rows, and loads a batch
' card with optional related records. It resolves a batch card for the advanced text box lookup,
' and adds or removes manufacturing commitments on WMS_ProdWH for a batch card's materials. The ID
' overload of GetFML_BatchCard wraps the clause overload, which runs GetSQL_FML_BatchCard, fills
' the object from the first row through Populate_FML_BatchCard and then attaches lookups and child
' collections. The SQL builders hand exceptions to chlHandler.Err_Handler and return an EXEC
' LogCriticalError statement in place of the SQL. ReApplyCommittments and RollbackCommitments
' compute the same per-product material total, and one adds it while the other subtracts it.
Partial Public Class clsBatchCard 

  Implements AdvancedTextBox.iGetDetails

  ''' <summary>
  ''' Builds one UPDATE that rewrites every listed column from the object's current values, so any
  ''' field left unset on the object overwrites the stored value. Numeric and flag fields are
  ''' concatenated as their string form, text goes through Str2SQL, and dates go through Date2SQL.
  ''' </summary>
  Public Shared Function GetSQL_Update_FML_BatchCard(ByVal typFML_BatchCard As cls_FML_BatchCard, ByVal sBatchNumberSQL As String, typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typFML_BatchCard
        sSQL = " UPDATE [FML_BatchCard] "
        sSQL += " SET "
        ' A non-empty sBatchNumberSQL is inserted as a raw SQL expression with no quoting, so the
        ' caller must pass it already formatted. An empty one falls back to quoting the object's
        ' own BatchNumber.
        If sBatchNumberSQL <> "" Then
          sSQL += "  [BatchNumber] = " & sBatchNumberSQL
        Else
          sSQL += "  [BatchNumber] = " & typConnection.dbcConnector.Str2SQL(.BatchNumber)
        End If
        sSQL += ", [FormulaID] = " & .FormulaID
        sSQL += ", [ProcedureID] = " & .ProcedureID
        sSQL += ", [FMWorkCentreID] = " & .FMWorkCentreID
        sSQL += ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
        sSQL += ", [EnteredByID] = " & .EnteredByID
        sSQL += ", [ScheduledDate] = " & typConnection.dbcConnector.Date2SQL(.ScheduledDate)
        sSQL += ", [ScheduledEndDate] = " & typConnection.dbcConnector.Date2SQL(.ScheduledEndDate)
        sSQL += ", [Quantity] = " & .Quantity
        sSQL += ", [UOMID] = " & .UOMID
        sSQL += ", [Labelling] = " & typConnection.dbcConnector.Str2SQL(.Labelling)
        sSQL += ", [Packaging] = " & typConnection.dbcConnector.Str2SQL(.Packaging)
        sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
        sSQL += ", [Active] = " & .Active
        ' LastUpdated takes the database server's clock and LastUserID takes the signed-in
        ' handler's user. The object's own values for these two fields are ignored.
        sSQL += ", [LastUpdated] = getdate() "
        sSQL += ", [LastUserID] = " & typConnection.chlHandler.UserID
        sSQL += ", [StartBatchTime] = " & typConnection.dbcConnector.Date2SQL(.StartBatchTime)
        sSQL += ", [FinishBatchTime] = " & typConnection.dbcConnector.Date2SQL(.FinishBatchTime)
        sSQL += ", [Hours] = " & .Hours
        sSQL += ", [OverheadHours] = " & .OverheadHours
        sSQL += ", [PercYield] = " & .PercYield
        sSQL += ", [ConformFlag] = " & .ConformFlag
        sSQL += ", [QCSpecGravity] = " & .QCSpecGravity
        sSQL += ", [QCDateTested] = " & typConnection.dbcConnector.Date2SQL(.QCDateTested)
        sSQL += ", [StatusID] = " & .StatusID
        sSQL += ", [PrintVersion] = " & .PrintVersion
        sSQL += ", [CompletedPrintFlag] = " & .CompletedPrintFlag
        sSQL += ", [CompletionDate] = " & typConnection.dbcConnector.Date2SQL(.CompletionDate)
        sSQL += ", [TestedByID] = " & .TestedByID
        sSQL += ", [ReviewedByID] = " & .ReviewedByID
        sSQL += ", [IssuedDate] = " & typConnection.dbcConnector.Date2SQL(.IssuedDate)
        sSQL += ", [WarehouseID] = " & .WarehouseID
        sSQL += ", [MasterBatchID] = " & .MasterBatchID
        sSQL += ", [QtyCompleted] = " & .QtyCompleted
        sSQL += ", [ProductID] = " & .ProductID
        sSQL += ", [TotalLabourCost] = " & .TotalLabourCost
        sSQL += ", [TotalMaterialCost] = " & .TotalMaterialCost
        sSQL += ", [TotalOverheadCost] = " & .TotalOverheadCost
        sSQL += ", [TotalPackagingCost] = " & .TotalPackagingCost
        sSQL += ", [FormulaQty] = " & .FormulaQty
        sSQL += ", [ParentBatchCardID] = " & .ParentBatchCardID
        sSQL += ", [TopMostBatchCardID] = " & .TopMostBatchCardID
        sSQL += ", [ActivePickJobID] = " & .ActivePickJobID
        sSQL += ", [PickedQty] = " & .PickedQty
        sSQL += ", [TargetAmount] = " & .TargetAmount
        sSQL += ", [TargetUOMID] = " & .TargetUOMID
        sSQL += ", [MultipleProdFlag] = " & .MultipleProdFlag
        sSQL += ", [EstDueDate] = " & typConnection.dbcConnector.Date2SQL(.EstDueDate)

        ' Only the row whose ID equals the object's ID is touched, so an object with a stale or
        ' unassigned ID updates nothing.
        sSQL += " WHERE "
        sSQL += " [ID] "
        sSQL += " = "
        sSQL &= .ID

      End With
    Catch ex As Exception
      ' On failure the partly built text is discarded. A caller that executes the result then runs
      ' the logging procedure, named after this method, instead of a truncated UPDATE.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Deletes only the header row matched by ID. No statement is built here for lines, materials or
  ''' other rows that refer to the card.
  ''' </summary>
  Public Shared Function GetSQL_Delete_FML_BatchCard(ByVal typFML_BatchCard As cls_FML_BatchCard, typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " DELETE [FML_BatchCard] "
      sSQL += " WHERE "
      sSQL += " [ID] = " & typFML_BatchCard.ID
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' BCTOP is the card named by TopMostBatchCardID, Top_MB is that card's master batch, and MB is
  ''' this card's own master batch. The COALESCE columns prefer the top-most card's master batch.
  ''' Example: own MasterBatchID 3 and top-most card's MasterBatchID 7 give 7, a missing top-most
  ''' match gives 3, and neither gives 0 and ''.
  ''' </summary>
  Public Shared Function GetSQL_FML_BatchCard(typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
    Dim sSQL As String = ""
    Try
      sSQL = " SELECT "
      sSQL += "  BC.[ID] "
      sSQL += ", BC.[BatchNumber] "
      sSQL += ", BC.[FormulaID] "
      sSQL += ", BC.[ProcedureID] "
      sSQL += ", BC.[FMWorkCentreID] "
      sSQL += ", BC.[EnteredDate] "
      sSQL += ", BC.[EnteredByID] "
      sSQL += ", BC.[ScheduledDate] "
      sSQL += ", BC.[ScheduledEndDate] "
      sSQL += ", BC.[Quantity] "
      sSQL += ", BC.[UOMID] "
      sSQL += ", BC.[Labelling] "
      sSQL += ", BC.[Packaging] "
      sSQL += ", BC.[Notes] "
      sSQL += ", BC.[Active] "
      sSQL += ", BC.[LastUpdated] "
      sSQL += ", BC.[LastUserID] "
      sSQL += ", BC.[StartBatchTime] "
      sSQL += ", BC.[FinishBatchTime] "
      sSQL += ", BC.[Hours] "
      sSQL += ", BC.[OverheadHours] "
      sSQL += ", BC.[PercYield] "
      sSQL += ", BC.[ConformFlag] "
      sSQL += ", BC.[QCSpecGravity] "
      sSQL += ", BC.[QCDateTested] "
      sSQL += ", BC.[StatusID] "
      sSQL += ", BC.[PrintVersion] "
      sSQL += ", BC.[CompletedPrintFlag] "
      sSQL += ", BC.[CompletionDate] "
      sSQL += ", BC.[TestedByID] "
      sSQL += ", BC.[ReviewedByID] "
      sSQL += ", BC.[IssuedDate] "
      sSQL += ", BC.[WarehouseID] "
      sSQL += ", BC.[MasterBatchID] "
      sSQL += ", BC.[QtyCompleted] "
      sSQL += ", BC.[ProductID] "
      sSQL += ", BC.[TotalLabourCost] "
      sSQL += ", BC.[TotalMaterialCost] "
      sSQL += ", BC.[TotalOverheadCost] "
      sSQL += ", BC.[TotalPackagingCost] "
      sSQL += ", BC.[FormulaQty] "
      sSQL += ", BC.[ParentBatchCardID] "
      sSQL += ", BC.[TopMostBatchCardID] "
      sSQL += ", COALESCE(Top_MB.ID,MB.ID, 0) AS TopMostMasterBatchID "
      sSQL += ", COALESCE(Top_MB.Notes, MB.Notes,'') AS TopMostMasterBatchNotes "
      sSQL += ", COALESCE(Top_MB.BatchNumber, MB.BatchNumber,'') AS TopMostMasterBatchNumber "
      sSQL += ", BC.[ActivePickJobID] "
      sSQL += ", BC.[PickedQty] "
      sSQL += ", BC.[TargetAmount] "
      sSQL += ", BC.[TargetUOMID] "
      sSQL += ", BC.[MultipleProdFlag] "
      sSQL += ", BC.[EstDueDate] "
      sSQL += " FROM [FML_BatchCard] BC "
      sSQL += " LEFT JOIN FML_BatchCard BCTOP ON BCTOP.ID = BC.TopMostBatchCardID  "
      sSQL += " LEFT JOIN FML_MasterBatch Top_MB ON Top_MB.ID = BCTOP.MasterBatchID  "
      sSQL += " LEFT JOIN FML_MasterBatch AS MB ON MB.ID = BC.MasterBatchID "
      ' The condition is appended verbatim after the joins, so it must start with its own WHERE
      ' and use the BC alias for the card's columns.
      sSQL += sCondition
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Turns the ID into a clause, so ID 42 becomes " WHERE BC.[ID] = 42", and delegates all loading
  ''' to the clause overload.
  ''' </summary>
  Public Shared Function GetFML_BatchCard(ByVal lFML_BatchCardID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bRetrieveAllDetails As Boolean = False, Optional bHeaderOnly As Boolean = False) As cls_FML_BatchCard
    Dim typFML_BatchCard As New cls_FML_BatchCard
    Try
      typFML_BatchCard = GetFML_BatchCard(" WHERE BC.[ID] = " & lFML_BatchCardID, typConnection, bRetrieveAllDetails, bHeaderOnly)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typFML_BatchCard
  End Function

  ''' <summary>
  ''' The two flags are independent. bHeaderOnly skips the procedure, formula, work centre, UOM,
  ''' child and parent lookups. bRetrieveAllDetails still loads lines, procedure lines, materials
  ''' and completions even when bHeaderOnly is True.
  ''' </summary>
  Public Shared Function GetFML_BatchCard(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bRetrieveAllDetails As Boolean = False, Optional bHeaderOnly As Boolean = False) As cls_FML_BatchCard
    Dim typFML_BatchCard As New cls_FML_BatchCard
    Try
      Dim sSQL As String = ""
      ' -1 is passed to GetProdAltUOM as the customer when resolving the alternate unit of
      ' measure.
      Dim lDefaultCustomerID As Long = -1


      sSQL = GetSQL_FML_BatchCard(typConnection, sSearchClause)

      ' Only row 0 of the result is used, so a clause that matches several cards yields just the
      ' first one returned.
      typFML_BatchCard = clsBatchCard.Populate_FML_BatchCard(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
      If bHeaderOnly = False Then
        ' Each related record is fetched only when its ID is above zero, so cards with 0 or
        ' negative references keep those properties unset.
        If typFML_BatchCard.ProcedureID > 0 Then
          typFML_BatchCard.Procedure = DBStructure.clsProcedure.GetFML_Procedure(typFML_BatchCard.ProcedureID, typConnection, True)
        End If
        If typFML_BatchCard.FormulaID > 0 Then
          typFML_BatchCard.Formula = DBStructure.clsFormula.GetFML_Formula(typFML_BatchCard.FormulaID, typConnection, False, False)
          ' The formula's UOM code is looked up from the UNIT_OF_MEASURE parameter class using the
          ' formula's own UOMID, which can differ from the card's UOMID used below.
          typFML_BatchCard.Formula._UOMCode = typConnection.prmParameters.GetParamClass("UNIT_OF_MEASURE", typFML_BatchCard.Formula.UOMID).Code
        End If
        If typFML_BatchCard.FMWorkCentreID > 0 Then
          typFML_BatchCard.FMWorkCentre = DBStructure.clsFMWorkCentre.GetFML_FMWorkCentre(typFML_BatchCard.FMWorkCentreID, typConnection, False)
        End If

        Dim typProdAltUOM As New clsProdAltUOM()
        ' The alternate UOM record is matched on the card's ProductID and UOMID, and only its ID
        ' is kept on the card.
        typFML_BatchCard._ProdAltUOMID = clsProdAltUOM.GetProdAltUOM(typConnection, lDefaultCustomerID, typFML_BatchCard.ProductID, typFML_BatchCard.UOMID).ID
        typFML_BatchCard._UOMCode = typConnection.prmParameters.GetParamClass("UNIT_OF_MEASURE", typFML_BatchCard.UOMID).Code
        ' Sets _HasChildren when at least one non-cancelled card names this card as its parent.
        CheckForChildren(typFML_BatchCard, typConnection)
        ' Parent details are fetched only for cards with a parent. The card's _ChildLevel and
        ' _OrigBatchNumber fields are passed in alongside the parent ID.
        If typFML_BatchCard.ParentBatchCardID > 0 Then GetParentDetails(typFML_BatchCard.ParentBatchCardID, typFML_BatchCard._ChildLevel, typFML_BatchCard._OrigBatchNumber, typConnection)
      End If
      ' These populators each take the already loaded card and run after the header is filled,
      ' since they read it by reference.
      If bRetrieveAllDetails Then
        DBStructure.clsBatchCardLine.PopulateBatchCardLines(typFML_BatchCard, typConnection)
        DBStructure.clsBatchCardProcLine.PopulateProcedureLines(typFML_BatchCard, typConnection)
        DBStructure.clsBatchCardMaterial.PopulateMaterialLines(typFML_BatchCard, typConnection)
        clsBatchCardCompletion.PopulateCompletions(typFML_BatchCard, typConnection)
      End If
    Catch ex As Exception
      ' After a failure the caller still gets an object: either the new empty instance or one
      ' populated only up to the step that failed.
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typFML_BatchCard
  End Function

  ''' <summary>
  ''' Queries at most one child row, skipping children whose StatusID is the Cancelled status. A
  ''' non-empty result sets _HasChildren to True. An empty result leaves the flag as it was, because
  ''' nothing here ever sets it to False.
  ''' </summary>
  Private Shared Sub CheckForChildren(ByVal typBatchCard As cls_FML_BatchCard, ByVal typConnection As clsConnectionVars)
    Try
      Dim sSQL As String = ""

      sSQL = " SELECT TOP 1 ID FROM FML_Batchcard WHERE ParentBatchCardID = " & typBatchCard.ID
      sSQL &= " AND StatusID <> " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection, ManageParameters.ReturnTypes.ID)

      '-- The select Clause is now done - fill up the data set
      Dim dsData As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
        Case DBConnector.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          ' Clears the connector's stored exception once it has been reported.
          typConnection.dbcConnector.ClearErrorException()
        Case DBConnector.TrueFalseErrorType.False
          typBatchCard._HasChildren = True
      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Builds its own connection variables from the handler rather than taking them from a caller. It
  ''' returns True only when exactly one row matches, filling lID, sCode with BatchNumber and
  ''' sDescription with the formula code. The formula join is a LEFT JOIN, so a card with no formula
  ''' gives an empty description.
  ''' </summary>
  Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
    Try
      Dim sSQL As String = ""
      Dim dsData As System.Data.DataSet
      Dim typConnectionVars As clsConnectionVars
      Dim prmParameters As New ManageParameters.clsManageParameters()
      prmParameters.CentralHandler = chlHandler
      typConnectionVars = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameters)

      sSQL &= " SELECT "
      sSQL &= "  [FML_BatchCard].[ID] "
      sSQL &= ", FML_BatchCard.BatchNumber "
      sSQL &= ", FML_Formula.Code "
      sSQL &= " FROM [FML_BatchCard] "
      sSQL &= " LEFT JOIN [FML_Formula] ON [FML_Formula].[ID] = [FML_BatchCard].[FormulaID]"

      '-- Check if there is any condition to search from
      If eSearch = AdvancedTextBox.eSearchField.ID Then
        ' An ID search applies no status filter, so forecast cards are found by ID too.
        sSQL &= " WHERE [FML_BatchCard].[ID] = " & lID
      Else
        sSQL &= " WHERE "
        Select Case eSearch
          Case AdvancedTextBox.eSearchField.Code
            ' A code search matches BatchNumber exactly via Str2SQL, and the status filter below
            ' is then added to it.
            sSQL &= " BatchNumber = " & typConnectionVars.dbcConnector.Str2SQL(sCode)
        End Select

        ' Val turns sSearch2 into a number, so "1" restricts the search to Forecast cards. An
        ' empty or any other value excludes both Forecast and ForecastProposed cards.
        If Val(sSearch2) = 1 Then
          sSQL &= " AND StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnectionVars, ManageParameters.ReturnTypes.ID)
        Else
          sSQL &= " AND StatusID NOT IN("
          sSQL &= clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnectionVars, ManageParameters.ReturnTypes.ID)
          sSQL &= ", " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.ForecastProposed, typConnectionVars, ManageParameters.ReturnTypes.ID) & ")"
        End If

      End If

      '-- The select Clause is now done - fill up the data set
      dsData = typConnectionVars.dbcConnector.GetDataSet(sSQL)

      Select Case typConnectionVars.dbcConnector.DatasetIsEmpty(dsData)
        Case DBConnector.TrueFalseErrorType.Error
          typConnectionVars.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnectionVars.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          GetDetails = False
          Exit Function

        Case DBConnector.TrueFalseErrorType.True
          GetDetails = False
          Exit Function

        Case DBConnector.TrueFalseErrorType.False
          ' More than one matching batch number is treated as ambiguous and reported as not found,
          ' leaving the ByRef arguments unchanged.
          If dsData.Tables(0).Rows.Count > 1 Then
            GetDetails = False
            Exit Function
          Else
            sCode = dsData.Tables(0).Rows(0)("BatchNumber").ToString
            sDescription = dsData.Tables(0).Rows(0)("Code").ToString
            lID = CLng(dsData.Tables(0).Rows(0)("ID"))
            GetDetails = True
            Exit Function
          End If


      End Select
    Catch ex As Exception
      chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    ' Reached only after an exception is handled, and it reports failure.
    GetDetails = False
  End Function

  Public Shared Function ReApplyCommittments(ByVal lBatchCardID As Long, bIsForecast As Boolean, ByVal lWarehouseID As Long, typConnection As clsConnectionVars) As Boolean
    Try
      Dim sSQL As String = ""

      sSQL &= "  UPDATE "
      sSQL &= " [WMS_ProdWH] " & vbCrLf
      sSQL &= " SET " & vbCrLf
      If bIsForecast Then
        sSQL &= "      [FcstMFGCommittedQty] = [FcstMFGCommittedQty] + [Materials].[SOHQuantity] " & vbCrLf
      Else
        sSQL &= "      [MFGCommittedQty] = [MFGCommittedQty] + [Materials].[SOHQuantity] " & vbCrLf
      End If
      sSQL &= " FROM " & vbCrLf
      sSQL &= "    [WMS_ProdWH] " & vbCrLf
      sSQL &= " INNER JOIN (" & vbCrLf
      sSQL &= "   SELECT SUM(SOHQuantity) AS SOHQuantity, ProductID" & vbCrLf
      sSQL &= "   FROM ("
      sSQL &= "       SELECT " & vbCrLf
      sSQL &= "             [FML_BatchCardLine].[SOHStdQuantity] AS SOHQuantity"
      sSQL &= "           , [FML_BatchCardLine].[ProductID]" & vbCrLf
      sSQL &= "       FROM " & vbCrLf
      sSQL &= "           [FML_BatchCardLine] " & vbCrLf
      sSQL &= " 		WHERE [FML_BatchCardLine].[BatchCardID] = " & lBatchCardID & vbCrLf
      sSQL &= "       UNION ALL " & vbCrLf
      sSQL &= "       SELECT " & vbCrLf
      sSQL &= "             [FML_BatchCardMaterial].[SOHQuantity] AS SOHQuantity "
      sSQL &= "           , [FML_BatchCardMaterial].[ProductID]" & vbCrLf
      sSQL &= "       FROM " & vbCrLf
      sSQL &= "           [FML_BatchCardMaterial] " & vbCrLf
      sSQL &= " 		WHERE [FML_BatchCardMaterial].[BatchCardID] = " & lBatchCardID
      sSQL &= "       UNION ALL " & vbCrLf
      sSQL &= "       SELECT " & vbCrLf
      ' Negating the picked quantity lets SUM subtract what has already been used from the amount
      ' still to commit.
      sSQL &= "           PickedQty * -1 AS SOHQuantity, ProductID "
      sSQL &= "       FROM FML_BatchCardPartsUsed "
      sSQL &= "       WHERE FML_BatchCardPartsUsed.BatchCardID = " & lBatchCardID
      sSQL &= " 	) AS [FML_BatchCardLine] " & vbCrLf
      sSQL &= "   GROUP BY ProductID " & vbCrLf
      ' Only the warehouse row with PrincipalID -1 for the given warehouse and product is
      ' adjusted.
      sSQL &= ") AS Materials ON [WMS_ProdWH].[PrincipalID] = " & -1
      sSQL &= "   AND [WMS_ProdWH].[WarehouseID] = " & lWarehouseID & vbCrLf
      sSQL &= "   AND [Materials].[ProductID] = [WMS_ProdWH].[ProductID] " & vbCrLf
      sSQL &= "  INNER JOIN Product ON Product.ID = Materials.ProductID "
      sSQL &= "  WHERE Product.NonInventoryItem = " & 0
      ' Non-inventory products and totals of zero or less are skipped. If picking has reached or
      ' passed the requirement, for example 8 picked against 5, the commitment is left untouched
      ' rather than reduced.
      sSQL &= "  AND Materials.SOHQuantity > 0 " & vbCrLf

      Return typConnection.dbcConnector.ExecTransaction(sSQL)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

    End Try
  End Function

  ''' <summary>
  ''' Subtracts the same per-product total that ReApplyCommittments adds, recomputed from the
  ''' current tables. It undoes the earlier increase exactly only if the line, material and picked
  ''' quantities and the forecast flag are unchanged since then.
  ''' </summary>
  Friend Shared Function RollbackCommitments(ByVal lBatchCardID As Long, lWarehouseID As Long, bWasForecast As Boolean, typConnection As clsConnectionVars) As Boolean
    Try
      Dim sSQL As String = ""

      sSQL &= "  UPDATE "
      sSQL &= " [WMS_ProdWH] " & vbCrLf
      sSQL &= " SET " & vbCrLf
      If bWasForecast Then
        sSQL &= "      [FcstMFGCommittedQty] = [FcstMFGCommittedQty] - [Materials].[SOHQuantity] " & vbCrLf
      Else
        sSQL &= "      [MFGCommittedQty] = [MFGCommittedQty] - [Materials].[SOHQuantity] " & vbCrLf
      End If
      sSQL &= " FROM " & vbCrLf
      sSQL &= "    [WMS_ProdWH] " & vbCrLf
      sSQL &= " INNER JOIN (" & vbCrLf
      sSQL &= "   SELECT SUM(SOHQuantity) AS SOHQuantity, ProductID" & vbCrLf
      sSQL &= "   FROM ("
      sSQL &= "       SELECT " & vbCrLf
      sSQL &= "             [FML_BatchCardLine].[SOHStdQuantity] AS SOHQuantity"
      sSQL &= "           , [FML_BatchCardLine].[ProductID]" & vbCrLf
      sSQL &= "       FROM " & vbCrLf
      sSQL &= "           [FML_BatchCardLine] " & vbCrLf
      sSQL &= " 		WHERE [FML_BatchCardLine].[BatchCardID] = " & lBatchCardID & vbCrLf
      sSQL &= "       UNION ALL " & vbCrLf
      sSQL &= "       SELECT " & vbCrLf
      sSQL &= "             [FML_BatchCardMaterial].[SOHQuantity] AS SOHQuantity "
      sSQL &= "           , [FML_BatchCardMaterial].[ProductID]" & vbCrLf
      sSQL &= "       FROM " & vbCrLf
      sSQL &= "           [FML_BatchCardMaterial] " & vbCrLf
      sSQL &= " 		WHERE [FML_BatchCardMaterial].[BatchCardID] = " & lBatchCardID
      sSQL &= "       UNION ALL " & vbCrLf
      sSQL &= "       SELECT " & vbCrLf
      sSQL &= "           PickedQty * -1 AS SOHQuantity, ProductID "
      sSQL &= "       FROM FML_BatchCardPartsUsed "
      sSQL &= "       WHERE FML_BatchCardPartsUsed.BatchCardID = " & lBatchCardID
      sSQL &= " 	) AS [FML_BatchCardLine] " & vbCrLf
      sSQL &= "   GROUP BY ProductID " & vbCrLf
      sSQL &= ") AS Materials ON [WMS_ProdWH].[PrincipalID] = " & -1
      sSQL &= "   AND [WMS_ProdWH].[WarehouseID] = " & lWarehouseID & vbCrLf
      sSQL &= "   AND [Materials].[ProductID] = [WMS_ProdWH].[ProductID] " & vbCrLf
      sSQL &= "  INNER JOIN Product ON Product.ID = Materials.ProductID "
      sSQL &= "  WHERE Product.NonInventoryItem = " & 0
      sSQL &= "  AND Materials.SOHQuantity > 0 " & vbCrLf

      ' The completion and on-order rollback statements are appended directly after the UPDATE
      ' with no separator added, forming one batch of text.
      sSQL &= clsBatchCardCompletion.GetSQL_RollbackCompletions(lBatchCardID, bWasForecast, typConnection)
      sSQL &= clsBatchCardProduct.GetSQL_RollbackOnOrderQty(lBatchCardID, bWasForecast, typConnection)

      ' The commitment, completion and on-order statements go to a single ExecTransaction call.
      ' The method returns that call's result, or False if building the text raised an exception.
      Return typConnection.dbcConnector.ExecTransaction(sSQL)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

    End Try
  End Function
End Class
