''' <summary>
''' Maps purchase-order extra-charge rows between the PurchaseOrderExtraCharges table and
''' cls_PurchaseOrderExtraCharges objects, building every SQL statement by string concatenation and
''' running it through typConnection.dbcConnector. Reads go from GetSQL_PurchaseOrderExtraCharges
''' through GetPurchaseOrderExtraCharges into a DataSet, which PopulateExtraChargesLines turns into
''' the order's PurchaseOrderExtraCharges array one row at a time with
''' Populate_PurchaseOrderExtraCharges. Writes go the other way: SavePurchaseOrderExtraCharges
''' deletes every charge row of the order and then inserts each array element again, while the
''' Update and Insert functions handle a single row. Each method catches its own exceptions, reports
''' them through typConnection.chlHandler.Err_Handler and returns a default instead of throwing. A
''' second class, clsPurchaseOrderFinStatusVar, translates between ePurchaseOrderFinStatus values
''' and rows of a cached parameter view.
''' </summary>
Public Class clsPurchaseOrderExtraCharges

#Region " PurchaseOrderExtraCharges Populate Function "

    ''' <summary>
    ''' Copies one row of dtvLines into a new object; iRow is zero-based and is narrowed with CInt
    ''' before indexing. The object is always returned, so callers cannot tell success from failure
    ''' by the return value alone.
    ''' </summary>
    Public Shared Function Populate_PurchaseOrderExtraCharges(ByVal dtvLines As DataView, _
                                       ByVal typConnection As clsConnectionVars, _
                                       Optional ByVal iRow As Long = 0) As cls_PurchaseOrderExtraCharges

        Dim typPurchaseOrderExtraCharges As New cls_PurchaseOrderExtraCharges

        Try

            ' A missing view or table is reported with the connector's last stored error rather
            ' than a new exception, and the empty object is returned.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    typConnection.dbcConnector.GetErrorException, _
                                                    MsgBoxStyle.Critical)
            ElseIf dtvLines.Count > iRow Then

                ' Column names must match the aliases produced by
                ' GetSQL_PurchaseOrderExtraCharges; a missing column or a value the conversion
                ' cannot handle throws, and the fields assigned before it stay filled.
                With dtvLines.Item(CInt(iRow))

                    typPurchaseOrderExtraCharges.ID = CLng(.Item("ID"))
                    typPurchaseOrderExtraCharges.PurchaseOrderID = CLng(.Item("PurchaseOrderID"))
                    typPurchaseOrderExtraCharges.ChargeID = CLng(.Item("ChargeID"))
                    typPurchaseOrderExtraCharges.ChargePriority = CInt(.Item("ChargePriority"))
                    typPurchaseOrderExtraCharges.ChargeQuantity = CInt(.Item("ChargeQuantity"))
                    typPurchaseOrderExtraCharges.ChargeTaxID = CLng(.Item("ChargeTaxID"))
                    typPurchaseOrderExtraCharges.TaxRate = CDbl(.Item("TaxRate"))
                    typPurchaseOrderExtraCharges.Tax = CDbl(.Item("Tax"))
                    typPurchaseOrderExtraCharges.ChargeTotal = CDbl(.Item("ChargeTotal"))
                    typPurchaseOrderExtraCharges.Comment = .Item("Comment").ToString
                    typPurchaseOrderExtraCharges.ManualOverride = CInt(.Item("ManualOverride"))
                    typPurchaseOrderExtraCharges.LocalChargeTotal = CDbl(.Item("LocalChargeTotal"))
                    typPurchaseOrderExtraCharges.ChargeRate = CDec(.Item("ChargeRate"))
                    typPurchaseOrderExtraCharges.ProductGroupID = CLng(.Item("ProductGroupID"))
                    typPurchaseOrderExtraCharges.ChargeUOMID = CLng(.Item("ChargeUOMID"))
                    ' ChargeCode and ChargeDesc come from the multilingual Param lookups in the
                    ' SELECT, not from PurchaseOrderExtraCharges itself, and are written to the
                    ' underscore-prefixed members directly.
                    typPurchaseOrderExtraCharges._ChargeCode = .Item("ChargeCode").ToString
                    typPurchaseOrderExtraCharges._ChargeDesc = .Item("ChargeDesc").ToString()
                End With
            End If

        Catch objException As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    objException, _
                                                    MsgBoxStyle.Critical)
        End Try

        Return typPurchaseOrderExtraCharges

    End Function

