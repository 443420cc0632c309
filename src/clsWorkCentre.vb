' Loads, saves and looks up manufacturing work centre records through a clsConnectionVars object,
' which supplies the database connector and the error handler. Reads build a SELECT in
' GetSQL_MFG_WorkCentre that resolves multilingual text and two yes/no flags through Param joins.
' Populate_MFG_WorkCentre maps a result row onto a cls_MFG_WorkCentre, and clsWorkCentreShift then
' fills in its shifts. Insert and update open a transaction, run SQL from the GetSQL_* builders,
' chain the dependent saves, and then commit or roll back. The Shared functions catch exceptions
' and pass them to chlHandler.Err_Handler instead of letting them propagate. WCItem is a small
' read-only display item, and GetDetails serves the iGetDetails lookup by ID or by code.
Imports CentralHandlerLibrary
Imports DBConnector
Imports AdvancedTextBox

Public Class clsWorkCentre
    Implements iGetDetails

    ''' <summary>
    ''' Maps row lRow of table 0 onto a fresh cls_MFG_WorkCentre; lRow defaults to 0, which is the
    ''' only row GetMFG_WorkCentre uses. The return value is created before the Try, so every exit
    ''' path returns an object: a blank one for an empty or failed dataset, or one filled up to the
    ''' column that raised an exception. CType on a DBNull value throws, so any nullable column
    ''' other than LastUpdated ends up in the Catch, and the caller receives that partly filled
    ''' object.
    ''' </summary>
    Public Shared Function Populate_MFG_WorkCentre(ByVal dtsDataset As DataSet _
        , ByVal typConnection As clsConnectionVars _
        , Optional ByVal lRow As Long = 0) As cls_MFG_WorkCentre
        Populate_MFG_WorkCentre = New cls_MFG_WorkCentre
        Dim dbcConnector As iDatabaseInterface
        Dim chlHandler As CentralHandlerLibrary.Handler
        Try
            dbcConnector = typConnection.dbcConnector
            chlHandler = typConnection.chlHandler
            ' DatasetIsEmpty is tri-state. Error reports the connector's stored exception, True
            ' (no rows) returns the blank object silently, and False falls through to the mapping
            ' below.
            Select Case dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name _
                        , dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
                Case TrueFalseErrorType.True
                    Exit Function
            End Select
            ' An lRow at or beyond the row count throws here, and the Catch reports it.
            With dtsDataset.Tables(0).Rows(lRow)
                Populate_MFG_WorkCentre.ID = CType(.Item("ID"), Long)
                Populate_MFG_WorkCentre.Code = .Item("Code").ToString()
                Populate_MFG_WorkCentre.Description = .Item("Description").ToString()
                Populate_MFG_WorkCentre.NoShifts = CType(.Item("NoShifts"), Integer)
                Populate_MFG_WorkCentre.HoursDay = CType(.Item("HoursDay"), Double)
                Populate_MFG_WorkCentre.DirectHour = CType(.Item("DirectHour"), Double)
                Populate_MFG_WorkCentre.OverheadPerc = CType(.Item("OverheadPerc"), Double)
                Populate_MFG_WorkCentre.OverheadHour = CType(.Item("OverheadHour"), Double)
                Populate_MFG_WorkCentre.Offsite = CType(.Item("Offsite"), Integer)
                Populate_MFG_WorkCentre.CreditorID = CType(.Item("CreditorID"), Long)
                Populate_MFG_WorkCentre.Notes = .Item("Notes").ToString()
                Populate_MFG_WorkCentre.Active = CType(.Item("Active"), YesNoType)
                ' LastUpdated is the only column read with a null guard; when it is null the
                ' property keeps whatever default cls_MFG_WorkCentre gives it.
                If Not IsDBNull(.Item("LastUpdated")) Then
                    Populate_MFG_WorkCentre.LastUpdated = CType(.Item("LastUpdated"), Date)
                End If
                Populate_MFG_WorkCentre.UpdatedByID = CType(.Item("UpdatedByID"), Long)
                Populate_MFG_WorkCentre.PurchaseCategoryID = CType(.Item("PurchaseCategoryID"), Long)
                Populate_MFG_WorkCentre.MaxKGCapacity = CType(.Item("MaxKGCapacity"), Double)
                Populate_MFG_WorkCentre.MaxLitreCapacity = CType(.Item("MaxLitreCapacity"), Double)
                Populate_MFG_WorkCentre.ShiftStartQuSetID = CType(.Item("ShiftStartQuSetID"), Long)
                Populate_MFG_WorkCentre.ShiftFinishQuSetID = CType(.Item("ShiftFinishQuSetID"), Long)
                Populate_MFG_WorkCentre.IntervalQuSetID = CType(.Item("IntervalQuSetID"), Long)
                Populate_MFG_WorkCentre.TypeID = CType(.Item("TypeID"), Long)
                Populate_MFG_WorkCentre.FinGoodsWhsID = CType(.Item("FinGoodsWhsID"), Long)
                Populate_MFG_WorkCentre.ComponentsWhsID = CType(.Item("ComponentsWhsID"), Long)
                Populate_MFG_WorkCentre.OffsetDays = CType(.Item("OffsetDays"), Decimal)
                Populate_MFG_WorkCentre.FinGoodsBinID = CType(.Item("FinGoodsBinID"), Long)
                Populate_MFG_WorkCentre.GroupJobComplete = CType(.Item("GroupJobComplete"), Long)
                Populate_MFG_WorkCentre.ReportSequence = CType(.Item("ReportSequence"), Integer)
                Populate_MFG_WorkCentre.OffsetIsStartDate = .Item("OffsetIsStartDate")
                Populate_MFG_WorkCentre.OffsetStages = .Item("OffsetStages")
                Populate_MFG_WorkCentre.EfficiencyPercent = .Item("EfficiencyPercent")
                Populate_MFG_WorkCentre.IsAutoComplete = .Item("IsAutoComplete")

                ' Within this file, these three _Orig fields are written only here. They therefore
                ' hold the cost rates exactly as read from the database, even after DirectHour,
                ' OverheadHour or OverheadPerc are edited on the object.
                Populate_MFG_WorkCentre._OrigDirectHour = Populate_MFG_WorkCentre.DirectHour
                Populate_MFG_WorkCentre._OrigOverheadHour = Populate_MFG_WorkCentre.OverheadHour
                Populate_MFG_WorkCentre._OrigOverheadPerc = Populate_MFG_WorkCentre.OverheadPerc
                ' NonSpecificLabour and ReWorkArea are computed columns produced by
                ' GetSQL_MFG_WorkCentre. A dataset built from any other query lacks them, and
                ' DataRow.Item then throws for the missing column name.
                Populate_MFG_WorkCentre._NonSpecificLabour = .Item("NonSpecificLabour")
                Populate_MFG_WorkCentre._ReWorkArea = .Item("ReWorkArea")
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Saves an existing work centre in one transaction with this order of steps: base row,
    ''' translated text (only in a non-default language), shifts, bins, then product costs. Each
    ''' step runs only while every earlier one returned True. Any False skips the rest, rolls back,
    ''' and reports the connector's last error. For example, with MultiLingualDisplayOnly False,
    ''' default language 1 and current language 2, the NonML SQL runs, leaving Code, Description and
    ''' Notes untouched, and clsWorkCentre_ML writes them instead.
    ''' </summary>
    Public Shared Function UpdateMFG_WorkCentre(ByVal typMFG_WorkCentre As cls_MFG_WorkCentre _
        , ByVal typConnection As clsConnectionVars) As Boolean
        UpdateMFG_WorkCentre = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            ' The full update, which includes the text columns, is used when translations are
            ' display-only or when the user works in the default language. Or evaluates both
            ' operands, so both language IDs are always read.
            If (sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
                sSQL = GetSQL_Update_MFG_WorkCentre(typMFG_WorkCentre, typConnection)
            Else
                sSQL = GetSQL_Update_MFG_WorkCentre_NonML(typMFG_WorkCentre, typConnection)
            End If

            UpdateMFG_WorkCentre = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' This condition is the exact negation of the one above, by De Morgan. The ML save
            ' therefore runs in precisely the cases where the NonML SQL left the text columns out.
            If UpdateMFG_WorkCentre AndAlso (Not sysInfo.MultiLingualDisplayOnly And Not (typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID)) Then
                UpdateMFG_WorkCentre = clsWorkCentre_ML.Update_MFG_WorkCentre_ML(typMFG_WorkCentre, typConnection)
            End If

            If UpdateMFG_WorkCentre Then
                UpdateMFG_WorkCentre = clsWorkCentreShift.SaveWorkCentreShifts(typMFG_WorkCentre, typConnection)
            End If

            If UpdateMFG_WorkCentre Then
                UpdateMFG_WorkCentre = clsWorkCentreBins.SaveWorkCentreBins(typMFG_WorkCentre, typConnection)
            End If

            If UpdateMFG_WorkCentre Then
                ' Product costs are recalculated before the commit, so a False from this call also
                ' ends in the rollback below.
                UpdateMFG_WorkCentre = clsUpdateProductCosts.UpdateProductCosts(typMFG_WorkCentre.UpdateProducts, typConnection)
            End If

            ' The commit's own result is kept, so a failed commit is handled the same way as a
            ' failed step: rollback plus error report.
            If UpdateMFG_WorkCentre Then UpdateMFG_WorkCentre = typConnection.dbcConnector.CommitTransaction()

            ' GetErrorException is the connector's last stored error. A step that failed without
            ' touching the connector may leave an earlier or empty exception here.
            If UpdateMFG_WorkCentre = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                    , typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' Exceptions roll back the open transaction as well, so no partial save is left
            ' pending on the connection.
            UpdateMFG_WorkCentre = False
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new work centre and its shifts in one transaction. Unlike UpdateMFG_WorkCentre,
    ''' this path writes no ML text, bins or product costs. The base row's Code, Description and
    ''' Notes are taken straight from the object.
    ''' </summary>
    Public Shared Function InsertMFG_WorkCentre(ByVal typMFG_WorkCentre As cls_MFG_WorkCentre _
        , ByVal typConnection As clsConnectionVars) As Boolean
        InsertMFG_WorkCentre = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_MFG_WorkCentre(typMFG_WorkCentre, typConnection)

            InsertMFG_WorkCentre = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Identity is read immediately after the insert and stored on the object, so
            ' SaveWorkCentreShifts below sees the new ID. It is read even when the insert returned
            ' False; that result is then discarded by the rollback.
            typMFG_WorkCentre.ID = typConnection.dbcConnector.Identity()

            If InsertMFG_WorkCentre Then
                InsertMFG_WorkCentre = clsWorkCentreShift.SaveWorkCentreShifts(typMFG_WorkCentre, typConnection)
            End If

            ' As in the update path, the commit's result decides whether the rollback branch runs.
            If InsertMFG_WorkCentre Then InsertMFG_WorkCentre = typConnection.dbcConnector.CommitTransaction()

            If InsertMFG_WorkCentre = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                    , typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            InsertMFG_WorkCentre = False
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Text values go through Str2SQL, Doubles and Decimals through the invariant number format
    ''' (12.5 renders as 12.5 whatever the culture), and everything else through CStr. CStr on the
    ''' YesNoType Active value writes the enum's underlying number, not its name.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_WorkCentre(ByVal typMFG_WorkCentre As cls_MFG_WorkCentre _
        , ByVal typConnection As clsConnectionVars) As String
        ' The column list and the VALUES list each hold 30 entries in the same order, so a column
        ' added to one list must be added to the other at the same position. ID is not listed
        ' because the database assigns it and InsertMFG_WorkCentre reads it back with Identity.
        ' LastUpdated and UpdatedByID come from the server clock and the handler's UserID, not
        ' from the object.
        GetSQL_Insert_MFG_WorkCentre = ""
        Try
            With typMFG_WorkCentre
                GetSQL_Insert_MFG_WorkCentre = " INSERT INTO [MFG_WorkCentre] "
                GetSQL_Insert_MFG_WorkCentre += " ( "

                GetSQL_Insert_MFG_WorkCentre += "  [Code] "
                GetSQL_Insert_MFG_WorkCentre += ", [Description] "
                GetSQL_Insert_MFG_WorkCentre += ", [NoShifts] "
                GetSQL_Insert_MFG_WorkCentre += ", [HoursDay] "
                GetSQL_Insert_MFG_WorkCentre += ", [DirectHour] "
                GetSQL_Insert_MFG_WorkCentre += ", [OverheadPerc] "
                GetSQL_Insert_MFG_WorkCentre += ", [OverheadHour] "
                GetSQL_Insert_MFG_WorkCentre += ", [Offsite] "
                GetSQL_Insert_MFG_WorkCentre += ", [CreditorID] "
                GetSQL_Insert_MFG_WorkCentre += ", [Notes] "
                GetSQL_Insert_MFG_WorkCentre += ", [LastUpdated] "
                GetSQL_Insert_MFG_WorkCentre += ", [UpdatedByID] "
                GetSQL_Insert_MFG_WorkCentre += ", [PurchaseCategoryID] "
                GetSQL_Insert_MFG_WorkCentre += ", [Active] "
                GetSQL_Insert_MFG_WorkCentre += ", [MaxKGCapacity] "
                GetSQL_Insert_MFG_WorkCentre += ", [MaxLitreCapacity] "
                GetSQL_Insert_MFG_WorkCentre += ", [ShiftStartQuSetID] "
                GetSQL_Insert_MFG_WorkCentre += ", [ShiftFinishQuSetID] "
                GetSQL_Insert_MFG_WorkCentre += ", [IntervalQuSetID] "
                GetSQL_Insert_MFG_WorkCentre += ", [TypeID] "
                GetSQL_Insert_MFG_WorkCentre += ", [FinGoodsWhsID] "
                GetSQL_Insert_MFG_WorkCentre += ", [ComponentsWhsID] "
                GetSQL_Insert_MFG_WorkCentre += ", [OffsetDays] "
                GetSQL_Insert_MFG_WorkCentre += ", [FinGoodsBinID] "
                GetSQL_Insert_MFG_WorkCentre += ", [GroupJobComplete] "
                GetSQL_Insert_MFG_WorkCentre += ", [ReportSequence] "
                GetSQL_Insert_MFG_WorkCentre += ", [OffsetIsStartDate] "
                GetSQL_Insert_MFG_WorkCentre += ", [OffsetStages] "
                GetSQL_Insert_MFG_WorkCentre += ", [EfficiencyPercent] "
                GetSQL_Insert_MFG_WorkCentre += ", [IsAutoComplete] "
                GetSQL_Insert_MFG_WorkCentre += " ) "
                GetSQL_Insert_MFG_WorkCentre += " VALUES "
                GetSQL_Insert_MFG_WorkCentre += " ( "
                ' Str2SQL's output is appended unchanged, so it must already be a complete SQL
                ' literal for the value.
                GetSQL_Insert_MFG_WorkCentre += "  " + typConnection.dbcConnector.Str2SQL(.Code) ' [Code]
                GetSQL_Insert_MFG_WorkCentre += ", " + typConnection.dbcConnector.Str2SQL(.Description) ' [Description]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.NoShifts) ' [NoShifts]
                GetSQL_Insert_MFG_WorkCentre += ", " + Convert.ToString(.HoursDay, System.Globalization.CultureInfo.InvariantCulture) ' [HoursDay]
                GetSQL_Insert_MFG_WorkCentre += ", " + Convert.ToString(.DirectHour, System.Globalization.CultureInfo.InvariantCulture) ' [DirectHour]
                GetSQL_Insert_MFG_WorkCentre += ", " + Convert.ToString(.OverheadPerc, System.Globalization.CultureInfo.InvariantCulture) ' [OverheadPerc]
                GetSQL_Insert_MFG_WorkCentre += ", " + Convert.ToString(.OverheadHour, System.Globalization.CultureInfo.InvariantCulture) ' [OverheadHour]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.Offsite) ' [Offsite]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.CreditorID) ' [CreditorID]
                GetSQL_Insert_MFG_WorkCentre += ", " + typConnection.dbcConnector.Str2SQL(.Notes) ' [Notes]
                ' getdate() is evaluated by the database server when the statement runs, not on
                ' the client.
                GetSQL_Insert_MFG_WorkCentre += ", getdate() " ' [LastUpdated]
                GetSQL_Insert_MFG_WorkCentre += ", " + typConnection.chlHandler.UserID.ToString ' [UpdatedByID]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.PurchaseCategoryID) ' [PurchaseCategoryID]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.Active) ' [Active]
                GetSQL_Insert_MFG_WorkCentre += ", " + Convert.ToString(.MaxKGCapacity, System.Globalization.CultureInfo.InvariantCulture) ' [MaxKGCapacity]
                GetSQL_Insert_MFG_WorkCentre += ", " + Convert.ToString(.MaxLitreCapacity, System.Globalization.CultureInfo.InvariantCulture) ' [MaxLitreCapacity]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.ShiftStartQuSetID) ' [ShiftStartQuSetID]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.ShiftFinishQuSetID) ' [ShiftFinishQuSetID]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.IntervalQuSetID) ' [IntervalQuSetID]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.TypeID) ' [TypeID]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.FinGoodsWhsID) ' [FinGoodsWhsID]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.ComponentsWhsID) ' [ComponentsWhsID]
                GetSQL_Insert_MFG_WorkCentre += ", " + Convert.ToString(.OffsetDays, System.Globalization.CultureInfo.InvariantCulture) ' [OffsetDays]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.FinGoodsBinID) ' [FinGoodsBinID]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.GroupJobComplete) ' [GroupJobComplete]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.ReportSequence) ' [ReportSequence]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.OffsetIsStartDate) ' [OffsetIsStartDate]
                GetSQL_Insert_MFG_WorkCentre += ", " + Convert.ToString(.OffsetStages, System.Globalization.CultureInfo.InvariantCulture) ' [OffsetStages]
                GetSQL_Insert_MFG_WorkCentre += ", " + Convert.ToString(.EfficiencyPercent, System.Globalization.CultureInfo.InvariantCulture) ' [EfficiencyPercent]
                GetSQL_Insert_MFG_WorkCentre += ", " + CStr(.IsAutoComplete) ' [IsAutoComplete]
                GetSQL_Insert_MFG_WorkCentre += " ) "
            End With
        Catch ex As Exception
            ' On failure the builder returns an EXEC LogCriticalError call instead of a half-built
            ' INSERT, so ExecTransaction runs a complete statement rather than a truncated one.
            GetSQL_Insert_MFG_WorkCentre = "EXEC LogCriticalError '" + System.Reflection.MethodInfo.GetCurrentMethod.Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites all 30 editable columns of one row, including the text columns Code, Description
    ''' and Notes. It is used only when the user's language is the default or when translations are
    ''' display-only. For ID 42 the statement ends with WHERE [ID] = 42; ID itself is never changed.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_WorkCentre(ByVal typMFG_WorkCentre As cls_MFG_WorkCentre _
        , ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_MFG_WorkCentre = ""
        Try
            With typMFG_WorkCentre
                GetSQL_Update_MFG_WorkCentre = " UPDATE [MFG_WorkCentre] "
                GetSQL_Update_MFG_WorkCentre += " SET "
                GetSQL_Update_MFG_WorkCentre += "  [Code] = " + typConnection.dbcConnector.Str2SQL(.Code) ' [Code]
                GetSQL_Update_MFG_WorkCentre += ", [Description] = " + typConnection.dbcConnector.Str2SQL(.Description) ' [Description]
                GetSQL_Update_MFG_WorkCentre += ", [NoShifts] = " + CStr(.NoShifts) ' [NoShifts]
                GetSQL_Update_MFG_WorkCentre += ", [HoursDay] = " + Convert.ToString(.HoursDay, System.Globalization.CultureInfo.InvariantCulture) ' [HoursDay]
                GetSQL_Update_MFG_WorkCentre += ", [DirectHour] = " + Convert.ToString(.DirectHour, System.Globalization.CultureInfo.InvariantCulture) ' [DirectHour]
                GetSQL_Update_MFG_WorkCentre += ", [OverheadPerc] = " + Convert.ToString(.OverheadPerc, System.Globalization.CultureInfo.InvariantCulture) ' [OverheadPerc]
                GetSQL_Update_MFG_WorkCentre += ", [OverheadHour] = " + Convert.ToString(.OverheadHour, System.Globalization.CultureInfo.InvariantCulture) ' [OverheadHour]
                GetSQL_Update_MFG_WorkCentre += ", [Offsite] = " + CStr(.Offsite) ' [Offsite]
                GetSQL_Update_MFG_WorkCentre += ", [CreditorID] = " + CStr(.CreditorID) ' [CreditorID]
                GetSQL_Update_MFG_WorkCentre += ", [Notes] = " + typConnection.dbcConnector.Str2SQL(.Notes) ' [Notes]
                ' LastUpdated and UpdatedByID are stamped on every update, from the server clock
                ' and the logged-in user, whatever the object holds.
                GetSQL_Update_MFG_WorkCentre += ", [LastUpdated] = getdate() " ' [LastUpdated]
                GetSQL_Update_MFG_WorkCentre += ", [UpdatedByID] = " + CStr(typConnection.chlHandler.UserID) ' [UpdatedByID]
                GetSQL_Update_MFG_WorkCentre += ", [PurchaseCategoryID] = " + CStr(.PurchaseCategoryID) ' [PurchaseCategoryID]
                GetSQL_Update_MFG_WorkCentre += ", [Active] = " + CStr(.Active) ' [Active]
                GetSQL_Update_MFG_WorkCentre += ", [MaxKGCapacity] = " + Convert.ToString(.MaxKGCapacity, System.Globalization.CultureInfo.InvariantCulture) ' [MaxKGCapacity]
                GetSQL_Update_MFG_WorkCentre += ", [MaxLitreCapacity] = " + Convert.ToString(.MaxLitreCapacity, System.Globalization.CultureInfo.InvariantCulture) ' [MaxLitreCapacity]
                GetSQL_Update_MFG_WorkCentre += ", [ShiftStartQuSetID] = " + CStr(.ShiftStartQuSetID) ' [ShiftStartQuSetID]
                GetSQL_Update_MFG_WorkCentre += ", [ShiftFinishQuSetID] = " + CStr(.ShiftFinishQuSetID) ' [ShiftFinishQuSetID]
                GetSQL_Update_MFG_WorkCentre += ", [IntervalQuSetID] = " + CStr(.IntervalQuSetID) ' [IntervalQuSetID]
                GetSQL_Update_MFG_WorkCentre += ", [TypeID] = " + CStr(.TypeID) ' [TypeID]
                GetSQL_Update_MFG_WorkCentre += ", [FinGoodsWhsID] = " + CStr(.FinGoodsWhsID) ' [FinGoodsWhsID]
                GetSQL_Update_MFG_WorkCentre += ", [ComponentsWhsID] = " + CStr(.ComponentsWhsID) ' [ComponentsWhsID]
                ' OffsetDays is a Decimal, and it goes through the same invariant formatting as
                ' the Doubles, so a comma-decimal culture still produces 1.5 rather than 1,5.
                GetSQL_Update_MFG_WorkCentre += ", [OffsetDays] = " + Convert.ToString(.OffsetDays, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_MFG_WorkCentre += ", [FinGoodsBinID] = " + CStr(.FinGoodsBinID)
                GetSQL_Update_MFG_WorkCentre += ", [GroupJobComplete] = " + CStr(.GroupJobComplete)
                GetSQL_Update_MFG_WorkCentre += ", [ReportSequence] = " + CStr(.ReportSequence)
                GetSQL_Update_MFG_WorkCentre += ", [OffsetIsStartDate] = " + CStr(.OffsetIsStartDate)
                GetSQL_Update_MFG_WorkCentre += ", [OffsetStages] = " + Convert.ToString(.OffsetStages, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_MFG_WorkCentre += ", [EfficiencyPercent] = " + Convert.ToString(.EfficiencyPercent, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_MFG_WorkCentre += ", [IsAutoComplete] = " + CStr(.IsAutoComplete)
                GetSQL_Update_MFG_WorkCentre += " WHERE "
                GetSQL_Update_MFG_WorkCentre += " [ID] "
                GetSQL_Update_MFG_WorkCentre += " = "
                GetSQL_Update_MFG_WorkCentre += CStr(.ID)
            End With
        Catch ex As Exception
            ' The same LogCriticalError fallback as the insert builder, so the caller executes a
            ' complete statement.
            GetSQL_Update_MFG_WorkCentre = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Matches GetSQL_Update_MFG_WorkCentre except that Code, Description and Notes are left out,
    ''' giving 27 SET entries. In a non-default language the base-table text therefore stays as it
    ''' was, and clsWorkCentre_ML stores the translation instead. A column added to the full update
    ''' usually needs adding here too, unless it is translated text.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_WorkCentre_NonML(ByVal typMFG_WorkCentre As cls_MFG_WorkCentre _
        , ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_MFG_WorkCentre_NonML = ""
        Try
            With typMFG_WorkCentre
                GetSQL_Update_MFG_WorkCentre_NonML = " UPDATE [MFG_WorkCentre] "
                GetSQL_Update_MFG_WorkCentre_NonML += " SET "
                GetSQL_Update_MFG_WorkCentre_NonML += "  [NoShifts] = " + CStr(.NoShifts) ' [NoShifts]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [HoursDay] = " + Convert.ToString(.HoursDay, System.Globalization.CultureInfo.InvariantCulture) ' [HoursDay]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [DirectHour] = " + Convert.ToString(.DirectHour, System.Globalization.CultureInfo.InvariantCulture) ' [DirectHour]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [OverheadPerc] = " + Convert.ToString(.OverheadPerc, System.Globalization.CultureInfo.InvariantCulture) ' [OverheadPerc]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [OverheadHour] = " + Convert.ToString(.OverheadHour, System.Globalization.CultureInfo.InvariantCulture) ' [OverheadHour]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [Offsite] = " + CStr(.Offsite) ' [Offsite]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [CreditorID] = " + CStr(.CreditorID) ' [CreditorID]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [LastUpdated] = getdate() " ' [LastUpdated]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [UpdatedByID] = " + CStr(typConnection.chlHandler.UserID) ' [UpdatedByID]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [PurchaseCategoryID] = " + CStr(.PurchaseCategoryID) ' [PurchaseCategoryID]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [Active] = " + CStr(.Active) ' [Active]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [MaxKGCapacity] = " + Convert.ToString(.MaxKGCapacity, System.Globalization.CultureInfo.InvariantCulture) ' [MaxKGCapacity]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [MaxLitreCapacity] = " + Convert.ToString(.MaxLitreCapacity, System.Globalization.CultureInfo.InvariantCulture) ' [MaxLitreCapacity]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [ShiftStartQuSetID] = " + CStr(.ShiftStartQuSetID) ' [ShiftStartQuSetID]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [ShiftFinishQuSetID] = " + CStr(.ShiftFinishQuSetID) ' [ShiftFinishQuSetID]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [IntervalQuSetID] = " + CStr(.IntervalQuSetID) ' [IntervalQuSetID]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [TypeID] = " + CStr(.TypeID) ' [TypeID]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [FinGoodsWhsID] = " + CStr(.FinGoodsWhsID) ' [FinGoodsWhsID]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [ComponentsWhsID] = " + CStr(.ComponentsWhsID) ' [ComponentsWhsID]
                GetSQL_Update_MFG_WorkCentre_NonML += ", [OffsetDays] = " + Convert.ToString(.OffsetDays, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_MFG_WorkCentre_NonML += ", [FinGoodsBinID] = " + CStr(.FinGoodsBinID)
                GetSQL_Update_MFG_WorkCentre_NonML += ", [GroupJobComplete] = " + CStr(.GroupJobComplete)
                GetSQL_Update_MFG_WorkCentre_NonML += ", [ReportSequence] = " + CStr(.ReportSequence)
                GetSQL_Update_MFG_WorkCentre_NonML += ", [OffsetIsStartDate] = " + CStr(.OffsetIsStartDate)
                GetSQL_Update_MFG_WorkCentre_NonML += ", [OffsetStages] = " + Convert.ToString(.OffsetStages, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_MFG_WorkCentre_NonML += ", [EfficiencyPercent] = " + Convert.ToString(.EfficiencyPercent, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_MFG_WorkCentre_NonML += ", [IsAutoComplete] = " + CStr(.IsAutoComplete)
                GetSQL_Update_MFG_WorkCentre_NonML += " WHERE "
                GetSQL_Update_MFG_WorkCentre_NonML += " [ID] "
                GetSQL_Update_MFG_WorkCentre_NonML += " = "
                GetSQL_Update_MFG_WorkCentre_NonML += CStr(.ID)
            End With
        Catch ex As Exception
            GetSQL_Update_MFG_WorkCentre_NonML = "EXEC LogCriticalError '" + System.Reflection.MethodInfo.GetCurrentMethod.Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE keyed only on ID that touches [MFG_WorkCentre] alone; it does nothing to the
    ''' _ML, shift or bin rows. Like the other builders, it returns LogCriticalError SQL on failure.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_WorkCentre(ByVal typMFG_WorkCentre As cls_MFG_WorkCentre _
        , ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_MFG_WorkCentre = ""
        Try
            GetSQL_Delete_MFG_WorkCentre = " DELETE [MFG_WorkCentre] "
            GetSQL_Delete_MFG_WorkCentre += " WHERE "
            GetSQL_Delete_MFG_WorkCentre += " [ID] = " +
                CStr(typMFG_WorkCentre.ID)
        Catch ex As Exception
            GetSQL_Delete_MFG_WorkCentre = "EXEC LogCriticalError '" + System.Reflection.MethodInfo.GetCurrentMethod.Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ' GET SQL
    Public Shared Function GetSQL_MFG_WorkCentre(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        ' The inner SELECT is wrapped and aliased back to MFG_WorkCentre, so sCondition can filter
        ' or sort on derived columns such as the language-resolved Code or NonSpecificLabour.
        ' sCondition is appended unchanged and must carry its own keyword and leading space, as in
        ' " WHERE [ID] = 5" from GetMFG_WorkCentre. An empty sCondition returns every work centre.
        GetSQL_MFG_WorkCentre = ""
        Try
            Dim dbcConnector As iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler

            GetSQL_MFG_WorkCentre = " SELECT * FROM(" 'OUTER SELECT SO CAN USE CONDITION TO EXCLUDE RECORDS
            GetSQL_MFG_WorkCentre += " SELECT "
            GetSQL_MFG_WorkCentre += "  WC.[ID] "
            ' GetSQL_MLField produces the select expression for each translatable column from WC
            ' and MFG_WorkCentre_ML, which the LEFT JOIN below supplies for the current language.
            GetSQL_MFG_WorkCentre += ", " + clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WC", "MFG_WorkCentre_ML", "Code")
            GetSQL_MFG_WorkCentre += ", " + clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "WC", "MFG_WorkCentre_ML", "Description")
            GetSQL_MFG_WorkCentre += ", WC.[NoShifts] "
            GetSQL_MFG_WorkCentre += ", WC.[HoursDay] "
            GetSQL_MFG_WorkCentre += ", WC.[DirectHour] "
            GetSQL_MFG_WorkCentre += ", WC.[OverheadPerc] "
            GetSQL_MFG_WorkCentre += ", WC.[OverheadHour] "
            GetSQL_MFG_WorkCentre += ", WC.[Offsite] "
            GetSQL_MFG_WorkCentre += ", WC.[CreditorID] "
            GetSQL_MFG_WorkCentre += ", " + clsCommonFunctions.GetSQL_MLField(typConnection, "Notes", "WC", "MFG_WorkCentre_ML", "Notes")
            GetSQL_MFG_WorkCentre += ", WC.[LastUpdated] "
            GetSQL_MFG_WorkCentre += ", WC.[UpdatedByID] "
            GetSQL_MFG_WorkCentre += ", WC.[PurchaseCategoryID] "
            GetSQL_MFG_WorkCentre += ", WC.[Active] "
            GetSQL_MFG_WorkCentre += ", WC.[MaxKGCapacity] "
            GetSQL_MFG_WorkCentre += ", WC.[MaxLitreCapacity] "
            GetSQL_MFG_WorkCentre += ", WC.[ShiftStartQuSetID] "
            GetSQL_MFG_WorkCentre += ", WC.[ShiftFinishQuSetID] "
            GetSQL_MFG_WorkCentre += ", WC.[IntervalQuSetID] "
            GetSQL_MFG_WorkCentre += ", WC.[TypeID] "
            GetSQL_MFG_WorkCentre += ", WC.[FinGoodsWhsID] "
            GetSQL_MFG_WorkCentre += ", WC.[ComponentsWhsID] "
            GetSQL_MFG_WorkCentre += ", WC.[OffsetDays] "
            GetSQL_MFG_WorkCentre += ", WC.[FinGoodsBinID] "
            GetSQL_MFG_WorkCentre += ", WC.[GroupJobComplete] "
            GetSQL_MFG_WorkCentre += ", WC.[ReportSequence] "
            GetSQL_MFG_WorkCentre += ", WC.[OffsetIsStartDate] "
            GetSQL_MFG_WorkCentre += ", WC.[OffsetStages] "
            GetSQL_MFG_WorkCentre += ", WC.[EfficiencyPercent] "
            GetSQL_MFG_WorkCentre += ", WC.[IsAutoComplete] "
            ' The two flags come from a two-step lookup. WC.TypeID selects a WORK_CENTRE_TYPE
            ' Param row, whose NumField1 and NumField2 each point to a YESNO Param row, and the
            ' Numfield1 of those rows is the flag. ISNULL turns a missing type or missing YESNO
            ' row into 0, so Populate_MFG_WorkCentre never reads a NULL for these two columns.
            GetSQL_MFG_WorkCentre += ", ISNULL(PNSLYN.Numfield1,0) AS NonSpecificLabour "
            GetSQL_MFG_WorkCentre += ", ISNULL(PRWCYN.Numfield1,0) AS ReWorkArea "
            GetSQL_MFG_WorkCentre += " FROM [MFG_WorkCentre] WC "
            ' The language filter sits in the ON clause rather than in a WHERE, so work centres
            ' without a translation in the current language still come back, with null ML columns.
            GetSQL_MFG_WorkCentre += " LEFT JOIN [MFG_WorkCentre_ML] ON (MFG_WorkCentre_ML.WorkCentreID = WC.ID "
            GetSQL_MFG_WorkCentre += " AND MFG_WorkCentre_ML.LanguageID = " + CStr(chlHandler.Language.CurrentLanguageID) + ")"
            GetSQL_MFG_WorkCentre += " LEFT JOIN Param PTYPE on PTYPE.ID = TypeID AND PTYPE.Param = 'WORK_CENTRE_TYPE' "
            GetSQL_MFG_WorkCentre += " LEFT JOIN Param PNSLYN ON PNSLYN.ID = PTYPE.NumField1 AND PNSLYN.Param = 'YESNO' "
            GetSQL_MFG_WorkCentre += " LEFT JOIN Param PRWCYN ON PRWCYN.ID = PTYPE.NumField2 AND PRWCYN.Param = 'YESNO' "
            GetSQL_MFG_WorkCentre += " ) AS MFG_WorkCentre "
            GetSQL_MFG_WorkCentre += sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' A read-only holder of a work centre's ID, code, description and type ID, with a configurable
    ''' display string. Once constructed, no member of this class changes it.
    ''' </summary>
    Public Class WCItem
        Private _ID As Long
        Private _Code As String
        Private _Desc As String

        Private _bOnlyShowCode As Boolean = False
        Private _bOnlyShowDesc As Boolean = False

        Private _WCTypeID As Long

        ''' <summary>
        ''' This constructor leaves both display flags False and the type ID at 0, so ToString shows
        ''' the code and the description together.
        ''' </summary>
        Public Sub New(ByVal ID As Long, ByVal Code As String, ByVal Desc As String)
            _ID = ID
            _Code = Code
            _Desc = Desc
        End Sub

        Public Sub New(ByVal ID As Long, ByVal Code As String, ByVal Desc As String,
                       ByVal OnlyShowCode As Boolean, ByVal OnlyShowDesc As Boolean, ByVal WorkCentreTypeID As Long)
            _ID = ID
            _Code = Code
            _Desc = Desc

            _bOnlyShowCode = OnlyShowCode
            _bOnlyShowDesc = OnlyShowDesc

            _WCTypeID = WorkCentreTypeID
        End Sub

        Public ReadOnly Property ID As Long
            Get
                Return _ID
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Desc As String
            Get
                Return _Desc
            End Get
        End Property

        Public ReadOnly Property WorkCentreTypeID As Long
            Get
                Return _WCTypeID
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' The code-only flag is tested first, so when both flags are True only the code is
            ' shown. With the defaults, Code "WC1" and Desc "Mixing" produce "WC1 Mixing".
            If _bOnlyShowCode Then
                Return Me.Code
            ElseIf _bOnlyShowDesc Then
                Return Me.Desc
            Else
                Return Me.Code & " " & Me.Desc
            End If
        End Function

    End Class

    ''' <summary>
    ''' A convenience overload that turns the ID into a search clause and delegates. An ID with no
    ''' matching row still returns an object: the blank one from Populate_MFG_WorkCentre, after the
    ''' shift lookup has run on it.
    ''' </summary>
    Public Shared Function GetMFG_WorkCentre(ByVal lMFG_WorkCentreID As Long _
        , ByVal typConnection As clsConnectionVars _
        ) As cls_MFG_WorkCentre
        GetMFG_WorkCentre = New cls_MFG_WorkCentre
        Try
            GetMFG_WorkCentre = GetMFG_WorkCentre(" WHERE [ID] = " + CStr(lMFG_WorkCentreID), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only the first row of the result is mapped, so a clause matching several work centres
    ''' silently returns the first in whatever order the database supplies. Shifts are filled in
    ''' after the base fields, so PopulateWorkCentreShifts sees the loaded ID.
    ''' </summary>
    Public Shared Function GetMFG_WorkCentre(ByVal sSearchClause As String _
        , ByVal typConnection As clsConnectionVars _
        ) As cls_MFG_WorkCentre
        GetMFG_WorkCentre = New cls_MFG_WorkCentre
        Try
            Dim dbcConnector As iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler
            Dim sSQL As String = ""
            sSQL = GetSQL_MFG_WorkCentre(typConnection, sSearchClause)
            ' Populate_MFG_WorkCentre handles empty and error datasets itself, so the result of
            ' GetDataSet is passed straight through without a check here.
            GetMFG_WorkCentre = Populate_MFG_WorkCentre(dbcConnector.GetDataSet(sSQL), typConnection)
            clsWorkCentreShift.PopulateWorkCentreShifts(GetMFG_WorkCentre, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns one fully loaded work centre, shifts included, for every row matched by
    ''' sSearchClause. An empty result leaves the list empty. An error is reported and also leaves
    ''' it empty, so callers cannot tell an error from no matches by the list alone.
    ''' </summary>
    Public Shared Function GetMFG_AllWorkCentres(ByVal sSearchClause As String _
    , ByVal typConnection As clsConnectionVars _
    ) As List(Of cls_MFG_WorkCentre)
        GetMFG_AllWorkCentres = New List(Of cls_MFG_WorkCentre)
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_MFG_WorkCentre(typConnection, sSearchClause)
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim typMFG_WorkCentre As cls_MFG_WorkCentre

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name _
                        , typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Each row is mapped by index through the same Populate_MFG_WorkCentre used
                    ' for single reads, so both paths map columns identically.
                    For iRow As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                        typMFG_WorkCentre = Populate_MFG_WorkCentre(dtsData, typConnection, iRow)
                        clsWorkCentreShift.PopulateWorkCentreShifts(typMFG_WorkCentre, typConnection)
                        GetMFG_AllWorkCentres.Add(typMFG_WorkCentre)
                    Next
                Case TrueFalseErrorType.True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reports whether another work centre already uses sCode. lExceptID excludes one ID, so the
    ''' record being edited does not count as a clash against itself. The match is on the base-table
    ''' [Code], not on the translated text.
    ''' </summary>
    Public Shared Function IsExist_MFG_WorkCentre(ByVal sCode As String _
        , ByVal lExceptID As Long _
        , ByVal typConnection As clsConnectionVars _
        ) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            sSQL = "SELECT TOP 1 ID FROM "
            sSQL += " MFG_WorkCentre "
            sSQL += "WHERE [Code] = " + typConnection.dbcConnector.Str2SQL(sCode)
            sSQL += " AND ID <> " + CStr(lExceptID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Any rows found means the code is taken. No rows means it is free. The Error case
            ' returns nothing here and falls through to the final Return True.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name _
                        , typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' This line is reached only after an Error result or an exception. A lookup that could not
        ' complete therefore reports the code as already in use.
        Return True
    End Function

    ''' <summary>
    ''' Loads the whole work centre by ID, shifts included, and then defers to the object overload,
    ''' passing bHasPositivePreference through ByRef.
    ''' </summary>
    Public Shared Function IsExist_ShiftInWorkCentre(ByVal lWorkCentreID As Long, ByVal lShiftID As Long, _
                                                     ByVal typConnection As clsConnectionVars, Optional ByRef bHasPositivePreference As Boolean = False) As Boolean
        IsExist_ShiftInWorkCentre = False
        Try
            Dim typMFG_WorkCentre As cls_MFG_WorkCentre = New cls_MFG_WorkCentre
            typMFG_WorkCentre = GetMFG_WorkCentre(lWorkCentreID, typConnection)
            IsExist_ShiftInWorkCentre = IsExist_ShiftInWorkCentre(typMFG_WorkCentre, lShiftID, typConnection, bHasPositivePreference)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Scans PreferredShifts for lShiftID and returns True on the first match. A Nothing work
    ''' centre or no match returns False. bHasPositivePreference is only ever set to True, never
    ''' reset, so the caller must pass it in as False to get a meaningful result.
    ''' </summary>
    Public Shared Function IsExist_ShiftInWorkCentre(ByVal typMFG_WorkCentre As cls_MFG_WorkCentre, ByVal lShiftID As Long, ByVal typConnection As clsConnectionVars, Optional ByRef bHasPositivePreference As Boolean = False) As Boolean
        IsExist_ShiftInWorkCentre = False
        Try

            If typMFG_WorkCentre Is Nothing Then Exit Try
            For Each typWorkCentreShift As cls_MFG_WorkCentreShift In typMFG_WorkCentre.PreferredShifts
                If typWorkCentreShift.ShiftID = lShiftID Then
                    ' A Preference of 0 or below still counts as the shift existing; only the out
                    ' flag distinguishes positive preferences.
                    If typWorkCentreShift.Preference > 0 Then bHasPositivePreference = True
                    Return True
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' The iGetDetails lookup behind the search boxes. In ID mode it finds one record by ID with no
    ''' Active filter. In Code mode it asks for at most two active records with that code. lID,
    ''' sCode and sDescription are overwritten only when exactly one row is found, and the function
    ''' then returns True.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = String.Empty
            ' build sql based on search type - either by text entered in box or by selection from grid (passes ID)
            If eSearch <> eSearchField.ID Then sSQL += " SELECT TOP 2 * FROM ("
            sSQL += " SELECT "
            sSQL += "  [MFG_WorkCentre].[ID] "
            sSQL += ", [MFG_WorkCentre].[Active]"
            sSQL += ", " + clsCommonFunctions.GetSQL_MLField(chlHandler, "Code", "MFG_WorkCentre", "MFG_WorkCentre_ML", "Code")
            sSQL += ", " + clsCommonFunctions.GetSQL_MLField(chlHandler, "Description", "MFG_WorkCentre", "MFG_WorkCentre_ML", "Description")
            sSQL += " FROM [MFG_WorkCentre] "
            sSQL += " LEFT JOIN [MFG_WorkCentre_ML] ON ([MFG_WorkCentre_ML].[WorkCentreID] = [MFG_WorkCentre].[ID]"
            sSQL += " AND [MFG_WorkCentre_ML].[LanguageID] = " + CStr(chlHandler.Language.CurrentLanguageID) + ") " & vbNewLine
            If eSearch = eSearchField.ID Then
                ' add id to find specific record, ignore other conditions
                sSQL += " WHERE [MFG_WorkCentre].[ID] = " + CStr(lID)
            Else
                ' searching against text entered by user or to check for records matching specific code - select top 2 to determine unique result 
                sSQL += " ) As [MFG_WorkCentre] "
                sSQL += " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        ' The outer WHERE sees the inner SELECT's Code column, which is the
                        ' expression built by GetSQL_MLField, so the match runs against that value
                        ' rather than the base table's [Code] directly.
                        sSQL += " Code = " + chlHandler.DatabaseObject.Str2SQL(sCode)
                        ' Only active work centres qualify when searching by code, while an ID
                        ' lookup returns inactive ones as well.
                        sSQL += " AND ACTIVE = " + CStr(1)
                End Select
            End If
            ' get results into dataset
            Dim dtsData As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False ' No records Found
                Case TrueFalseErrorType.False 'Exists
                    ' Two rows means the entered code is not specific enough, so the by-reference
                    ' outputs are left untouched.
                    If dtsData.Tables(0).Rows.Count > 1 Then Return False ' multiple records returned - not specific enough so return false
                    sCode = dtsData.Tables(0).Rows(0)("Code").ToString
                    sDescription = dtsData.Tables(0).Rows(0)("Description").ToString
                    ' The ID is written last, after the code and description, and only for the
                    ' single matched row.
                    lID = CType(dtsData.Tables(0).Rows(0)("ID"), Long)
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, because every DatasetIsEmpty branch above returns. A
        ' failure therefore also reads as no match.
        Return False ' return false if error or if there is no matching record to specific criteria
    End Function
End Class
