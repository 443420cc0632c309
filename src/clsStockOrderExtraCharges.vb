' Reads, maps, inserts, updates and deletes the extra charge rows that belong to a stock order,
' building each SQL statement as plain text. GetStockOrderExtraCharges runs the SELECT from
' GetSQL_StockOrderExtraCharges, filtered to one order, and returns a DataSet.
' PopulateExtraCharges turns that DataSet into the order's StockOrderExtraCharges array, one
' Populate_StockOrderExtraCharges call per row. SaveStockOrderExtraCharges writes the array back
' by deleting every row for the order and then inserting each element. Failures are passed to
' typConnection.chlHandler.Err_Handler instead of being thrown, so callers must check the Boolean
' result or the returned object.
Imports DBConnector

''' <summary>
''' Every member is Shared and the class keeps no state, so all database access and error reporting
''' goes through the clsConnectionVars argument each method receives.
''' </summary>
Public Class clsStockOrderExtraCharges

    ''' <summary>
    ''' populates a  structure... 
    ''' Created                : 23/01/2017
    ''' </summary>
    ''' <param name="typConnection">connection variables structure</param>
    ''' <returns>a cls_StockOrderExtraCharges structure</returns>
    Public Shared Function Populate_StockOrderExtraCharges(ByVal dtvLines As DataView, _
         ByVal typConnection As clsConnectionVars, _
         Optional ByVal iRow As Long = 0) As cls_StockOrderExtraCharges
        ' Created before the Try so that every path returns an object: a fresh default one on the
        ' early exits, or a partly filled one if a column conversion throws partway through the
        ' With block.
        Dim typStockOrderExtraCharges As New cls_StockOrderExtraCharges

        Try
            ' A missing view or table is reported using the connector's last error, and then the
            ' default object is returned.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                GoTo PopulateError
            End If

            ' An out-of-range row index is not reported and just returns the default object; for
            ' example, Count 3 with iRow 3 goes to PopulateError. A negative iRow passes this
            ' test, and the throw from Item(-1) is caught below.
            If dtvLines.Count <= iRow Then
                GoTo PopulateError
            End If
            ' The column names must match the aliases in GetSQL_StockOrderExtraCharges. A missing
            ' column, or a DBNull in any numeric column, throws and is caught, and fields assigned
            ' before that column keep their values.
            With dtvLines.Item(CInt(iRow))
                typStockOrderExtraCharges.ID = CLng(.Item("ID"))
                typStockOrderExtraCharges.StockOrderID = CLng(.Item("StockOrderID"))
                typStockOrderExtraCharges.ChargeID = CLng(.Item("ChargeID"))
                typStockOrderExtraCharges.ChargePriority = CInt(.Item("ChargePriority"))
                typStockOrderExtraCharges.ChargeQuantity = CDec(.Item("ChargeQuantity"))
                typStockOrderExtraCharges.ChargeTaxID = CLng(.Item("ChargeTaxID"))
                typStockOrderExtraCharges.TaxRate = CDbl(.Item("TaxRate"))
                typStockOrderExtraCharges.Tax = CDbl(.Item("Tax"))
                typStockOrderExtraCharges.ChargeTotal = CDbl(.Item("ChargeTotal"))
                ' ToString on a DBNull value gives an empty string, so null comments and codes
                ' never throw here, unlike the numeric conversions.
                typStockOrderExtraCharges.Comment = .Item("Comment").ToString
                typStockOrderExtraCharges.ManualOverride = CInt(.Item("ManualOverride"))
                typStockOrderExtraCharges.ChargeRate = CDec(.Item("ChargeRate"))
                typStockOrderExtraCharges.ProductGroupID = CLng(.Item("ProductGroupID"))
                typStockOrderExtraCharges.ChargeUOMID = CLng(.Item("ChargeUOMID"))
                typStockOrderExtraCharges.AutoPopulated = CInt(.Item("AutoPopulated"))
                typStockOrderExtraCharges.AutoPopulatedByContext = CInt(.Item("AutoPopulatedByContext"))
                typStockOrderExtraCharges.AutoPopulatedLinkID = CLng(.Item("AutoPopulatedLinkID"))
                ' ChargeCode and ChargeDesc come from the joined parameter tables in the SELECT,
                ' not from StockOrderExtraCharges itself, so the insert and update builders never
                ' write them.
                typStockOrderExtraCharges._ChargeCode = .Item("ChargeCode").ToString
                typStockOrderExtraCharges._ChargeDesc = .Item("ChargeDesc").ToString
            End With


