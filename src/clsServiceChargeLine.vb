' Reads, writes and deletes service charge lines in the WMS_ServiceChargeLine table by building
' SQL text and running it through the connection's dbcConnector, with every failure reported
' through chlHandler.Err_Handler rather than thrown. The SELECT built by
' GetSQL_WMS_ServiceChargeLine returns columns whose names Populate_WMS_ServiceChargeLine reads
' back by name, so the two must be changed together. GetWMS_ServiceChargeLine and GetLines chain
' these to load one line or all lines of a service charge. SaveServiceChargeLines replaces a
' charge's lines wholesale by batching one DELETE string and one INSERT string per line into a
' single ExecTransaction call.
Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Holds only Shared functions and no state; every call takes a clsConnectionVars that supplies
''' both the database connector and the error handler.
''' </summary>
Public Class clsServiceChargeLine

#Region "Populate"

    ''' <summary>
    ''' Copies one DataRow into a new line object; callers such as GetLines pass increasing lRow
    ''' values to convert every row of the same dataset.
    ''' </summary>
    Public Shared Function Populate_WMS_ServiceChargeLine(ByVal dtsDataset As DataSet, _
    ByVal typConnection As clsConnectionVars, _
    Optional ByVal lRow As Long = 0) As cls_WMS_ServiceChargeLine

        'Purpose:   Populates a ServiceChargeLine structure from a dataset
        'Inputs:    a dataset, the connection, which row of the dataset to populate from.
        'Outputs:   Returns the ServiceChargeLine structure, populated if the dataset holds data.

        Dim typWMS_ServiceChargeLine As New cls_WMS_ServiceChargeLine

        ' Any exception is caught below, so a failed conversion partway through leaves the fields
        ' assigned before it filled and the rest at their defaults, and the object is still
        ' returned.
        Try

            ' Only the False branch (data present) fills fields; the True branch has no case, so
            ' an empty dataset returns a blank object without reporting anything.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False

                    ' lRow must be within Rows.Count; an out-of-range index throws and is reported
                    ' by the Catch below.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' CLng and CDbl throw on DBNull, so the numeric columns must be non-null
                        ' in the result set or the remaining fields are not set.
                        typWMS_ServiceChargeLine.ID = CLng(.Item("ID"))
                        typWMS_ServiceChargeLine.ChargeTypeID = CLng(.Item("ChargeTypeID"))
                        typWMS_ServiceChargeLine.ProductGroupID = CLng(.Item("ProductGroupID"))
                        typWMS_ServiceChargeLine.ChargeQuantity = CDbl(.Item("ChargeQuantity"))
                        typWMS_ServiceChargeLine.ChargeRate = CDbl(.Item("ChargeRate"))
                        typWMS_ServiceChargeLine.UOMID = CLng(.Item("UOMID"))
                        typWMS_ServiceChargeLine.TaxID = CLng(.Item("TaxID"))
                        typWMS_ServiceChargeLine.LineTotal = CDbl(.Item("LineTotal"))
                        typWMS_ServiceChargeLine.Tax = CDbl(.Item("Tax"))
                        typWMS_ServiceChargeLine.ServiceChargeID = CLng(.Item("ServiceChargeID"))
                        typWMS_ServiceChargeLine.ChargeZoneID = CLng(.Item("ChargeZoneID"))
                        ' ToString on a DBNull value yields an empty string, so the text columns
                        ' tolerate nulls where the numeric ones do not.
                        typWMS_ServiceChargeLine.Notes = .Item("Notes").ToString
                        typWMS_ServiceChargeLine.StockSnapshotSummaryID = CLng(.Item("StockSnapshotSummaryID"))
                        ' The underscored fields come from the joined lookup columns aliased in
                        ' GetSQL_WMS_ServiceChargeLine (ChargeTypeCode, UOMCode and so on); they
                        ' are read for display and are never written back by the insert or update
                        ' strings.
                        typWMS_ServiceChargeLine._ChargeTypeCode = .Item("ChargeTypeCode").ToString
                        typWMS_ServiceChargeLine._ChargeTypeDesc = .Item("ChargeTypeDesc").ToString
                        typWMS_ServiceChargeLine._ChargeZoneCode = .Item("ChargeZoneCode").ToString
                        typWMS_ServiceChargeLine._ProductGroupCode = .Item("ProductGroupCode").ToString
                        typWMS_ServiceChargeLine._UOMCode = .Item("UOMCode").ToString
                        typWMS_ServiceChargeLine._TaxCode = .Item("TaxCode").ToString
                    End With

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returned even after an error, so callers cannot tell a failed load from an empty one by
        ' the return value alone.
        Return typWMS_ServiceChargeLine

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Runs the single-row UPDATE inside its own transaction: begin, execute, commit, and roll back
    ''' if either step reports False.
    ''' </summary>
    Public Shared Function UpdateWMS_ServiceChargeLine(ByVal typWMS_ServiceChargeLine As cls_WMS_ServiceChargeLine, _
    ByVal typConnection As clsConnectionVars) As Boolean

        'Purpose:   Updates a ServiceChargeLine in the DB
        'Inputs:    the ServiceChargeLine data, the connection
        'Outputs:   Returns True on Sucess, False otherwise

        UpdateWMS_ServiceChargeLine = False

        ' The function result starts False and is only set True by the executor and commit calls,
        ' so an exception before them returns False.
        Try

            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            'Write the UPDATE SQL.
            sSQL = GetSQL_Update_WMS_ServiceChargeLine(typWMS_ServiceChargeLine, typConnection)

            'Execute the update string and return the result.
            UpdateWMS_ServiceChargeLine = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit is attempted only after a successful execute; its own result overwrites the
            ' flag so a failed commit is still treated as failure.
            If UpdateWMS_ServiceChargeLine Then
                UpdateWMS_ServiceChargeLine = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Reached both when ExecTransaction fails and when CommitTransaction fails; rollback
            ' runs before the error is reported so the connector's error exception is read
            ' afterwards.
            If UpdateWMS_ServiceChargeLine = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "Insert"

    ''' <summary>
    ''' Inserts one line with a plain ExecSQL call and no transaction, unlike the update;
    ''' SaveServiceChargeLines does not use this and instead batches the insert strings itself.
    ''' </summary>
    Public Shared Function InsertWMS_ServiceChargeLine(ByVal typWMS_ServiceChargeLine As cls_WMS_ServiceChargeLine, _
         ByVal typConnection As clsConnectionVars) As Boolean

        'Purpose:   Inserts a new ServiceChargeLine and its data in the DB.
        'Inputs:    typWMS_ServiceChargeLine - The new ServiceChargeLine data.
        '           typConnection - Type holding database settings.
        'Outputs:   Returns True on Success, False otherwise.

        InsertWMS_ServiceChargeLine = False

        ' The result stays False on both the failed-execute branch and the exception branch.
        Try

            Dim sSQL As String = ""

            'Write the insert query using the structure passed in
            sSQL = GetSQL_Insert_WMS_ServiceChargeLine(typWMS_ServiceChargeLine, typConnection)

            'Execute the query
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                ' True means only that ExecSQL reported success; the new row's ID is not read back
                ' into the object.
                InsertWMS_ServiceChargeLine = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "Insert String"

    ''' <summary>
    ''' Builds the INSERT text for one line; the ID column is never written, and the column list and
    ''' the VALUES list must stay in the same order because they are matched by position.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_ServiceChargeLine(ByVal typWMS_ServiceChargeLine As cls_WMS_ServiceChargeLine, _
         ByVal typConnection As clsConnectionVars) As String

        'Purpose:   Writes an insert string to add a new WMS_ServiceChargeLine to the db
        'Inputs:    typWMS_ServiceChargeLine - The ServiceChargeLine data.
        'Outputs:   Returns the insert string.

        GetSQL_Insert_WMS_ServiceChargeLine = "" 'Initialize

        ' On an exception the Catch replaces the partly built text with a LogCriticalError call,
        ' so whoever executes the returned string runs that instead of a truncated INSERT.
        Try

            ' The string ends with a space, so SaveServiceChargeLines can append several of these
            ' back to back and still produce separable statements.
            With typWMS_ServiceChargeLine

                GetSQL_Insert_WMS_ServiceChargeLine = " INSERT INTO [WMS_ServiceChargeLine] "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & " ( "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & "  [ChargeTypeID] "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", [ProductGroupID] "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", [ChargeQuantity] "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", [ChargeRate] "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", [UOMID] "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", [TaxID] "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", [LineTotal] "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", [Tax] "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", [ServiceChargeID] "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", [ChargeZoneID] "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", [Notes] "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", [StockSnapshotSummaryID] "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & " ) "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & " VALUES "
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & " ( "
                ' Long IDs are concatenated as plain digits; a value of 0 is written as 0, not
                ' NULL.
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & "  " & .ChargeTypeID
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", " & .ProductGroupID
                ' Doubles use InvariantCulture so the decimal separator is always a dot; for
                ' example 12.5 becomes 12.5 rather than 12,5, which would add an extra comma into
                ' the VALUES list and misalign every following column.
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", " & .ChargeQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", " & .ChargeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", " & .UOMID
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", " & .TaxID
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", " & .LineTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", " & .Tax.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", " & .ServiceChargeID
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", " & .ChargeZoneID
                ' Notes is the only text value and is the only one passed through the connector's
                ' Str2SQL before concatenation.
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & ", " & .StockSnapshotSummaryID
                GetSQL_Insert_WMS_ServiceChargeLine = GetSQL_Insert_WMS_ServiceChargeLine & " ) "

            End With

        Catch ex As Exception
            ' The method name is taken by reflection, so the logged name follows this function if
            ' it is renamed.
            GetSQL_Insert_WMS_ServiceChargeLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "Update String"

    ''' <summary>
    ''' Builds an UPDATE that rewrites every stored column of the single row whose ID matches the
    ''' object; the same InvariantCulture and Str2SQL handling as the insert string applies.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_ServiceChargeLine(ByVal typWMS_ServiceChargeLine As cls_WMS_ServiceChargeLine, _
        ByVal typConnection As clsConnectionVars) As String

        'Purpose:   Writes an update string to update a WMS_ServiceChargeLine 
        'Inputs:    typWMS_ServiceChargeLine - The ServiceChargeLine data.
        'Outputs:   Returns the update string.

        GetSQL_Update_WMS_ServiceChargeLine = "" 'Initialize

        ' Same fallback as the insert string: any exception turns the result into a
        ' LogCriticalError call.
        Try

            With typWMS_ServiceChargeLine

                GetSQL_Update_WMS_ServiceChargeLine = " UPDATE [WMS_ServiceChargeLine] "
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & " SET "
                ' ServiceChargeID is overwritten too, so an update can move a line to a different
                ' service charge.
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & "  [ChargeTypeID] = " & .ChargeTypeID
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & ", [ProductGroupID] = " & .ProductGroupID
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & ", [ChargeQuantity] = " & .ChargeQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & ", [ChargeRate] = " & .ChargeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & ", [UOMID] = " & .UOMID
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & ", [TaxID] = " & .TaxID
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & ", [LineTotal] = " & .LineTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & ", [Tax] = " & .Tax.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & ", [ServiceChargeID] = " & .ServiceChargeID
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & ", [ChargeZoneID] = " & .ChargeZoneID
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & ", [StockSnapshotSummaryID] = " & .StockSnapshotSummaryID
                ' The WHERE clause uses only .ID; if .ID matches no row the statement affects
                ' nothing and the executor's result decides whether that counts as failure.
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & " WHERE "
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & " [ID] "
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & " = "
                GetSQL_Update_WMS_ServiceChargeLine = GetSQL_Update_WMS_ServiceChargeLine & .ID

            End With

        Catch ex As Exception
            GetSQL_Update_WMS_ServiceChargeLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "Delete String"

    ''' <summary>
    ''' Builds a DELETE keyed on ServiceChargeID, not on the line ID, so it removes every line of
    ''' the given charge; for 42 it yields " DELETE [WMS_ServiceChargeLine]  WHERE
    ''' [ServiceChargeID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_ServiceChargeLine(ByVal lServiceChargeID As Long, _
        ByVal typConnection As clsConnectionVars) As String

        'Purpose:   Writes an delete string to delete all the lines of a service charge

        GetSQL_Delete_WMS_ServiceChargeLine = "" 'Initialize

        ' Only concatenation happens here, but the same LogCriticalError fallback is kept for
        ' consistency with the other string builders.
        Try

            GetSQL_Delete_WMS_ServiceChargeLine = " DELETE [WMS_ServiceChargeLine] "
            GetSQL_Delete_WMS_ServiceChargeLine = GetSQL_Delete_WMS_ServiceChargeLine & " WHERE "
            GetSQL_Delete_WMS_ServiceChargeLine = GetSQL_Delete_WMS_ServiceChargeLine & " [ServiceChargeID] = " & lServiceChargeID

        Catch ex As Exception
            GetSQL_Delete_WMS_ServiceChargeLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "Select String"
    ''' <summary>
    ''' Builds a SELECT over WMS_ServiceChargeLine with its lookup codes joined in the current
    ''' language; the column aliases are exactly the names Populate_WMS_ServiceChargeLine reads.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ServiceChargeLine(ByVal typConnection As clsConnectionVars, _
     Optional ByVal sCondition As String = "") As String

        'Purposw:   Creates a select string for the WMS_ServiceChargeLine table from the condition 
        'Inputs:    an optional condition string, appended as it is after the joins.
        'Outputs:   Returns the select string.

        GetSQL_WMS_ServiceChargeLine = ""

        ' sCondition is appended with no separator or keyword, so callers must pass text that
        ' starts with a space and includes WHERE (and any ORDER BY) themselves, as GetLines does.
        Try

            GetSQL_WMS_ServiceChargeLine = " SELECT "
            ' The line's ID is qualified because the joined Param and ChargeZone tables also have
            ' an ID column and an unqualified [ID] would be ambiguous.
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & "  WMS_ServiceChargeLine.[ID] "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", [ChargeTypeID] "
            ' GetSQL_MLField is given the base-table alias and the language-table alias used in
            ' the joins below, so those alias strings must match the AS names there exactly.
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_ChargeType", "P_ChargeType_ML", "ChargeTypeCode")
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_ChargeType", "P_ChargeType_ML", "ChargeTypeDesc")
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", [ProductGroupID] "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_ProductGroup", "P_ProductGroup_ML", "ProductGroupCode")
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", [ChargeQuantity] "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", [ChargeRate] "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", [UOMID] "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_UOM", "P_UOM_ML", "UOMCode")
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", [TaxID] "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Tax", "P_Tax_ML", "TaxCode")
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", [LineTotal] "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", [Tax] "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", [ServiceChargeID] "
            ' Qualified because ChargeZone_ML, joined below, also has a ChargeZoneID column.
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", WMS_ServiceChargeLine.[ChargeZoneID] "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", WMS_ServiceChargeLine.[Notes] "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", WMS_ServiceChargeLine.[StockSnapshotSummaryID] "
            ' The ChargeZone code column is placed last, after the line's own columns; Populate
            ' reads by name, so column order here does not matter to it.
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ChargeZone", "ChargeZone_ML", "ChargeZoneCode")

            ' Every lookup is a LEFT JOIN, so a line whose parameter or zone ID matches nothing is
            ' still returned with null code columns, which Populate turns into empty strings.
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " FROM [WMS_ServiceChargeLine] "
            ' Param is joined four times under different aliases, once for each of charge type,
            ' product group, unit of measure and tax.
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " LEFT JOIN Param AS P_ChargeType ON P_ChargeType.ID = WMS_ServiceChargeLine.ChargeTypeID "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " LEFT JOIN Param_ML AS P_ChargeType_ML ON P_ChargeType_ML.ParamID = P_ChargeType.ID "
            ' The language filter sits in the ON clause rather than in WHERE, so a missing
            ' translation drops only the code text and not the line itself.
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " AND P_ChargeType_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " LEFT JOIN Param AS P_ProductGroup ON P_ProductGroup.ID = WMS_ServiceChargeLine.ProductGroupID "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " LEFT JOIN Param_ML AS P_ProductGroup_ML ON P_ProductGroup_ML.ParamID = P_ProductGroup.ID "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " AND P_ProductGroup_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " LEFT JOIN Param AS P_UOM ON P_UOM.ID = WMS_ServiceChargeLine.UOMID "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " LEFT JOIN Param_ML AS P_UOM_ML ON P_UOM_ML.ParamID = P_UOM.ID "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " AND P_UOM_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " LEFT JOIN Param AS P_Tax ON P_Tax.ID = WMS_ServiceChargeLine.TaxID "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " LEFT JOIN Param_ML AS P_Tax_ML ON P_Tax_ML.ParamID = P_Tax.ID "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " AND P_Tax_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            ' Charge zones use their own ChargeZone and ChargeZone_ML tables instead of Param,
            ' joined through ChargeZone_ML.ChargeZoneID.
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " LEFT JOIN [ChargeZone] AS ChargeZone ON [ChargeZone].ID = WMS_ServiceChargeLine.ChargeZoneID "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " LEFT JOIN [ChargeZone_ML] AS ChargeZone_ML ON [ChargeZone_ML].ChargeZoneID = [ChargeZone].ID "
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & " AND [ChargeZone_ML].LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            ' Appended last, after all joins, so any filter must refer to columns by names that
            ' remain unambiguous across the joined tables.
            GetSQL_WMS_ServiceChargeLine = GetSQL_WMS_ServiceChargeLine & sCondition

        Catch ex As Exception
            GetSQL_WMS_ServiceChargeLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Get"

    ''' <summary>
    ''' Loads a single line: the search clause becomes the tail of the SELECT and only row 0 of the
    ''' result is converted.
    ''' </summary>
    Public Shared Function GetWMS_ServiceChargeLine(ByVal sSearchClause As String, _
         ByVal typConnection As clsConnectionVars) As cls_WMS_ServiceChargeLine

        'Purpose:   Calls functions to populate a ServiceChargeLine from the DB.
        'Inputs:    The search clause, connection type
        'Outputs:   A cls_WMS_ServiceChargeLine structure.

        Dim typWMS_ServiceChargeLine As cls_WMS_ServiceChargeLine
        ' Created before the Try so a blank object is returned even if building or running the
        ' query throws.
        typWMS_ServiceChargeLine = New cls_WMS_ServiceChargeLine

        Try

            Dim sSQL As String = ""

            ' sSearchClause follows the same rule as sCondition: it needs its own leading space
            ' and WHERE keyword.
            sSQL = GetSQL_WMS_ServiceChargeLine(typConnection, sSearchClause)
            ' If the clause matches several lines only the first returned row is used; if it
            ' matches none, Populate returns a blank object.
            typWMS_ServiceChargeLine = Populate_WMS_ServiceChargeLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_ServiceChargeLine

    End Function

#End Region

    ''' <summary>
    ''' Fetches all lines of one service charge as a DataSet and, when bPopulateStruct is True, also
    ''' fills typServiceCharge.ServiceChargeLines with one object per row in row order.
    ''' </summary>
    Public Shared Function GetLines(ByVal typServiceCharge As cls_WMS_ServiceCharge, ByVal bPopulateStruct As Boolean, ByVal typConnection As clsConnectionVars) As DataSet
        'Purpose:   get the lines of a service charge
        Try
            ' Declared inside the Try, so the Catch cannot use them; after an exception the
            ' function falls through and returns Nothing.
            Dim dtsDataset As DataSet
            Dim sSQL As String = ""
            Dim lLoop As Integer

            ' The filter uses typServiceCharge.ID directly, so a charge whose ID has not been set
            ' yet loads whatever lines carry that same value.
            sSQL = GetSQL_WMS_ServiceChargeLine(typConnection, " WHERE ServiceChargeID = " & typServiceCharge.ID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only the Error state stops here; an empty result (True) carries on, returns an empty
            ' dataset and, when populating, leaves a zero-length array.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return Nothing
            End If
            ' Applied to the dataset whether or not the struct is populated, so callers that only
            ' use the returned DataSet still get this processing.
            gcmlFunction.SetDefault(dtsDataset, "")
            If bPopulateStruct Then
                ' Runs before the rows are converted, so any change it makes to the dataset is
                ' what Populate reads.
                gcmlFunction.MakeDefault(dtsDataset, "")
                ' Count - 1 is the upper bound; with zero rows this is ReDim (-1), which gives an
                ' empty array rather than Nothing, and it replaces any lines already held.
                ReDim typServiceCharge.ServiceChargeLines(dtsDataset.Tables(0).Rows.Count - 1)
                For lLoop = 0 To dtsDataset.Tables(0).Rows.Count - 1
                    ' Each row is converted independently, so a row that fails conversion is
                    ' reported and leaves a partly filled object in its slot while the loop
                    ' continues.
                    typServiceCharge.ServiceChargeLines(lLoop) = Populate_WMS_ServiceChargeLine(dtsDataset, typConnection, lLoop)
                Next
            End If

            ' The same dataset that fed the struct is returned, so callers may bind it and use the
            ' array without a second query.
            Return dtsDataset

        Catch ex As Exception
            ' After a reported exception the function ends without a Return and yields Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' saves the lines of the service charge
    ''' </summary>
    Public Shared Function SaveServiceChargeLines(ByVal typServiceCharge As cls_WMS_ServiceCharge, ByVal typConnection As clsConnectionVars) As Boolean
        ' Replaces all stored lines of the charge with the ones in memory: one DELETE for the
        ' charge followed by one INSERT per line, all sent as one string.
        Try
            ' A StringBuilder collects the statements; each piece already ends in a space or digit
            ' followed by a space-led next statement, so no separator is added.
            Dim sbSQL As New System.Text.StringBuilder
            Dim sSQL As String = ""
            Dim lLoop As Integer

            ' Nothing means no lines were loaded or set, so the database is left unchanged and
            ' success is reported; a zero-length array instead deletes every stored line.
            If typServiceCharge.ServiceChargeLines Is Nothing Then Return True
            ' The delete comes first so the inserts that follow are the only lines left for this
            ' charge once the batch runs.
            sbSQL.Append(GetSQL_Delete_WMS_ServiceChargeLine(typServiceCharge.ID, typConnection))
            For lLoop = 0 To typServiceCharge.ServiceChargeLines.Length - 1
                With typServiceCharge
                    ' Stamping the parent ID here lets lines built for a charge whose ID was
                    ' assigned later still be saved under it, and it changes the caller's line
                    ' objects in place.
                    .ServiceChargeLines(lLoop).ServiceChargeID = .ID
                    ' If a line fails to build, its slot holds a LogCriticalError call instead of
                    ' an INSERT, and the batch still runs with that call in it.
                    sbSQL.Append(GetSQL_Insert_WMS_ServiceChargeLine(.ServiceChargeLines(lLoop), typConnection))
                End With
            Next

            sSQL = sbSQL.ToString
            ' The whole batch goes through one ExecTransaction call, and its Boolean result is the
            ' function's result.
            Return typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            ' After a reported exception the function returns False, its default value, and
            ' nothing has been sent to the database.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
