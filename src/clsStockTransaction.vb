' Builds SQL text for the WMS_StockTransaction table, runs it through the connector held by the
' clsConnectionVars argument, and maps result rows back onto cls_WMS_StockTransaction objects.
' Reads go from an ID or a search clause, through GetSQL_WMS_StockTransaction and the connector's
' GetDataSet, into the DataSet overload of Populate_WMS_StockTransaction and then its DataTable
' overload. Writes use GetSQL_Insert_WMS_StockTransaction and GetSQL_Update_WMS_StockTransaction:
' either they are run at once, or SaveStocktransactions joins them into one batch for the caller
' to run. Every member is Shared and the class keeps no state of its own. Exceptions are caught
' and passed to chlHandler.Err_Handler, and the method then returns a fallback: False, a freshly
' constructed object, or an EXEC LogCriticalError statement.
Imports DBConnector

Public Class clsStockTransaction

#Region "Database Functions"
    'FUNCTIONS TO USE WITH THE DATABASE

    ' ------------------------------------------------------------------------------------------
    ' DESCRIPTION:	This function will update a record assuming that it already exists in the 
    '               database. The record will be selected based upon the (Tableidname) field 
    '               of the typWMS_StockTransaction parameter. The tableidname field MUST be filled
    '               in.
    ' ------------------------------------------------------------------------------------------
    Public Shared Function UpdateWMS_StockTransaction(ByVal typWMS_StockTransaction As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As Boolean
        ' Starts as False and becomes True only when ExecSQL reports success, so both the failure
        ' branch and the Catch return False after logging.
        Dim blnFunctionReturnValue As Boolean = False

        Try
            Dim strSQL As String = ""

            ' When the builder fails it returns an EXEC LogCriticalError statement instead of an
            ' UPDATE, and that statement is what ExecSQL then runs here.
            strSQL = GetSQL_Update_WMS_StockTransaction(typWMS_StockTransaction, typConnection)

            ' ExecSQL runs the statement on its own, outside any transaction. On failure, the
            ' connector's stored exception from GetErrorException is handed to the error handler,
            ' because no .NET exception reaches the Catch in that case.
            If typConnection.dbcConnector.ExecSQL(strSQL) = True Then
                blnFunctionReturnValue = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnFunctionReturnValue
    End Function

    ' ------------------------------------------------------------------------------------------
    ' DESCRIPTION:	This function will insert a record assuming that it does not already 
    '               exist in the database.
    ' REQUIRED:		all fields should be filled in before calling
    ' ------------------------------------------------------------------------------------------
    Public Shared Function InsertWMS_StockTransaction(ByVal typWMS_StockTransaction As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        ' Stays False unless the chosen execution path succeeds. On success the object passed in
        ' is changed, because its ID is overwritten with the connector's Identity.
        Dim blnFunctionReturnValue As Boolean = False

        Try
            Dim strSQL As String = ""

            ' The INSERT leaves out ID, so the value written back below comes from the connector's
            ' Identity and not from the object.
            strSQL = GetSQL_Insert_WMS_StockTransaction(typWMS_StockTransaction, typConnection)

            ' The two paths differ on failure. Standalone execution logs through Err_Handler. The
            ' transaction path only returns ExecTransaction's result, so a caller running inside a
            ' transaction must check the returned False itself.
            If bWithinTransaction = False Then

                If typConnection.dbcConnector.ExecSQL(strSQL) = True Then
                    ' Identity is read right after the successful ExecSQL, before any other
                    ' statement runs on this connector, so the object picks up the key of the row
                    ' it just inserted.
                    typWMS_StockTransaction.ID = typConnection.dbcConnector.Identity
                    blnFunctionReturnValue = True
                Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

            Else

                ' Runs the statement through the connector's transaction path. Commit and rollback
                ' are not done here, so they stay with whoever opened the transaction.
                blnFunctionReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)
                If blnFunctionReturnValue = True Then typWMS_StockTransaction.ID = typConnection.dbcConnector.Identity

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnFunctionReturnValue
    End Function

    ' ------------------------------------------------------------------------------------------
    ' DESCRIPTION:	This function will populate the typWMS_StockTransaction parameter based
    '               upon the (lKeyId) parameter passed in. Records are selected by matching 
    '               the (lKeyId) parameter to the (tableidname) field in the database record.
    '               If found, the fields in the typWMS_StockTransaction will be populated with 
    '               the database values.
    ' ------------------------------------------------------------------------------------------
    Public Shared Function GetWMS_StockTransaction(ByVal lWMS_StockTransactionID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_StockTransaction
        ' If the lookup throws or finds nothing, the caller gets this freshly constructed object,
        ' so it must tell an empty result apart from a real row by its field values.
        Dim typFunctionReturnValue As New cls_WMS_StockTransaction

        Try

            ' The numeric ID is joined straight into the clause, for example 42 gives " WHERE [ID]
            ' = 42". The clause is then passed to the string overload, which appends it after the
            ' FROM.
            typFunctionReturnValue = GetWMS_StockTransaction(" WHERE [ID] = " & lWMS_StockTransactionID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFunctionReturnValue
    End Function

    ' ------------------------------------------------------------------------------------------
    ' DESCRIPTION:	Get records based upon the sSearchClause
    ' PREREQUISITE:	Fields should be separated using square brackets e.g. [Field]
    '               use single quotes where required e.g. '" & sInFieldName & "'
    ' ------------------------------------------------------------------------------------------
    Public Shared Function GetWMS_StockTransaction(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_StockTransaction
        ' Falls back to a freshly constructed object when the query returns no rows, returns an
        ' error, or throws.
        Dim typFunctionReturnValue As New cls_WMS_StockTransaction

        Try
            Dim strSQL As String = ""

            ' sSearchClause is appended unchanged after " FROM [WMS_StockTransaction] ", so it
            ' must be a complete SQL tail such as a WHERE clause. An empty clause selects every
            ' row.
            strSQL = GetSQL_WMS_StockTransaction(typConnection, sSearchClause)

            ' Only row 0 of the first table is mapped. When several rows match, the first one the
            ' server returns wins and the others are ignored.
            typFunctionReturnValue = Populate_WMS_StockTransaction(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFunctionReturnValue
    End Function

    ' ------------------------------------------------------------------------------------------
    ' DESCRIPTION:	This function will populate the typWMS_StockTransaction parameter based
    '               upon the fields in the tblTable parameter passed in
    '				By default the 0th item in the record returned will be used. This can be 
    '               changed by passing the lRow parameter with a different default value
    ' ------------------------------------------------------------------------------------------
    Public Shared Function Populate_WMS_StockTransaction(ByVal tblTable As DataTable, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_StockTransaction
        ' Columns read without an IsDBNull check are assigned directly. If one of those
        ' assignments throws, the Catch logs it and the returned object keeps only the fields set
        ' before the failing column.
        Dim typFunctionReturnValue As New cls_WMS_StockTransaction

        Try
            ' An lRow past the last row makes Rows() throw, so the caller gets a freshly
            ' constructed object after the error is logged.
            With tblTable.Rows(lRow)

                typFunctionReturnValue.ID = .Item("ID")
                typFunctionReturnValue.PrincipalID = .Item("PrincipalID")
                typFunctionReturnValue.ProductID = .Item("ProductID")
                typFunctionReturnValue.WarehouseID = .Item("WarehouseID")
                typFunctionReturnValue.BinLocationID = .Item("BinLocationID")
                ' ToString turns a DBNull text column into an empty string instead of failing the
                ' assignment, and the same holds for ManualReason, Reference and
                ' NonTraceSerialBatch.
                typFunctionReturnValue.Serial_Batch = .Item("Serial_Batch").ToString
                typFunctionReturnValue.GradeID = .Item("GradeID")
                typFunctionReturnValue.Qty = .Item("Qty")
                ' DocDateOpenBalQty and TxnDateOpenBalQty are only read. The insert and update
                ' builders in this class never write them.
                typFunctionReturnValue.DocDateOpenBalQty = .Item("DocDateOpenBalQty")
                typFunctionReturnValue.TxnDateOpenBalQty = .Item("TxnDateOpenBalQty")

                ' Nullable date columns are copied only when present. Otherwise the property keeps
                ' whatever value the new object was constructed with, and the builders later pass
                ' that value to Date2SQL.
                If IsDBNull(.Item("TransactionDate")) = False Then
                    typFunctionReturnValue.TransactionDate = .Item("TransactionDate")
                End If

                typFunctionReturnValue.TransactionType = .Item("TransactionType")
                typFunctionReturnValue.ReferenceID = .Item("ReferenceID")
                typFunctionReturnValue.UserID = .Item("UserID")
                typFunctionReturnValue.ReasonID = .Item("ReasonID")
                typFunctionReturnValue.ManualReason = .Item("ManualReason").ToString
                typFunctionReturnValue.Reference = .Item("Reference").ToString
                typFunctionReturnValue.UOMID = .Item("UOMID")
                typFunctionReturnValue.TransactionQty = .Item("TransactionQty")

                If IsDBNull(.Item("DocumentDate")) = False Then
                    typFunctionReturnValue.DocumentDate = .Item("DocumentDate")
                End If

                If IsDBNull(.Item("UseByDate")) = False Then
                    typFunctionReturnValue.UseByDate = .Item("UseByDate")
                End If

                If IsDBNull(.Item("MfgDate")) = False Then
                    typFunctionReturnValue.MfgDate = .Item("MfgDate")
                End If

                typFunctionReturnValue.PackageID = .Item("PackageID")
                typFunctionReturnValue.ReferenceDetailLineID = .Item("ReferenceDetailLineID")
                typFunctionReturnValue.NonTraceSerialBatch = .Item("NonTraceSerialBatch").ToString
                typFunctionReturnValue.isImported = .Item("isImported")

                If IsDBNull(.Item("DateExported")) = False Then
                    typFunctionReturnValue.DateExported = .Item("DateExported")
                End If

                typFunctionReturnValue.isExported = .Item("isExported")

                ' OrderedQty and ReceivedQty are not in GetSQL_WMS_StockTransaction's SELECT, so
                ' this block runs only for tables that carry them, such as one built by
                ' InitialiseDatatable. Only OrderedQty is tested, so ReceivedQty must exist
                ' whenever OrderedQty does.
                If tblTable.Columns.Contains("OrderedQty") = True Then
                    ' CLng rounds to the nearest whole number, with halves going to the even
                    ' neighbour. For example, an OrderedQty of 2.5 becomes 2 and 3.5 becomes 4.
                    typFunctionReturnValue._StockOrderedQty = CLng(.Item("OrderedQty"))
                    typFunctionReturnValue._StockReceivedQty = CLng(.Item("ReceivedQty"))
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFunctionReturnValue
    End Function

    ' ------------------------------------------------------------------------------------------
    ' DESCRIPTION:	This function will populate the typWMS_StockTransaction parameter based
    '               upon the fields in the dtsDataset parameter passed in
    '				By default the 0th item in the record returned will be used. This can be 
    '               changed by passing the lRow parameter with a different default value
    ' ------------------------------------------------------------------------------------------
    Public Shared Function Populate_WMS_StockTransaction(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_StockTransaction
        Dim typFunctionReturnValue As New cls_WMS_StockTransaction

        Try
            ' DatasetIsEmpty answers with three states: Error is logged, False (the dataset holds
            ' data) is mapped, and True (the dataset is empty) falls through with nothing logged.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    ' Only Tables(0) is used, and lRow is passed on unchanged to choose the row.
                    typFunctionReturnValue = Populate_WMS_StockTransaction(dtsDataset.Tables(0), typConnection, lRow)

                ' An empty dataset is not treated as an error, so the caller gets the freshly
                ' constructed object with no message.
                Case TrueFalseErrorType.True

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFunctionReturnValue
    End Function

    ' ------------------------------------------------------------------------------------------
    ' DESCRIPTION:	This function will retrieve the SQL commands to insert / update the given 
    '               typStockTrans array
    ' ------------------------------------------------------------------------------------------
    Public Shared Function SaveStocktransactions(ByVal typStockTrans() As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As String

        ' Nothing is executed here. The statements are joined into one string for the caller to
        ' run as a batch. Each builder's text starts with a space, so adjoining statements stay
        ' separated without a delimiter.
        Dim strSQL As String = ""

        Try
            ' Besides building SQL, the loop changes the objects passed in: any whose DocumentDate
            ' still has year 1 (the default Date) is given Today before its statement is built.
            For iCount As Integer = 0 To typStockTrans.Length - 1

                'If no documentdate has been set, set it to today as this is the transaction date
                If typStockTrans(iCount).DocumentDate.Year = 1 Then typStockTrans(iCount).DocumentDate = Today

                ' An ID above zero selects an UPDATE keyed on that ID, while zero or a negative ID
                ' selects an INSERT. For example, ID 15 yields "... WHERE [ID] = 15" and ID 0
                ' yields a new row. Inserted objects do not get their new ID back from this
                ' method.
                If typStockTrans(iCount).ID > 0 Then
                    strSQL += clsStockTransaction.GetSQL_Update_WMS_StockTransaction(typStockTrans(iCount), typConnection)
                Else
                    strSQL += clsStockTransaction.GetSQL_Insert_WMS_StockTransaction(typStockTrans(iCount), typConnection)
                End If
            Next

        Catch ex As Exception
            ' On any exception the statements gathered so far are thrown away and replaced by a
            ' single EXEC LogCriticalError naming this method, so running the result logs the
            ' failure instead of saving a partial batch.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' List overload with the same steps as the array version: DocumentDate is defaulted to Today
    ''' when its year is 1, ID &gt; 0 chooses UPDATE, and anything else chooses INSERT.
    ''' </summary>
    Public Shared Function SaveStocktransactions(ByVal lstStockTrans As List(Of cls_WMS_StockTransaction), ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            For iCount As Integer = 0 To lstStockTrans.Count - 1

                'If no documentdate has been set, set it to today as this is the transaction date
                If lstStockTrans.Item(iCount).DocumentDate.Year = 1 Then lstStockTrans.Item(iCount).DocumentDate = Today

                If lstStockTrans.Item(iCount).ID > 0 Then
                    strSQL += clsStockTransaction.GetSQL_Update_WMS_StockTransaction(lstStockTrans.Item(iCount), typConnection)
                Else
                    strSQL += clsStockTransaction.GetSQL_Insert_WMS_StockTransaction(lstStockTrans.Item(iCount), typConnection)
                End If
            Next
        Catch ex As Exception
            ' As in the array overload, a failure replaces the whole batch with the
            ' LogCriticalError call.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ' ------------------------------------------------------------------------------------------
    ' DESCRIPTION:	This function will insert the given lstStockTrans list within the current
    '               transaction and set the ID of each inserted record
    ' ------------------------------------------------------------------------------------------
    Public Shared Function InsertStockTransactions(ByVal lstStockTrans As List(Of cls_WMS_StockTransaction), ByVal typConnection As clsConnectionVars) As Boolean
        ' Runs one ExecTransaction per item instead of one batch, so Identity can be read after
        ' each insert and stored on that item before the next one runs. An empty list returns
        ' True.
        Dim blnFunctionReturnValue As Boolean

        Try
            Dim strSQL As String = ""
            For Each typStockTrans As cls_WMS_StockTransaction In lstStockTrans

                strSQL = clsStockTransaction.GetSQL_Insert_WMS_StockTransaction(typStockTrans, typConnection)
                If typConnection.dbcConnector.ExecTransaction(strSQL) = True Then
                    typStockTrans.ID = typConnection.dbcConnector.Identity
                Else
                    ' Stops at the first failed insert with no call to Err_Handler. Earlier items
                    ' have already run in the transaction and hold their new IDs, so the caller
                    ' has to decide whether to roll back.
                    Return False
                End If
            Next
            blnFunctionReturnValue = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            blnFunctionReturnValue = False
        End Try

        Return blnFunctionReturnValue
    End Function

    ' ------------------------------------------------------------------------------------------
    ' DESCRIPTION:	This function will initialise the given dataset for this particular class
    '               of data using the DEFAULT tablename
    '               If no dataset is provided a dataset is created using the default tablename
    ' ------------------------------------------------------------------------------------------
    Public Shared Function InitialiseDataset(ByVal typConnection As clsConnectionVars) As DataSet
        ' Builds a new DataSet whose single table is named "Table" and has this class's column
        ' layout.
        Dim dtsFunctionReturnValue As New DataSet

        Try
            InitialiseDatatable(dtsFunctionReturnValue, "Table", typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsFunctionReturnValue
    End Function

    ' ------------------------------------------------------------------------------------------
    ' Description: Initialise a datatable with the structure required in order to store an record of 
    ' this class type
    ' ------------------------------------------------------------------------------------------
    Public Shared Sub InitialiseDatatable(ByRef dtsDataset As DataSet, ByVal sDataTableName As String, ByVal typConnection As clsConnectionVars)
        ' Can be called more than once. The table is created only if it is missing, and columns
        ' are added only while it has none. A table that already has any columns is left as it is,
        ' even if they differ from the layout below.
        Try
            ' ADD THE TABLE IF IT ISN'T THERE ALREADY
            If dtsDataset.Tables(sDataTableName) Is Nothing = True Then dtsDataset.Tables.Add(sDataTableName)

            'DON'T ADD COLUMNS MORE THAN ONCE
            If dtsDataset.Tables(sDataTableName).Columns.Count > 0 Then Exit Sub

            ' The layout adds display and stock-order columns that are not in the SELECT, such as
            ' BinLocation, ProductCode, ProductDesc, UOM, OrderedQty, ReceivedQty and the
            ' StockOrder fields. OrderedQty and ReceivedQty are what Populate_WMS_StockTransaction
            ' looks for.
            With dtsDataset.Tables(sDataTableName).Columns
                .Add("ID", GetType(Long))
                .Add("PrincipalID", GetType(Long))
                .Add("ProductID", GetType(Long))
                .Add("WarehouseID", GetType(Long))
                .Add("BinLocationID", GetType(Long))
                .Add("BinLocation", GetType(String))
                .Add("Qty", GetType(Double))
                .Add("Serial_Batch", GetType(String))
                .Add("GradeID", GetType(Long))
                .Add("TransactionDate", GetType(Date))
                .Add("TransactionType", GetType(Integer))
                .Add("ReferenceID", GetType(Long))
                .Add("UserID", GetType(Long))
                .Add("ReasonID", GetType(Long))
                .Add("ManualReason", GetType(String))
                .Add("UOMID", GetType(Long))
                .Add("TransactionQty", GetType(Double))
                .Add("DocumentDate", GetType(Date))
                .Add("UseByDate", GetType(Date))
                .Add("MfgDate", GetType(Date))
                .Add("PackageID", GetType(Long))
                .Add("ReferenceDetailLineID", GetType(Long))
                .Add("NonTraceSerialBatch", GetType(String))
                .Add("isImported", GetType(Integer))
                .Add("DateExported", GetType(Date))
                .Add("isExported", GetType(Integer))
                .Add("ProductCode", GetType(String))
                .Add("ProductDesc", GetType(String))
                .Add("TraceabilityID", GetType(Long))
                .Add("UOM", GetType(String))
                .Add("OrderedQty", GetType(Double))
                .Add("ReceivedQty", GetType(Double))
                .Add("StockOrderLineID", GetType(Long))
                .Add("StockOrderBatchID", GetType(Long))
                .Add("IsStockOrderLineID", GetType(Boolean))
            End With

            ' Runs after every column has been added, so SetDefault sees the complete table.
            gcmlFunction.SetDefault(dtsDataset, sDataTableName)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ' ------------------------------------------------------------------------------------------
    ' DESCRIPTION:	This function will return the SQL command used to insert a WMS_StockTransaction record
    '               based upon the typWMS_StockTransaction parameter information.
    ' REQUIRED:		all fields except for the (Tableidname) fields should be filled in
    ' ------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_WMS_StockTransaction(ByVal typWMS_StockTransaction As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As String
        ' The column list and the VALUES list must stay in the same order and the same count (25
        ' each). ID is left out so the database assigns it.
        Dim strFunctionReturnValue As String = ""
        ' Refers to the same object as the parameter, not a copy.
        Dim len_DataManager As cls_WMS_StockTransaction

        Try
            len_DataManager = typWMS_StockTransaction

            strFunctionReturnValue = " INSERT INTO [WMS_StockTransaction] "
            strFunctionReturnValue += " ( "
            strFunctionReturnValue += "  [PrincipalID] "
            strFunctionReturnValue += ", [ProductID] "
            strFunctionReturnValue += ", [WarehouseID] "
            strFunctionReturnValue += ", [BinLocationID] "
            strFunctionReturnValue += ", [Serial_Batch] "
            strFunctionReturnValue += ", [GradeID] "
            strFunctionReturnValue += ", [Qty] "
            strFunctionReturnValue += ", [TransactionDate] "
            strFunctionReturnValue += ", [TransactionType] "
            strFunctionReturnValue += ", [ReferenceID] "
            strFunctionReturnValue += ", [UserID] "
            strFunctionReturnValue += ", [ReasonID] "
            strFunctionReturnValue += ", [ManualReason] "
            strFunctionReturnValue += ", [Reference] "
            strFunctionReturnValue += ", [UOMID] "
            strFunctionReturnValue += ", [TransactionQty] "
            strFunctionReturnValue += ", [DocumentDate] "
            strFunctionReturnValue += ", [UseByDate] "
            strFunctionReturnValue += ", [MfgDate] "
            strFunctionReturnValue += ", [PackageID] "
            strFunctionReturnValue += ", [ReferenceDetailLineID] "
            strFunctionReturnValue += ", [NonTraceSerialBatch] "
            strFunctionReturnValue += ", [isImported] "
            strFunctionReturnValue += ", [DateExported] "
            strFunctionReturnValue += ", [isExported] "
            strFunctionReturnValue += " ) "
            strFunctionReturnValue += " VALUES "
            strFunctionReturnValue += " ( "
            strFunctionReturnValue += "  " & len_DataManager.PrincipalID
            strFunctionReturnValue += ", " & len_DataManager.ProductID
            strFunctionReturnValue += ", " & len_DataManager.WarehouseID
            strFunctionReturnValue += ", " & len_DataManager.BinLocationID
            strFunctionReturnValue += ", " & typConnection.dbcConnector.Str2SQL(len_DataManager.Serial_Batch)
            strFunctionReturnValue += ", " & len_DataManager.GradeID
            ' Qty and TransactionQty are formatted with the invariant culture, so 12.5 is always
            ' written as 12.5. Under a comma-decimal culture, 12,5 would split one value into two
            ' in the VALUES list.
            strFunctionReturnValue += ", " & Convert.ToString(len_DataManager.Qty, System.Globalization.CultureInfo.InvariantCulture)
            ' The object's TransactionDate is ignored on insert. GetDate() stamps the row with the
            ' server's clock when the statement runs, which may be later than when the SQL was
            ' built, for example in a SaveStocktransactions batch.
            strFunctionReturnValue += ", GetDate() "
            strFunctionReturnValue += ", " & len_DataManager.TransactionType
            ' When _SQL_ReferenceID holds text, it is put in unquoted in place of the numeric
            ' ReferenceID, so the server evaluates whatever SQL it contains. It must not be
            ' Nothing, or .Length throws and the method returns the LogCriticalError statement.
            If len_DataManager._SQL_ReferenceID.Length > 0 Then
                strFunctionReturnValue += ", " & len_DataManager._SQL_ReferenceID
            Else
                strFunctionReturnValue += ", " & len_DataManager.ReferenceID
            End If
            strFunctionReturnValue += ", " & len_DataManager.UserID
            strFunctionReturnValue += ", " & len_DataManager.ReasonID
            strFunctionReturnValue += ", " & typConnection.dbcConnector.Str2SQL(len_DataManager.ManualReason)
            strFunctionReturnValue += ", " & typConnection.dbcConnector.Str2SQL(len_DataManager.Reference)
            strFunctionReturnValue += ", " & len_DataManager.UOMID
            strFunctionReturnValue += ", " & Convert.ToString(len_DataManager.TransactionQty, System.Globalization.CultureInfo.InvariantCulture)
            strFunctionReturnValue += ", " & typConnection.dbcConnector.Date2SQL(len_DataManager.DocumentDate)
            strFunctionReturnValue += ", " & typConnection.dbcConnector.Date2SQL(len_DataManager.UseByDate)
            strFunctionReturnValue += ", " & typConnection.dbcConnector.Date2SQL(len_DataManager.MfgDate)
            strFunctionReturnValue += ", " & len_DataManager.PackageID
            strFunctionReturnValue += ", " & len_DataManager.ReferenceDetailLineID
            strFunctionReturnValue += ", " & typConnection.dbcConnector.Str2SQL(len_DataManager.NonTraceSerialBatch)
            strFunctionReturnValue += ", " & len_DataManager.isImported
            strFunctionReturnValue += ", " & typConnection.dbcConnector.Date2SQL(len_DataManager.DateExported)
            strFunctionReturnValue += ", " & len_DataManager.isExported
            strFunctionReturnValue += " ) "

        Catch ex As Exception
            ' The replacement statement keeps the batch valid SQL while recording which builder
            ' failed.
            strFunctionReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strFunctionReturnValue
    End Function

    ' ------------------------------------------------------------------------------------------
    ' DESCRIPTION:	This function will return the SQL command used to update a WMS_StockTransaction record
    '               based upon the typWMS_StockTransaction parameter information.
    '				The typWMS_StockTransaction.(Tableidname) field MUST be filled in
    ' ------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_WMS_StockTransaction(ByVal typWMS_StockTransaction As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As String
        ' Unlike the insert, the update writes TransactionDate from the object and does not use
        ' _SQL_ReferenceID. It sets every column listed, so fields left at their defaults
        ' overwrite what is stored.
        Dim strFunctionReturnValue As String = ""
        Dim len_DataManager As cls_WMS_StockTransaction


        Try
            len_DataManager = typWMS_StockTransaction

            strFunctionReturnValue = " UPDATE [WMS_StockTransaction] "
            strFunctionReturnValue += " SET "
            strFunctionReturnValue += "  [PrincipalID] = " & len_DataManager.PrincipalID
            strFunctionReturnValue += ", [ProductID] = " & len_DataManager.ProductID
            strFunctionReturnValue += ", [WarehouseID] = " & len_DataManager.WarehouseID
            strFunctionReturnValue += ", [BinLocationID] = " & len_DataManager.BinLocationID
            strFunctionReturnValue += ", [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(len_DataManager.Serial_Batch)
            strFunctionReturnValue += ", [GradeID] = " & len_DataManager.GradeID
            strFunctionReturnValue += ", [Qty] = " & Convert.ToString(len_DataManager.Qty, System.Globalization.CultureInfo.InvariantCulture)
            strFunctionReturnValue += ", [TransactionDate] = " & typConnection.dbcConnector.Date2SQL(len_DataManager.TransactionDate)
            strFunctionReturnValue += ", [TransactionType] = " & len_DataManager.TransactionType
            strFunctionReturnValue += ", [ReferenceID] = " & len_DataManager.ReferenceID
            strFunctionReturnValue += ", [UserID] = " & len_DataManager.UserID
            strFunctionReturnValue += ", [ReasonID] = " & len_DataManager.ReasonID
            strFunctionReturnValue += ", [ManualReason] = " & typConnection.dbcConnector.Str2SQL(len_DataManager.ManualReason)
            strFunctionReturnValue += ", [Reference] = " & typConnection.dbcConnector.Str2SQL(len_DataManager.Reference)
            strFunctionReturnValue += ", [UOMID] = " & len_DataManager.UOMID
            strFunctionReturnValue += ", [TransactionQty] = " & Convert.ToString(len_DataManager.TransactionQty, System.Globalization.CultureInfo.InvariantCulture)
            strFunctionReturnValue += ", [DocumentDate] = " & typConnection.dbcConnector.Date2SQL(len_DataManager.DocumentDate)
            strFunctionReturnValue += ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(len_DataManager.UseByDate)
            strFunctionReturnValue += ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(len_DataManager.MfgDate)
            strFunctionReturnValue += ", [PackageID] = " & len_DataManager.PackageID
            strFunctionReturnValue += ", [ReferenceDetailLineID] = " & len_DataManager.ReferenceDetailLineID
            strFunctionReturnValue += ", [NonTraceSerialBatch] = " & typConnection.dbcConnector.Str2SQL(len_DataManager.NonTraceSerialBatch)
            strFunctionReturnValue += ", [isImported] = " & len_DataManager.isImported
            strFunctionReturnValue += ", [DateExported] = " & typConnection.dbcConnector.Date2SQL(len_DataManager.DateExported)
            strFunctionReturnValue += ", [isExported] = " & len_DataManager.isExported
            ' The row is chosen only by ID. For example, ID 7 gives "... WHERE  [ID]  = 7". An ID
            ' that matches no row changes nothing.
            strFunctionReturnValue += " WHERE "
            strFunctionReturnValue += " [ID] "
            strFunctionReturnValue += " = "
            strFunctionReturnValue &= len_DataManager.ID

        Catch ex As Exception
            strFunctionReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strFunctionReturnValue
    End Function
#End Region

#Region "SQL"

    ' ------------------------------------------------------------------------------------------
    ' DESCRIPTION:	This will return the Select SQL statement for clsWMS_StockTransaction with the
    '               conditions given in the Search clause 
    '               e.g. WHERE [Item] = 'Bleh'
    ' ------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_WMS_StockTransaction(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        ' The column names here must match those read in Populate_WMS_StockTransaction. A column
        ' added to the table must be added both here and there, or mapping throws on the missing
        ' column.
        Dim strSQLCommand As String = ""

        Try

            strSQLCommand = " SELECT "
            strSQLCommand += "  [ID] "
            strSQLCommand += ", [PrincipalID] "
            strSQLCommand += ", [ProductID] "
            strSQLCommand += ", [WarehouseID] "
            strSQLCommand += ", [BinLocationID] "
            strSQLCommand += ", [Serial_Batch] "
            strSQLCommand += ", [GradeID] "
            strSQLCommand += ", [Qty] "
            strSQLCommand += ", [DocDateOpenBalQty] "
            strSQLCommand += ", [TxnDateOpenBalQty] "
            strSQLCommand += ", [TransactionDate] "
            strSQLCommand += ", [TransactionType] "
            strSQLCommand += ", [ReferenceID] "
            strSQLCommand += ", [UserID] "
            strSQLCommand += ", [ReasonID] "
            strSQLCommand += ", [ManualReason] "
            strSQLCommand += ", [Reference] "
            strSQLCommand += ", [UOMID] "
            strSQLCommand += ", [TransactionQty] "
            strSQLCommand += ", [DocumentDate] "
            strSQLCommand += ", [UseByDate] "
            strSQLCommand += ", [MfgDate] "
            strSQLCommand += ", [PackageID] "
            strSQLCommand += ", [ReferenceDetailLineID]"
            strSQLCommand += ", [NonTraceSerialBatch] "
            strSQLCommand += ", [isImported] "
            strSQLCommand += ", [DateExported] "
            strSQLCommand += ", [isExported] "
            strSQLCommand += " FROM [WMS_StockTransaction] "
            ' sCondition is appended unchanged. The FROM text ends with a space, so a condition
            ' such as "WHERE [ID] = 5" can be passed without a leading space.
            strSQLCommand += sCondition

        Catch ex As Exception
            ' On failure the caller receives an EXEC LogCriticalError statement instead of a
            ' SELECT, so running it returns no stock transaction rows.
            strSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQLCommand
    End Function
#End Region

End Class
