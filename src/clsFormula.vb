''' <summary>
''' Loads, saves and displays production formulas: header rows in FML_Formula, their lines, and any
''' lines of nested sub-formulas, which are expanded and rescaled into one flat list and then drawn
''' into a TreeView. Saves are a chain of SQL batches run through typConnection, where each step
''' (header, lines with wastage, costs, procedure, work centres, history, products) runs only when
''' the one before returned True. The caller either lets a save own its transaction or passes
''' bWithinTxn to keep it. The tree routines share a Hashtable that maps each node Tag to its
''' cls_FML_FormulaLine, plus a cached packaging caption used for synthetic heading nodes. The class
''' also builds wastage rows per finished product, replaces one product across many formulas in a
''' single transaction, and totals the raw materials a product needs by walking its formula tree.
''' </summary>
Public Class clsFormula
    Implements AdvancedTextBox.iGetDetails


    ''' <summary>
    ''' Caption for synthetic packaging heading nodes, shared by every caller. GetFormulaData and
    ''' LoadNodesToForm fill it from the TRANSLATIONS parameter whenever they find it empty.
    ''' LoadPackagingLines and AddPackagingLine only read it, so they rely on one of those two
    ''' having run first.
    ''' </summary>
    Private Shared _sPackaging As String = ""
#Region "Populate Methods"
    ''' <summary>
    ''' Maps one row of a header query onto a new cls_FML_Formula. DatasetIsEmpty has three
    ''' outcomes: False (rows exist) fills the object from row lRow of the first table; Error
    ''' reports the connector's stored exception; True (no rows) falls into Case Else. In the last
    ''' two cases the caller gets the blank object. Column names must match those selected by
    ''' GetSQL_FML_Formula.
    ''' </summary>
    Public Shared Function Populate_FML_Formula(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars _
                                                , Optional ByVal lRow As Long = 0) As cls_FML_Formula
        Dim typFormulaList As New cls_FML_Formula
        Try
            Dim tfrFound As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case tfrFound
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0)
                        ' lRow is a Long but rows are indexed by Integer, hence the CInt. An index
                        ' past the last row throws, is reported by the Catch, and the blank object
                        ' is returned.
                        Dim drwFormula As DataRow = .Rows(CInt(lRow))
                        typFormulaList.ID = CType(drwFormula("ID"), Long)
                        ' Text columns go through ToString, so a DBNull becomes an empty string.
                        ' Numeric and flag columns are cast directly, so a NULL in any of them
                        ' throws, and the object comes back only partly filled.
                        typFormulaList.Code = CType(drwFormula("Code").ToString, String)
                        typFormulaList.Description = CType(drwFormula("Description").ToString, String)
                        typFormulaList.Version = CType(drwFormula("Version"), Integer)
                        typFormulaList.DefaultEntry = CType(drwFormula("DefaultEntry"), Integer)
                        typFormulaList.Notes = CType(drwFormula("Notes").ToString, String)
                        ' LastUpdated is the one non-text column that tolerates NULL. When it is
                        ' NULL, the property keeps whatever value the new object started with.
                        If Not IsDBNull(drwFormula("LastUpdated")) Then
                            typFormulaList.LastUpdated = CType(drwFormula("LastUpdated"), Date)
                        End If
                        typFormulaList.Active = CType(drwFormula("Active"), DBConnector.YesNoType)
                        typFormulaList.AdvisoryMessage = CType(drwFormula("AdvisoryMessage").ToString, String)
                        typFormulaList.SpecificGravity = CType(drwFormula("SpecificGravity"), Double)
                        typFormulaList.UOMID = CType(drwFormula("UOMID"), Long)
                        typFormulaList.BaseQty = CType(drwFormula("BaseQty"), Double)
                        typFormulaList.TheoreticalLoss = CType(drwFormula("TheoreticalLoss"), Double)
                        typFormulaList.ProductID = CType(drwFormula("ProductID"), Long)
                        typFormulaList.IsPrototypeFlag = CType(drwFormula("IsPrototypeFlag"), DBConnector.YesNoType)
                        typFormulaList.ReProcessingFlag = CType(drwFormula("ReProcessingFlag"), DBConnector.YesNoType)
                    End With
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                Case Else
            End Select
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
        ' Returned in every case, including after an error, so a caller sees the same blank object
        ' for an empty result and for a failed read.
        Return typFormulaList
    End Function
#End Region

