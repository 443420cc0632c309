' Loads, saves and reallocates the completion lines of a batch card. It builds T-SQL text by
' string concatenation and runs it through the connector held in clsConnectionVars.
' GetSQL_FML_BatchCardCompletion produces the SELECT whose columns
' Populate_FML_BatchCardCompletion expects, and PopulateCompletions, GetFML_BatchCardCompletion
' and the list overload of GetBatchCardCompletions pair the two. SaveBatchCardCompletions walks
' the card's CompletionLines, deleting, updating or inserting each line and saving its complete
' parts, then adjusts on-order or completed quantities. ReAllocateBatches spreads each used batch
' quantity over completions in proportion to their current shares, and ReconcileBatchQTYTimeCards
' passes each shift whose completed quantity changed on to time-card reconciliation.
Imports System.Windows.Forms
Imports CentralHandlerLibrary
Imports DBConnector
''' <summary>
''' Holds no instance state: every routine is Shared and gets its connector, error handler and
''' current language from the clsConnectionVars argument, so one set of routines serves any number
''' of batch cards.
''' </summary>
Public Class clsBatchCardCompletion

    ''' <summary>
    ''' Copies one row of the first table into a new completion object and returns it even on
    ''' failure, so callers always get an object; an empty dataset or an error yields a blank one.
    ''' The row must carry the computed columns added by GetSQL_FML_BatchCardCompletion.
    ''' </summary>
    Public Shared Function Populate_FML_BatchCardCompletion(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_FML_BatchCardCompletion
        Dim truCompletion As New cls_FML_BatchCardCompletion
        Try
            ' DatasetIsEmpty is three-state: Error when the query failed, True when there are no
            ' rows, False when at least one row came back; only False leads to population.
            Dim eRes As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eRes <> TrueFalseErrorType.Error Then                       'check if an error occurred
                If eRes = TrueFalseErrorType.False Then                    'check if any records were returned
                    ' lRow is zero-based and must be below the row count; an out-of-range index
                    ' throws, lands in the Catch, and the caller receives the object as filled so
                    ' far.
                    Dim row As DataRow = dtsDataset.Tables(0).Rows(lRow)    'populate a dataset row
                    ' Direct assignments like this throw on a DBNull column, which also drops into
                    ' the Catch and leaves the later fields at their defaults.
                    truCompletion.ID = row("ID")                            'populate the variable record
                    truCompletion.WarehouseID = row("WarehouseID")                    'populate the variable record
                    ' Val over ToString turns a DBNull work centre into 0 instead of throwing, so
                    ' a completion without a work centre still loads.
                    truCompletion.WorkCentreID = Val(row("WorkCentreID").ToString)                    'populate the variable record
                    truCompletion.ProductID = row("ProductID")                    'populate the variable record
                    truCompletion.UOMID = row("UOMID")                    'populate the variable record
                    truCompletion.EstimatedQty = row("EstimatedQty")                    'populate the variable record
                    truCompletion.ActualQty = row("ActualQty")                    'populate the variable record
                    truCompletion.BatchCardID = row("BatchCardID")                    'populate the variable record
                    truCompletion.ShiftID = row("ShiftID")                    'populate the variable record
                    truCompletion.ProductCost = row("ProductCost")                    'populate the variable record
                    ' A null CompletionDate leaves the property at its default Date value rather
                    ' than failing.
                    If IsDBNull(row("CompletionDate")) = False Then truCompletion.CompletionDate = CDate(row("CompletionDate"))                    'populate the variable record
                    truCompletion.IsReversed = CInt(row("IsReversed"))                    'populate the variable record
                    truCompletion.ReverseCompletionID = row("ReverseCompletionID")                    'populate the variable record
                    If IsDBNull(row("UseByDate")) = False Then
                        truCompletion.UseByDate = row("UseByDate")                    'populate the variable record
                        ' Only the date part is kept, so a stored use-by value with a time of day
                        ' compares equal to the same calendar date elsewhere.
                        truCompletion.UseByDate = truCompletion.UseByDate.Date
                    End If
                    truCompletion.SerialBatch = row("SerialBatch").ToString                    'populate the variable record
                    truCompletion.PackageNumberID = row("PackageNumberID")                    'populate the variable record
                    truCompletion.GradeID = row("GradeID")                    'populate the variable record
                    truCompletion.PackageDetailImportID = row("PackageDetailImportID")      'populate the variable record

                    ' The underscore fields come from computed columns of
                    ' GetSQL_FML_BatchCardCompletion (conversion quantities, product flags, lookup
                    ' codes), not from the table itself; a dataset from another query without them
                    ' throws here.
                    truCompletion._SOHConvQty = gcmlFunction.GetValue(row("SOHConvQty").ToString, 6)
                    truCompletion._TraceabilityID = Val(row("TraceabilityID").ToString)
                    truCompletion._NonSaleableItem = Val(row("NonSaleableItem").ToString)
                    truCompletion._SOH_UOMID = Val(row("SOH_UOMID").ToString)
                    truCompletion._BaseUOMConvQty = gcmlFunction.GetValue(row("BaseUOMConvQty").ToString, 6)

                    ' ToString on a DBNull column gives an empty string, so missing lookups from
                    ' the LEFT JOINs become blank text rather than errors.
                    truCompletion._ProductCode = row("ProductCode").ToString
                    truCompletion._ProductDesc = row("ProductDesc").ToString
                    truCompletion._WarehouseCode = row("WarehouseCode").ToString
                    truCompletion._UOMCode = row("UOMCode").ToString
                    ' Snapshot of ActualQty as read; SaveBatchCardCompletions and
                    ' ReconcileBatchQTYTimeCards compare the live ActualQty with it to decide
                    ' whether the line changed.
                    truCompletion._OrigActualQty = gcmlFunction.GetValue(row("OrigActualQty").ToString, 6)
                    truCompletion._PackageNo = row("PackageNo").ToString
                    truCompletion._PackageBarcode = row("PackageBarcode").ToString
                    ' The Orig package and grade IDs are second copies of PackageNumberID and
                    ' GradeID taken at load, kept alongside the editable values.
                    truCompletion._OrigPackageNumberID = row("OrigPackageNumberID")
                    truCompletion._OrigGradeID = row("OrigGradeID")

                    ' LineChanged is optional so datasets built without it still load; the
                    ' standard SELECT always supplies it as 0, leaving _LineChanged for the UI to
                    ' raise.
                    If dtsDataset.Tables(0).Columns.Contains("LineChanged") Then
                        truCompletion._LineChanged = CInt(row("LineChanged"))
                    End If

                End If
            Else
                ' The connector's stored exception is reported because an Error result from
                ' DatasetIsEmpty carries no exception of its own.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If                                                          'check if an error occurred
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Populate_FML_BatchCardCompletion = truCompletion
    End Function

    ''' <summary>
    ''' Replaces the card's CompletionLines array with fresh objects, one per stored row, in
    ''' CompletionDate order, dropping any unsaved in-memory lines.
    ''' </summary>
    Public Shared Sub PopulateCompletions(typBatchCard As cls_FML_BatchCard, typConnection As clsConnectionVars)
        Try
            Dim dtsCompletion As DataSet = GetBatchCardCompletions(typBatchCard.ID, typConnection), typCompletion As cls_FML_BatchCardCompletion
            ' On a query error the array is set to zero length, so later loops over
            ' CompletionLines run zero times instead of meeting Nothing.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsCompletion) = TrueFalseErrorType.Error Then
                ReDim typBatchCard.CompletionLines(-1)
            Else
                ' The array is sized from the row count, so an empty result gives a zero-length
                ' array; each index i is then filled from row i.
                ReDim typBatchCard.CompletionLines(dtsCompletion.Tables(0).Rows.Count - 1)
                For i As Integer = 0 To dtsCompletion.Tables(0).Rows.Count - 1
                    typCompletion = Populate_FML_BatchCardCompletion(dtsCompletion, typConnection, i)
                    typBatchCard.CompletionLines(i) = typCompletion
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the UPDATE for one completion and runs it with ExecSQL, returning its success; a
    ''' failure is reported here, so callers need not report it again.
    ''' </summary>
    Public Shared Function UpdateFML_BatchCardCompletion(typFML_BatchCardCompletion As cls_FML_BatchCardCompletion, typConnection As clsConnectionVars) As Boolean  'define the return variable
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""                                         'define the SQL string

            sSQL = GetSQL_Update_FML_BatchCardCompletion(typFML_BatchCardCompletion, typConnection)                  'Get the SQL string

            ' If GetSQL_Update_FML_BatchCardCompletion failed, sSQL holds the LogCriticalError
            ' call, and that statement is what gets executed.
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            If bResult = False Then                                         'check if the SQL was executed
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If                                                          'check if the SQL was executed
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        UpdateFML_BatchCardCompletion = bResult                             'update the return value
    End Function

    ''' <summary>
    ''' Builds and runs the INSERT for one completion with ExecSQL; unlike the insert path in
    ''' SaveBatchCardCompletions, the new identity is not read back into ID here.
    ''' </summary>
    Public Shared Function InsertFML_BatchCardCompletion(typFML_BatchCardCompletion As cls_FML_BatchCardCompletion, typConnection As clsConnectionVars) As Boolean 'Define the return variable
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""                                         'Define the SQL string

            sSQL = GetSQL_Insert_FML_BatchCardCompletion(typFML_BatchCardCompletion, typConnection)                  'Get the SQL string

            ' The result of ExecSQL decides the return value; false also triggers the report below
            ' with the connector's stored exception.
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            If bResult = False Then                                         'check if the SQL was executed

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If                                                          'check if the SQL was executed
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        InsertFML_BatchCardCompletion = bResult                             'update the return value
    End Function

    ''' <summary>
    ''' Builds the INSERT text for one completion; ID is left out of the column list, and
    ''' SaveBatchCardCompletions reads the new key back through dbcConnector.Identity.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_BatchCardCompletion(typFML_BatchCardCompletion As cls_FML_BatchCardCompletion, typConnection As clsConnectionVars) As String 'Define the return variable
        Dim sSQL As String = ""
        Try
            With typFML_BatchCardCompletion

                'create the SQL string
                sSQL = " INSERT INTO [FML_BatchCardCompletion] "
                ' The column list and the VALUES list below are positional, so any column added,
                ' removed or reordered here must change at the same place in both.
                sSQL += " ( "
                sSQL += "  [WarehouseID] "
                sSQL += ", [WorkCentreID] "
                sSQL += ", [ProductID] "
                sSQL += ", [UOMID] "
                sSQL += ", [EstimatedQty] "
                sSQL += ", [ActualQty] "
                sSQL += ", [BatchCardID] "
                sSQL += ", [ShiftID] "
                sSQL += ", [ProductCost] "
                sSQL += ", [CompletionDate] "
                sSQL += ", [IsReversed] "
                sSQL += ", [ReverseCompletionID] "
                sSQL += ", [UseByDate] "
                sSQL += ", [SerialBatch] "
                sSQL += ", [PackageNumberID] "
                sSQL += ", [GradeID] "
                sSQL += ", [PackageDetailImportID] "

                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' Numeric fields are appended with & and so take their default string form; only
                ' the dates and SerialBatch go through the connector's Date2SQL and Str2SQL
                ' formatters.
                sSQL += "  " & .WarehouseID
                sSQL += ", " & .WorkCentreID
                sSQL += ", " & .ProductID
                sSQL += ", " & .UOMID
                sSQL += ", " & .EstimatedQty
                sSQL += ", " & .ActualQty
                sSQL += ", " & .BatchCardID
                sSQL += ", " & .ShiftID
                sSQL += ", " & .ProductCost
                ' CompletionDate and UseByDate are always written through Date2SQL, including when
                ' they still hold the default Date left by a null on load.
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.CompletionDate)
                sSQL += ", " & .IsReversed
                sSQL += ", " & .ReverseCompletionID
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                sSQL += ", " & .PackageNumberID
                sSQL += ", " & .GradeID
                sSQL += ", " & .PackageDetailImportID
                sSQL += " ) "

            End With

        Catch ex As Exception
            ' On any exception the method returns a call to LogCriticalError naming this method,
            ' so a caller that executes the result runs that procedure instead of a half-built
            ' INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_FML_BatchCardCompletion = sSQL                        'update the return value
    End Function                                                            'Get the SQL string

    ''' <summary>
    ''' Builds an UPDATE that rewrites every stored column of the row whose key equals the object's
    ''' ID, whether or not that field changed.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_BatchCardCompletion(typFML_BatchCardCompletion As cls_FML_BatchCardCompletion, typConnection As clsConnectionVars) As String 'Define the return variable
        Dim sSQL As String = ""
        Try

            With typFML_BatchCardCompletion

                'create the SQL string
                sSQL = " UPDATE [FML_BatchCardCompletion] "
                sSQL += " SET "
                ' Sets the same columns as the INSERT builder, in the same order; a new column
                ' needs adding to both builders and to the SELECT.
                sSQL += "  [WarehouseID] = " & .WarehouseID
                sSQL += ", [WorkCentreID] = " & .WorkCentreID
                sSQL += ", [ProductID] = " & .ProductID
                sSQL += ", [UOMID] = " & .UOMID
                sSQL += ", [EstimatedQty] = " & .EstimatedQty
                sSQL += ", [ActualQty] = " & .ActualQty
                sSQL += ", [BatchCardID] = " & .BatchCardID
                sSQL += ", [ShiftID] = " & .ShiftID
                sSQL += ", [ProductCost] = " & .ProductCost
                sSQL += ", [CompletionDate] = " & typConnection.dbcConnector.Date2SQL(.CompletionDate)
                sSQL += ", [IsReversed] = " & .IsReversed
                sSQL += ", [ReverseCompletionID] = " & .ReverseCompletionID
                sSQL += ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL += ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                sSQL += ", [PackageNumberID] = " & .PackageNumberID
                sSQL += ", [GradeID] = " & .GradeID
                sSQL += ", [PackageDetailImportID] = " & .PackageDetailImportID
                ' The row is matched by ID alone, so the object must carry the key read from the
                ' database or returned as Identity after an insert.
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_FML_BatchCardCompletion = sSQL                        'update the return value
    End Function                                                            'Get the SQL string

    ''' <summary>
    ''' Returns a single-row DELETE keyed on the completion ID; T-SQL accepts DELETE without FROM,
    ''' as written here.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_BatchCardCompletion(lBatchCardCompletionID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FML_BatchCardCompletion] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & lBatchCardCompletionID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Delete_FML_BatchCardCompletion = sSQL
    End Function

    ''' <summary>
    ''' Returns the shared SELECT behind every completion loader: the table's own columns,
    ''' language-specific codes and descriptions, and derived columns
    ''' Populate_FML_BatchCardCompletion reads. sCondition is appended verbatim after the last JOIN,
    ''' so it must start with WHERE and may end with ORDER BY; an empty value selects all
    ''' completions.
    ''' </summary>
    Public Shared Function GetSQL_FML_BatchCardCompletion(typConnection As clsConnectionVars, Optional sCondition As String = "") As String    'Define the return variable
        Dim sSQL As String = ""
        Try                                                                 'error trapping
            'Create the SQL string
            sSQL = " SELECT "
            sSQL += "  [FML_BatchCardCompletion].[ID] "
            sSQL += ", [FML_BatchCardCompletion].[WarehouseID] "
            sSQL += ", [FML_BatchCardCompletion].[WorkCentreID] "
            sSQL += ", [FML_BatchCardCompletion].[ProductID] "
            sSQL += ", [FML_BatchCardCompletion].[UOMID] "
            sSQL += ", [FML_BatchCardCompletion].[EstimatedQty] "
            sSQL += ", [FML_BatchCardCompletion].[ActualQty] "
            sSQL += ", [FML_BatchCardCompletion].[BatchCardID] "
            sSQL += ", [FML_BatchCardCompletion].[ShiftID] "
            sSQL += ", [FML_BatchCardCompletion].[ProductCost] "
            sSQL += ", [FML_BatchCardCompletion].[CompletionDate] "
            sSQL += ", [FML_BatchCardCompletion].[IsReversed] "
            sSQL += ", [FML_BatchCardCompletion].[ReverseCompletionID] "
            sSQL += ", [FML_BatchCardCompletion].[UseByDate] "
            sSQL += ", [FML_BatchCardCompletion].[SerialBatch] "
            sSQL += ", [FML_BatchCardCompletion].[GradeID] "
            sSQL += ", [FML_BatchCardCompletion].[PackageNumberID] "
            sSQL += ", [FML_BatchCardCompletion].PackageDetailImportID "

            ' GetSQL_MLField yields an aliased expression over a base table and its _ML table; the
            ' matching _ML joins below are filtered to the current language.
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "P_UOM", "P_UOM_ML", "UOMCode")
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "WMS_Warehouse", "WMS_Warehouse_ML", "WarehouseCode")
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "WMS_Warehouse", "WMS_Warehouse_ML", "WarehouseDesc")
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "ProductDesc")
            sSQL += ", Shift.Code AS ShiftCode "
            sSQL += ", Shift.Name AS ShiftName "
            ' These aliases duplicate PackageNumberID, GradeID and ActualQty so the loaded object
            ' keeps the values as read next to the editable ones.
            sSQL += ", [FML_BatchCardCompletion].[PackageNumberID] AS [OrigPackageNumberID] "
            sSQL += ", [FML_BatchCardCompletion].[GradeID] AS [OrigGradeID]"
            ' Falls back from the translated grade code to the base grade code to an empty string,
            ' so GradeCode is never NULL.
            sSQL += ", ISNULL([P_GRADE_ML].[Code],ISNULL([P_GRADE].[Code],'')) AS [GradeCode] "
            sSQL += ", [WMS_PackageNumber].PackageNumber AS PackageNo "
            sSQL += ", [WMS_PackageNumber].Barcode AS PackageBarcode "
            ' UserChangedCompletionDate and LineChanged are constant zero placeholders; the loaded
            ' lines start unchanged and the flags are set in memory only.
            sSQL += ", 0 AS UserChangedCompletionDate "
            sSQL += ", Product.SpecificGravity "
            sSQL += ", Product.SOH_UOMID "
            ' BaseUOMConvQty is always returned as 0 by this query.
            sSQL += ", CAST (0 AS Decimal(18,6)) AS BaseUOMConvQty "
            ' SOHConvQty is 1 when the completion's unit is the product's stock-on-hand unit, e.g.
            ' UOMID 5 with SOH_UOMID 5 gives 1. Otherwise it is the ConversionQty of the
            ' ProdAltUOM row for that product and unit, and NULL when no such row exists.
            sSQL += ", CAST(CASE WHEN FML_BatchCardCompletion.[UOMID] = Product.SOH_UOMID THEN " & vbCrLf
            sSQL += "      1 " & vbCrLf
            sSQL += " ELSE "
            sSQL += "      ProdAltUOM.ConversionQty " & vbCrLf
            sSQL += " END AS Decimal(16,8)) AS SOHConvQty "
            sSQL += ", Product.TraceabilityID "
            sSQL += ", Product.NonSaleableItem"
            sSQL += ", [FML_BatchCardCompletion].[ActualQty] AS OrigActualQty"
            ' IsReversal is 1 for any negative ActualQty, e.g. -12 gives 1 while 0 and 12 give 0;
            ' it is derived from the sign alone, not from IsReversed.
            sSQL += ", CASE WHEN FML_BatchCardCompletion.ActualQty < 0 THEN "
            sSQL += "     1 "
            sSQL += "  ELSE "
            sSQL += "     0 "
            sSQL += "  END AS IsReversal "
            sSQL += ", 0 AS LineChanged "
            sSQL += " FROM [FML_BatchCardCompletion] "
            sSQL += " LEFT JOIN Product ON Product.ID = FML_BatchCardCompletion.ProductID "
            ' The language filter sits inside the ON clause, so a product with no translation
            ' still returns its completion row with the ML fields NULL.
            sSQL += " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            ' ProdAltUOM is matched on product, unit and PrincipalID -1 together, so only that
            ' principal's conversion can feed SOHConvQty.
            sSQL += " LEFT JOIN ProdAltUOM ON ProdAltUOM.UOMID = FML_BatchCardCompletion.UOMID "
            sSQL += " AND ProdAltUOM.ProductID = FML_BatchCardCompletion.ProductID "
            sSQL += " AND ProdAltUOM.PrincipalID = " & -1
            sSQL += " LEFT JOIN WMS_Warehouse ON WMS_Warehouse.ID = FML_BatchCardCompletion.WarehouseID "
            sSQL += " LEFT JOIN WMS_Warehouse_ML ON (WMS_Warehouse_ML.WMS_WarehouseID = WMS_Warehouse.ID "
            sSQL += " AND WMS_Warehouse_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"

            ' Param is joined twice under different aliases, once for the unit and once for the
            ' grade, each with its own language-filtered Param_ML join.
            sSQL += " LEFT JOIN Param AS P_UOM ON P_UOM.ID = FML_BatchCardCompletion.UOMID "
            sSQL += " LEFT JOIN Param_ML AS P_UOM_ML ON (P_UOM_ML.ParamID = P_UOM.ID AND P_UOM_ML.LanguageID =" & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            sSQL += " LEFT JOIN Shift ON Shift.ID = FML_BatchCardCompletion.ShiftID "
            sSQL += " LEFT JOIN Param AS P_GRADE ON P_GRADE.ID = FML_BatchCardCompletion.GradeID  "
            sSQL += " LEFT JOIN Param_ML AS P_GRADE_ML ON (P_GRADE_ML.ParamID = P_GRADE.ID AND P_GRADE_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            sSQL += " LEFT JOIN WMS_PackageNumber ON WMS_PackageNumber.ID = FML_BatchCardCompletion.PackageNumberID "


            ' Appended after the joins so callers can filter and sort on any joined table's
            ' columns.
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_FML_BatchCardCompletion = sSQL                               'update the return value
    End Function                                                            'create the SQL string

    ''' <summary>
    ''' Runs the shared SELECT with the given clause and loads only the first row returned; no match
    ''' or a query error gives a blank completion object.
    ''' </summary>
    Public Shared Function GetFML_BatchCardCompletion(sSearchClause As String, typConnection As clsConnectionVars) As cls_FML_BatchCardCompletion
        Dim truFML_BatchCardCompletion As New cls_FML_BatchCardCompletion    'create a new instance of the data dictionary object type
        Try                                                                 'error trapping
            Dim sSQL As String = ""                                         'create the local variable for the query string

            ' sSearchClause goes straight into the SQL, so it follows the same WHERE / ORDER BY
            ' rule as sCondition in GetSQL_FML_BatchCardCompletion.
            sSQL = GetSQL_FML_BatchCardCompletion(typConnection, sSearchClause)         'get the base SQL string

            'run the query
            truFML_BatchCardCompletion = Populate_FML_BatchCardCompletion(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception                                               'process the error in the usual way
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GetFML_BatchCardCompletion = truFML_BatchCardCompletion
    End Function

    ''' <summary>
    ''' Returns the raw dataset of one batch card's completions in CompletionDate order;
    ''' PopulateCompletions turns it into objects. Passing a numeric ID selects this overload, a
    ''' string condition selects the list overload below.
    ''' </summary>
    Public Shared Function GetBatchCardCompletions(lBatchCardID As Long, typConnection As clsConnectionVars) As DataSet   'Create the return value
        Dim dtsReturn As New DataSet
        Try                                                                         'Error trapping
            Dim sSQL As String = ""                                                 'Create the local variable for the query string
            Dim sSortOrder = ""
            Dim hshSearchFields As New Hashtable

            ' sSortOrder holds the whole trailing clause, WHERE filter first and ORDER BY after
            ' it, since both are appended after the SELECT's joins.
            sSortOrder = "WHERE BatchCardID = " & lBatchCardID

            sSortOrder += " ORDER BY CompletionDate "

            sSQL = GetSQL_FML_BatchCardCompletion(typConnection, sSortOrder)

            dtsReturn = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim eres As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsReturn)
            ' On a query error the dataset is returned as received, after reporting, without the
            ' SetDefault pass below.
            If eres = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return dtsReturn
            End If

            ' gcmlFunction.SetDefault with an empty string is applied only to a dataset fetched
            ' without error.
            gcmlFunction.SetDefault(dtsReturn, "")
        Catch ex As Exception                                                   'Process the error in the usual way
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetBatchCardCompletions = dtsReturn                                          'Populate the return value
    End Function

    ''' <summary>
    ''' Returns one completion object per row matching sCondition, in the order the condition's
    ''' ORDER BY gives; a query error or exception yields the list built so far, empty on an error
    ''' result.
    ''' </summary>
    Public Shared Function GetBatchCardCompletions(ByVal sCondition As String, typConnection As clsConnectionVars) As List(Of cls_FML_BatchCardCompletion)
        Dim lstCompletions As New List(Of cls_FML_BatchCardCompletion)
        Try
            'define the local variable
            Dim sSQL As String = ""                                         'define the SQL string
            Dim dtsDataset As DataSet
            Dim i As Integer
            Dim eResult As DBConnector.TrueFalseErrorType

            'get the SQL string
            sSQL = GetSQL_FML_BatchCardCompletion(typConnection, sCondition)        'get the SQL string

            'run the query
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)    'run the query
            ' An Error result is reported and skipped to EarlyExit; an empty result needs no
            ' branch because the row loop then runs zero times.
            eResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eResult = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                GoTo EarlyExit
            End If
            ' Each row is loaded through Populate_FML_BatchCardCompletion with its own index, so a
            ' failure on one row is reported there and the loop moves on.
            For i = 0 To dtsDataset.Tables(0).Rows.Count - 1        'Cycle through the result set
                'statement to process each row from the result set
                lstCompletions.Add(Populate_FML_BatchCardCompletion(dtsDataset, typConnection, i))
            Next
        Catch ex As Exception                                           'process the error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