#End Region

#Region " PurchaseOrderExtraCharges Actions Functions "

    ''' <summary>
    ''' Writes one existing row, matched by its ID, and returns True only when ExecSQL reports
    ''' success; every other path leaves the False set below.
    ''' </summary>
    Public Shared Function UpdatePurchaseOrderExtraCharges(ByVal typPurchaseOrderExtraCharges As cls_PurchaseOrderExtraCharges, _
                            ByVal typConnection As clsConnectionVars) As Boolean

        UpdatePurchaseOrderExtraCharges = False

        Try

            Dim gcsSQL As String = ""

            gcsSQL = GetSQL_Update_PurchaseOrderExtraCharges(typPurchaseOrderExtraCharges, typConnection)

            ' On a False result the connector's stored error is passed to Err_Handler, since
            ' ExecSQL itself only returns a flag.
            If typConnection.dbcConnector.ExecSQL(gcsSQL) = True Then
                UpdatePurchaseOrderExtraCharges = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    typConnection.dbcConnector.GetErrorException, _
                                                    MsgBoxStyle.Critical)
            End If

        Catch objException As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    objException, _
                                                    MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Adds one row using the same pattern as the update: False unless ExecSQL returns True, with
    ''' the connector's error reported on failure.
    ''' </summary>
    Public Shared Function InsertPurchaseOrderExtraCharges(ByVal typPurchaseOrderExtraCharges As cls_PurchaseOrderExtraCharges, _
                            ByVal typConnection As clsConnectionVars) As Boolean

        InsertPurchaseOrderExtraCharges = False

        Try

            Dim gcsSQL As String = ""

            gcsSQL = GetSQL_Insert_PurchaseOrderExtraCharges(typPurchaseOrderExtraCharges, typConnection)

            If typConnection.dbcConnector.ExecSQL(gcsSQL) = True Then
                InsertPurchaseOrderExtraCharges = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    typConnection.dbcConnector.GetErrorException, _
                                                    MsgBoxStyle.Critical)
            End If

        Catch objException As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    objException, _
                                                    MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Replaces the whole charge set of an order: one DELETE of all rows for typPurchaseOrder.ID,
    ''' then one INSERT per array element. For order 42 with three lines that is four
    ''' ExecTransaction calls, stopping at the first that fails.
    ''' </summary>
    Public Shared Function SavePurchaseOrderExtraCharges(ByVal typPurchaseOrder As cls_PurchaseOrder, _
                            ByVal typConnection As clsConnectionVars) As Boolean

        Dim iRecord As Integer
        Dim bOutput As Boolean

        Try

            Dim gcsSQL As String = ""
            gcsSQL = GetSQL_Delete_PurchaseOrderExtraCharges(typPurchaseOrder.ID, typConnection)

            ' Deleting first means the array is the complete new state; lines removed from the
            ' array disappear from the table, and no existing row is updated in place.
            bOutput = typConnection.dbcConnector.ExecTransaction(gcsSQL)

            If bOutput = False Then Return False

            ' A Nothing array is replaced on the caller's object with an empty one, so after a
            ' successful delete an order with no charges returns True and ends with zero rows.
            If typPurchaseOrder.PurchaseOrderExtraCharges Is Nothing Then ReDim typPurchaseOrder.PurchaseOrderExtraCharges(-1)
            If typPurchaseOrder.PurchaseOrderExtraCharges.Length = 0 Then Return True

            For iRecord = 0 To typPurchaseOrder.PurchaseOrderExtraCharges.Length - 1
                ' Each line is stamped with the parent order ID before its INSERT is built, which
                ' also changes the caller's objects; a line's own ID is not in the insert column
                ' list.
                typPurchaseOrder.PurchaseOrderExtraCharges(iRecord).PurchaseOrderID = typPurchaseOrder.ID
                gcsSQL = GetSQL_Insert_PurchaseOrderExtraCharges(typPurchaseOrder.PurchaseOrderExtraCharges(iRecord), typConnection)

                bOutput = typConnection.dbcConnector.ExecTransaction(gcsSQL)

                ' A failed insert leaves bOutput False and skips the remaining lines, so the
                ' function returns False after the delete and any earlier inserts have already
                ' been sent.
                If bOutput = False Then Exit For
            Next

        Catch objException As Exception
            ' If an exception occurs, bOutput keeps its last value, which is False when nothing
            ' had run yet.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    objException, _
                                                    MsgBoxStyle.Critical)
        End Try

        Return bOutput

    End Function


#End Region

#Region " PurchaseOrderExtraCharges SQL Statement Functions "

    ''' <summary>
    ''' Builds an INSERT whose value list must stay in the same order as the column list above it;
    ''' ChargeRate, ChargeUOMID, ProductGroupID and LocalChargeTotal are listed in that order in
    ''' both.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseOrderExtraCharges(ByVal typPurchaseOrderExtraCharges As cls_PurchaseOrderExtraCharges, _
                                        ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_PurchaseOrderExtraCharges = ""

        Try
            With typPurchaseOrderExtraCharges

                GetSQL_Insert_PurchaseOrderExtraCharges = " INSERT INTO [PurchaseOrderExtraCharges] "
                GetSQL_Insert_PurchaseOrderExtraCharges &= " ( "
                GetSQL_Insert_PurchaseOrderExtraCharges &= "  [PurchaseOrderID] "
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", [ChargeID] "
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", [ChargePriority] "
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", [ChargeQuantity] "
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", [ChargeTaxID] "
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", [TaxRate] "
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", [Tax] "
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", [ChargeTotal] "
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", [Comment] "
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", [ManualOverride] "
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", [ChargeRate] "
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", [ChargeUOMID] "
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", [ProductGroupID] "
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", [LocalChargeTotal] "
                GetSQL_Insert_PurchaseOrderExtraCharges &= " ) "
                GetSQL_Insert_PurchaseOrderExtraCharges &= " VALUES "
                GetSQL_Insert_PurchaseOrderExtraCharges &= " ( "

                ' Numeric members are appended with & and so are placed unquoted in the statement;
                ' only Comment goes through Str2SQL.
                GetSQL_Insert_PurchaseOrderExtraCharges &= "  " & .PurchaseOrderID
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", " & .ChargeID
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", " & .ChargePriority
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", " & .ChargeQuantity
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", " & .ChargeTaxID
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", " & .TaxRate
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", " & .Tax
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", " & .ChargeTotal
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", " & .ManualOverride
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", " & .ChargeRate
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", " & .ChargeUOMID
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", " & .ProductGroupID
                GetSQL_Insert_PurchaseOrderExtraCharges &= ", " & .LocalChargeTotal
                GetSQL_Insert_PurchaseOrderExtraCharges &= " ) "

            End With

            ' Leaves before the Catch so a built statement is returned as is.
            Exit Function

        Catch objException As Exception

            ' On an exception the caller receives an EXEC LogCriticalError statement naming this
            ' method instead of an insert, so executing it logs the failure rather than writing a
            ' row.
            GetSQL_Insert_PurchaseOrderExtraCharges = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    objException, _
                                                    MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets every data column, PurchaseOrderID included, on the single row
    ''' whose ID equals the object's ID; ChargeCode and ChargeDesc are not written back.
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseOrderExtraCharges(ByVal typPurchaseOrderExtraCharges As cls_PurchaseOrderExtraCharges, _
                                        ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_PurchaseOrderExtraCharges = ""

        Try
            With typPurchaseOrderExtraCharges

                GetSQL_Update_PurchaseOrderExtraCharges = " UPDATE [PurchaseOrderExtraCharges] "
                GetSQL_Update_PurchaseOrderExtraCharges &= " SET "
                GetSQL_Update_PurchaseOrderExtraCharges &= " [PurchaseOrderID] = " & .PurchaseOrderID
                GetSQL_Update_PurchaseOrderExtraCharges &= ", [ChargeID] = " & .ChargeID
                GetSQL_Update_PurchaseOrderExtraCharges &= ", [ChargePriority] = " & .ChargePriority
                GetSQL_Update_PurchaseOrderExtraCharges &= ", [ChargeQuantity] = " & .ChargeQuantity
                GetSQL_Update_PurchaseOrderExtraCharges &= ", [ChargeTaxID] = " & .ChargeTaxID
                GetSQL_Update_PurchaseOrderExtraCharges &= ", [TaxRate] = " & .TaxRate
                GetSQL_Update_PurchaseOrderExtraCharges &= ", [Tax] = " & .Tax
                GetSQL_Update_PurchaseOrderExtraCharges &= ", [ChargeTotal] = " & .ChargeTotal
                GetSQL_Update_PurchaseOrderExtraCharges &= ", [Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment)
                GetSQL_Update_PurchaseOrderExtraCharges &= ", [ManualOverride] = " & .ManualOverride
                GetSQL_Update_PurchaseOrderExtraCharges &= ", [ChargeRate] = " & .ChargeRate
                GetSQL_Update_PurchaseOrderExtraCharges &= ", [ChargeUOMID] = " & .ChargeUOMID
                GetSQL_Update_PurchaseOrderExtraCharges &= ", [ProductGroupID] = " & .ProductGroupID
                GetSQL_Update_PurchaseOrderExtraCharges &= ", [LocalChargeTotal] = " & .LocalChargeTotal
                ' The WHERE clause uses only ID, so an ID of 0 or one that is not in the table
                ' updates no row.
                GetSQL_Update_PurchaseOrderExtraCharges &= " WHERE "
                GetSQL_Update_PurchaseOrderExtraCharges &= " [ID] "
                GetSQL_Update_PurchaseOrderExtraCharges &= " = "
                GetSQL_Update_PurchaseOrderExtraCharges &= .ID

            End With

            Exit Function

        Catch objException As Exception

            GetSQL_Update_PurchaseOrderExtraCharges = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    objException, _
                                                    MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Produces a DELETE covering every charge row of one order, as used by
    ''' SavePurchaseOrderExtraCharges before it reinserts the lines.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseOrderExtraCharges(ByVal lPurchaseOrderID As Long, _
                                    ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_PurchaseOrderExtraCharges = ""

        Try
            GetSQL_Delete_PurchaseOrderExtraCharges = " DELETE FROM [PurchaseOrderExtraCharges] "
            GetSQL_Delete_PurchaseOrderExtraCharges &= " WHERE "
            GetSQL_Delete_PurchaseOrderExtraCharges &= " [PurchaseOrderID] = " & lPurchaseOrderID

        Catch objException As Exception

            GetSQL_Delete_PurchaseOrderExtraCharges = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    objException, _
                                                    MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Builds the charge SELECT with code, description and tax code looked up through Param and
    ''' Param_ML in the current language; sCondition is appended verbatim after the joins, so it
    ''' must start with its own WHERE or ORDER BY keyword and a leading space.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseOrderExtraCharges(ByVal typConnection As clsConnectionVars, _
                                    Optional ByVal sCondition As String = "") As String

        GetSQL_PurchaseOrderExtraCharges = ""

        Try
            GetSQL_PurchaseOrderExtraCharges = " SELECT "
            ' ID is qualified with the table name because the joined Param aliases also have an ID
            ' column.
            GetSQL_PurchaseOrderExtraCharges &= "  [PurchaseOrderExtraCharges].[ID] "
            GetSQL_PurchaseOrderExtraCharges &= ", [PurchaseOrderID] "
            GetSQL_PurchaseOrderExtraCharges &= ", [ChargeID] "
            GetSQL_PurchaseOrderExtraCharges &= ", [ChargePriority] "
            GetSQL_PurchaseOrderExtraCharges &= ", [ChargeQuantity] "
            GetSQL_PurchaseOrderExtraCharges &= ", [ChargeTaxID] "
            GetSQL_PurchaseOrderExtraCharges &= ", [TaxRate] "
            GetSQL_PurchaseOrderExtraCharges &= ", [Tax] "
            GetSQL_PurchaseOrderExtraCharges &= ", [ChargeTotal] "
            GetSQL_PurchaseOrderExtraCharges &= ", [Comment] "
            GetSQL_PurchaseOrderExtraCharges &= ", [ManualOverride] "
            GetSQL_PurchaseOrderExtraCharges &= ", [ChargeRate] "
            GetSQL_PurchaseOrderExtraCharges &= ", [ChargeUOMID] "
            GetSQL_PurchaseOrderExtraCharges &= ", [LocalChargeTotal] "
            GetSQL_PurchaseOrderExtraCharges &= ", [ProductGroupID] "

            ' The alias arguments given to GetSQL_MLField must match the join aliases declared
            ' below, ChargeParam/ChargeParam_ML and TaxParam/TaxParam_ML, or the generated
            ' expression will not resolve.
            GetSQL_PurchaseOrderExtraCharges &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ChargeParam", "ChargeParam_ML", "ChargeCode")
            GetSQL_PurchaseOrderExtraCharges &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "ChargeParam", "ChargeParam_ML", "ChargeDesc")

            GetSQL_PurchaseOrderExtraCharges &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TaxParam", "TaxParam_ML", "ChargeTaxCode")

            ' TaxPercentage and Editable are taken from the tax parameter's numeric fields; they
            ' are selected here but not read by Populate_PurchaseOrderExtraCharges.
            GetSQL_PurchaseOrderExtraCharges &= ", TaxParam.NumField1 AS TaxPercentage "
            GetSQL_PurchaseOrderExtraCharges &= ", TaxParam.NumField2 AS Editable "
            GetSQL_PurchaseOrderExtraCharges &= " FROM [PurchaseOrderExtraCharges] "

            ' LEFT JOINs keep every charge row even when its tax or charge Param row is absent;
            ' the lookup columns then come back as NULL.
            GetSQL_PurchaseOrderExtraCharges &= " LEFT JOIN Param AS [TaxParam] ON [TaxParam].[ID] = [PurchaseOrderExtraCharges].[ChargeTaxID] "

            GetSQL_PurchaseOrderExtraCharges &= " LEFT JOIN [Param_ML] AS [TaxParam_ML] ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] "
            ' The language test sits in the join condition rather than in a WHERE, so a missing
            ' translation yields NULL text instead of dropping the charge row.
            GetSQL_PurchaseOrderExtraCharges &= "       AND [TaxParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            GetSQL_PurchaseOrderExtraCharges &= " LEFT JOIN [Param] AS [ChargeParam] ON [ChargeParam].[ID] = [PurchaseOrderExtraCharges].[ChargeID] "

            GetSQL_PurchaseOrderExtraCharges &= " LEFT JOIN [Param_ML] AS [ChargeParam_ML] ON ([ChargeParam_ML].[ParamID] = [ChargeParam].[ID] "
            GetSQL_PurchaseOrderExtraCharges &= "       AND [ChargeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            GetSQL_PurchaseOrderExtraCharges &= sCondition

        Catch objException As Exception

            GetSQL_PurchaseOrderExtraCharges = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    objException, _
                                                    MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns the charge rows of one order as a DataSet, or Nothing if an exception is caught.
    ''' </summary>
    Public Shared Function GetPurchaseOrderExtraCharges(ByVal lPurchaseOrderID As Long, _
                                    ByVal typConnection As clsConnectionVars) As DataSet

        GetPurchaseOrderExtraCharges = Nothing

        Try

            Dim gcsSQL As String = ""
            Dim gcsCondition As String = ""

            ' The order ID is concatenated as a number, giving for example " WHERE PurchaseOrderID
            ' = 42".
            gcsCondition = " WHERE PurchaseOrderID = " & lPurchaseOrderID
            gcsSQL = GetSQL_PurchaseOrderExtraCharges(typConnection, gcsCondition)


            GetPurchaseOrderExtraCharges = typConnection.dbcConnector.GetDataSet(gcsSQL)

            ' An order with no charge rows also takes this branch and is passed to Err_Handler
            ' with whatever GetErrorException holds; only a non-empty result goes through
            ' SetDefault.
            If typConnection.dbcConnector.DatasetIsEmpty(GetPurchaseOrderExtraCharges) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    typConnection.dbcConnector.GetErrorException, _
                                                    MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(GetPurchaseOrderExtraCharges, "")
            End If

        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    objException, _
                                                    MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Overload that runs a grid-defined query instead of the built SELECT and returns a DataView,
    ''' or Nothing on an exception.
    ''' </summary>
    Public Shared Function GetPurchaseOrderExtraCharges(ByVal lPurchaseOrderID As Long, _
                                                        ByVal sGridName As String, _
                                                        ByVal typConnection As clsConnectionVars) As DataView

        GetPurchaseOrderExtraCharges = Nothing

        Try

            Dim gcsSQL As String = ""
            Dim dtvOutTable As DataView

            ' An empty grid name falls back to grdPurchaseOrderExtraCharges, so callers may pass
            ' "" to get the standard grid.
            If sGridName = "" Then sGridName = "grdPurchaseOrderExtraCharges"

            ' The stored statement is looked up by grid name and must contain the
            ' %PurchaseOrderID% and %LangID% placeholders replaced below; placeholders it lacks
            ' are simply not substituted.
            gcsSQL = clsGridInfo.GetSQLStatement("WHERE Name = " & typConnection.dbcConnector.Str2SQL(sGridName), typConnection).SQL_Statement
            gcsSQL = gcsSQL.Replace("%PurchaseOrderID%", lPurchaseOrderID)
            gcsSQL = gcsSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)


            dtvOutTable = typConnection.dbcConnector.GetDataView(gcsSQL)

            If dtvOutTable Is Nothing OrElse dtvOutTable.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    typConnection.dbcConnector.GetErrorException, _
                                                    MsgBoxStyle.Critical)
                ' The connector's error is cleared after being reported so later checks of
                ' GetErrorException do not pick up this failure again.
                typConnection.dbcConnector.ClearErrorException()
            Else
                gcmlFunction.SetDefault(dtvOutTable.Table.DataSet, "")
            End If

            ' Returns the view whether or not loading succeeded, so a failed load still hands the
            ' caller Nothing or a view without a table.
            Return dtvOutTable
        Catch objException As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                        objException, _
                                                        MsgBoxStyle.Critical)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Fills typPurchaseOrder.PurchaseOrderExtraCharges from the database, one element per returned
    ''' row in row order.
    ''' </summary>
    Public Shared Sub PopulateExtraChargesLines(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As clsConnectionVars)

        Try
            Dim dtsPurchaseExtraCharges As DataSet = GetPurchaseOrderExtraCharges(typPurchaseOrder.ID, typConnection)
            Dim dtvChargeLines As DataView
            Dim typCharges As cls_PurchaseOrderExtraCharges
            Dim iLine As Int32

            ' When the order has no charge rows the array is left as it was, so any lines it
            ' already held remain.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsPurchaseExtraCharges) = False Then

                dtvChargeLines = New DataView(dtsPurchaseExtraCharges.Tables(0))
                ' ReDim to Count - 1 gives exactly Count slots, for example three rows give
                ' indices 0 to 2, and discards the previous contents.
                ReDim typPurchaseOrder.PurchaseOrderExtraCharges(dtvChargeLines.Count - 1)
                For iLine = 0 To dtvChargeLines.Count - 1
                    ' Each call copies the row at iLine of the same view, so the array order
                    ' matches the DataSet's row order.
                    typCharges = Populate_PurchaseOrderExtraCharges(dtvChargeLines, typConnection, iLine)
                    typPurchaseOrder.PurchaseOrderExtraCharges(iLine) = typCharges

                Next

            End If

        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class