#Region "Transactional Database Methods"
    ''' <summary>
    ''' Saves a formula as a new row, which becomes the next version of its Code, together with all
    ''' its dependent records. The version number is worked out inside the same SQL batch as the
    ''' insert. With bWithinTxn False this method begins, commits or rolls back its own transaction.
    ''' With True it leaves all of that to the caller, who must roll back on a False result. Steps
    ''' run in a fixed order because every one after the header needs typFML_Formula.ID, which
    ''' exists only once the header row is inserted.
    ''' </summary>
    Public Shared Function InsertFML_Formula(ByVal typFML_Formula As cls_FML_Formula, _
                                             ByVal bWithinTxn As Boolean, _
                                             ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRes As Boolean = False
        Try
            ' Declare method variables
            Dim strSQL As String = ""
            Dim newFormulaHistory As New cls_FML_FormulaHistory

            ' Get version number first
            strSQL = "DECLARE @VersionNo AS Int " & vbNewLine
            ' The batch opens with the @VersionNo declaration. When the new row is to be default,
            ' every existing row with the same Code has DefaultEntry cleared, so only the new row
            ' ends up default. Then @VersionNo is set and the INSERT that reads it is appended.
            ' Example: rows with this Code at versions 1 and 2 give @VersionNo = 3.
            If typFML_Formula.DefaultEntry = 1 Then
                strSQL &= "UPDATE FML_Formula SET DefaultEntry = 0 WHERE Code = "
                strSQL &= typConnection.dbcConnector.Str2SQL(typFML_Formula.Code) & vbNewLine
            End If
            ' The SELECT is wrapped in parentheses as a scalar subquery. Being an aggregate, it
            ' always yields exactly one row, including 1 for a Code that has no rows yet.
            strSQL &= "SET @VersionNo = (" & GetSQL_LargestVersion(typFML_Formula, typConnection) & ")"

            ' Insert into FML_Formula table and select inserted row
            strSQL = strSQL & GetSQL_Insert_FML_Formula(typFML_Formula, "@VersionNo", typConnection)
            ' The transaction is opened only after the whole header batch has been built and
            ' before anything runs. If BeginTransaction fails, the method returns False without
            ' reporting anything.
            If bWithinTxn = False Then
                If typConnection.dbcConnector.BeginTransaction = False Then
                    Return False
                End If
            End If
            ' Every later step is gated on bRes. The first False therefore skips all remaining
            ' steps and falls through to the commit-or-rollback block below.
            bRes = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bRes = True Then
                ' As a successful Inser tof Main details has taken place put the ID into the object.
                typFML_Formula.ID = typConnection.dbcConnector.Identity
            End If

            ' Save Formula Lines
            If bRes = True Then
                ' Lines are saved by deleting and reinserting them under the formula ID. Each line
                ' gets a new identity, and the wastage rows are remapped onto these new IDs.
                bRes = SaveFormulationLines(typFML_Formula, typConnection)
            End If

            ' Save Formula Costs
            If bRes = True Then
                bRes = clsFormulaCost.SaveFormulaCosts(typFML_Formula, typConnection)
            End If

            ' Save Procedure
            If bRes = True Then
                ' _CopyProcedure is set by callers such as ReplaceFormulaProducts when a formula
                ' that has a procedure gets a new version. clsProcedure.CopyProcedure receives the
                ' whole object, including the _Original values recorded when the formula was
                ' loaded.
                If typFML_Formula._CopyProcedure = True Then
                    bRes = clsProcedure.CopyProcedure(typFML_Formula, typConnection)
                End If
            End If

            ' Save Formula Work Centres
            If bRes = True And typFML_Formula._CopyOldFMWorkCentre = True Then
                ' Work centres are copied from the row the formula was loaded from (_OriginalID)
                ' to the newly inserted ID, so this step must follow the header insert.
                bRes = clsFMWorkCentre.CopyFMWorkCentres(typFML_Formula._OriginalID, typFML_Formula.ID, typConnection)

            End If

            If bRes = True Then
                ' Retiring the old version comes after everything has been copied from it.
                ' MakeOldInactive deactivates the old procedures and work centres and repoints
                ' products to the new ID.
                If typFML_Formula._MakeOldInactive = True Then
                    bRes = MakeOldInactive(typFML_Formula, typConnection)
                End If
            End If

            If bRes = True Then
                ' Each save appends a history row: an insert records Action 1 and an update Action
                ' 2. The row is stamped with the handler's user and the client clock from Now, not
                ' the database's getdate().
                newFormulaHistory.FormulaID = typFML_Formula.ID
                newFormulaHistory.Action = 1
                newFormulaHistory.UserID = typConnection.chlHandler.UserID
                newFormulaHistory.LogWhen = Now
                strSQL = clsFormulaHistory.GetSQL_Insert_FML_FormulaHistory(newFormulaHistory, typConnection)
                bRes = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bRes = True Then
                bRes = clsFormulaProduct.SaveFormulaProducts(typFML_Formula, typConnection)
            End If

            ' The method commits only when it owns the transaction. A failed commit also turns
            ' bRes False and goes through the rollback and error report below. Inside a caller's
            ' transaction nothing is committed or rolled back here, and this method itself reports
            ' nothing for a False step.
            If bWithinTxn = False Then
                If bRes = True Then
                    bRes = typConnection.dbcConnector.CommitTransaction
                End If
                If bRes = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch exp As Exception
            ' An exception rolls back only a transaction this method started. With bWithinTxn
            ' True, the caller's transaction is left open for the caller to end.
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Saves changes to an existing formula row in place, keeping its ID and writing the Version
    ''' already held on the object. It then rewrites dependent records in the same order as
    ''' InsertFML_Formula. Extra behaviour: it can refuse the save before touching the database, it
    ''' refreshes the costs of linked products, and when _ClearPrototypeFlag is set it clears
    ''' prototype flags down the formula's lines. Transaction ownership follows bWithinTxn exactly
    ''' as in the insert.
    ''' </summary>
    Public Shared Function UpdateFML_Formula(ByVal typFML_Formula As cls_FML_Formula, _
                                             ByVal bWithinTxn As Boolean, _
                                             ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRes As Boolean = False
        Try
            Dim strSQL As String = ""
            Dim dtsFormula As DataSet
            Dim newFormulaHistory As New cls_FML_FormulaHistory
            ' NPD #
            If typFML_Formula._ClearPrototypeFlag Then
                ' The flag is cleared on the object first, so the UPDATE below already writes No.
                ' ClearPrototypeFlag near the end then clears it on the line products and
                ' sub-formulas.
                typFML_Formula.IsPrototypeFlag = CType(DBConnector.YesNoType.No, DBConnector.YesNoType)
            End If

            ' Deactivating the default row of a Code is refused with message clsFormula_1 while
            ' another active row of that Code exists, i.e. when DatasetIsEmpty returns False. A
            ' query error also aborts. Both early returns happen before any transaction is begun.
            ' When no other active row is found, the save continues.
            If typFML_Formula.DefaultEntry = 1 And typFML_Formula.Active = DBConnector.YesNoType.No Then
                strSQL = "SELECT TOP 1 ID FROM FML_Formula WHERE Code = "
                strSQL = strSQL & typConnection.dbcConnector.Str2SQL(typFML_Formula.Code)
                strSQL = strSQL & " AND Active = " & DBConnector.YesNoType.Yes
                strSQL = strSQL & " AND ID <> " & typFML_Formula.ID
                dtsFormula = typConnection.dbcConnector.GetDataSet(strSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFormula)
                    Case DBConnector.TrueFalseErrorType.False
                        typConnection.chlHandler.MLMsg_Handler("clsFormula_1", MsgBoxStyle.Exclamation)
                        Return False
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                End Select
            End If
            ' End of NPD #

            ' If we have a default entry make currently default entry non default
            If typFML_Formula.DefaultEntry = 1 Then
                ' Plain assignment discards the SELECT text left in strSQL by the check above. The
                ' batch then starts by clearing DefaultEntry on every row of the Code, and the
                ' UPDATE appended next sets this row's DefaultEntry back to 1.
                strSQL = "UPDATE FML_Formula SET DefaultEntry = 0 WHERE Code = "
                strSQL = strSQL & typConnection.dbcConnector.Str2SQL(typFML_Formula.Code) & vbNewLine
            End If

            ' Update FML_Formula 
            strSQL = strSQL & GetSQL_Update_FML_Formula(typFML_Formula, typConnection)
            If bWithinTxn = False Then
                If typConnection.dbcConnector.BeginTransaction = False Then
                    Return False
                End If
            End If
            bRes = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bRes = True Then
                bRes = SaveFormulationLines(typFML_Formula, typConnection)
            End If

            ' Save Formula Costs
            If bRes = True Then
                bRes = clsFormulaCost.SaveFormulaCosts(typFML_Formula, typConnection)
            End If

            ' Save Procedure
            If bRes = True Then
                If typFML_Formula._CopyProcedure = True Then
                    bRes = clsProcedure.CopyProcedure(typFML_Formula, typConnection)
                End If
            End If

            If bRes = True Then
                If typFML_Formula._MakeOldInactive = True Then
                    bRes = MakeOldInactive(typFML_Formula, typConnection)
                End If
            End If

            If bRes = True Then
                newFormulaHistory.FormulaID = typFML_Formula.ID
                newFormulaHistory.Action = 2
                newFormulaHistory.UserID = typConnection.chlHandler.UserID
                newFormulaHistory.LogWhen = Now
                strSQL = clsFormulaHistory.GetSQL_Insert_FML_FormulaHistory(newFormulaHistory, typConnection)
                bRes = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bRes = True Then
                bRes = clsFormulaProduct.SaveFormulaProducts(typFML_Formula, typConnection)
            End If

            ' Update the costs of any products linked to this formula.
            If bRes = True Then
                ' UpdateProductCost on the formula object is handed to clsUpdateProductCosts. This
                ' runs only after the header, lines, costs, history and products have all been
                ' saved successfully.
                bRes = clsUpdateProductCosts.UpdateProductCosts(typFML_Formula.UpdateProductCost, typConnection)
            End If

            ' NPD Prototypes
            If bRes = True And typFML_Formula._ClearPrototypeFlag = True Then
                ' ClearPrototypeFlag reloads the formula by ID and walks the lines it reads back,
                ' so it is placed after the lines have been rewritten.
                bRes = ClearPrototypeFlag(typFML_Formula, typConnection)
            End If

            If bWithinTxn = False Then
                If bRes = True Then
                    bRes = typConnection.dbcConnector.CommitTransaction
                End If
                If bRes = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch exp As Exception
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
        End Try
        Return bRes
    End Function

    ' NPD #
    Public Shared Function ClearPrototypeFlag(ByVal typFormula As cls_FML_Formula, ByVal typConnection As clsConnectionVars) As Boolean
        ' Clears IsPrototypeFlag on the formula row and, for each line that has a product, on that
        ' product and on any sub-formula the line references. The formula is reloaded from the
        ' database by ID with its lines, so the in-memory lines of typFormula are not used. The
        ' function name doubles as the result variable: it starts False, each statement's result
        ' overwrites it, and the loop stops at the first False. An exception leaves the last value
        ' set.
        Try
            Dim strSQL As String = ""
            Dim lPrototypeFlag As Long = CType(DBConnector.YesNoType.No, Long)

            Dim typOldFormula As cls_FML_Formula = GetFML_Formula(typFormula.ID, typConnection)

            ' Clear Formula Prototype Flag
            strSQL = "UPDATE FML_Formula SET IsPrototypeFlag = " & lPrototypeFlag & " WHERE ID = " & typOldFormula.ID
            ClearPrototypeFlag = typConnection.dbcConnector.ExecTransaction(strSQL)

            If Not ClearPrototypeFlag Then Exit Function

            ' Clear Product Prototype Flags
            For lLoopCounter As Integer = 0 To typOldFormula.FormulaLines.Count - 1
                ' Lines with ProductID 0 are skipped entirely. A sub-formula's flag is only
                ' cleared when it is reached through a line that also carries a product.
                If typOldFormula.FormulaLines(lLoopCounter).ProductID > 0 Then
                    strSQL = "UPDATE Product SET IsPrototypeFlag = " & lPrototypeFlag & " WHERE ID = " & typOldFormula.FormulaLines(lLoopCounter).ProductID
                    If typOldFormula.FormulaLines(lLoopCounter).OtherFormulaID > 0 Then
                        strSQL = strSQL & "UPDATE FML_Formula SET IsPrototypeFlag = " & lPrototypeFlag & " WHERE ID = " & typOldFormula.FormulaLines(lLoopCounter).OtherFormulaID
                    End If
                    ClearPrototypeFlag = typConnection.dbcConnector.ExecTransaction(strSQL)
                    If Not ClearPrototypeFlag Then Exit For
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ' End of NPD #

    Private Shared Function SaveFormulationLines(ByVal typFormula As cls_FML_Formula, _
                                                 ByVal typConnection As clsConnectionVars) As Boolean
        ' Rewrites the stored lines of the formula. All rows for the formula ID are deleted, then
        ' each line not flagged _IsAddedFormula is inserted again. Called from the insert and
        ' update paths once their transaction is open and the header has its ID. Returns False at
        ' the first failing statement, and also when the wastage save fails.
        Dim bReturnValue As Boolean = True
        Try
            Dim strSQL As String = ""
            Dim lNewLineID As Long
            Dim typCurrentLine As cls_FML_FormulaLine
            ' hstNewLines maps each line's old ID to the identity it got on reinsert. It drives
            ' the ParentID remapping below and is handed to the wastage save so wastage rows can
            ' follow their lines to the new IDs.
            Dim hstNewLines As New Hashtable
            ' Delete old lines
            strSQL = "DELETE FROM FML_FormulaLine WHERE FormulaID = " & typFormula.ID
            bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bReturnValue = False Then
                Return False
            End If

            ' ReInsert Lines in the collection of the form.
            For lLineCounter As Integer = 0 To typFormula.FormulaLines.Count - 1
                typCurrentLine = typFormula.FormulaLines.Item(lLineCounter)
                If typCurrentLine._IsAddedFormula = False Then
                    typCurrentLine.FormulaID = typFormula.ID
                    ' A child's ParentID is translated through hstNewLines, so a parent must come
                    ' before its children in FormulaLines. If the parent has not been inserted
                    ' yet, the Hashtable returns Nothing for the missing key and CType turns that
                    ' into 0, saving the child as a root line. Example: old parent 17 reinserted
                    ' as 240 means a child with ParentID 17 is saved with ParentID 240.
                    If typCurrentLine.ParentID > 0 Then
                        typCurrentLine.ParentID = CType(hstNewLines(typCurrentLine.ParentID), Long)
                    End If
                    strSQL = clsFormulaLine.GetSQL_Insert_FML_FormulaLine(typCurrentLine, typConnection)
                    bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)
                    If bReturnValue = False Then
                        Return False
                    Else
                        lNewLineID = typConnection.dbcConnector.Identity
                        ' The old ID is recorded as the key before the line's ID is overwritten.
                        ' The in-memory line keeps the new ID, so the object matches the stored
                        ' rows after a successful save.
                        hstNewLines(typCurrentLine.ID) = lNewLineID
                        typCurrentLine.ID = lNewLineID
                    End If
                End If
            Next

            'Save Formula Wastage Lines.
            If clsFML_Wastage.SaveFML_WastageLinesForFormula(typFormula, hstNewLines, typConnection) = False Then
                Return False
            End If
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
            Return False
        End Try
        Return bReturnValue
    End Function

#Region "SQL text"

    Public Shared Function GetSQL_Insert_FML_Formula(ByVal typFML_Formula As cls_FML_Formula, _
                                                     ByVal sSQLVersionVar As String, _
                                                     ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try
            With typFML_Formula
                strSQL = " INSERT INTO [FML_Formula] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [Code] "
                strSQL = strSQL & ", [Description] "
                strSQL = strSQL & ", [Version] "
                strSQL = strSQL & ", [DefaultEntry] "
                strSQL = strSQL & ", [Notes] "
                strSQL = strSQL & ", [LastUpdated] "
                strSQL = strSQL & ", [Active] "
                strSQL = strSQL & ", [AdvisoryMessage] "
                strSQL = strSQL & ", [SpecificGravity] "
                strSQL = strSQL & ", [UOMID] "
                strSQL = strSQL & ", [BaseQty] "
                strSQL = strSQL & ", [TheoreticalLoss] "
                strSQL = strSQL & ", [ProductID] "
                strSQL = strSQL & ", [IsPrototypeFlag] "
                strSQL = strSQL & ", [ReProcessingFlag] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                ' Text values go through Str2SQL, while numeric and flag values are concatenated
                ' as they are. The value list must follow the column list above one for one.
                strSQL = strSQL & "  " & typConnection.dbcConnector.Str2SQL(.Code)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' To be equal to largest version number plus one where same code
                strSQL = strSQL & ", " & sSQLVersionVar
                strSQL = strSQL & ", " & .DefaultEntry
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                ' Get current Date and Time
                strSQL = strSQL & ", getdate() "
                strSQL = strSQL & ", " & .Active
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.AdvisoryMessage)
                strSQL = strSQL & ", " & .SpecificGravity
                strSQL = strSQL & ", " & .UOMID
                strSQL = strSQL & ", " & .BaseQty
                strSQL = strSQL & ", " & .TheoreticalLoss
                strSQL = strSQL & ", " & .ProductID
                strSQL = strSQL & ", " & .IsPrototypeFlag
                strSQL = strSQL & ", " & .ReProcessingFlag
                strSQL = strSQL & " ) "

            End With
        Catch exp As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' UPDATE of every header column, keyed by ID. Code and Version are written from the object
    ''' too, so whatever the object holds replaces the stored values. LastUpdated is set to
    ''' getdate(), and an exception returns the LogCriticalError call instead.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_Formula(ByVal typFML_Formula As cls_FML_Formula, _
                                                     ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try
            With typFML_Formula
                strSQL = " UPDATE [FML_Formula] "
                strSQL = strSQL & " SET "
                strSQL = strSQL & "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                strSQL = strSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL = strSQL & ", [Version] = " & .Version
                strSQL = strSQL & ", [DefaultEntry] = " & .DefaultEntry
                strSQL = strSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL = strSQL & ", [LastUpdated] = getdate() "
                strSQL = strSQL & ", [Active] = " & .Active
                strSQL = strSQL & ", [AdvisoryMessage] = " & typConnection.dbcConnector.Str2SQL(.AdvisoryMessage)
                strSQL = strSQL & ", [SpecificGravity] = " & .SpecificGravity
                strSQL = strSQL & ", [UOMID] = " & .UOMID
                strSQL = strSQL & ", [BaseQty] = " & .BaseQty
                strSQL = strSQL & ", [TheoreticalLoss] = " & .TheoreticalLoss
                strSQL = strSQL & ", [ProductID] = " & .ProductID
                strSQL = strSQL & ", [IsPrototypeFlag] = " & .IsPrototypeFlag
                strSQL = strSQL & ", [ReProcessingFlag] = " & .ReProcessingFlag
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = "
                strSQL = strSQL & .ID
            End With
        Catch exp As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' DELETE of a single header row by ID. Lines, costs and other dependent rows are not part of
    ''' this statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_Formula(ByVal typFML_Formula As cls_FML_Formula, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [FML_Formula] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] = " & typFML_Formula.ID

        Catch exp As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' SELECT of the header columns that Populate_FML_Formula reads by name. sCondition is appended
    ''' raw, so it must carry its own keyword and leading space, e.g. " WHERE [ID] = 12" as
    ''' GetFML_Formula passes it.
    ''' </summary>
    Public Shared Function GetSQL_FML_Formula(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [Code] "
            strSQL = strSQL & ", [Description] "
            strSQL = strSQL & ", [Version] "
            strSQL = strSQL & ", [DefaultEntry] "
            strSQL = strSQL & ", [Notes] "
            strSQL = strSQL & ", [LastUpdated] "
            strSQL = strSQL & ", [Active] "
            strSQL = strSQL & ", [AdvisoryMessage] "
            strSQL = strSQL & ", [SpecificGravity] "
            strSQL = strSQL & ", [UOMID] "
            strSQL = strSQL & ", [BaseQty] "
            strSQL = strSQL & ", [TheoreticalLoss] "
            strSQL = strSQL & ", [ProductID] "
            strSQL = strSQL & ", [IsPrototypeFlag] "
            strSQL = strSQL & ", [ReProcessingFlag] "
            strSQL = strSQL & " FROM [FML_Formula] "

            strSQL = strSQL & sCondition

        Catch exp As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' The query yields the next version number for the Code, not the largest: MAX(Version)+1, or 1
    ''' when the Code has no rows, because MAX over no rows is NULL. Example: versions 1, 2 and 5
    ''' give 6. InsertFML_Formula uses it as a subquery inside its batch, and GetLargestVersion runs
    ''' it on its own.
    ''' </summary>
    Private Shared Function GetSQL_LargestVersion(ByVal typFormula As cls_FML_Formula, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT CASE WHEN MAX(Version) IS NULL THEN " & vbNewLine
            strSQL &= "   1 " & vbNewLine
            strSQL &= " ELSE " & vbNewLine
            strSQL &= "   MAX(Version) + 1 " & vbNewLine
            strSQL &= " END AS Version " & vbNewLine
            strSQL &= " FROM " & vbNewLine
            strSQL &= " FML_Formula " & vbNewLine
            strSQL &= " WHERE Code = " & typConnection.dbcConnector.Str2SQL(typFormula.Code) & vbNewLine
        Catch exp As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
        Return strSQL
    End Function

#End Region

#End Region

#Region "Data Access Methods"

    ''' <summary>
    ''' Loads one formula by ID by building a WHERE clause for the clause-based overload. Country of
    ''' origin is never requested on this path.
    ''' </summary>
    Public Shared Function GetFML_Formula(ByVal lFML_FormulaID As Long, ByVal typConnection As clsConnectionVars, _
                                          Optional ByVal bCheckExistProcedure As Boolean = False, _
                                          Optional ByVal bHeaderOnly As Boolean = False) As cls_FML_Formula
        Dim typReturn As New cls_FML_Formula
        Try
            typReturn = GetFML_Formula(" WHERE [ID] = " & lFML_FormulaID, typConnection, bCheckExistProcedure, bHeaderOnly, False)
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Loads the first header row matching sSearchClause, then optional extras. With
    ''' bCheckExistProcedure it sets _IncludedInProcedure when an active default procedure exists
    ''' for this formula, or otherwise when an active procedure belongs to a formula that uses this
    ''' one as a sub-formula; for prototypes it also sets _IncludedInBatchCard. Unless bHeaderOnly
    ''' is set, it expands all lines through GetFormulaData and reads the default product.
    ''' </summary>
    Public Shared Function GetFML_Formula(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, _
                                           Optional ByVal bCheckExistProcedure As Boolean = False, _
                                           Optional ByVal bHeaderOnly As Boolean = False, _
                                           Optional ByVal bGetCountryOfOrigin As Boolean = False) As cls_FML_Formula

        Dim typReturn As New cls_FML_Formula
        Dim dtsFormula As DataSet
        Dim strSQL As String = ""
        Try

            strSQL = GetSQL_FML_Formula(typConnection, sSearchClause)
            dtsFormula = typConnection.dbcConnector.GetDataSet(strSQL)
            typReturn = Populate_FML_Formula(dtsFormula, typConnection)
            If bCheckExistProcedure Then
                ' NPD Prototypes
                strSQL = "SELECT ID, IssueNo FROM FML_Procedure WHERE FormulaID = " & typReturn.ID
                strSQL = strSQL & " AND FML_Procedure.Active = " & DBConnector.YesNoType.Yes
                strSQL = strSQL & " AND FML_Procedure.DefaultEntry = " & DBConnector.YesNoType.Yes
                ' End of NPD Prototypes
                dtsFormula = typConnection.dbcConnector.GetDataSet(strSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFormula)
                    Case DBConnector.TrueFalseErrorType.False
                        ' A direct procedure also records its ID and snapshots ID and Version into
                        ' _OriginalID and _OriginalVersion. The insert path later uses _OriginalID
                        ' to copy work centres and to retire the old row.
                        typReturn._IncludedInProcedure = True
                        typReturn._ExistProcedureID = CType(dtsFormula.Tables(0).Rows(0).Item("ID"), Long)
                        typReturn._OriginalID = typReturn.ID
                        typReturn._OriginalVersion = typReturn.Version
                    Case DBConnector.TrueFalseErrorType.Error
                        ' A failed procedure query discards everything loaded so far and returns a
                        ' blank formula. The other queries here only report their error and carry
                        ' on.
                        typReturn = New cls_FML_Formula
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                        Return typReturn
                    ' With no direct procedure, the formula still counts as included when an
                    ' active procedure exists on any formula that has a line pointing at this one
                    ' through OtherFormulaID. This path leaves _ExistProcedureID and the _Original
                    ' fields unset.
                    Case Else
                        strSQL = "SELECT TOP 1 FML_FormulaLine.FormulaID "
                        strSQL = strSQL & " FROM FML_FormulaLine "
                        strSQL = strSQL & " INNER JOIN FML_Procedure ON FML_Procedure.FormulaID = FML_FormulaLine.FormulaID "
                        strSQL = strSQL & " WHERE FML_Procedure.Active = " & DBConnector.YesNoType.Yes
                        strSQL = strSQL & " AND FML_FormulaLine.OtherFormulaID = " & typReturn.ID
                        dtsFormula = typConnection.dbcConnector.GetDataSet(strSQL)
                        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFormula)
                            Case DBConnector.TrueFalseErrorType.False
                                typReturn._IncludedInProcedure = True
                            Case DBConnector.TrueFalseErrorType.Error
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                            Case Else
                        End Select
                End Select
                ' A prototype is marked as used by a batch card when any card for it has a
                ' StatusID other than the one held in the BATCH_CARD_STATUS parameter, read from
                ' NumField1 with -1 passed as the lookup ID.
                If typReturn.IsPrototypeFlag = DBConnector.YesNoType.Yes Then
                    ' TTP 11014
                    strSQL = "SELECT TOP 1 ID FROM FML_BatchCard WHERE FormulaID = " & typReturn.ID
                    strSQL = strSQL & " AND StatusID <> " & clsParamVar.GetID(typConnection, "BATCH_CARD_STATUS", -1, ManageParameters.ReturnTypes.NumField1, False)
                    dtsFormula = typConnection.dbcConnector.GetDataSet(strSQL)

                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFormula)
                        Case DBConnector.TrueFalseErrorType.False
                            typReturn._IncludedInBatchCard = True
                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                        Case Else
                    End Select
                End If
            End If

            If bHeaderOnly = False Then
                ' Expansion starts with loop counter 1 at level 1, and the current tick count is
                ' the starting lMaxID. Both parameters are ByRef, but passing a literal and a
                ' property expression hands over temporary copies.
                typReturn.FormulaLines = GetFormulaData(typReturn.ID, 1, Now.Ticks, typConnection, 1, , , bGetCountryOfOrigin)
                ' Only one default product is kept. If several rows are flagged IsDefault, the
                ' first returned row wins.
                strSQL = "SELECT ProductID FROM FML_FormulaProduct WHERE FormulaID = " & typReturn.ID
                strSQL = strSQL & " AND IsDefault = " & DBConnector.YesNoType.Yes
                dtsFormula = typConnection.dbcConnector.GetDataSet(strSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFormula)
                    Case DBConnector.TrueFalseErrorType.False
                        typReturn._DefaultProductID = CType(dtsFormula.Tables(0).Rows(0).Item("ProductID"), Long)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Case Else
                End Select
            End If

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Returns the formula's lines as one flat list. Every line that references another formula is
    ''' expanded by recursing into it, and that formula's lines are spliced in after the referencing
    ''' line. Spliced lines are flagged _IsAddedFormula, and their quantities are rescaled from the
    ''' sub-formula's base to the amount the referencing line uses, via UOM conversion. iLoopCntr is
    ''' shared ByRef through the recursion as a depth guard. A failure returns whatever lines were
    ''' gathered so far.
    ''' </summary>
    Public Shared Function GetFormulaData(ByVal lFormulaID As Long, ByRef iLoopCntr As Integer, ByRef lMaxID As Long, _
                                          ByVal typConnection As clsConnectionVars, Optional ByVal iLevel As Integer = 1, _
                                          Optional ByVal bIsAddedFormula As Boolean = False, _
                                          Optional ByVal decImportParentQty As Decimal = 0, _
                                          Optional ByVal bGetCountryOrigin As Boolean = False) As List(Of cls_FML_FormulaLine)

        Dim typReturn As New List(Of cls_FML_FormulaLine)
        Try
            Dim dtvLines As DataView
            Dim lLineCounter As Integer
            Dim typFormulaLine As cls_FML_FormulaLine
            Dim typFormLine As cls_FML_FormulaLine
            Dim lstAddedFormula As List(Of cls_FML_FormulaLine)
            Dim decFormulaQty As Decimal
            Dim iFormulaUOMID As Long
            Dim iVersion As Integer
            ' Declared outside the line loop, so at most one synthetic heading is created per
            ' call. Later spliced lines with no parent of their own all hang under that same
            ' heading.
            Dim typAddedParent As cls_FML_FormulaLine = Nothing
            ' Maps a sub-formula ID to the line that references it. When the spliced list steps
            ' back from a deeper formula to an outer one, the right referencing line, and hence
            ' its multiplier, can be recovered. A later reference to the same sub-formula replaces
            ' the earlier entry.
            Dim dicAddedParent As New Dictionary(Of Long, cls_FML_FormulaLine)
            Dim typPreviousLine As New cls_FML_FormulaLine
            Dim decParentMultiply As Decimal
            Dim decParentMultiplyStockOnHand As Decimal

            ' An ID of 0 means no formula, and an empty list is returned without querying.
            If lFormulaID = 0 Then Return typReturn

            ' Base quantity, UOM and version are read first. Every line is stamped with them, and
            ' the base quantity is the divisor when lines are scaled. A formula that is not found
            ' yields an empty list after GetFormulaDetails shows its message.
            If Not GetFormulaDetails(lFormulaID, decFormulaQty, iFormulaUOMID, iVersion, typConnection, False) Then Return typReturn
            If _sPackaging = "" Then
                _sPackaging = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Packaging", ManageParameters.SearchParam_SortByTypes.Description)
            End If

            ' Each nested call raises iLoopCntr by one and the caller lowers it again afterwards,
            ' so the counter tracks the current depth from 1 at the top. A reference chain that
            ' reaches 50, including one that loops back to an earlier formula, shows message
            ' frmFormula_15, and that sub-formula contributes no lines.
            If iLoopCntr = 50 Then
                typConnection.chlHandler.MLMsg_Handler("frmFormula_15", MsgBoxStyle.Exclamation)
                Return typReturn
            End If

            dtvLines = clsFormulaLine.GetFormulaLines(lFormulaID, lMaxID, bIsAddedFormula, bGetCountryOrigin, typConnection)
            If dtvLines Is Nothing Then Return typReturn

            For lLineCounter = 0 To dtvLines.Count - 1
                typFormulaLine = clsFormulaLine.Populate_FML_FormulaLine(dtvLines, typConnection, lLineCounter)

                ' The last of this formula's own rows is flagged before any sub-formula lines are
                ' spliced in after it.
                If lLineCounter = dtvLines.Count - 1 Then
                    typFormulaLine._IsLastLineOfFormula = True
                End If

                typReturn.Add(typFormulaLine)
                ' Lines flagged TopLevel 1 sit at this call's level and all others one level
                ' deeper. Each nested call passes iLevel + 1.
                If typFormulaLine.TopLevel = 1 Then
                    typFormulaLine.Level = iLevel
                Else
                    typFormulaLine.Level = iLevel + 1
                End If
                typFormulaLine._FormulaQty = decFormulaQty
                typFormulaLine._FormulaUOMID = iFormulaUOMID
                typFormulaLine._FormulaVersion = iVersion

                If decImportParentQty > 0 AndAlso typFormulaLine.ProductID > 0 Then
                    If typFormulaLine._ParentMultiplyer > 0 Then
                        typFormulaLine.Quantity = (typFormulaLine.Quantity / typFormulaLine._ParentMultiplyer) * decImportParentQty
                    Else
                        typFormulaLine.Quantity = (typFormulaLine.Quantity / typFormulaLine._FormulaQty) * decImportParentQty
                    End If
                End If

                If typFormulaLine.OtherFormulaID > 0 Then
                    typFormLine = typFormulaLine
                    iLoopCntr += 1
                    ' The sub-formula is read with bIsAddedFormula True, one level deeper. The
                    ' counter is raised only around this call, so sibling references start from
                    ' the same depth.
                    lstAddedFormula = GetFormulaData(typFormulaLine.OtherFormulaID, iLoopCntr, lMaxID, typConnection, iLevel + 1, True, , bGetCountryOrigin)
                    ' decParentMultiply is the referencing line's quantity converted into the
                    ' sub-formula's UOM, taken from the first returned line's _FormulaUOMID.
                    ' decParentMultiplyStockOnHand is the same quantity in the product's
                    ' stock-on-hand UOM and is used only for packaging and pre-pack lines.
                    If lstAddedFormula.Count > 0 Then decParentMultiply = clsUnitOfMeasure.GetUnitOfMeasureQty(typFormLine.UOMID, lstAddedFormula.Item(0)._FormulaUOMID, typFormLine.ProductID, typFormLine.Quantity, typConnection)
                    decParentMultiplyStockOnHand = clsUnitOfMeasure.GetStockOnHandUOMQty(typFormLine.ProductID, typFormLine.UOMID, typFormLine.Quantity, typConnection)

                    If dicAddedParent.ContainsKey(typFormLine.OtherFormulaID) Then dicAddedParent.Remove(typFormLine.OtherFormulaID)
                    dicAddedParent.Add(typFormLine.OtherFormulaID, typFormLine)
                    iLoopCntr -= 1
                    If lstAddedFormula.Count > 0 Then
                        ' The first returned line is not copied into this list. Its ID is stored
                        ' on the referencing line as _OtherFormulaNodeID, so tree code can attach
                        ' lines whose ParentID equals that ID to the referencing line's node. That
                        ' is why the loop below starts at index 1.
                        typFormulaLine = lstAddedFormula.Item(0)
                        typFormLine._OtherFormulaNodeID = typFormulaLine.ID
                        For iAddedLoop As Integer = 1 To lstAddedFormula.Count - 1
                            If iAddedLoop > 1 Then
                                ' Clear previous line information
                                typPreviousLine = lstAddedFormula.Item(iAddedLoop - 1)
                            End If
                            typFormulaLine = lstAddedFormula.Item(iAddedLoop)
                            typFormulaLine._IsAddedFormula = True
                            ' Pack status is inherited downward. If the referencing line is an own
                            ' packaging or pre-pack line, or already inherited that status, each
                            ' spliced line is marked _IsParentPackaging or _IsParentPrePack.
                            ' Ordinary spliced lines also take the referencing line's
                            ' ParentProductID.
                            If typFormLine._IsParentPrePack = True Or typFormLine._IsParentPackaging = True _
                                    Or ((typFormLine.IsPackaging = DBConnector.YesNoType.Yes _
                                    Or typFormLine.IsPrePack = DBConnector.YesNoType.Yes) _
                                    And typFormLine._IsAddedFormula = False) Then

                                If typFormLine._IsParentPackaging = True Or typFormLine.IsPackaging = DBConnector.YesNoType.Yes Then
                                    typFormulaLine._IsParentPackaging = True
                                End If
                                If typFormLine._IsParentPrePack = True Or typFormLine.IsPrePack = DBConnector.YesNoType.Yes Then
                                    typFormulaLine._IsParentPrePack = True
                                End If

                                If typFormulaLine.IsPrePack = DBConnector.YesNoType.No And typFormulaLine.IsPackaging = DBConnector.YesNoType.No Then
                                    typFormulaLine.ParentProductID = typFormLine.ParentProductID
                                End If
                            End If

                            ' Only update decparentmultiply if a new formula is encountered
                            If iAddedLoop > 1 Then
                                ' The list has moved to lines of a different formula, and the
                                ' previous line did not itself open a deeper sub-formula, so it
                                ' has come back up to an outer formula. That formula's referencing
                                ' line is fetched from dicAddedParent and the multiplier is
                                ' recalculated from its quantity. When the previous line did open
                                ' one, the multiplier was already set at that line.
                                If typPreviousLine.FormulaID <> typFormulaLine.FormulaID Then
                                    If typPreviousLine.OtherFormulaID = 0 Then
                                        typFormLine = dicAddedParent(typFormulaLine.FormulaID)
                                        decParentMultiply = clsUnitOfMeasure.GetUnitOfMeasureQty(typFormLine.UOMID, typFormulaLine._FormulaUOMID, typFormLine.ProductID, typFormLine.Quantity, typConnection)
                                    End If
                                End If
                            End If

                            If typFormulaLine.ProductID > 0 Then
                                If typFormulaLine._ParentMultiplyer > 0 Then
                                    typFormulaLine.Quantity = (typFormulaLine.Quantity / typFormulaLine._ParentMultiplyer) * decParentMultiply
                                ElseIf typFormulaLine.IsPackaging = DBConnector.YesNoType.Yes OrElse typFormulaLine.IsPrePack = DBConnector.YesNoType.Yes _
                                Then
                                    typFormulaLine.Quantity = typFormulaLine.Quantity * decParentMultiplyStockOnHand
                                Else
                                    typFormulaLine.Quantity = (typFormulaLine.Quantity / typFormulaLine._FormulaQty) * decParentMultiply
                                End If
                                ' The multiplier just applied is stored on the line, so any outer
                                ' call can divide it out before applying its own, as in the second
                                ' example above.
                                typFormulaLine._ParentMultiplyer = decParentMultiply
                                ' A spliced line that opens a deeper formula becomes the current
                                ' referencing line. The multiplier is recomputed from its freshly
                                ' scaled quantity for the lines that follow, and the line is
                                ' registered in dicAddedParent under that deeper formula.
                                If typFormulaLine.OtherFormulaID > 0 Then
                                    typFormLine = typFormulaLine
                                    decParentMultiply = clsUnitOfMeasure.GetUnitOfMeasureQty(typFormulaLine.UOMID, typFormulaLine._FormulaUOMID, typFormulaLine.ProductID, typFormulaLine.Quantity, typConnection)

                                    If dicAddedParent.ContainsKey(typFormulaLine.OtherFormulaID) Then dicAddedParent.Remove(typFormulaLine.OtherFormulaID)
                                    dicAddedParent.Add(typFormulaLine.OtherFormulaID, typFormulaLine)
                                End If
                            End If
                            ' A spliced line joins the result when it is not a pack line, or when
                            ' it is a pack line belonging to the referencing line's product. Other
                            ' pack lines are dropped here.
                            If (typFormulaLine.IsPackaging = DBConnector.YesNoType.No And typFormulaLine.IsPrePack = DBConnector.YesNoType.No) _
                                Or (typFormulaLine.ParentProductID = typFormLine.ProductID) Then

                                If typAddedParent Is Nothing And typFormulaLine.ParentID = 0 Then
                                    typAddedParent = New cls_FML_FormulaLine
                                    typAddedParent.MixHeading = CType(DBConnector.YesNoType.Yes, Long)
                                    typAddedParent.MixName = _sPackaging
                                    typAddedParent.ID = typFormLine.ID * -1
                                    typAddedParent.ParentID = typFormLine.ID
                                    typAddedParent._IsAddedFormula = True
                                    typAddedParent.FormulaID = typFormulaLine.FormulaID
                                    If (typFormLine.IsPrePack = DBConnector.YesNoType.Yes Or (typFormLine.IsPackaging = DBConnector.YesNoType.Yes And typFormLine._IsAddedFormula = False)) _
                                            Or (typFormLine._IsParentPrePack = True Or typFormLine._IsParentPackaging = True) Then
                                        If typFormLine.IsPrePack = DBConnector.YesNoType.Yes Or typFormLine._IsParentPrePack = True Then
                                            typAddedParent._IsParentPrePack = True
                                        End If
                                        If typFormLine.IsPackaging = DBConnector.YesNoType.Yes Or typFormLine._IsParentPackaging = True Then
                                            typAddedParent._IsParentPackaging = True
                                        End If
                                        typAddedParent.ParentProductID = typFormLine.ParentProductID
                                    End If
                                    typReturn.Add(typAddedParent)
                                End If
                                If typFormulaLine.ParentID = 0 Then
                                    typFormulaLine.ParentID = typAddedParent.ID
                                End If
                                ' Every kept spliced line ends up with the referencing line's
                                ' ParentProductID, overriding the value the pack-status step may
                                ' have set.
                                typFormulaLine.ParentProductID = typFormLine.ParentProductID

                                typReturn.Add(typFormulaLine)
                            End If
                        Next
                    End If
                End If
            Next
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Reads BaseQty, UOMID, Version and the reprocessing flag through ByRef parameters, returning
    ''' True only when the row was found. A missing row shows message clsFormula_3 with the ID. A
    ''' query error is reported and returns False with the ByRef values untouched.
    ''' </summary>
    Public Shared Function GetFormulaDetails(ByVal lFormulaID As Long, ByRef decQuantity As Decimal, _
                                             ByRef lFormulaUOMID As Long, ByRef iVersion As Integer, ByVal typConnection As clsConnectionVars, _
                                             Optional ByRef bIsReProcessing As Boolean = False) As Boolean
        Try
            Dim strSQL As String = ""
            Dim dtsTmp As DataSet
            Dim typDataRow As DataRow

            strSQL = "SELECT BaseQty, UOMID, Version, ReProcessingFlag FROM FML_Formula WHERE ID = " & lFormulaID
            dtsTmp = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTmp)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    typDataRow = dtsTmp.Tables(0).Rows(0)
                    decQuantity = CType(typDataRow.Item("BaseQty"), Decimal)
                    lFormulaUOMID = CType(typDataRow.Item("UOMID"), Long)
                    iVersion = CType(typDataRow.Item("Version"), Integer)
                    ' The cell is an Object, so the comparison with YesNoType.Yes is late-bound.
                    ' Callers that do not need the flag can omit this Optional ByRef argument.
                    bIsReProcessing = typDataRow.Item("ReProcessingFlag") = DBConnector.YesNoType.Yes
                    typDataRow = Nothing
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    typConnection.chlHandler.MLMsg_Handler("clsFormula_3", MsgBoxStyle.Exclamation, {lFormulaID})
                    Return False
            End Select
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs GetSQL_LargestVersion on its own, so the result is the next version number for the Code
    ''' (1 for a Code with no rows), not the current maximum. Zero means the query failed or threw.
    ''' </summary>
    Public Shared Function GetLargestVersion(ByVal typFormula As cls_FML_Formula, ByVal typConnection As clsConnectionVars) As Integer
        Dim sSQL As String = ""
        Dim dtsTmp As DataSet
        Try
            sSQL = GetSQL_LargestVersion(typFormula, typConnection)

            dtsTmp = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTmp)
                Case DBConnector.TrueFalseErrorType.False
                    Return CType(dtsTmp.Tables(0).Rows(0).Item("Version"), Integer)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return 0
                Case Else
            End Select
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
        Return 0
    End Function

#End Region

#Region "Code to set Tree Display"

    ''' <summary>
    ''' Sets a tree node's caption and colour from one formula line. Headings and TopLevel 1 lines
    ''' show only MixName. Product lines show code, description or both according to eDisplay, plus
    ''' a bracketed quantity. _SOHConversionQty and _TargetConversionQty use -1 for not yet looked
    ''' up, so each lookup happens once per line object and is reused on later refreshes.
    ''' </summary>
    Public Shared Sub UpdateNodeText(ByVal lFormulaUOMID As Long, ByVal sFormulaUOM As String, ByVal typProcess As cls_FML_FormulaLine, _
                                     ByVal ndeNode As TreeNode, ByVal eDisplay As AdvancedTextBox.DisplayMode, ByVal typConnection As clsConnectionVars)
        Try
            Dim sReturn As String = ""
            Dim decQty As Decimal
            Dim dblQty As Double
            Dim lTargetUOMID As Long = -1
            Dim typProdUOM, typTargetUOM As cls_ProdAltUOM

            If typProcess.MixHeading = DBConnector.YesNoType.Yes OrElse typProcess.TopLevel = 1 Then
                sReturn = typProcess.MixName
            Else
                Select Case eDisplay
                    Case AdvancedTextBox.DisplayMode.CodeOnly
                        sReturn = typProcess._ProductCode
                    Case AdvancedTextBox.DisplayMode.DescriptionOnly
                        sReturn = typProcess._ProductDesc
                    Case AdvancedTextBox.DisplayMode.CodeAndDescription
                        sReturn = "[" & typProcess._ProductCode & "] " & typProcess._ProductDesc
                End Select

                ' Conversion from the line's UOM to the product's stock-on-hand UOM. It is 1 when
                ' the two are the same unit; otherwise it comes from the product's alternative-UOM
                ' record for the line's UOM.
                If typProcess._SOHConversionQty = -1 Then
                    If typProcess.UOMID = typProcess._SOH_UOMID Then
                        typProcess._SOHConversionQty = 1
                    Else
                        typProdUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lTargetUOMID, typProcess.ProductID, typProcess.UOMID)
                        typProcess._SOHConversionQty = typProdUOM.ConversionQty
                    End If
                End If

                ' Pack lines show their quantity, rounded to three decimals, in their own UOM
                ' code.
                If typProcess.IsPackaging = DBConnector.YesNoType.Yes OrElse typProcess.IsPrePack = DBConnector.YesNoType.Yes Then
                    sReturn = sReturn & "  (" & CDbl(gcmlFunction.RoundNumber(typProcess.Quantity, 3))
                    sReturn = sReturn & " " & typProcess._UOMCode & ")"
                Else
                    ' Only TopLevel 0 non-pack lines get a quantity, shown in the formula's UOM
                    ' when a conversion exists. -2 records that the product has no alternative-UOM
                    ' record for the formula's UOM (the lookup returned ID 0), so that lookup is
                    ' not repeated.
                    If typProcess.TopLevel = 0 Then
                        If typProcess._TargetConversionQty = -1 Then
                            If lFormulaUOMID = typProcess._SOH_UOMID Then
                                typProcess._TargetConversionQty = 1
                            Else
                                typTargetUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lTargetUOMID, typProcess.ProductID, lFormulaUOMID)
                                If typTargetUOM.ID = 0 Then
                                    typProcess._TargetConversionQty = CDec(-2)
                                Else
                                    typProcess._TargetConversionQty = typTargetUOM.ConversionQty
                                End If
                            End If
                        End If

                        ' Shown quantity = Quantity × SOH conversion ÷ target conversion, rounded
                        ' to three places. Example: 2 of a unit with SOH conversion 12 and target
                        ' conversion 4 shows as 6 in the formula UOM. Without a usable target
                        ' conversion, the raw quantity and the line's own UOM code are shown
                        ' instead.
                        If typProcess._TargetConversionQty > 0 Then
                            decQty = typProcess.Quantity * CType(typProcess._SOHConversionQty, Decimal)
                            decQty = decQty / typProcess._TargetConversionQty
                            decQty = gcmlFunction.RoundNumber(decQty, 3)
                            dblQty = CType(decQty, Double)
                            sReturn = sReturn & "  (" & dblQty
                            sReturn = sReturn & " " & sFormulaUOM & ")"
                        Else
                            sReturn = sReturn & "  (" & typProcess.Quantity
                            sReturn = sReturn & " " & typProcess._UOMCode & ")"
                        End If
                    End If
                End If
            End If

            ndeNode.Text = sReturn

            ' Colour priority is green for packaging, blue for pre-pack, red for sub-formula, teal
            ' for consumable; otherwise the node's colour is left as it was. And binds tighter
            ' than Or, so the consumable exclusion applies only to the own-packaging test. A line
            ' with _IsParentPackaging is green even when consumable.
            If typProcess._IsParentPackaging = True Or (typProcess.IsPackaging = DBConnector.YesNoType.Yes And typProcess._IsAddedFormula = False) _
                    And Not typProcess._IsConsumable Then
                ndeNode.ForeColor = Color.Green
            ElseIf typProcess._IsParentPrePack = True Or (typProcess.IsPrePack = DBConnector.YesNoType.Yes And typProcess._IsAddedFormula = False) Then
                ndeNode.ForeColor = Color.Blue
            ElseIf typProcess.OtherFormulaID > 0 Or typProcess._IsAddedFormula Then
                ndeNode.ForeColor = Color.Red
            ElseIf typProcess._IsConsumable Then
                ndeNode.ForeColor = Color.Teal
            End If

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
    End Sub

    ''' <summary>
    ''' Retires the version a new formula was copied from. It clears DefaultEntry and Active on the
    ''' original row, deactivates that row's procedures and work centres, and moves every product
    ''' whose FormulaID pointed at the original to the new ID. Returns True without doing anything
    ''' when _OriginalID is 0, and False on an exception because bRes is never set.
    ''' </summary>
    Public Shared Function MakeOldInactive(ByVal typFormula As cls_FML_Formula, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRes As Boolean
        Try
            Dim strSQL As String = ""
            If typFormula._OriginalID = 0 Then Return True

            strSQL = " UPDATE FML_Formula SET DefaultEntry = 0, Active = 0 WHERE ID = " & typFormula._OriginalID
            strSQL = strSQL & " UPDATE FML_Procedure SET Active = 0 WHERE FormulaID = " & typFormula._OriginalID
            strSQL = strSQL & " UPDATE FML_FMWorkCentre SET Active = 0 WHERE FormulaID = " & typFormula._OriginalID
            ' Needs typFormula.ID to already hold the new row's ID, so this must run after the
            ' header insert.
            strSQL = strSQL & " UPDATE Product SET FormulaID = " & typFormula.ID & " WHERE FormulaID = " & typFormula._OriginalID

            ' In theory on its own so begin and commit transactions have been omitted.
            bRes = typConnection.dbcConnector.ExecTransaction(strSQL)
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
        Return bRes
    End Function

#End Region

#Region "Update to default flag for Formula"
    ''' <summary>
    ''' Makes one formula the default for its Code. It refuses with message clsFormula_2 when the
    ''' row is inactive; when no row is found it does not refuse and the updates still run. The
    ''' batch first clears DefaultEntry on every row of sFormulaCode and then sets it on lFormulaID,
    ''' so the order leaves this row as the default. The batch is run by
    ''' clsCommonFunctions.CompleteTransaction.
    ''' </summary>
    Public Shared Function MakeFormulaDefault(ByVal lFormulaID As Long, ByVal sFormulaCode As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRes As Boolean
        Try
            Dim sSQL As String = ""
            Dim dtsTmp As DataSet

            sSQL = " SELECT Active FROM FML_Formula WHERE ID = " & lFormulaID
            dtsTmp = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTmp)
                Case DBConnector.TrueFalseErrorType.False
                    If dtsTmp.Tables(0).Rows(0).Item("Active") = DBConnector.YesNoType.No Then
                        typConnection.chlHandler.MLMsg_Handler("clsFormula_2", MsgBoxStyle.Exclamation)
                        Return False
                    End If
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select

            'Make all the other formulae of this code non-default
            sSQL = "UPDATE FML_Formula SET DefaultEntry = 0 WHERE Code = " & typConnection.dbcConnector.Str2SQL(sFormulaCode) & vbNewLine
            sSQL = sSQL & " UPDATE FML_Formula SET DefaultEntry = 1 WHERE ID = " & lFormulaID

            bRes = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try

        Return bRes

    End Function
#End Region

    ''' <summary>
    ''' Activates or deactivates one formula row. Deactivating a row whose iDefaultEntry is 1 is
    ''' refused with message clsFormula_1 while another active row of the same Code exists.
    ''' Deactivation also switches off the formula's procedures and work centres in the same batch,
    ''' while activation touches only the formula row. The batch goes to
    ''' clsCommonFunctions.CompleteTransaction.
    ''' </summary>
    Public Shared Function SetFormulaActiveFlag(ByVal lFormulaID As Long, ByVal sFormulaCode As String, ByVal iDefaultEntry As Integer, ByVal bActive As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dtsTmp As DataSet
            Dim lActive As DBConnector.YesNoType

            If bActive = True Then
                lActive = DBConnector.YesNoType.Yes
            Else
                lActive = DBConnector.YesNoType.No
                If iDefaultEntry = 1 Then
                    sSQL = "SELECT TOP 1 ID FROM FML_Formula WHERE Code = " & typConnection.dbcConnector.Str2SQL(sFormulaCode)
                    sSQL = sSQL & " AND Active = " & DBConnector.YesNoType.Yes
                    sSQL = sSQL & " AND ID <> " & lFormulaID
                    dtsTmp = typConnection.dbcConnector.GetDataSet(sSQL)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTmp)
                        Case DBConnector.TrueFalseErrorType.False
                            typConnection.chlHandler.MLMsg_Handler("clsFormula_1", MsgBoxStyle.Exclamation)
                            Return False
                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return False
                    End Select
                End If
            End If

            sSQL &= " UPDATE FML_Formula SET Active = " & lActive & " WHERE ID = " & lFormulaID

            If lActive = DBConnector.YesNoType.No Then
                sSQL &= " UPDATE FML_Procedure SET Active = " & DBConnector.YesNoType.No
                sSQL &= " WHERE FormulaID = " & lFormulaID
                sSQL &= " UPDATE FML_FMWorkCentre SET Active = " & DBConnector.YesNoType.No
                sSQL &= " WHERE FormulaID = " & lFormulaID
            End If

            Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves an AdvancedTextBox entry to a single formula by ID, Code or Description. Returns
    ''' True only when exactly one row matches, filling all three ByRef outputs from it. An ID
    ''' lookup applies no other filter. Code and Description lookups also require Active, filter on
    ''' prototype status, and can be limited through sSearch1 to formulas linked to one product.
    ''' Works through the handler's DatabaseObject rather than a clsConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, _
                               ByRef sDescription As String, _
                               ByVal sSearch1 As String, ByVal sSearch2 As String, _
                               ByVal eSearch As AdvancedTextBox.eSearchField, _
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim dtsTmp As DataSet
            Dim sSql As String = ""

            If eSearch = AdvancedTextBox.eSearchField.Code And sCode = "" Then Return False

            sSql = sSql & " SELECT "
            sSql = sSql & "    FML_Formula.[ID] "
            sSql = sSql & "  , FML_Formula.Code "
            sSql = sSql & "  , FML_Formula.Description "
            sSql = sSql & " FROM "
            sSql = sSql & "   [FML_Formula]"
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSql = sSql & " WHERE [ID] = " & lID
            Else
                sSql = sSql & " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSql = sSql & " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSql = sSql & " [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                sSql = sSql & " AND [Active] = " & DBConnector.YesNoType.Yes
                ' Users without the mnuPrototypeFormula_View permission, and callers passing
                ' sSearch2 "2", see only non-prototypes. sSearch2 "1" with the permission
                ' restricts the search to prototypes. Any other value applies no prototype filter.
                If Not chlHandler.SecurityObject.Permission("mnuPrototypeFormula_View") Or sSearch2 = "2" Then
                    sSql = sSql & " AND [IsPrototypeFlag] = " & DBConnector.YesNoType.No
                ElseIf sSearch2 = "1" Then
                    sSql = sSql & " AND [IsPrototypeFlag] = " & DBConnector.YesNoType.Yes
                End If

                ' Val turns a non-numeric sSearch1 into 0, which skips the product filter. A
                ' positive number keeps only formulas that have a FML_FormulaProduct row for that
                ' product on an active formula.
                If Val(sSearch1) > 0 Then
                    sSql = sSql & " AND ID IN(SELECT DISTINCT FormulaID FROM FML_FormulaProduct "
                    sSql = sSql & " INNER JOIN FML_Formula ON FML_Formula.ID = FML_FormulaProduct.FormulaID "
                    sSql = sSql & " WHERE FML_FormulaProduct.ProductID = " & CLng(Val(sSearch1)) & " AND FML_Formula.Active = 1 )"
                End If
            End If

            dtsTmp = chlHandler.DatabaseObject.GetDataSet(sSql)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsTmp)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException)
                    ' The connector's stored error is cleared after reporting, so a later
                    ' GetErrorException check on this database object does not see it again.
                    chlHandler.DatabaseObject.ClearErrorException()
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    'We expect everything in the text to be found immediately, not like incremental text
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' Several matches return False just like no match, and the ByRef values are
                    ' left as they came in.
                    If dtsTmp.Tables(0).Rows.Count > 1 Then Return False

                    sCode = dtsTmp.Tables(0).Rows(0).Item("Code").ToString
                    sDescription = dtsTmp.Tables(0).Rows(0).Item("Description").ToString
                    lID = CType(dtsTmp.Tables(0).Rows(0).Item("ID"), Long)
                    Return True
            End Select

        Catch exp As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Exclamation)
        End Try

        Return False
    End Function