' Reached both by normal fall-through and by the GoTo jumps, and nothing follows it, so both paths
' leave the Try and return the object.
PopulateError:

        Catch ex As Exception
            ' The exception is reported but not rethrown, so the caller receives whatever fields
            ' were filled before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return typStockOrderExtraCharges
    End Function

    ''' <summary>
    ''' populate StockOrderExtraCharges structure 
    ''' Created                   : 23/01/2017
    ''' </summary>
    ''' <param name="typStockOrder">StockOrder Structure</param>
    ''' <param name="dtsDataset">dataset containing </param>
    ''' <param name="typConnection">connection variables structure</param>
    Public Shared Sub PopulateExtraCharges(ByVal typStockOrder As cls_StockOrder, _
         ByVal dtsDataset As DataSet, _
         ByVal typConnection As clsConnectionVars)
        Try
            Dim dtvLines As DataView
            Dim i As Integer

            ' ReDim to -1 gives a zero-length array, so an empty result leaves the order with no
            ' charges instead of keeping the previous ones.
            ReDim typStockOrder.StockOrderExtraCharges(-1)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) Then
                Exit Sub
            End If

            ' Only the first table of the DataSet is read.
            dtvLines = New DataView(dtsDataset.Tables(0))
            ' The array is sized to exactly the row count; for example, 4 rows give indices 0 to
            ' 3, each filled by the loop.
            ReDim typStockOrder.StockOrderExtraCharges(dtvLines.Count - 1)

            For i = 0 To dtvLines.Count - 1
                ' A row that fails to convert still yields an element (a default or partly filled
                ' object), because Populate_StockOrderExtraCharges catches its own errors and the
                ' loop carries on.
                typStockOrder.StockOrderExtraCharges(i) = Populate_StockOrderExtraCharges(dtvLines, typConnection, i)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' updates StockOrderExtraCharges database record
    ''' Created                : 23/01/2017
    ''' </summary>
    ''' <param name="typStockOrderExtraCharges">StockOrderExtraCharges structure</param>
    ''' <param name="typConnection">connection variables structure</param>
    Public Shared Function UpdateStockOrderExtraCharges(ByVal typStockOrderExtraCharges As cls_StockOrderExtraCharges, _
         ByVal typConnection As clsConnectionVars) As Boolean
        ' Starts as False, so the failed-execution Exit Function and the Catch path both return
        ' False.
        UpdateStockOrderExtraCharges = False
        Try
            Dim strSQL As String = ""

            ' If the builder fails, it returns an EXEC LogCriticalError statement, and that
            ' statement is what gets executed here in place of the update.
            strSQL = GetSQL_Update_StockOrderExtraCharges(typStockOrderExtraCharges, typConnection)
            If Not typConnection.dbcConnector.ExecSQL(strSQL) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Exit Function
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' insert Stock Order Extra Charges into database
    ''' Created                   : 23/01/2017
    ''' </summary>
    ''' <param name="typStockOrderExtraCharges">structure to insert</param>
    ''' <param name="typConnection">connection variables structure</param>
    Public Shared Function InsertStockOrderExtraCharges(ByVal typStockOrderExtraCharges As cls_StockOrderExtraCharges, _
           ByVal typConnection As clsConnectionVars) As Boolean

        ' Starts as False, so both the Exit Function and the Catch path return False.
        InsertStockOrderExtraCharges = False
        Try
            Dim strSQL As String = ""

            ' build sql statement 
            strSQL = GetSQL_Insert_StockOrderExtraCharges(typStockOrderExtraCharges, typConnection)
            If Not typConnection.dbcConnector.ExecSQL(strSQL) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Exit Function
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' saves a StockOrder Extra Charges record
    ''' Created                 : 23/01/2017
    ''' </summary>
    ''' <param name="typConnection">connection variables structure</param>
    Public Shared Function SaveStockOrderExtraCharges(ByVal typStockOrder As cls_StockOrder, _
         ByVal typConnection As clsConnectionVars) As Boolean
        Dim i As Integer
        ' Defaults to False, so an exception thrown before the first ExecTransaction makes the
        ' save return False.
        Dim bolOk As Boolean

        Try
            Dim strSQL As String

            strSQL = ""

            ' Saving replaces all the rows instead of comparing them: every existing charge for
            ' the order is deleted first and the array is reinserted. Because the insert omits ID,
            ' earlier row IDs are not kept.
            strSQL = GetSQL_Delete_StockOrderExtraCharges(typStockOrder.ID, typConnection)
            bolOk = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' A failed delete returns False at once, without reporting through Err_Handler here
            ' and without trying any inserts.
            If Not bolOk Then
                Return False
            End If

            ' now insert the Extra Charges records
            If typStockOrder.StockOrderExtraCharges Is Nothing Then
                ReDim typStockOrder.StockOrderExtraCharges(-1)
            End If
            ' With no elements, the delete alone is the whole save, and it counts as success.
            If typStockOrder.StockOrderExtraCharges.Length = 0 Then
                Return True
            End If

            For i = 0 To typStockOrder.StockOrderExtraCharges.Length - 1
                ' Each element is stamped with this order's ID before its SQL is built, so the
                ' caller's objects are changed and any element taken from another order is saved
                ' under this one.
                typStockOrder.StockOrderExtraCharges(i).StockOrderID = typStockOrder.ID
                strSQL = GetSQL_Insert_StockOrderExtraCharges(typStockOrder.StockOrderExtraCharges(i), typConnection)
                bolOk = typConnection.dbcConnector.ExecTransaction(strSQL)
                ' Stops at the first failed insert and returns False; the delete and any earlier
                ' inserts have already been sent by then.
                If Not bolOk Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        ' True only when the delete and every insert succeeded; the empty-array case returned True
        ' earlier.
        SaveStockOrderExtraCharges = bolOk
    End Function


    ''' <summary>
    ''' Generates the sql statement to insert  
    ''' Created                   : 23/01/2017
    ''' </summary>
    ''' <param name="typConnection">connection variables structure</param>
    Public Shared Function GetSQL_Insert_StockOrderExtraCharges(ByVal typStockOrderExtraCharges As cls_StockOrderExtraCharges, _
       ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typStockOrderExtraCharges

                ' ID is left out so that the database supplies it. The column list and the VALUES
                ' list must stay in the same order, including ChargeUOMID before ProductGroupID.
                strSQL = " INSERT INTO [StockOrderExtraCharges] "

                strSQL &= " ( "
                strSQL &= "  [StockOrderID] "
                strSQL &= ", [ChargeID] "
                strSQL &= ", [ChargePriority] "
                strSQL &= ", [ChargeQuantity] "
                strSQL &= ", [ChargeTaxID] "
                strSQL &= ", [TaxRate] "
                strSQL &= ", [Tax] "
                strSQL &= ", [ChargeTotal] "
                strSQL &= ", [Comment] "
                strSQL &= ", [ManualOverride] "
                strSQL &= ", [ChargeRate] "
                strSQL &= ", [ChargeUOMID] "
                strSQL &= ", [ProductGroupID] "
                strSQL &= ", [AutoPopulated] "
                strSQL &= ", [AutoPopulatedByContext] "
                strSQL &= ", [AutoPopulatedLinkID] "
                strSQL &= " ) "

                strSQL &= " VALUES "

                strSQL &= " ( "

                ' Integer fields are concatenated with the default conversion, while decimal and
                ' double fields use InvariantCulture so that 12.5 is written as "12.5" and not
                ' "12,5"; a comma would add an extra value to the list.
                strSQL &= "  " & .StockOrderID
                strSQL &= ", " & .ChargeID
                strSQL &= ", " & .ChargePriority
                strSQL &= ", " & .ChargeQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .ChargeTaxID
                strSQL &= ", " & .TaxRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .Tax.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .ChargeTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' Comment is the only text value and the only one passed through Str2SQL; the rest
                ' are written as bare numbers.
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                strSQL &= ", " & CInt(.ManualOverride)
                strSQL &= ", " & .ChargeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .ChargeUOMID
                strSQL &= ", " & .ProductGroupID
                strSQL &= ", " & CInt(.AutoPopulated)
                strSQL &= ", " & .AutoPopulatedByContext
                strSQL &= ", " & .AutoPopulatedLinkID


                strSQL &= " ) "

            End With
        Catch ex As Exception
            ' On failure, the returned text runs LogCriticalError with the method name, so a
            ' caller that executes the result runs that call instead of an insert.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' generates the sql statement used to update  
    ''' Created                     : 23/01/2017
    ''' </summary>
    ''' <param name="typConnection">connection variables structure</param>
    Public Shared Function GetSQL_Update_StockOrderExtraCharges(ByVal typStockOrderExtraCharges As cls_StockOrderExtraCharges, _
       ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            With typStockOrderExtraCharges
                ' Every column is overwritten, StockOrderID included, and the row is matched only
                ' by the object's ID.
                strSQL = " UPDATE [StockOrderExtraCharges] "
                strSQL &= " SET "
                strSQL &= " [StockOrderID] = " & .StockOrderID & ", "
                strSQL &= " [ChargeID] = " & .ChargeID & ", "
                strSQL &= " [ChargePriority] = " & .ChargePriority & ", "
                strSQL &= " [ChargeQuantity] = " & .ChargeQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                strSQL &= " [ChargeTaxID] = " & .ChargeTaxID & ", "
                strSQL &= " [TaxRate] = " & .TaxRate.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                strSQL &= " [Tax] = " & .Tax.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                strSQL &= " [ChargeTotal] = " & .ChargeTotal.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                strSQL &= " [Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment) & ", "
                ' The trailing space before the next " , " keeps the SET list valid; new columns
                ' need a leading comma like the lines after this one.
                strSQL &= " [ManualOverride] = " & CInt(.ManualOverride) & " "
                strSQL &= " , [ChargeRate] = " & .ChargeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= " , [ChargeUOMID] = " & .ChargeUOMID
                strSQL &= " , [ProductGroupID] = " & .ProductGroupID
                strSQL &= " , [AutoPopulated] = " & CInt(.AutoPopulated)
                strSQL &= " , [AutoPopulatedByContext] = " & CInt(.AutoPopulatedByContext)
                strSQL &= " , [AutoPopulatedLinkID] = " & .AutoPopulatedLinkID
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID

            End With
        Catch ex As Exception
            ' Returns the LogCriticalError call in place of the UPDATE, as the insert builder
            ' does.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' generates the sql to be used to remove records 
    ''' Created                        : 23/01/2017
    ''' </summary>
    ''' <param name="lStockOrderID">StockOrderID</param>
    ''' <param name="typConnection">connection variables structure</param>
    Public Shared Function GetSQL_Delete_StockOrderExtraCharges(ByVal lStockOrderID As Long, _
       ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            ' Removes every charge row for the order; SaveStockOrderExtraCharges relies on this
            ' before it reinserts.
            strSQL = " DELETE FROM [StockOrderExtraCharges] "
            strSQL &= " WHERE "
            strSQL &= " [StockOrderID] = " & lStockOrderID

        Catch ex As Exception
            ' On failure, the delete text is replaced by the LogCriticalError call, which
            ' SaveStockOrderExtraCharges would then execute.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return strSQL
    End Function


    ''' <summary>
    ''' generates the sql statement with all the required fields from  table
    ''' Created                        : 23/01/2017
    ''' </summary>
    ''' <param name="typConnection">connection variables structure</param>
    ''' <param name="sCondition">supply any required joins or conditions here
    '''the default is a simple select ...</param>
    ''' <returns>sql statement to be used to populate dataset</returns>
    Public Shared Function GetSQL_StockOrderExtraCharges(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            ' ID is qualified with the table name because the joined Param tables also have an ID
            ' column; the AutoPopulated columns below are qualified in the same way.
            strSQL &= "  [StockOrderExtraCharges].[ID] "
            strSQL &= ", [StockOrderID] "
            strSQL &= ", [ChargeID] "
            strSQL &= ", [ChargePriority] "
            strSQL &= ", [ChargeQuantity] "
            strSQL &= ", [ChargeTaxID] "
            strSQL &= ", [TaxRate] "
            strSQL &= ", [Tax] "
            strSQL &= ", [ChargeTotal] "
            strSQL &= ", [Comment] "
            strSQL &= ", [ManualOverride] "
            strSQL &= ", [ChargeRate] "
            strSQL &= ", [ChargeUOMID] "
            ' The table and translation aliases passed to GetSQL_MLField, such as "UOM" and
            ' "UOM_ML", must match the join aliases below, or the generated column references will
            ' not resolve.
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "UOM", "UOM_ML", "ChargeUOMCode")
            strSQL &= ", [ProductGroupID] "
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "PG", "PG_ML", "ProductGroupCode")
            ' The output aliases ChargeCode and ChargeDesc are the exact names
            ' Populate_StockOrderExtraCharges reads into _ChargeCode and _ChargeDesc.
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ChargeParam", "ChargeParam_ML", "ChargeCode")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "ChargeParam", "ChargeParam_ML", "ChargeDesc")

            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TaxParam", "TaxParam_ML", "ChargeTaxCode")
            strSQL &= ", TaxParam.NumField1 AS TaxPercentage "

            strSQL &= ",  [StockOrderExtraCharges].[AutoPopulated] "
            strSQL &= ",  [StockOrderExtraCharges].[AutoPopulatedByContext] "
            strSQL &= ",  [StockOrderExtraCharges].[AutoPopulatedLinkID] "

            strSQL &= " FROM [StockOrderExtraCharges] "
            ' LEFT JOINs keep a charge row even when a referenced parameter is missing; its joined
            ' columns then come back as null.
            strSQL &= " LEFT JOIN Param AS [TaxParam] ON [TaxParam].[ID] = [StockOrderExtraCharges].[ChargeTaxID] "
            ' The language filter sits inside the ON clause and not in a WHERE, so a missing
            ' translation gives nulls instead of dropping the charge row.
            strSQL &= " LEFT JOIN [Param_ML] AS [TaxParam_ML] ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] "
            strSQL &= "       AND [TaxParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            strSQL &= " LEFT JOIN [Param] AS [ChargeParam] ON [ChargeParam].[ID] = [StockOrderExtraCharges].[ChargeID] "
            strSQL &= " LEFT JOIN [Param_ML] AS [ChargeParam_ML] ON ([ChargeParam_ML].[ParamID] = [ChargeParam].[ID] "
            strSQL &= "       AND [ChargeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            strSQL &= " LEFT JOIN [Param] AS [UOM] ON [UOM].[ID] = [StockOrderExtraCharges].[ChargeUOMID] "
            strSQL &= " LEFT JOIN [Param_ML] AS [UOM_ML] ON ([UOM_ML].[ParamID] = [UOM].[ID] "
            strSQL &= "       AND [UOM_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            strSQL &= " LEFT JOIN [Param] AS [PG] ON [PG].[ID] = [StockOrderExtraCharges].[ProductGroupID] "
            strSQL &= " LEFT JOIN [Param_ML] AS [PG_ML] ON ([PG_ML].[ParamID] = [PG].[ID] "
            strSQL &= "       AND [PG_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            ' Appended directly after the joins, so a condition must begin with its own keyword,
            ' for example " WHERE StockOrderID = 42". The empty default selects all rows.
            strSQL &= sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' gets the StockOrderExtraCharges record for a specific Stock Order 
    ''' </summary>
    ''' <param name="lStockOrderID">StockOrderID</param>
    ''' <param name="typConnection">connection variables structure</param>
    Public Shared Function GetStockOrderExtraCharges(ByVal lStockOrderID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        Dim dtsDataset As New DataSet

        Try
            Dim strSQL As String = ""
            Dim strFilter As String = ""
            ' For example, lStockOrderID 42 produces " WHERE StockOrderID = 42", which is appended
            ' to the SELECT.
            strFilter = " WHERE StockOrderID = " & lStockOrderID
            strSQL = GetSQL_StockOrderExtraCharges(typConnection, strFilter)
            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)

            ' When the connector reports the result as empty, it is logged as critical using the
            ' connector's last error, and the DataSet is still returned.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.[True] Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            Else
                gcmlFunction.SetDefault(dtsDataset, "")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        ' If building or running the query throws, the caller gets the empty DataSet created at
        ' the start.
        Return dtsDataset
    End Function

End Class