''' <summary>
''' Converts between ePurchaseOrderFinStatus values and rows of the PURCHASE_ORDER_FIN_STATUS
''' parameter list, where NumField1 holds the enum's numeric value.
''' </summary>
Public Class clsPurchaseOrderFinStatusVar

    ''' <summary>
    ''' Shared by both lookups and loaded once: LoadData runs again only while it is still Nothing,
    ''' and each lookup overwrites its RowFilter, leaving the last filter in place.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("PURCHASE_ORDER_FIN_STATUS", True, False)
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the column named by eField (ID by default) from the row whose NumField1 equals
    ''' eStatus, as a string; "" when the list cannot be loaded or no row matches.
    ''' </summary>
    Public Shared Function GetValue(ByVal eStatus As ePurchaseOrderFinStatus, _
                                ByVal typConnection As clsConnectionVars, _
                                Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.ID) As String

        Dim sValue As String = ""

        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return ""

            ' The enum is concatenated as its numeric value, so the filter reads like "NumField1 =
            ' 2".
            _dtvView.RowFilter = "NumField1 = " & eStatus
            If _dtvView.Count > 0 Then sValue = _dtvView.Item(0).Item(eField.ToString)
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

        Return sValue
    End Function

    ''' <summary>
    ''' Looks up a status row by its ID and returns its NumField1 as the enum; Entered when the list
    ''' cannot be loaded.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lStatusID As Long, _
                                ByVal typConnection As clsConnectionVars) As ePurchaseOrderFinStatus

        Dim eStatus As ePurchaseOrderFinStatus

        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return ePurchaseOrderFinStatus.Entered

            _dtvView.RowFilter = "ID = " & lStatusID
            ' When no row has that ID, eStatus keeps its default, the enum member whose value is
            ' 0.
            If _dtvView.Count > 0 Then eStatus = CInt(_dtvView.Item(0).Item("NumField1"))
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

        Return eStatus
    End Function

End Class