#Region " Code From Tree "
    ''' <summary>
    ''' Adds formula lines to a TreeView, using each line's ParentID to find its parent node. Every
    ''' line is recorded in hstProcessNodes under its ID, which is also the node Tag.
    ''' hshVariableNodes maps line IDs, and _OtherFormulaNodeID values, to nodes created in this
    ''' call, so lines must come parent-first as GetFormulaData lists them. With ndeTop, pack lines
    ''' that have no parent go under a new packaging heading. lParentProductID selects which pack
    ''' lines are drawn.
    ''' </summary>
    Public Shared Sub LoadNodesToForm(ByVal trvFormula As TreeView, ByVal typLines As List(Of cls_FML_FormulaLine), _
                                      ByVal hstProcessNodes As Hashtable, ByVal lUOMID As Long, ByVal sUOMCode As String, _
                                      ByVal eDisplay As AdvancedTextBox.DisplayMode, ByVal typConnection As clsConnectionVars, _
                                      Optional ByVal ndeTop As TreeNode = Nothing, Optional ByVal lParentProductID As Long = -1)
        Try
            Dim lLoopCounter As Long
            ' Create local collection which links parents and nodes to hashtable.
            Dim hshVariableNodes As New Dictionary(Of Long, TreeNode)
            Dim typCurrentLine As cls_FML_FormulaLine
            Dim ndeCurrent As TreeNode
            Dim sParentDesc As String = ""
            Dim ndeTopNode As New TreeNode
            ' -2 is the first candidate ID for the packaging heading. It is moved down until it is
            ' not already a key in hstProcessNodes, so it never equals -1 (the heading
            ' LoadPackagingLines uses) or an earlier heading. Example: keys -2 and -3 already
            ' taken gives -4.
            Dim lPackNodeID As Long = -2

            If _sPackaging = "" Then
                _sPackaging = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Packaging", ManageParameters.SearchParam_SortByTypes.Description)
            End If

            trvFormula.BeginUpdate()
            If ndeTop IsNot Nothing Then
                ' The top node is registered under its own Tag and under the sub-formula node ID
                ' of its line, so lines whose ParentID is either value attach to it. Its Tag must
                ' already be a key in hstProcessNodes.
                hshVariableNodes.Add(CType(ndeTop.Tag, Long), ndeTop)
                hshVariableNodes.Add(CType(hstProcessNodes(ndeTop.Tag), cls_FML_FormulaLine)._OtherFormulaNodeID, ndeTop)
                While hstProcessNodes.ContainsKey(lPackNodeID)
                    lPackNodeID -= 1
                End While
                typCurrentLine = New cls_FML_FormulaLine
                typCurrentLine.MixName = _sPackaging
                typCurrentLine.MixHeading = CType(DBConnector.YesNoType.Yes, Long)
                typCurrentLine.ID = lPackNodeID
                typCurrentLine._IsAddedFormula = True
                ' The packaging heading copies pack status and ParentProductID from the first
                ' line. It is therefore coloured like the pack lines and is removed along with
                ' them by RemovePackagingLines.
                If typLines.Count > 0 Then
                    If typLines(0)._IsParentPrePack Then
                        typCurrentLine._IsParentPrePack = True
                        typCurrentLine.ParentProductID = typLines(0).ParentProductID
                    End If
                    If typLines(0)._IsParentPackaging Then
                        typCurrentLine._IsParentPackaging = True
                        typCurrentLine.ParentProductID = typLines(0).ParentProductID
                    End If
                End If

                ndeTopNode = New TreeNode
                ' Passing 0 and an empty UOM is enough for a heading, since MixHeading lines show
                ' only their MixName.
                UpdateNodeText(0, "", typCurrentLine, ndeTopNode, eDisplay, typConnection)
                ndeTopNode.Tag = typCurrentLine.ID
                hstProcessNodes(typCurrentLine.ID) = typCurrentLine
                hshVariableNodes.Add(typCurrentLine.ID, ndeTopNode)
            End If
            For lLoopCounter = 0 To typLines.Count - 1
                ' A line is drawn when it is an ordinary line not under any pack, when it belongs
                ' to lParentProductID, or when it comes from an added formula not under a pack.
                ' Every line, drawn or not, is still stored in hstProcessNodes at the end of the
                ' loop.
                typCurrentLine = typLines.Item(CInt(lLoopCounter))
                ' Add lines to treeview.
                If (typCurrentLine.IsPackaging = DBConnector.YesNoType.No And typCurrentLine.IsPrePack = DBConnector.YesNoType.No And _
                        typCurrentLine._IsParentPrePack = False And typCurrentLine._IsParentPackaging = False) _
                        OrElse typCurrentLine.ParentProductID = lParentProductID _
                        OrElse (typCurrentLine._IsAddedFormula = True And typCurrentLine._IsParentPrePack = False And _
                         typCurrentLine._IsParentPackaging = False) Then
                    ndeCurrent = New TreeNode
                    UpdateNodeText(lUOMID, sUOMCode, typCurrentLine, ndeCurrent, eDisplay, typConnection)

                    ' An own pack line with no parent is re-parented to the packaging heading's
                    ' ID, and its MixName is kept in _ParentMixName. Both changes are made on the
                    ' line object itself.
                    If (typCurrentLine.IsPackaging = DBConnector.YesNoType.Yes OrElse typCurrentLine.IsPrePack = DBConnector.YesNoType.Yes) _
                            AndAlso typCurrentLine.ParentID = 0 Then
                        typCurrentLine.ParentID = lPackNodeID
                        typCurrentLine._ParentMixName = typCurrentLine.MixName
                    End If

                    ndeCurrent.Tag = typCurrentLine.ID
                    ' Parent resolution order. No parent puts the node at the tree root; with
                    ' ndeTop, the first line goes straight under ndeTop. A parent not yet created,
                    ' by ID or by sub-formula node ID, triggers warning frmFormula_6 with the
                    ' line's text and hangs the node under the first root node. Otherwise the node
                    ' goes under the known parent.
                    If typCurrentLine.ParentID = 0 Then
                        trvFormula.Nodes.Add(ndeCurrent)
                    ElseIf ndeTop IsNot Nothing And lLoopCounter = 0 Then
                        ndeTop.Nodes.Add(ndeCurrent)
                    ElseIf Not hshVariableNodes.ContainsKey(typCurrentLine.ParentID) AndAlso Not hshVariableNodes.ContainsKey(typCurrentLine._OtherFormulaNodeID) Then
                        ' Parent is not on tree yet so add new node as a child of the top formula
                        If typCurrentLine.MixHeading = CType(DBConnector.YesNoType.Yes, Long) Then
                            sParentDesc = typCurrentLine.MixName
                        Else
                            sParentDesc = typCurrentLine._ProductDesc
                        End If
                        sParentDesc = sParentDesc & " (" & typCurrentLine.Quantity
                        sParentDesc = sParentDesc & " " & typCurrentLine._UOMCode & " )"

                        typConnection.chlHandler.MLMsg_Handler("frmFormula_6", MsgBoxStyle.Exclamation, {sParentDesc})
                        trvFormula.Nodes.Item(0).Nodes.Add(ndeCurrent)
                    Else
                        ' If we know the parent add the new node to the shared collection.
                        hshVariableNodes.Item(typCurrentLine.ParentID).Nodes.Add(ndeCurrent)
                        ' Own lines always expand their parent. Added-formula lines expand it only
                        ' when the parent's line is itself from an added formula, so a referencing
                        ' line's own node stays collapsed.
                        If typCurrentLine._IsAddedFormula = False Then
                            ndeCurrent.Parent.Expand()
                        ElseIf typCurrentLine._IsAddedFormula = False OrElse CType(hstProcessNodes.Item(ndeCurrent.Parent.Tag()), cls_FML_FormulaLine)._IsAddedFormula = True Then
                            ndeCurrent.Parent.Expand()
                        End If
                    End If
                    ' Dictionary.Add throws on a repeated key; the Catch reports it and the load
                    ' stops partway. Line IDs and sub-formula node IDs must therefore be distinct
                    ' within one call.
                    hshVariableNodes.Add(typCurrentLine.ID, ndeCurrent)
                    If typCurrentLine._OtherFormulaNodeID > 0 Then
                        hshVariableNodes.Add(typCurrentLine._OtherFormulaNodeID, ndeCurrent)
                    End If
                End If

                hstProcessNodes(typCurrentLine.ID) = typCurrentLine
            Next
            ' The packaging heading is attached only when at least one line ended up under it, so
            ' an empty heading is never shown.
            If ndeTop IsNot Nothing Then
                If ndeTopNode.Nodes.Count > 0 Then
                    ndeTop.Nodes.Add(ndeTopNode)
                End If
            End If
            ' Clean out nodes
            hshVariableNodes.Clear()
            trvFormula.EndUpdate()
            ' After the update the tree takes focus and its first root node is selected.
            trvFormula.Select()
            If trvFormula.Nodes.Count > 0 Then trvFormula.SelectedNode = trvFormula.Nodes.Item(0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Redraws the pack lines of one finished product under a packaging heading (Tag -1) directly
    ''' below the first root node, creating the heading if needed. Existing pack nodes are removed
    ''' first. Each pack line of lParentProductID is then added under its parent, or under the
    ''' heading when no parent is found. An empty tree is left alone. When lstPackages is given,
    ''' each qualifying pack line is added to it.
    ''' </summary>
    Public Shared Sub LoadPackagingLines(ByVal trvFormula As TreeView, ByVal lstLines As List(Of cls_FML_FormulaLine), _
                                          ByVal lParentProductID As Long, ByVal hstProcessNodes As Hashtable, _
                                          ByVal eDisplay As AdvancedTextBox.DisplayMode, ByVal typConnection As clsConnectionVars, _
                                          Optional ByVal lstPackages As List(Of cls_FML_FormulaLine) = Nothing)

        Dim hsh As New Hashtable
        Try
            Dim lLoopCounter As Long
            Dim typLine As cls_FML_FormulaLine
            Dim ndePackaging As TreeNode
            Dim ndeCurrent As TreeNode
            Dim ndeParent As TreeNode

            'If this is the first load from the original formula exit the procedure, The Paste packs routines calls us for each pack that is pasted.
            If trvFormula.Nodes.Count = 0 Then Exit Sub

            ' GetParentNode looks only at direct children of the first root node, so the heading
            ' is only found, and only created, at that position.
            ndePackaging = GetParentNode(-1, trvFormula, typConnection)
            If ndePackaging Is Nothing Then
                Dim typPackagingNode As New cls_FML_FormulaLine
                typPackagingNode.MixName = _sPackaging
                typPackagingNode.MixHeading = CType(DBConnector.YesNoType.Yes, Long)
                typPackagingNode.ID = -1
                ndePackaging = New TreeNode(_sPackaging)
                ndePackaging.Tag = typPackagingNode.ID
                ' Uses the cached _sPackaging caption, which GetFormulaData or LoadNodesToForm
                ' must have loaded beforehand.
                trvFormula.Nodes(0).Nodes.Add(ndePackaging)
                hstProcessNodes(ndePackaging.Tag) = typPackagingNode
            End If

            ' First of all remove the packaging nodes from the treeview, if they already exist.
            RemovePackagingLines(trvFormula, hstProcessNodes, lstPackages, typConnection)

            ' Next we insert the packaging into the treeview.
            For lLoopCounter = 0 To lstLines.Count - 1
                typLine = lstLines.Item(CInt(lLoopCounter))

                With typLine
                    ' ndeParent is reset for each line, so the fallback to the heading below
                    ' depends only on this line. AndAlso binds tighter than OrElse, so a line
                    ' qualifies when it is an own pack line, or whenever it sits under a parent
                    ' pack or pre-pack, added or not.
                    ndeParent = Nothing
                    ' Ensure the node is pre pack or packaging line.
                    If (.IsPackaging = DBConnector.YesNoType.Yes OrElse .IsPrePack = DBConnector.YesNoType.Yes) AndAlso _
                    Not ._IsAddedFormula OrElse ._IsParentPrePack OrElse ._IsParentPackaging Then
                        ' Is this pack for the same product (if we clone this all insert this if-then-else is superfluous but useful for normal tree)
                        If .ParentProductID = lParentProductID Then
                            ' create node
                            ndeCurrent = New TreeNode()
                            ndeCurrent.Tag = .ID

                            UpdateNodeText(0, "", typLine, ndeCurrent, eDisplay, typConnection)

                            ' Get parent node and add packaging the appropriate place if it exists.
                            If .ParentID <> 0 Then
                                ' Parents are looked up first among nodes created in this call
                                ' (hsh, keyed by Tag and by sub-formula node ID), then among the
                                ' root's direct children. A pack line whose parent is in neither
                                ' place gets message frmFormula_12, has its ParentID cleared on
                                ' the line object, and goes under the heading.
                                If hsh(.ParentID) IsNot Nothing Then
                                    ndeParent = CType(hsh(.ParentID), TreeNode)
                                Else
                                    ndeParent = GetParentNode(.ParentID, trvFormula, typConnection)
                                End If


                                If ndeParent Is Nothing Then
                                    typConnection.chlHandler.MLMsg_Handler("frmFormula_12", MsgBoxStyle.Exclamation, {._ProductDesc})
                                    .ParentID = 0
                                Else
                                    ndeParent.Nodes.Add(ndeCurrent)
                                    ndeParent.Expand()
                                End If
                            End If
                            hsh(ndeCurrent.Tag) = ndeCurrent

                            If ._OtherFormulaNodeID > 0 Then
                                hsh(._OtherFormulaNodeID) = ndeCurrent
                            End If

                            ' Add packaging node to the top of the list if no particular parent is found.
                            If ndeParent Is Nothing Then
                                ndePackaging.Nodes.Add(ndeCurrent)
                            End If
                        End If

                        ' Each line object is kept in lstPackages at most once, as judged by
                        ' List.Contains.
                        If lstPackages IsNot Nothing AndAlso Not lstPackages.Contains(typLine) Then
                            lstPackages.Add(typLine)
                        End If
                    End If
                End With
            Next

            If ndePackaging IsNot Nothing Then
                ndePackaging.Expand()
            End If
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
    End Sub

    ''' <summary>
    ''' Ensures the packaging heading (Tag -1, caption _sPackaging) exists directly under the first
    ''' root node. When it is missing, the heading is added and its placeholder line is recorded in
    ''' hstProcessNodes. An empty tree is left alone.
    ''' </summary>
    Public Shared Sub AddPackagingLine(ByVal trvFormula As TreeView, ByVal hstProcessNodes As Hashtable, ByVal typConnection As clsConnectionVars)
        Try
            ' Create Packaging Node and add to the treeview
            Dim ndePackaging As TreeNode
            If trvFormula.Nodes.Count = 0 Then Exit Sub
            ndePackaging = GetParentNode(-1, trvFormula, typConnection)
            If ndePackaging Is Nothing Then
                Dim typPackagingNode As New cls_FML_FormulaLine
                typPackagingNode.MixName = _sPackaging
                typPackagingNode.MixHeading = CType(DBConnector.YesNoType.Yes, Long)
                typPackagingNode.ID = -1
                ndePackaging = New TreeNode(_sPackaging)
                ndePackaging.Tag = typPackagingNode.ID
                trvFormula.Nodes(0).Nodes.Add(ndePackaging)
                hstProcessNodes(ndePackaging.Tag) = typPackagingNode
            End If
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the direct child of the first root node whose Tag equals lParentID, or Nothing.
    ''' Deeper nodes are not searched. When several children match, the last one wins because the
    ''' loop never stops early. The Tag comparison is late-bound between an Object and a Long.
    ''' </summary>
    Private Shared Function GetParentNode(ByVal lParentID As Long, ByVal trvFormula As TreeView, ByVal typConnection As clsConnectionVars) As TreeNode
        Dim ndeReturn As TreeNode = Nothing
        Try
            ' Find the node to be set as the parent and add ndeNode to ndeParent
            Dim ndeParent As TreeNode
            Dim lLoopCounter As Integer = 0

            ndeParent = trvFormula.Nodes(0)
            For lLoopCounter = 0 To ndeParent.Nodes.Count - 1
                If ndeParent.Nodes(lLoopCounter).Tag = lParentID Then
                    ndeReturn = ndeParent.Nodes(lLoopCounter)
                End If
            Next
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
        Return ndeReturn
    End Function

    ''' <summary>
    ''' Removes pack nodes found among the children of each root child, such as lines under the
    ''' packaging heading. A node counts as pack when its line is packaging, a pre-pack not from an
    ''' added formula, or under a parent pack. Every such node's Tag must be a key in
    ''' hstProcessNodes. Nodes are collected first and removed afterwards, because removing inside
    ''' the index loops would shift later indexes.
    ''' </summary>
    Private Shared Sub RemovePackagingLines(ByVal trvFormula As TreeView, ByVal hstProcessNodes As Hashtable, ByVal lstPackages As List(Of cls_FML_FormulaLine), ByVal typConnection As clsConnectionVars)
        Try
            If trvFormula.Nodes.Count = 0 Then Exit Sub

            Dim ndeStart As TreeNode = trvFormula.Nodes(0)
            Dim ndeParent As TreeNode
            Dim lstNodesToRemove As New List(Of TreeNode)
            Dim typTmp As cls_FML_FormulaLine

            For lLoopCounter As Integer = 0 To ndeStart.Nodes.Count - 1
                ' Get list of nodes that have to be deleted.
                For lLoopCounter2 As Integer = 0 To ndeStart.Nodes(lLoopCounter).Nodes.Count - 1
                    ndeParent = ndeStart.Nodes(lLoopCounter).Nodes(lLoopCounter2)
                    typTmp = CType(hstProcessNodes(ndeParent.Tag), cls_FML_FormulaLine)
                    If typTmp.IsPackaging = DBConnector.YesNoType.Yes OrElse _
                            (typTmp.IsPrePack = DBConnector.YesNoType.Yes AndAlso typTmp._IsAddedFormula = False) OrElse _
                            typTmp._IsParentPackaging OrElse typTmp._IsParentPrePack Then
                        lstNodesToRemove.Add(ndeParent)
                    End If
                Next
            Next

            ' Remove all the selected nodes.
            For lLoopCounter As Integer = 0 To lstNodesToRemove.Count - 1
                lstNodesToRemove.Item(CInt(lLoopCounter)).Remove()
            Next

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
    End Sub

    ''' <summary>
    ''' Re-captions every node below the first root node, starting each child of the root with a
    ''' parent quantity of 0. The root itself keeps its text. BeginUpdate and EndUpdate bracket the
    ''' walk so the control redraws once.
    ''' </summary>
    Public Shared Sub RefreshTreeText(ByVal trvFormula As TreeView, ByVal lFormulaUOMID As Long, ByVal sFormulaUOM As String, _
                                      ByVal hstProcessNodes As Hashtable, ByVal eDisplay As AdvancedTextBox.DisplayMode, ByVal typConnection As clsConnectionVars)
        Try
            If trvFormula.Nodes.Count = 0 Then Exit Sub

            trvFormula.BeginUpdate()

            For lLoop1 As Integer = 0 To trvFormula.Nodes(0).Nodes.Count - 1
                RefreshNodes(trvFormula.Nodes(0).Nodes(lLoop1), lFormulaUOMID, sFormulaUOM, hstProcessNodes, eDisplay, typConnection, 0)
            Next
            trvFormula.EndUpdate()
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
    End Sub

    ''' <summary>
    ''' Recursively recalculates and re-captions a node and its subtree. When a node references
    ''' another formula and has children, the quantity handed to them becomes its own quantity
    ''' converted into the UOM of the first child's formula. decParentQty is ByVal, so that change
    ''' reaches only this node's children, never its siblings.
    ''' </summary>
    Public Shared Sub RefreshNodes(ByVal ndeNode As TreeNode, ByVal lFormulaUOMID As Long, ByVal sFormulaUOM As String, _
                                   ByVal hstProcessNodes As Hashtable, ByVal eDisplay As AdvancedTextBox.DisplayMode, _
                                   ByVal typConnection As clsConnectionVars, Optional ByVal decParentQty As Decimal = 0)
        Try
            Dim typProcess As cls_FML_FormulaLine = CType(hstProcessNodes(ndeNode.Tag), cls_FML_FormulaLine)
            If typProcess IsNot Nothing Then
                ' Added-formula lines get Quantity = _OrigQuantity ÷ _FormulaQty × decParentQty.
                ' Example: 30 in a formula of base 100 under a parent using 5 gives 1.5. Working
                ' from _OrigQuantity means repeated refreshes do not compound. A zero formula
                ' quantity skips the recalculation instead of dividing by zero.
                If typProcess._IsAddedFormula AndAlso typProcess._FormulaQty <> 0 Then
                    typProcess.Quantity = (typProcess._OrigQuantity / typProcess._FormulaQty) * decParentQty
                End If
                UpdateNodeText(lFormulaUOMID, sFormulaUOM, typProcess, ndeNode, eDisplay, typConnection)
                If typProcess.OtherFormulaID > 0 AndAlso ndeNode.Nodes.Count > 0 Then
                    Dim typFirstAddedLine As cls_FML_FormulaLine = CType(hstProcessNodes(ndeNode.Nodes.Item(0).Tag), cls_FML_FormulaLine)
                    decParentQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typProcess.UOMID, typFirstAddedLine._FormulaUOMID, typProcess.ProductID, typProcess.Quantity, typConnection)
                End If
            End If
            For lLoop1 As Integer = 0 To ndeNode.Nodes.Count - 1
                RefreshNodes(ndeNode.Nodes(lLoop1), lFormulaUOMID, sFormulaUOM, hstProcessNodes, eDisplay, typConnection, decParentQty)
            Next

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
    End Sub

    ''' <summary>
    ''' Ticks one of three radio buttons from the user's DESCRIPTION_IN_TREE preference, mapped
    ''' through the DEF_DISPLAY_IN_TREE parameter: 0 code, 1 description, 2 both. Any other value,
    ''' or a missing preference object, leaves the buttons as they are.
    ''' </summary>
    Public Shared Sub SetTreeDisplayRadioButtons(ByVal rdoCode As RadioButton, ByVal rdoDesc As RadioButton, ByVal rdoBoth As RadioButton, ByVal typPreference As clsDefaultValueVar, ByVal typConnection As clsConnectionVars)
        Try
            Dim lValue As Long
            If typPreference Is Nothing Then
                Exit Sub
            End If
            ' Val yields 0 for a non-numeric preference value.
            lValue = CType(Val(typPreference.GetValue("DESCRIPTION_IN_TREE", clsDefaultValueVar.EnumReturnValue.DefaultValue)), Long)
            Select Case clsParamVar.GetEnum(typConnection, "DEF_DISPLAY_IN_TREE", lValue, ManageParameters.ReturnTypes.NumField1, False)
                Case 0
                    rdoCode.Checked = True
                Case 1
                    rdoDesc.Checked = True
                Case 2
                    rdoBoth.Checked = True
            End Select
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
    End Sub
#End Region

#Region "Code to deal with wastage"

    ''' <summary>
    ''' Builds the wastage grid data for a formula. It loads the existing wastage rows into a
    ''' DataView, then adds or refreshes a row per qualifying line, either for the formula's own
    ''' ProductID or for every ProductID in the first table of typFinProducts. The view is returned
    ''' unchanged when its Table is Nothing. On an exception the function ends without a Return and
    ''' yields Nothing.
    ''' </summary>
    Public Shared Function PopulateWastageDataView(ByVal bMultipleProducts As Boolean, ByVal hstIncomingFormulaLines As Hashtable, ByVal typFormToFill As cls_FML_Formula, _
                                                   ByVal typFinProducts As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal dDefaultWastageAmount As Decimal = 0) As DataView
        Try
            Dim dtvFML_WastageLinesForFormula As New DataView
            Dim drwCurrentProduct As DataRow
            Dim lFormulaID As Long

            lFormulaID = typFormToFill.ID
            ' Cleared first because InsertWastageRowIntoDataView rebuilds the list from the
            ' incoming lines and only adds entries it does not already find there.
            typFormToFill.FormulaWastage.Clear()

            'Get Existing FML_Wastage Lines for this Formula.
            dtvFML_WastageLinesForFormula = clsFML_Wastage.GetFML_WastageLinesForFormula(lFormulaID, typConnection)
            If dtvFML_WastageLinesForFormula.Table Is Nothing Then Return dtvFML_WastageLinesForFormula

            If bMultipleProducts = False Then
                InsertWastageRowIntoDataView(hstIncomingFormulaLines, typFormToFill.ProductID, typFormToFill, dtvFML_WastageLinesForFormula, typConnection, dDefaultWastageAmount)

            Else
                For Each drwCurrentProduct In typFinProducts.Tables(0).Rows
                    InsertWastageRowIntoDataView(hstIncomingFormulaLines, CType(drwCurrentProduct("ProductID"), Long), typFormToFill, dtvFML_WastageLinesForFormula, typConnection, dDefaultWastageAmount)
                Next
            End If

            Return dtvFML_WastageLinesForFormula

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
    End Function

    ''' <summary>
    ''' For one finished product, ensures each qualifying line has a wastage row in dtvWastage and
    ''' an entry in typFormToFill.FormulaWastage. Qualifying lines are non-added product lines with
    ''' a FormulaID above 0, not TopLevel 1, and tied either to no finished product or to this one.
    ''' The Hashtable is walked in its own enumeration order, which follows key hashing, not line
    ''' order.
    ''' </summary>
    Public Shared Sub InsertWastageRowIntoDataView(ByVal hstIncomingFormulaLines As Hashtable, ByVal lFinishedProductID As Long, _
                                                   ByVal typFormToFill As cls_FML_Formula, ByVal dtvWastage As DataView, ByVal typConnection As clsConnectionVars, _
                                                   Optional ByVal dDefaultWastageAmount As Decimal = 0)
        Try
            Dim enmEntry As IDictionaryEnumerator = hstIncomingFormulaLines.GetEnumerator
            Dim sIDString As String = ""
            Dim bFormulaLineFound As Boolean
            Dim lLoopCounter As Integer
            Dim typCurrentWastage As cls_FML_Wastage
            Dim typFormulaLine As cls_FML_FormulaLine

            While enmEntry.MoveNext
                Dim dtnEntry As DictionaryEntry = CType(enmEntry.Current, DictionaryEntry)


                typFormulaLine = CType(dtnEntry.Value, cls_FML_FormulaLine)

                ' NPD 8316
                If typFormulaLine._IsAddedFormula = False AndAlso typFormulaLine.FormulaID > 0 _
                        And typFormulaLine.ProductID > 0 And typFormulaLine.TopLevel <> 1 _
                        And (typFormulaLine.ParentProductID = 0 Or typFormulaLine.ParentProductID = lFinishedProductID) Then '#Pack Product and Added Formula

                    ' New entries start with the default wastage amount and the target amount and
                    ' UOM already stored on the line. _dTargetAmount and _lTargetUOMID must
                    ' therefore be set before this runs.
                    typCurrentWastage = New cls_FML_Wastage

                    typCurrentWastage.ProductID = typFormulaLine.ProductID
                    typCurrentWastage.FormulaLineID = typFormulaLine.ID
                    typCurrentWastage.FormulaID = typFormulaLine.FormulaID
                    typCurrentWastage.FinishedProductID = lFinishedProductID
                    typCurrentWastage.Wastage = dDefaultWastageAmount
                    ' We must get a target UOM ID and Target amount from the function above before we add this new row.
                    typCurrentWastage.TargetAmount = typFormulaLine._dTargetAmount
                    typCurrentWastage.TargetUOMID = typFormulaLine._lTargetUOMID

                    'Check to see if there is already a row in the FML_Wastage dataview for this Formula Line and add or update where appropriate.
                    sIDString = " FormulaID = " & typFormulaLine.FormulaID.ToString & " AND FormulaLineID = " & typFormulaLine.ID
                    sIDString = sIDString & " AND FinishedProductID = " & lFinishedProductID
                    dtvWastage.RowFilter = sIDString

                    ' If there is no row in the dataview for the current row (defined by ID and FinishedProductID)
                    If dtvWastage.Count = 0 Then
                        ' The filter is cleared before creating a row, and after updating one,
                        ' leaving dtvWastage unfiltered for the caller and for the next line's
                        ' lookup.
                        dtvWastage.RowFilter = ""
                        clsFML_Wastage.CreateNewWastageDVRow(dtvWastage, typCurrentWastage, typFormulaLine, typConnection)
                    Else
                        ' An existing row keeps its stored Wastage amount in place of the default,
                        ' and its ProductID is overwritten with the line's current product.
                        dtvWastage.Item(0).Item("ProductID") = typFormulaLine.ProductID
                        typCurrentWastage.Wastage = CType(dtvWastage.Item(0).Item("Wastage"), Decimal)
                        'Else if there is a row in the dataview for the current FormulaLineID and FinishedProductID update the current row.
                        dtvWastage.RowFilter = ""
                        ' We must get a target UOM ID and Target amount from the function above and add these into the matching rows so they can be updated properly.
                        typFormulaLine._dTargetAmount = typCurrentWastage.TargetAmount
                        typCurrentWastage.ProductID = typFormulaLine.ProductID
                    End If

                    ' We add the Wastage line into the wastage collection on the formula if it isnt already there.
                    bFormulaLineFound = False
                    ' Duplicates are judged on FormulaID, FinishedProductID and FormulaLineID, the
                    ' same keys as the DataView filter. Calling again for the same product adds no
                    ' new entries.
                    For lLoopCounter = 0 To typFormToFill.FormulaWastage.Count - 1
                        If typCurrentWastage.FormulaID = typFormToFill.FormulaWastage.Item(lLoopCounter).FormulaID AndAlso _
                                typCurrentWastage.FinishedProductID = typFormToFill.FormulaWastage.Item(lLoopCounter).FinishedProductID AndAlso _
                                typCurrentWastage.FormulaLineID = typFormToFill.FormulaWastage.Item(lLoopCounter).FormulaLineID Then
                            bFormulaLineFound = True
                            Exit For
                        End If
                    Next

                    If bFormulaLineFound = False Then
                        typFormToFill.FormulaWastage.Add(typCurrentWastage)
                    End If
                End If
                ' End of NPD 8316
            End While

            ' TrimExcess only releases the list's spare capacity; the entries are unchanged.
            typFormToFill.FormulaWastage.TrimExcess()

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
    End Sub

    ''' <summary>
    ''' Adds wastage rows for the formula's finished products. With exactly one FormulaProducts
    ''' entry it uses the formula's own ProductID rather than that entry's. Otherwise it loops over
    ''' every entry, so an empty FormulaProducts list adds nothing.
    ''' </summary>
    Public Shared Sub EnsureAllProductsAreInWastage(ByVal typFormToFill As cls_FML_Formula, ByVal hstIncomingFormulaLines As Hashtable, ByVal dtvWastage As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal dDefaultWastageAmount As Decimal = 0)
        Try
            Dim typFinalProduct As cls_FML_FormulaProduct

            'Make Sure If we are working with a Prepack that ALL the products in the formula, appear in the FML_Wastage Lines

            If typFormToFill.FormulaProducts.Count = 1 Then
                InsertWastageRowIntoDataView(hstIncomingFormulaLines, typFormToFill.ProductID, typFormToFill, dtvWastage, typConnection, dDefaultWastageAmount)
            Else
                For Each typFinalProduct In typFormToFill.FormulaProducts
                    InsertWastageRowIntoDataView(hstIncomingFormulaLines, typFinalProduct.ProductID, typFormToFill, dtvWastage, typConnection, dDefaultWastageAmount)
                Next
            End If
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
    End Sub

#End Region

#Region "Replace Formula Products"

    ''' <summary>
    ''' Raised with empty EventArgs once for each DataView row that ReplaceFormulaProducts marks as
    ''' processed.
    ''' </summary>
    Public Event UpdateProcessed As UpdateProcessedEventHandler
    ''' <summary>
    ''' Cancellation flag, checked by ReplaceFormulaProducts at several points in each pass. Only
    ''' the Abort setter changes it, so once set it stays set for later calls on the same instance
    ''' until the caller resets it.
    ''' </summary>
    Private _bAbort As Boolean
    Public Delegate Sub UpdateProcessedEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Property Abort() As Boolean
        Get
            Return _bAbort
        End Get
        Set(ByVal Value As Boolean)
            _bAbort = Value
        End Set
    End Property

    ''' <summary>
    ''' Replaces one product, and its sub-formula reference, across the formulas listed in dtvLines
    ''' within one transaction. dtvLines needs FormulaID, LineProductID, ChildFormulaID and
    ''' ShouldReplace; NewFormulaID and IsProcessed are added if missing and reset to 0. Each pass
    ''' takes the first unprocessed row to replace, edits and saves its formula, then marks that
    ''' formula's rows processed with the saved ID. An abort or any failed save rolls back the whole
    ''' run.
    ''' </summary>
    Public Function ReplaceFormulaProducts(ByVal lFromProduct As Long, ByVal lFromFormulaID As Long, _
                                           ByVal lToProductID As Long, ByVal lToFormulaID As Long, _
                                           ByVal dtvLines As DataView, ByVal bMakeDefault As Boolean, _
                                           ByVal bMakeOldInactive As Boolean, ByVal bDoNotIncrementVer As Boolean, _
                                           ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim lLineCntr As Integer
            Dim lProcessedCntr As Integer
            Dim lLineCounter As Integer
            Dim typFormula As cls_FML_Formula
            Dim bReturn As Boolean
            ' A second view over the same table with its own filter. It looks up rows of other
            ' formulas without disturbing the sort and filter of dtvLines, and edits through
            ' either view change the same rows.
            Dim typTmpDataView As New DataView(dtvLines.Table)

            'Begin Transaction
            If typConnection.dbcConnector.BeginTransaction() = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            ' Sorting by FormulaID makes each pass take the lowest remaining formula ID. Whether a
            ' referenced child formula is saved before its parent therefore depends on the IDs.
            dtvLines.Sort = "FormulaID"

            'Add extra columns for the whether processed already.
            If Not dtvLines.Table.Columns.Contains("NewFormulaID") Then dtvLines.Table.Columns.Add(New DataColumn("NewFormulaID", GetType(Long)))
            If Not dtvLines.Table.Columns.Contains("IsProcessed") Then dtvLines.Table.Columns.Add(New DataColumn("IsProcessed", GetType(Integer)))
            For lLineCntr = 0 To dtvLines.Count - 1
                dtvLines(lLineCntr)("NewFormulaID") = 0
                dtvLines(lLineCntr)("IsProcessed") = 0
            Next

            'filter on parent formula that needs replacement and isproccessed = 0
            dtvLines.RowFilter = "ShouldReplace = " & CType(1, Long) & " AND IsProcessed = " & CType(0, Long)

            ' Marking rows IsProcessed drops them out of this filtered view, which is what moves
            ' the loop forward. An abort or a failed save leaves it early instead.
            While dtvLines.Count > 0
                If _bAbort = True Then
                    Exit While
                End If
                'get formula header, then its products, wastage and costs
                typFormula = GetFML_Formula(dtvLines(0)("FormulaID"), typConnection, True, False)
                clsFormulaProduct.PopulateFormulaProducts(typFormula, typConnection)
                clsFML_Wastage.PopulateFormulaWastageRecords(typFormula, typConnection)
                clsFormulaCost.PopulateFormulaCosts(typFormula, typConnection)

                'Set the process specific fields
                If typFormula._IncludedInProcedure And Not bDoNotIncrementVer Then
                    'or increment version
                    typFormula._MakeNewVersion = True
                    'copy the procedure (this will be set to on)
                    typFormula._CopyProcedure = True
                    typFormula._ExistProcedureID = -1
                    'copy the work centres
                    typFormula._CopyOldFMWorkCentre = True
                    'If make old inactive = true then set.
                    typFormula._MakeOldInactive = bMakeOldInactive
                    ' Only in this new-version branch does DefaultEntry follow bMakeDefault. A
                    ' formula updated in place keeps the DefaultEntry it was loaded with.
                    If bMakeDefault = True Then
                        typFormula.DefaultEntry = CType(DBConnector.YesNoType.Yes, Integer)
                    Else
                        typFormula.DefaultEntry = CType(DBConnector.YesNoType.No, Integer)
                    End If
                End If

                ' Rows whose LineProductID is the product being replaced edit lines directly.
                ' Every non-added line with that product and the old sub-formula gets the new
                ' product and sub-formula, and the first wastage entry tied to that line switches
                ' product too. Added-formula lines are left alone, as SaveFormulationLines does
                ' not store them.
                If dtvLines(0)("LineProductID") = lFromProduct Then
                    For lLineCounter = 0 To typFormula.FormulaLines.Count - 1
                        With typFormula.FormulaLines(lLineCounter)
                            ' Replace the appropriate cell with the new product and optionally the new formula.
                            If .ProductID = lFromProduct And .OtherFormulaID = lFromFormulaID And Not ._IsAddedFormula Then
                                .ProductID = lToProductID
                                .OtherFormulaID = lToFormulaID
                                For Each typProdWastage As cls_FML_Wastage In typFormula.FormulaWastage
                                    If typProdWastage.FormulaLineID = .ID Then
                                        typProdWastage.ProductID = lToProductID
                                        Exit For
                                    End If
                                Next
                            End If

                        End With
                    Next
                Else

                    ' Other rows refer to a line pointing at a child formula that may already have
                    ' been saved earlier in this run. If the child's rows are processed, matching
                    ' lines are repointed at its NewFormulaID; otherwise nothing changes for this
                    ' row.
                    typTmpDataView.RowFilter = "FormulaID = " & dtvLines(0)("ChildFormulaID")

                    'Or Cell and Formula is actually same product as its formula.
                    If typTmpDataView.Count > 0 AndAlso typTmpDataView(0)("IsProcessed") = DBConnector.YesNoType.Yes Then
                        For lLineCounter = 0 To typFormula.FormulaLines.Count - 1
                            With typFormula.FormulaLines(lLineCounter)
                                If (.ProductID = dtvLines(0)("LineProductID")) And (.OtherFormulaID = dtvLines(0)("ChildFormulaID")) Then
                                    .OtherFormulaID = typTmpDataView(0)("NewFormulaID")
                                End If
                            End With
                        Next
                    End If
                End If

                If _bAbort = True Then
                    Exit While
                End If

                ' save formula
                If typFormula._MakeNewVersion Then
                    ' Both saves are called with bWithinTxn True, so neither begins, commits or
                    ' rolls back. The single transaction opened above covers every formula in the
                    ' run.
                    bReturn = InsertFML_Formula(typFormula, True, typConnection)
                Else
                    bReturn = UpdateFML_Formula(typFormula, True, typConnection)
                End If
                ' A formula that cannot be saved ends the run, so the whole run is rolled back.
                If bReturn = False Then Exit While

                'Any subsequent rows in the selected batch must also have IsProcessed set to Yes(1). Here we will se whether there are any and if, so set them.
                typTmpDataView.RowFilter = "FormulaID = " & dtvLines(0)("FormulaID")

                ' Every row of this formula is marked, not just the first, so the formula is not
                ' processed twice. Rows that point at it as a child can then pick up its
                ' NewFormulaID.
                For lProcessedCntr = 0 To typTmpDataView.Count - 1
                    'set the calling cell set the new formula
                    typTmpDataView(lProcessedCntr)("NewFormulaID") = typFormula.ID
                    typTmpDataView(lProcessedCntr)("IsProcessed") = DBConnector.YesNoType.Yes
                    RaiseEvent UpdateProcessed(Me, New EventArgs) 'Update the progress bar
                Next

                If _bAbort = True Then
                    Exit While
                End If

            End While

            ' Commit happens only when the last save succeeded and no abort was requested. If no
            ' row needed replacing, the loop never runs and bReturn stays False, so the empty
            ' transaction is rolled back and False is returned.
            If bReturn = True And _bAbort = False Then bReturn = typConnection.dbcConnector.CommitTransaction()
            If bReturn = False Or _bAbort = True Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
            Return bReturn
        Catch exp As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region
#Region "Get the amount of raw materials required for a product."

    ''' <summary>
    ''' Returns the raw materials needed to make decQtyRequired of lFinProductID in lParamUOMID, as
    ''' a map from product ID to quantity in each product's stock-on-hand UOM. Lines that reference
    ''' another formula are broken down into that formula's materials, and a product reached through
    ''' several lines is summed. The optional formula, target UOM and wastage view let a caller
    ''' avoid reloading them for the top level.
    ''' </summary>
    Public Shared Function GetRawMaterialQuantities(ByVal lFinProductID As Long, ByVal decQtyRequired As Decimal, _
                                                    ByVal lParamUOMID As Long, ByVal lFormulaID As Long, _
                                                    ByVal typConnection As clsConnectionVars, _
                                                    Optional ByVal typFormula As cls_FML_Formula = Nothing, _
                                                    Optional ByVal typTargetUOM As cls_ProdAltUOM = Nothing, _
                                                    Optional ByVal dtvWastage As DataView = Nothing) As Dictionary(Of Long, Decimal)
        Dim dicProdQtyPC As New Dictionary(Of Long, Decimal)
        Try
            PopulateRawMaterialQuantities(lFinProductID, decQtyRequired, lParamUOMID, lFormulaID, dicProdQtyPC, typConnection, _
                                          typFormula, typTargetUOM, dtvWastage)
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
        Return dicProdQtyPC
    End Function

    ''' <summary>
    ''' Recursive worker that adds into the shared dictionary. Nested formulas are reached with only
    ''' product, quantity, UOM and formula ID. Each nested level therefore loads its own formula and
    ''' wastage and looks up its own default target; the caller's optional values apply only at the
    ''' top.
    ''' </summary>
    Private Shared Sub PopulateRawMaterialQuantities(ByVal lFinProductID As Long, ByVal decQtyRequired As Decimal, _
                                                     ByVal lParamUOMID As Long, ByVal lFormulaID As Long, _
                                                     ByVal dicProdQtyPC As Dictionary(Of Long, Decimal), _
                                                     ByVal typConnection As clsConnectionVars, _
                                                     Optional ByVal typFormula As cls_FML_Formula = Nothing, _
                                                     Optional ByVal typTargetUOM As cls_ProdAltUOM = Nothing, _
                                                     Optional ByVal dtvWastage As DataView = Nothing)
        Try
            Dim decFormulaQtyRequired As Decimal
            Dim lTargetUOMID As Long = -1
            Dim typLine As cls_FML_FormulaLine

            'Get the Formula and the quantity need in the formula UOM
            If typFormula Is Nothing Then _
                typFormula = GetFML_Formula(lFormulaID, typConnection)

            ' The requirement is converted into the formula's UOM and, separately, into the
            ' finished product's stock-on-hand UOM. Both go to clsBatchCard.GetFormulaLineQty,
            ' together with the base quantity and wastage, to work out each line's amount.
            decFormulaQtyRequired = clsUnitOfMeasure.GetUnitOfMeasureQty(lParamUOMID, typFormula.UOMID, lFinProductID, decQtyRequired, typConnection)

            Dim decStockOnHandQty As Decimal = clsUnitOfMeasure.GetStockOnHandUOMQty(lFinProductID, lParamUOMID, decQtyRequired, typConnection)
            'Get the Wastage rows so we can deduct this
            If dtvWastage Is Nothing Then _
                dtvWastage = clsFML_Wastage.GetFML_WastageLinesForFormula(typFormula.ID, typConnection)

            'Get the appropriate row for target info
            'loop through products
            If typTargetUOM Is Nothing AndAlso clsProduct.GetDefaultProductTargetAmount(lTargetUOMID, lFinProductID, typTargetUOM, typConnection) = False Then
                ' With no target supplied and no default target found for the product, an empty
                ' cls_ProdAltUOM is passed on instead of Nothing.
                typTargetUOM = New cls_ProdAltUOM
            End If
            For Each typLine In typFormula.FormulaLines
                With typLine
                    ' Counted lines have a product, are not spliced from an added formula, and are
                    ' either ordinary lines or pack lines of this finished product. And binds
                    ' tighter than Or, so the ParentProductID test only admits pack lines.
                    If .ProductID > 0 AndAlso (.IsPrePack = DBConnector.YesNoType.No And .IsPackaging = DBConnector.YesNoType.No _
                            Or .ParentProductID = lFinProductID) AndAlso Not ._IsAddedFormula Then
                        Dim decLineRequired As Decimal
                        decLineRequired = clsBatchCard.GetFormulaLineQty(typFormula.BaseQty, decFormulaQtyRequired, decStockOnHandQty, typTargetUOM, dtvWastage, lFinProductID, typLine, typConnection, 6, False, typFormula)

                        ' Plain materials are converted into their own stock-on-hand UOM and added
                        ' to any amount already recorded. Example: two lines of product 42 needing
                        ' 3 and 2 in that UOM total 5.
                        If .OtherFormulaID = 0 Then
                            decLineRequired = clsUnitOfMeasure.GetStockOnHandUOMQty(typLine.ProductID, typLine.UOMID, decLineRequired, typConnection)

                            If dicProdQtyPC.ContainsKey(typLine.ProductID) Then
                                dicProdQtyPC(typLine.ProductID) += decLineRequired
                            Else
                                dicProdQtyPC.Add(typLine.ProductID, decLineRequired)
                            End If
                        Else
                            'get formula quantities of the other formula with the line qty being the require qty.
                            'Do not try and workout targets of a further prepack, only its lines.
                            PopulateRawMaterialQuantities(typLine.ProductID, decLineRequired, typLine.UOMID, typLine.OtherFormulaID, dicProdQtyPC, _
                                                          typConnection)
                        End If
                    End If
                End With
            Next
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp)
        End Try
    End Sub

#End Region

End Class