EarlyExit:
        GetBatchCardCompletions = lstCompletions
    End Function

    ''' <summary>
    ''' Totals a batch card's completions per work centre, shift reporting date, shift start and
    ''' shift, converting each quantity to the product's unit via dbo.ConvertToProductUOM. The total
    ''' planned quantity from FML_BatchCardPlan is added to every row as PlannedQty.
    ''' </summary>
    Public Shared Function GetBatchCardCompletionsByShift(lBatchCardID As Long, bIgnoreReversals As Boolean, bMinusOtherCompletionsWithSamePlanDetails As Boolean, typConnection As clsConnectionVars) As DataSet   'Create the return value
        Dim dtsReturn As New DataSet
        Try                                                                         'Error trapping
            Dim sSQL As String = ""
            Dim hshSearchFields As New Hashtable
            sSQL = " SELECT "
            ' With the flag set, ActualQty is each group's completed total minus the card's whole
            ' planned total. For example, planned 100 with two groups completing 60 and 50 gives
            ' ActualQty -40 and -50, while CompletedQty stays 60 and 50.
            If bMinusOtherCompletionsWithSamePlanDetails Then
                sSQL += " ISNULL(SUM(dbo.ConvertToProductUOM(BCC.ProductID, BCC.UOMID, BCC.ActualQty)),0) - "
                sSQL += "   ISNULL((SELECT SUM([Quantity]) FROM FML_BatchCardPlan WHERE BatchCardID = " + CStr(lBatchCardID) + "),0) AS [ActualQty] "
            Else
                sSQL += " ISNULL(SUM(dbo.ConvertToProductUOM(BCC.ProductID, BCC.UOMID, BCC.ActualQty)),0) AS [ActualQty] "
            End If
            ' CompletedQty is always the plain converted total, so callers keep the unadjusted
            ' figure whichever way ActualQty is computed.
            sSQL += ", ISNULL(SUM(dbo.ConvertToProductUOM(BCC.ProductID, BCC.UOMID, BCC.ActualQty)),0) AS [CompletedQty] "
            sSQL += ", BCC.ShiftID "
            sSQL += ", BCC.WorkCentreID "
            sSQL += ", REPDATE.ShiftReportingDate "
            ' Because ShiftStartDateTime is also in the GROUP BY, MinShiftStartDate and
            ' MaxShiftStartDate hold the same value within each row.
            sSQL += ", MIN(REPDATE.ShiftStartDateTime) AS [MinShiftStartDate] "
            sSQL += ", MAX(REPDATE.ShiftStartDateTime) AS [MaxShiftStartDate] "
            sSQL += ", ISNULL((SELECT SUM([Quantity]) FROM FML_BatchCardPlan WHERE BatchCardID = " + CStr(lBatchCardID) + "),0) AS [PlannedQty] "
            sSQL += " FROM [FML_BatchCardCompletion] BCC "
            ' CROSS APPLY keeps only completions for which GetCompletionShiftDetails returns a row
            ' for their date and shift, so those with no shift detail are left out of every total.
            sSQL += " CROSS APPLY dbo.GetCompletionShiftDetails(BCC.CompletionDate, BCC.ShiftID ) REPDATE "
            sSQL += " WHERE BCC.BatchCardID = " & lBatchCardID
            ' Ignoring reversals keeps only positive quantities on lines that are neither reversed
            ' nor reversing another line.
            If bIgnoreReversals Then
                sSQL += " AND BCC.ActualQty>0 AND BCC.ReverseCompletionID = 0 AND BCC.IsReversed = 0 "
            End If
            ' Groups are ordered by work centre, then shift start, then shift.
            sSQL += " GROUP BY BCC.WorkCentreID, REPDATE.ShiftReportingDate, REPDATE.ShiftStartDateTime, BCC.ShiftID "
            sSQL += " ORDER BY BCC.WorkCentreID, REPDATE.ShiftStartDateTime, BCC.ShiftID "

            dtsReturn = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim eres As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsReturn)
            If eres = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return dtsReturn
            End If

            gcmlFunction.SetDefault(dtsReturn, "")
        Catch ex As Exception                                                   'Process the error in the usual way
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetBatchCardCompletionsByShift = dtsReturn                                          'Populate the return value
    End Function

    ''' <summary>
    ''' Writes each completion line of the card, then its complete parts, then the on-order or
    ''' completed quantity totals, stopping with False at the first failing step. The card's ID must
    ''' already be set, because it is copied into every line before the SQL is built.
    ''' </summary>
    Public Shared Function SaveBatchCardCompletions(typBatchCard As cls_FML_BatchCard, typConnection As clsConnectionVars) As Boolean
        Dim bCompletionsSaved As Boolean = True
        Try
            'Declare variables
            Dim sSQL As String = "", i As Integer
            'See if the batch card is a forecast
            Dim bForecast As Boolean = (typBatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection, ManageParameters.ReturnTypes.ID))

            ' A card counts as forecast when its status is either Forecast or ForecastProposed;
            ' this decides which on-order column GetSQL_UpdateOnOrderQty adjusts.
            If bForecast = False Then bForecast = (typBatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.ForecastProposed, typConnection, ManageParameters.ReturnTypes.ID))

            ' A card with no lines gets a zero-length array so the loop below runs zero times
            ' while the totals are still refreshed.
            If typBatchCard.CompletionLines Is Nothing Then
                ReDim typBatchCard.CompletionLines(-1)
            End If

            ' Each line is stamped with the card's ID first, so lines added to a card saved only
            ' moments earlier point at it.
            For i = 0 To typBatchCard.CompletionLines.Length - 1
                ' update the batchcardID
                typBatchCard.CompletionLines(i).BatchCardID = typBatchCard.ID
                With typBatchCard.CompletionLines(i)
                    ' A deleted line is removed by ID; it is checked before ID, so a deleted line
                    ' is never updated or inserted.
                    If ._IsDeleted = True Then
                        'Get the statement to delete completions
                        sSQL = GetSQL_Delete_FML_BatchCardCompletion(.ID, typConnection)
                        'run the statement
                        bCompletionsSaved = typConnection.dbcConnector.ExecTransaction((sSQL))
                    ' A positive ID marks a stored line; it is rewritten only when flagged changed
                    ' or when ActualQty differs from the value read at load, e.g. 40 loaded and
                    ' now 45.
                    ElseIf .ID > 0 Then
                        'UPDATE
                        'Completion has not been deleted, if actual has changed or line changed then try process it
                        If ._LineChanged = YesNoType.Yes Or .ActualQty <> ._OrigActualQty Then
                            'changed line, try update it, otherwise skip it
                            'get the statement to update the completion
                            sSQL = GetSQL_Update_FML_BatchCardCompletion(typBatchCard.CompletionLines(i), typConnection)
                            'run the statement
                            bCompletionsSaved = typConnection.dbcConnector.ExecTransaction((sSQL))
                        Else
                            ' An unchanged stored line counts as saved, so its complete parts are
                            ' still saved below.
                            bCompletionsSaved = True 'nothing done so far
                        End If
                    Else
                        'INSERT
                        'get the statement to save the completion
                        sSQL = GetSQL_Insert_FML_BatchCardCompletion(typBatchCard.CompletionLines(i), typConnection)
                        'run the statement
                        bCompletionsSaved = typConnection.dbcConnector.ExecTransaction((sSQL))


                        'get the new completion line ID
                        If bCompletionsSaved = True Then .ID = typConnection.dbcConnector.Identity

                    End If
                End With

                'Save used batches
                If bCompletionsSaved = True Then
                    ' Runs after the insert so the line passed in already carries the identity
                    ' just read back; complete parts are saved even for deleted or unchanged
                    ' lines.
                    bCompletionsSaved = clsBatchCardCompletePart.SaveCompleteParts(typBatchCard, typBatchCard.CompletionLines(i), typConnection)
                End If

                'Exit if error
                If bCompletionsSaved = False Then Return False
            Next
            'On order qty only updated if completion is not in progress
            If bCompletionsSaved = True And Not typBatchCard._IsCompletion Then
                ' On-order totals are skipped while the card is mid-completion. For single-product
                ' cards they are recomputed from the rows just written, which is why this follows
                ' the line loop.
                If typBatchCard.MultipleProdFlag = YesNoType.No Then
                    sSQL = GetSQL_UpdateOnOrderQty(typBatchCard.ID, bForecast, typConnection)
                    bCompletionsSaved = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If

            'Update completed qty for multiple prod flag
            If bCompletionsSaved = True And typBatchCard.MultipleProdFlag = YesNoType.Yes Then
                ' Multiple-product cards always refresh completed quantities; the on-order SQL is
                ' appended to the same string so both run in one ExecTransaction call.
                sSQL = clsBatchCardProduct.GetSQL_UpdateCompletedQty(typBatchCard.ID, typConnection)
                'On order qty only updated if completion is not in progress
                If bCompletionsSaved = True And typBatchCard._IsCompletion = False Then
                    sSQL += clsBatchCardProduct.GetSQL_UpdateOnOrderQty(typBatchCard.ID, bForecast, typConnection)
                End If

                bCompletionsSaved = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception returns False straight away, so statements already run for earlier
            ' lines stay as ExecTransaction left them.
            Return False
        End Try

        Return bCompletionsSaved
    End Function

    ''' <summary>
    ''' Builds the statement that takes a batch card's outstanding quantity back off WMS_ProdWH. It
    ''' uses the same grouping and filters as GetSQL_UpdateOnOrderQty but subtracts, and
    ''' bWasForecast picks the forecast or the manufacturing column.
    ''' </summary>
    Public Shared Function GetSQL_RollbackCompletions(ByVal lBatchCardID As Long, ByVal bWasForecast As Boolean, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = "UPDATE WMS_ProdWH "
            If bWasForecast Then
                sSQL += " SET FcstMfgOnOrderQty = FcstMfgOnOrderQty - CompLines.EstimatedQty "
            Else
                sSQL += " SET MFGOnOrderQty = MFGOnOrderQty - CompLines.EstimatedQty "
            End If

            sSQL += " FROM WMS_ProdWH "
            sSQL += " INNER JOIN ( "
            ' Outstanding quantity per product and warehouse is the sum of EstimatedQty minus
            ' ActualQty over lines with a positive estimate; e.g. 100 less 30 plus 50 less 0 gives
            ' 120.
            sSQL += "   SELECT SUM(EstimatedQty - ActualQty) AS EstimatedQty "
            sSQL += "   , ProductID "
            sSQL += "   , WarehouseID "
            sSQL += " FROM FML_BatchCardCompletion "
            sSQL += " WHERE BatchCardID = " & CStr(lBatchCardID)
            sSQL += " AND FML_BatchCardCompletion.EstimatedQty > 0 "
            sSQL += " GROUP BY FML_BatchCardCompletion.ProductID, FML_BatchCardCompletion.WarehouseID "
            sSQL += " ) AS CompLines ON CompLines.ProductID = WMS_ProdWH.ProductID AND CompLines.WarehouseID = WMS_ProdWH.WarehouseID "
            sSQL += " AND WMS_ProdWH.PrincipalID = " & -1
            ' Groups whose completions meet or exceed the estimate give zero or less and are left
            ' out, so the on-order figure is never raised by this rollback.
            sSQL += " WHERE CompLines.EstimatedQty > 0 "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the statement that adds a batch card's outstanding quantity to WMS_ProdWH, on the
    ''' forecast column when bIsForecast is set, otherwise on MFGOnOrderQty. Only the warehouse row
    ''' with PrincipalID -1 is touched.
    ''' </summary>
    Public Shared Function GetSQL_UpdateOnOrderQty(ByVal lBatchCardID As Long, bIsForecast As Boolean, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = "UPDATE WMS_ProdWH "
            If bIsForecast Then
                sSQL += " SET FcstMfgOnOrderQty = FcstMfgOnOrderQty + CompLines.EstimatedQty "
            Else
                sSQL += " SET MFGOnOrderQty = MFGOnOrderQty + CompLines.EstimatedQty "
            End If

            sSQL += " FROM WMS_ProdWH "
            sSQL += " INNER JOIN ( "
            ' For example, lines for one product and warehouse estimated at 100 and 50 with 30 and
            ' 0 completed give 120 to add.
            sSQL += "   SELECT SUM(EstimatedQty) - SUM(ActualQty) AS EstimatedQty "
            sSQL += "   , ProductID "
            sSQL += "   , WarehouseID "
            sSQL += " FROM FML_BatchCardCompletion "
            sSQL += " WHERE BatchCardID = " & CStr(lBatchCardID)
            sSQL += " AND FML_BatchCardCompletion.EstimatedQty > 0 "
            sSQL += " GROUP BY FML_BatchCardCompletion.ProductID, FML_BatchCardCompletion.WarehouseID "
            sSQL += " ) AS CompLines ON CompLines.ProductID = WMS_ProdWH.ProductID AND CompLines.WarehouseID = WMS_ProdWH.WarehouseID "
            sSQL += " AND WMS_ProdWH.PrincipalID = " & -1
            ' Only positive outstanding totals are added, so an over-completed product leaves its
            ' on-order quantity unchanged.
            sSQL += " WHERE CompLines.EstimatedQty > 0 "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Rescales the FML_BatchCardCompletePart quantities of each used batch so they add up to its
    ''' UsedQty, keeping each completion's proportion. Each insert, update or delete is its own
    ''' ExecTransaction call, and the first failure returns False. Rows are read into one DataView
    ''' that the loop edits in memory and writes back row by row.
    ''' </summary>
    Public Shared Function ReAllocateBatches(typBatchCard As cls_FML_BatchCard, bMultipleProd As Boolean, typConnection As clsConnectionVars, Optional lBatchCardPartsUsedID As Long = -1) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dtsBatchParts As DataSet
            Dim dtvCompleteParts As DataView
            Dim drwCompletePart As DataRowView
            Dim dblCompletionQty As Decimal, dblPartCompletionQty As Decimal, dblQtyMultiplier As Decimal
            Dim i As Integer, j As Integer
            Dim dicPartsTotalled As New Dictionary(Of Long, Decimal), dblNewPartQty As Decimal

            ' Only used batches with a product and a positive UsedQty are reallocated, in ID
            ' order; that order matters because each part writes its new quantities into the
            ' shared table that later parts read.
            sSQL = "SELECT ID, ProductID, SerialBatch, UseByDate, MfgDate, GradeID, MixName, UsedQty, IssueNo FROM FML_BatchCardPartsUsed "
            sSQL += " WHERE BatchCardID = " & typBatchCard.ID
            ' A positive lBatchCardPartsUsedID narrows the work to that one used batch; the
            ' default -1 means every used batch of the card.
            If lBatchCardPartsUsedID > 0 Then
                sSQL += " AND FML_BatchCardPartsUsed.ID = " & lBatchCardPartsUsedID
            End If
            sSQL += " AND ProductID > 0 AND UsedQty > 0 ORDER BY ID"
            dtsBatchParts = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBatchParts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                ' Having no qualifying used batches is treated as failure, after a message keyed
                ' clsBatchCardCompletion_1 is shown through MLMsg_Handler.
                Case TrueFalseErrorType.True
                    typConnection.chlHandler.MLMsg_Handler("clsBatchCardCompletion_1", vbExclamation)
                    Return False
            End Select

            ' Every complete part of the card is loaded with its completion's ActualQty as
            ' CompletionQty and its completion ID, giving GetCompletionQtyForPartUsed the columns
            ' it reads.
            sSQL = "SELECT FML_BatchCardCompletePart.* "
            sSQL += ", FML_BatchCardCompletion.ActualQty AS CompletionQty, FML_BatchCardCompletion.ID AS CompletionID "
            sSQL += " FROM FML_BatchCardCompletePart "
            sSQL += " INNER JOIN FML_BatchCardCompletion ON FML_BatchCardCompletion.ID = FML_BatchCardCompletePart.BatchCompletionID "
            sSQL += " WHERE FML_BatchCardCompletion.BatchCardID = " & typBatchCard.ID
            dtvCompleteParts = typConnection.dbcConnector.GetDataView(sSQL)

            ' GetDataView signals failure with Nothing or a view without a table rather than
            ' through DatasetIsEmpty.
            If dtvCompleteParts Is Nothing OrElse dtvCompleteParts.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            'If we want to add negatives/missing then only add if lBatchCardPartsUsedID < 1 meaning reallocate everything
            If lBatchCardPartsUsedID < 1 Then
                'Add any missing products with negative qtys from the batch card
                If AddCompletionsMissingProducts(typBatchCard, dtvCompleteParts, typConnection) Then

                Else
                    Return False
                End If
            End If


            ' dicPartsTotalled and dblCompletionQty are reset per used batch because they total
            ' only the rows of the current BatchCardPartsUsedID.
            For i = 0 To dtsBatchParts.Tables(0).Rows.Count - 1
                dicPartsTotalled.Clear()
                dblCompletionQty = 0
                ' The filter keeps this used batch's complete parts, including any ID 0 rows added
                ' in memory by AddCompletionsMissingProducts.
                dtvCompleteParts.RowFilter = "BatchCardPartsUsedID = " & dtsBatchParts.Tables(0).Rows(i)("ID")
                If dtvCompleteParts.Count = 0 Then
                    ' A used batch with no complete parts at all is booked entirely to one
                    ' completion, the latest positive non-reversed one.
                    If AddPartToCompletionParts(typBatchCard.ID, dtsBatchParts, i, typConnection) Then

                    Else
                        Return False
                    End If
                Else
                    ' Each row's share is the completion quantity split by this part's Quantity
                    ' against all parts of the same product and mix on that completion; the shares
                    ' add up to dblCompletionQty.
                    For j = 0 To dtvCompleteParts.Count - 1
                        drwCompletePart = dtvCompleteParts.Item(j)

                        ' GetCompletionQtyForPartUsed opens its own DataView over the same table,
                        ' so the RowFilter on dtvCompleteParts and the index j stay valid.
                        dblPartCompletionQty = GetCompletionQtyForPartUsed(dtsBatchParts, i, drwCompletePart("CompletionID"), dtvCompleteParts, typConnection)
                        dblCompletionQty += dblPartCompletionQty

                        ' A second row for the same completion is deleted from the database and
                        ' its share folded into the first row's total, leaving one row per
                        ' completion.
                        If dicPartsTotalled.ContainsKey(drwCompletePart("CompletionID")) Then
                            sSQL = "DELETE FROM FML_BatchCardCompletePart WHERE ID = " & drwCompletePart("ID")
                            If typConnection.dbcConnector.ExecTransaction(sSQL) = True Then
                                dicPartsTotalled(drwCompletePart("CompletionID")) += dblPartCompletionQty
                            Else
                                Return False
                            End If
                        Else
                            dicPartsTotalled.Add(drwCompletePart("CompletionID"), dblPartCompletionQty)
                        End If
                    Next

                    ' With a zero or negative total, no multiplier can be formed and this used
                    ' batch is left untouched.
                    If dblCompletionQty > 0 Then
                        ' For example, UsedQty 45 over shares 10 and 20 gives 45 / 30 = 1.5, so
                        ' the two completions get 15 and 30.
                        dblQtyMultiplier = dtsBatchParts.Tables(0).Rows(i)("UsedQty") / dblCompletionQty

                        For j = 0 To dtvCompleteParts.Count - 1
                            drwCompletePart = dtvCompleteParts.Item(j)
                            ' The new quantity uses the per-completion total, so folded duplicates
                            ' are included in the surviving row's figure.
                            dblNewPartQty = dicPartsTotalled(drwCompletePart("CompletionID")) * dblQtyMultiplier

                            ' Writing Quantity into the view changes the table that later used
                            ' batches read their shares from; the filter on BatchCardPartsUsedID
                            ' keeps this row in place.
                            dtvCompleteParts(j)("Quantity") = gcmlFunction.RoundNumber(dblNewPartQty, 6)

                            ' ID 0 marks a row created in memory by AddCompletionsMissingProducts,
                            ' which is inserted here for the first time; stored rows only get
                            ' their Quantity updated.
                            If dtvCompleteParts(j)("ID") = 0 Then
                                sSQL = clsBatchCardCompletePart.GetSQL_Insert_FML_BatchCardCompletePart(clsBatchCardCompletePart.Populate_FML_BatchCardCompletePart(dtvCompleteParts, typConnection, j), typConnection)
                            Else
                                sSQL = "UPDATE FML_BatchCardCompletePart SET Quantity = " & gcmlFunction.RoundNumber(dblNewPartQty, 6) & " WHERE ID = " & drwCompletePart("ID")
                            End If

                            If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                                Return False
                            End If

                        Next
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs ReAllocateBatches once for each entry of CompletionPartsUsed flagged _ReOrgBatchUse,
    ''' passing its ID so the missing-product step is skipped. It stops at the first failure and
    ''' returns True when nothing is flagged.
    ''' </summary>
    Public Shared Function ReAllocateUsedBatches(typBatchCard As cls_FML_BatchCard, typConnection As clsConnectionVars) As Boolean
        Try
            Dim bResult As Boolean = True, i As Integer

            For i = 0 To typBatchCard.CompletionPartsUsed.Count - 1
                If typBatchCard.CompletionPartsUsed.Item(i)._ReOrgBatchUse = True Then
                    bResult = ReAllocateBatches(typBatchCard, typBatchCard.MultipleProdFlag = YesNoType.Yes, typConnection, typBatchCard.CompletionPartsUsed.Item(i).ID)
                    If bResult = False Then Exit For
                End If
            Next

            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds each pair of batch card line and completion that has no complete-part row for the
    ''' line's product and mix. Where the expanded parts list contains that product and mix, it adds
    ''' an in-memory row to dtvCompleteParts' table, copied from the last existing complete part for
    ''' it. Nothing is written to the database here; ReAllocateBatches inserts the new rows because
    ''' their ID is 0.
    ''' </summary>
    Private Shared Function AddCompletionsMissingProducts(ByVal typBatchCard As cls_FML_BatchCard, dtvCompleteParts As DataView, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = "", drwPart As DataRowView
            Dim dtsResult As DataSet
            Dim dicFinProductParts As New Dictionary(Of Long, DataView) 'Parts for each find prod based in mix
            Dim dtvCurrentParts As DataView
            Dim typCurrentProdAltUOM As New cls_ProdAltUOM
            Dim dtvWastage As DataView = Nothing
            typCurrentProdAltUOM.ConversionQty = 1

            ' Joining every line of the card to every completion of the card, then keeping pairs
            ' with no matching complete part, gives exactly the missing line–completion
            ' combinations.
            sSQL = "SELECT FML_BatchCardLine.ProductID, FML_BatchCardLine.MixName, FML_BatchCardCompletion.ID AS CompletionID, FML_BatchCardCompletion.ActualQty" & vbCrLf
            sSQL += ", FML_BatchCardCompletion.ProductID AS FinProductID "
            sSQL += "FROM FML_BatchCardLine " & vbCrLf
            sSQL += "LEFT JOIN FML_BatchCardCompletion ON FML_BatchCardCompletion.BatchCardID = " & typBatchCard.ID & vbCrLf
            sSQL += "LEFT JOIN FML_BatchCardCompletePart ON FML_BatchCardLine.ProductID = FML_BatchCardCompletePart.ProductID " & vbCrLf
            sSQL += "AND FML_BatchCardLine.MixName = FML_BatchCardCompletePart.MixName AND FML_BatchCardCompletePart.BatchCompletionID " & vbCrLf
            sSQL += "IN(SELECT ID FROM FML_BatchCardCompletion WHERE BatchCardID = " & typBatchCard.ID
            sSQL += ") AND FML_BatchCardCompletion.ID = FML_BatchCardCompletePart.BatchCompletionID  " & vbCrLf
            ' FML_BatchCardCompletePart.ID IS NULL is what keeps only unmatched pairs after the
            ' LEFT JOIN.
            sSQL += "WHERE FML_BatchCardLine.BatchCardID = " & typBatchCard.ID & "AND FML_BatchCardCompletePart.ID IS NULL " & vbCrLf
            dtsResult = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    'No missing products/mixes
                    Return True
            End Select

            For j As Integer = 0 To dtsResult.Tables(0).Rows.Count - 1
                With dtsResult.Tables(0).Rows(j)
                    ' The expanded parts list is built once per finished product and cached in
                    ' dicFinProductParts; the wastage lines for the formula are loaded on first
                    ' use and shared.
                    If dicFinProductParts.ContainsKey(.Item("FinProductID")) = False Then
                        dtvCurrentParts = clsBatchCardLine.InitialisePartsDataview(typConnection)
                        If dtvWastage Is Nothing Then dtvWastage = clsFML_Wastage.GetFML_WastageLinesForFormula(typBatchCard.FormulaID, typConnection)
                        ' Expands the card's formula with conversion quantity 1 and quantity 1;
                        ' only which products and mixes it contains is used below, not their
                        ' amounts.
                        clsBatchCard.GetProductPartsList(typBatchCard, typCurrentProdAltUOM, dtvCurrentParts, 1, dtvWastage, typConnection, False, False)
                        dicFinProductParts.Add(.Item("FinProductID"), dtvCurrentParts)
                    End If

                    dtvCurrentParts = dicFinProductParts(.Item("FinProductID"))
                    ' A product and mix missing from the expanded list is skipped, so no row is
                    ' created for a part the formula no longer yields.
                    dtvCurrentParts.RowFilter = "ProductID = " & .Item("ProductID") & " AND MixName = " & typConnection.dbcConnector.Str2RowFilter(.Item("MixName").ToString)
                    If dtvCurrentParts.Count > 0 Then
                        dtvCompleteParts.RowFilter = "ProductID = " & .Item("ProductID") & " AND MixName = " & typConnection.dbcConnector.Str2RowFilter(.Item("MixName").ToString)
                        If dtvCompleteParts.Count > 0 Then
                            ' The last row of the same product and mix supplies the batch details
                            ' and BatchCardPartsUsedID, so the new row falls under that used batch
                            ' in ReAllocateBatches.
                            drwPart = dtvCompleteParts.Item(dtvCompleteParts.Count - 1)
                            Dim drwCompletionPart As DataRow = dtvCompleteParts.Table.NewRow
                            ' ID 0 is the marker ReAllocateBatches uses to choose an INSERT over
                            ' an UPDATE.
                            drwCompletionPart("ID") = 0
                            drwCompletionPart("BatchCardID") = typBatchCard.ID

                            drwCompletionPart("BatchCardPartsUsedID") = drwPart("BatchCardPartsUsedID")
                            drwCompletionPart("BatchCompletionID") = dtsResult.Tables(0).Rows(j).Item("CompletionID")
                            drwCompletionPart("CompletionID") = dtsResult.Tables(0).Rows(j).Item("CompletionID")
                            drwCompletionPart("Quantity") = 1 'Only use the part once negated
                            ' CompletionQty takes the missing completion's ActualQty so share
                            ' calculations treat the new row like a loaded one.
                            drwCompletionPart("CompletionQty") = dtsResult.Tables(0).Rows(j).Item("ActualQty")
                            drwCompletionPart("ProductID") = drwPart("ProductID")
                            drwCompletionPart("MixName") = drwPart("MixName")
                            drwCompletionPart("GradeID") = drwPart("GradeID")
                            drwCompletionPart("UseByDate") = drwPart("UseByDate")
                            drwCompletionPart("MfgDate") = drwPart("MfgDate")
                            drwCompletionPart("SerialBatch") = drwPart("SerialBatch")
                            drwCompletionPart("IssueNo") = drwPart("IssueNo")
                            ' The new row goes into the view's underlying table, where later
                            ' RowFilter changes in ReAllocateBatches still see it.
                            dtvCompleteParts.Table.Rows.Add(drwCompletionPart)
                            drwPart = Nothing
                        Else
                            'Cant add no parts exist
                        End If
                    Else
                        'No parts for completion; lost batch then
                    End If
                End With
            Next

            ' AcceptChanges marks the added rows unchanged in the DataTable only; the RowFilter is
            ' left on the last product and mix, and ReAllocateBatches sets its own filter before
            ' each use.
            dtvCompleteParts.Table.AcceptChanges()
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the part of a completion's quantity that belongs to one used batch: its Quantity
    ''' over the total Quantity of all parts with the same product and mix on that completion, times
    ''' the completion quantity, rounded to 6 places. Example: completion 200 with parts of Quantity
    ''' 3 and 1 gives the first 150.
    ''' </summary>
    Public Shared Function GetCompletionQtyForPartUsed(typPartUsed As cls_FML_BatchCardPartsUsed, lCompletionID As Long, dtvCompleteParts As DataView, typConnection As clsConnectionVars, Optional bUseSOHQty As Boolean = False) As Decimal
        Try
            Dim sRowFilter As String = ""
            Dim dblCompletionQty As Decimal, dblTotalCompletionQty As Decimal, dblTotalParts As Decimal, dblPartCompletionQty As Decimal

            ' A fresh view over the same table keeps the caller's RowFilter and its row positions
            ' unchanged.
            dtvCompleteParts = New DataView(dtvCompleteParts.Table)
            With typPartUsed
                ' Matching is by product, mix name and completion, so parts of other products or
                ' mixes on the same completion do not dilute the share.
                sRowFilter = "ProductID = " & .ProductID & " AND MixName = " & typConnection.dbcConnector.Str2RowFilter(.MixName)
                sRowFilter += " AND BatchCompletionID = " & lCompletionID
                dtvCompleteParts.RowFilter = sRowFilter
                For i As Integer = 0 To dtvCompleteParts.Count - 1
                    ' The completion quantity is taken from the first matching row only, since all
                    ' rows for one completion carry the same CompletionQty.
                    If i = 0 Then
                        ' With bUseSOHQty the quantity is scaled by the row's ConversionQty, so
                        ' that column must exist in the table; the DataSet overload always passes
                        ' False.
                        If bUseSOHQty = True Then
                            dblCompletionQty = dtvCompleteParts.Item(0)("CompletionQty") * gcmlFunction.GetValue(dtvCompleteParts.Item(0)("ConversionQty").ToString, 6)
                        Else
                            dblCompletionQty = dtvCompleteParts.Item(0)("CompletionQty")
                        End If
                    End If

                    ' Null quantities are ignored both in the total and as this part's own
                    ' quantity.
                    If IsDBNull(dtvCompleteParts.Item(i)("Quantity")) = False Then
                        dblTotalParts += dtvCompleteParts.Item(i)("Quantity")

                        ' When several rows belong to this used batch, the last one read supplies
                        ' dblPartCompletionQty.
                        If dtvCompleteParts.Item(i)("BatchCardPartsUsedID") = typPartUsed.ID Then
                            dblPartCompletionQty = dtvCompleteParts.Item(i)("Quantity")
                        End If
                    End If
                Next
            End With

            ' No matching rows, or all with zero or null quantity, give 0 rather than dividing by
            ' zero.
            If dblTotalParts = 0 Then
                GetCompletionQtyForPartUsed = 0
            Else
                ' On an exception nothing is assigned, so the Decimal function returns 0.
                GetCompletionQtyForPartUsed = gcmlFunction.RoundNumber((dblPartCompletionQty / dblTotalParts) * dblCompletionQty, 6)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Wraps row iRow of the used-batch dataset in a cls_FML_BatchCardPartsUsed holding its
    ''' product, mix and ID, and delegates with stock-on-hand scaling off. A null MixName makes the
    ''' assignment throw and the method return 0.
    ''' </summary>
    Public Shared Function GetCompletionQtyForPartUsed(dtsBatchParts As DataSet, iRow As Integer, lCompletionID As Long, dtvCompleteParts As DataView, typConnection As clsConnectionVars) As Decimal
        Try
            Dim typBatchParts As New cls_FML_BatchCardPartsUsed
            With dtsBatchParts.Tables(0).Rows(iRow)
                typBatchParts.ProductID = .Item("ProductID")
                typBatchParts.MixName = .Item("MixName")
                typBatchParts.ID = .Item("ID")

                GetCompletionQtyForPartUsed = GetCompletionQtyForPartUsed(typBatchParts, lCompletionID, dtvCompleteParts, typConnection, False)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Books one used batch's whole UsedQty to a single completion by inserting a new
    ''' FML_BatchCardCompletePart row. Returns the result of that insert, or False when no
    ''' completion qualifies.
    ''' </summary>
    Private Shared Function AddPartToCompletionParts(lBatchCardID As Long, dtsBatchParts As DataSet, iRow As Integer, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = "", dtsResult As DataSet
            Dim typPartToCompletionPart As New cls_FML_BatchCardCompletePart
            Dim lCompletionID As Long

            'Get First Completion ID
            sSQL = "SELECT TOP 1 ID FROM FML_BatchCardCompletion WHERE (BatchCardID = " & lBatchCardID & ") AND (ActualQty > 0) AND (IsReversed = 0) ORDER BY ID DESC"
            ' The qualifying completion is the one with the highest ID among those with a positive
            ' quantity that are not reversed.
            dtsResult = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    ' With no qualifying completion, the user is shown a fixed message and nothing
                    ' is inserted.
                    MessageBox.Show("Unable to find completion line for current batch card, please contact Contoso support.")
                    Return False
                Case TrueFalseErrorType.False
                    lCompletionID = dtsResult.Tables(0).Rows(0)("ID")
            End Select

            ' Batch details are copied from the used-batch row read by ReAllocateBatches, so that
            ' query must keep selecting GradeID, IssueNo, MfgDate, UseByDate, MixName and
            ' SerialBatch.
            With dtsBatchParts.Tables(0).Rows(iRow)
                typPartToCompletionPart.BatchCompletionID = lCompletionID
                typPartToCompletionPart.BatchCardID = lBatchCardID
                typPartToCompletionPart.BatchCardPartsUsedID = .Item("ID")
                typPartToCompletionPart.GradeID = .Item("GradeID")
                typPartToCompletionPart.IssueNo = .Item("IssueNo")
                ' Null dates leave the part's default values in place instead of throwing.
                If IsDBNull(.Item("MfgDate")) = False Then typPartToCompletionPart.MfgDate = .Item("MfgDate")
                If IsDBNull(.Item("UseByDate")) = False Then typPartToCompletionPart.UseByDate = .Item("UseByDate")
                typPartToCompletionPart.MixName = .Item("MixName").ToString
                typPartToCompletionPart.ProductID = .Item("ProductID")
                ' The whole used quantity goes to this one completion; later reallocation runs
                ' scale it like any other row.
                typPartToCompletionPart.Quantity = .Item("UsedQty")
                typPartToCompletionPart.SerialBatch = .Item("SerialBatch").ToString
            End With

            sSQL = clsBatchCardCompletePart.GetSQL_Insert_FML_BatchCardCompletePart(typPartToCompletionPart, typConnection)
            Return typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Key for one shift at one work centre on one day, used to collect each shift only once before
    ''' time cards are reconciled.
    ''' </summary>
    Public Class WCShift
        Implements IEquatable(Of WCShift)

        Public dtDateShiftStart As Date
        Public lWorkCentreID As Long
        Public lShiftID As Long


        ''' <summary>
        ''' Two keys are equal when their shift start dates match by calendar date alone, along with
        ''' work centre and shift ID; List.Contains in ReconcileBatchQTYTimeCards relies on this.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As WCShift) As Boolean Implements IEquatable(Of WCShift).Equals
            Dim bIsEqual = False
            Try

                ' Comparing .Date ignores the time of day, so two completions in the same shift on
                ' the same day give one key.
                If other.dtDateShiftStart.Date = Me.dtDateShiftStart.Date AndAlso other.lWorkCentreID = Me.lWorkCentreID AndAlso other.lShiftID = Me.lShiftID Then
                    bIsEqual = True
                End If
            Catch
            End Try

            Return bIsEqual
        End Function
    End Class
    ''' <summary>
    ''' Reconciles time cards for each distinct work-centre shift holding a completion whose
    ''' ActualQty differs from the value read at load. Lines whose shift lookup fails are reported
    ''' and skipped, and the run stops at the first failed reconciliation.
    ''' </summary>
    Public Shared Function ReconcileBatchQTYTimeCards(typBatchCard As cls_FML_BatchCard, ByVal bIsInTransaction As Boolean, typConnection As clsConnectionVars) As Boolean
        Dim bResult = True
        'party and timecard reconciliation is backdated from the middle
        Dim lstChangedWCShifts As List(Of WCShift)
        Dim sSql As String
        Dim dtvShiftDetails As DataView

        Try

            ' The list is filled in the first pass and used in the second, so each shift is
            ' reconciled once however many of its lines changed.
            lstChangedWCShifts = New List(Of WCShift)
            sSql = ""

            'gather the changed shifts
            For Each batchCardCompletion As cls_FML_BatchCardCompletion In typBatchCard.CompletionLines
                ' Only lines whose quantity moved since load are considered; changes to other
                ' fields do not cause a reconciliation.
                If batchCardCompletion._OrigActualQty <> batchCardCompletion.ActualQty Then
                    Dim wcshift As New WCShift

                    'get the shift details by datetime and shift id
                    sSql = " SELECT  "
                    sSql += " ShiftStartDateTime "
                    sSql += " ,ShiftStartDateOnly "
                    sSql += " ,ShiftReportingDate "
                    ' The shift start date comes from GetCompletionShiftDetails for the line's
                    ' completion date and shift, the same function the by-shift totals use.
                    sSql += " FROM dbo.[GetCompletionShiftDetails](" & typConnection.dbcConnector.Date2SQL(batchCardCompletion.CompletionDate) & "," & batchCardCompletion.ShiftID & ") "
                    dtvShiftDetails = typConnection.dbcConnector.GetDataView(sSql)

                    If dtvShiftDetails Is Nothing OrElse dtvShiftDetails.Table Is Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Else
                        If dtvShiftDetails.Count > 0 Then
                            ' Only the first row returned is used; an empty result leaves the line
                            ' out.
                            wcshift.dtDateShiftStart = dtvShiftDetails(0)("ShiftStartDateOnly")
                            ' The work centre is taken from the card's FMWorkCentre, not from the
                            ' completion line's own WorkCentreID.
                            wcshift.lWorkCentreID = typBatchCard.FMWorkCentre.WorkCentreID
                            wcshift.lShiftID = batchCardCompletion.ShiftID
                            'add this to the list of shifts to look at if it doesn't exist yet
                            If Not lstChangedWCShifts.Contains(wcshift) Then
                                lstChangedWCShifts.Add(wcshift)
                            End If
                        End If
                    End If
                End If
            Next

            'go through each changed shift and backdate
            For Each changedWCShift As WCShift In lstChangedWCShifts
                ' Only the date part of the shift start is passed; bIsInTransaction is handed on
                ' unchanged to the time-card reconciliation.
                bResult = clsTimeCard.ReconcileShiftBatchTimeCards(changedWCShift.dtDateShiftStart.Date, changedWCShift.lWorkCentreID, changedWCShift.lShiftID, bIsInTransaction, typConnection, False)
                If bResult = False Then Exit For
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

End Class
