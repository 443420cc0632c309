' Maps rows of the GM_StockTransactionRequest table to and from cls_GM_StockTransactionRequest
' objects using SQL text assembled by string concatenation. Shared builder methods produce SELECT,
' INSERT, UPDATE and DELETE statements; the Insert, Update and Get methods pass that text to the
' dbcConnector held in clsConnectionVars, and reads hand the returned DataSet to
' Populate_GM_StockTransactionRequest. Failures go to the same argument's chlHandler instead of
' being thrown, so callers see a False result, a default-filled object or a logging statement in
' place of SQL. SetProcessed marks rows by batch and line number and can join a caller's
' transaction or run its own.
Option Strict Off
Option Explicit On

''' <summary>
''' Has only Shared members and keeps no state of its own; every call receives its connector and
''' error handler through the clsConnectionVars argument.
''' </summary>
Public Class clsGMStockTransactionRequest

    ''' <summary>
    ''' Copies one row of the first table of dtsDataset into a new object, reading columns by name,
    ''' so column order in the SELECT does not matter but every named column must be present or the
    ''' lookup throws.
    ''' </summary>
    Public Shared Function Populate_GM_StockTransactionRequest(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_GM_StockTransactionRequest

        ' Created before the Try so the method can return an object even when reading fails or the
        ' dataset is empty.
        Dim typThis As New cls_GM_StockTransactionRequest

        Try

            ' DatasetIsEmpty gives a three-way answer; only False fills the object, True has no
            ' branch and so returns an all-default object, and Error is reported.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.False

                    ' lRow is a Long but row indexing needs an Integer, hence CInt; a row number
                    ' beyond the table's row count throws and is caught below.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))

                        ' Numeric columns are converted directly, so a DBNull in any of them
                        ' throws InvalidCastException, leaving the fields set so far filled and
                        ' the rest at defaults.
                        typThis.ID = CLng(.Item("ID"))
                        ' String columns use ToString, which turns DBNull into an empty string
                        ' rather than failing.
                        typThis.BatchNo = .Item("BatchNo").ToString
                        typThis.LineNumber = CInt(.Item("LineNumber"))
                        typThis.MessageType = .Item("MessageType").ToString
                        typThis.CustomerOrderNo = .Item("CustomerOrderNo").ToString
                        typThis.CustomerOrderType = .Item("CustomerOrderType").ToString
                        typThis.ProductCode = .Item("ProductCode").ToString
                        ' Nullable dates are guarded with IsDBNull; when the column is NULL the
                        ' property keeps its default Date value.
                        If Not IsDBNull(.Item("DocumentDate")) Then typThis.DocumentDate = CDate(.Item("DocumentDate"))
                        typThis.TransactionQty = CDbl(.Item("TransactionQty"))
                        typThis.ShipName_Instructions1 = .Item("ShipName_Instructions1").ToString
                        typThis.ShipAdd1_Instructions2 = .Item("ShipAdd1_Instructions2").ToString
                        typThis.ShipAdd2_Instructions3 = .Item("ShipAdd2_Instructions3").ToString
                        typThis.ShipAdd3_Instructions4 = .Item("ShipAdd3_Instructions4").ToString
                        typThis.Comment = .Item("Comment").ToString
                        typThis.CancelType = CInt(.Item("CancelType"))
                        typThis.COD_AmountToCollect = CDbl(.Item("COD_AmountToCollect"))
                        typThis.NameOfPersonPaying = .Item("NameOfPersonPaying").ToString
                        ' CType to an enum does not check the value, so a stored number with no
                        ' matching member is still accepted.
                        typThis.DocumentType = CType(.Item("DocumentType"), eGMCancelType)
                        If Not IsDBNull(.Item("DownloadDate")) Then typThis.DownloadDate = CDate(.Item("DownloadDate"))
                        ' The stored flag is read as DBConnector.YesNoType, the same enum
                        ' SetProcessed writes with its Yes member.
                        typThis.Processed = CType(.Item("Processed"), DBConnector.YesNoType)
                        If Not IsDBNull(.Item("ProcessedDate")) Then typThis.ProcessedDate = CDate(.Item("ProcessedDate"))
                        typThis.OrderID = CLng(.Item("OrderID"))
                        typThis.ConsignmentID = CLng(.Item("ConsignmentID"))

                    End With

                ' Reports the connector's last exception; the object returned is still the empty
                ' default one.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)

            End Select

        Catch exError As Exception
            ' Any conversion or indexing failure lands here, and the partly filled object is still
            ' returned below.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, vbCritical)

        End Try

        ' Never Nothing, so callers cannot use a Nothing check to detect a missing row.
        Return typThis

    End Function

    ''' <summary>
    ''' Rewrites every column of the row whose ID matches the object, returning ExecSQL's result.
    ''' </summary>
    Public Shared Function UpdateGM_StockTransactionRequest( _
            ByVal typGM_StockTransactionRequest As cls_GM_StockTransactionRequest, _
            ByVal typConnection As clsConnectionVars) As Boolean

        ' Stays False if an exception occurs before ExecSQL returns.
        UpdateGM_StockTransactionRequest = False

        Try

            Dim strSQL As String = ""

            ' If the builder failed it returns an EXEC LogCriticalError statement, and that
            ' statement is what gets executed here.
            strSQL = GetSQL_Update_GM_StockTransactionRequest(typGM_StockTransactionRequest, typConnection)
            UpdateGM_StockTransactionRequest = typConnection.dbcConnector.ExecSQL(strSQL)

            ' A False from ExecSQL is reported with the connector's own stored exception, not a
            ' new one.
            If Not UpdateGM_StockTransactionRequest Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException(), _
                                                     vbCritical)
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, vbCritical)

        End Try

    End Function

    ''' <summary>
    ''' Adds the object as a new row through the INSERT builder; True means ExecSQL reported
    ''' success.
    ''' </summary>
    Public Shared Function InsertGM_StockTransactionRequest( _
            ByVal typGM_StockTransactionRequest As cls_GM_StockTransactionRequest, _
            ByVal typConnection As clsConnectionVars) As Boolean

        InsertGM_StockTransactionRequest = False

        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_Insert_GM_StockTransactionRequest(typGM_StockTransactionRequest, typConnection)
            ' The ID of the new row is not read back, so the object's ID is unchanged after the
            ' call.
            InsertGM_StockTransactionRequest = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not InsertGM_StockTransactionRequest Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException(), _
                                                     vbCritical)
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, vbCritical)

        End Try

    End Function

    ''' <summary>
    ''' Returns the INSERT text for all columns except ID; the column list and the VALUES list must
    ''' stay in the same order, one value per column.
    ''' </summary>
    Public Shared Function GetSQL_Insert_GM_StockTransactionRequest(ByVal typGM_StockTransactionRequest As cls_GM_StockTransactionRequest, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_GM_StockTransactionRequest = ""
        Try

            With typGM_StockTransactionRequest

                ' The With block lets the VALUES part read the object's properties through the
                ' leading dot.
                GetSQL_Insert_GM_StockTransactionRequest = " INSERT INTO [GM_StockTransactionRequest] "
                GetSQL_Insert_GM_StockTransactionRequest &= " ( "
                ' [ID] is not listed, so any value already in the object's ID is ignored on
                ' insert.
                GetSQL_Insert_GM_StockTransactionRequest &= "  [BatchNo] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [LineNumber] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [MessageType] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [CustomerOrderNo] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [CustomerOrderType] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [ProductCode] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [DocumentDate] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [TransactionQty] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [ShipName_Instructions1] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [ShipAdd1_Instructions2] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [ShipAdd2_Instructions3] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [ShipAdd3_Instructions4] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [Comment] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [CancelType] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [COD_AmountToCollect] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [NameOfPersonPaying] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [DocumentType] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [DownloadDate] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [Processed] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [ProcessedDate] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [OrderID] "
                GetSQL_Insert_GM_StockTransactionRequest &= ", [ConsignmentID] "
                GetSQL_Insert_GM_StockTransactionRequest &= " ) "
                GetSQL_Insert_GM_StockTransactionRequest &= " VALUES "
                GetSQL_Insert_GM_StockTransactionRequest &= " ( "
                ' Every text property goes through Str2SQL, the connector's routine for turning a
                ' string into a SQL literal.
                GetSQL_Insert_GM_StockTransactionRequest &= "  " & typConnection.dbcConnector.Str2SQL(.BatchNo)
                ' Integer values are concatenated as plain digits with no quoting.
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & CStr(.LineNumber)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & typConnection.dbcConnector.Str2SQL(.MessageType)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerOrderNo)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerOrderType)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & typConnection.dbcConnector.Str2SQL(.ProductCode)
                ' Dates go through Date2SQL, including the default Date left by Populate when the
                ' source column was NULL.
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & typConnection.dbcConnector.Date2SQL(.DocumentDate)
                ' InvariantCulture keeps the decimal point a period; for example 12.5 under a
                ' comma-decimal culture would become 12,5 and add an extra value to the list,
                ' breaking the column count.
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & .TransactionQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & typConnection.dbcConnector.Str2SQL(.ShipName_Instructions1)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & typConnection.dbcConnector.Str2SQL(.ShipAdd1_Instructions2)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & typConnection.dbcConnector.Str2SQL(.ShipAdd2_Instructions3)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & typConnection.dbcConnector.Str2SQL(.ShipAdd3_Instructions4)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & CStr(.CancelType)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & .COD_AmountToCollect.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & typConnection.dbcConnector.Str2SQL(.NameOfPersonPaying)
                ' CStr on an enum gives its underlying number, so DocumentType and Processed are
                ' stored as integers, not member names.
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & CStr(.DocumentType)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & typConnection.dbcConnector.Date2SQL(.DownloadDate)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & CStr(.Processed)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & typConnection.dbcConnector.Date2SQL(.ProcessedDate)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & CStr(.OrderID)
                GetSQL_Insert_GM_StockTransactionRequest &= ", " & CStr(.ConsignmentID)
                GetSQL_Insert_GM_StockTransactionRequest &= " ) "

            End With

        Catch exError As Exception
            ' On failure the result is an EXEC LogCriticalError call carrying this method's name,
            ' so a caller that runs the text calls that procedure instead of sending an empty
            ' statement.
            GetSQL_Insert_GM_StockTransactionRequest = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, vbCritical)

        End Try

    End Function

    ''' <summary>
    ''' Returns an UPDATE that sets every column except ID, using the same literal conversions as
    ''' the INSERT builder, for the row keyed by the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_GM_StockTransactionRequest(ByVal typGM_StockTransactionRequest As cls_GM_StockTransactionRequest, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_GM_StockTransactionRequest = ""
        Try

            With typGM_StockTransactionRequest

                GetSQL_Update_GM_StockTransactionRequest = " UPDATE [GM_StockTransactionRequest] "
                GetSQL_Update_GM_StockTransactionRequest &= " SET "
                ' Each SET item except the first starts with a comma, so a column added or removed
                ' must keep that pattern.
                GetSQL_Update_GM_StockTransactionRequest &= "  [BatchNo] = " & typConnection.dbcConnector.Str2SQL(.BatchNo)
                GetSQL_Update_GM_StockTransactionRequest &= ", [LineNumber] = " & CStr(.LineNumber)
                GetSQL_Update_GM_StockTransactionRequest &= ", [MessageType] = " & typConnection.dbcConnector.Str2SQL(.MessageType)
                GetSQL_Update_GM_StockTransactionRequest &= ", [CustomerOrderNo] = " & typConnection.dbcConnector.Str2SQL(.CustomerOrderNo)
                GetSQL_Update_GM_StockTransactionRequest &= ", [CustomerOrderType] = " & typConnection.dbcConnector.Str2SQL(.CustomerOrderType)
                GetSQL_Update_GM_StockTransactionRequest &= ", [ProductCode] = " & typConnection.dbcConnector.Str2SQL(.ProductCode)
                GetSQL_Update_GM_StockTransactionRequest &= ", [DocumentDate] = " & typConnection.dbcConnector.Date2SQL(.DocumentDate)
                ' Invariant formatting here has the same purpose as in the INSERT builder: a comma
                ' decimal would split the value and break the statement.
                GetSQL_Update_GM_StockTransactionRequest &= ", [TransactionQty] = " & .TransactionQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_GM_StockTransactionRequest &= ", [ShipName_Instructions1] = " & typConnection.dbcConnector.Str2SQL(.ShipName_Instructions1)
                GetSQL_Update_GM_StockTransactionRequest &= ", [ShipAdd1_Instructions2] = " & typConnection.dbcConnector.Str2SQL(.ShipAdd1_Instructions2)
                GetSQL_Update_GM_StockTransactionRequest &= ", [ShipAdd2_Instructions3] = " & typConnection.dbcConnector.Str2SQL(.ShipAdd2_Instructions3)
                GetSQL_Update_GM_StockTransactionRequest &= ", [ShipAdd3_Instructions4] = " & typConnection.dbcConnector.Str2SQL(.ShipAdd3_Instructions4)
                GetSQL_Update_GM_StockTransactionRequest &= ", [Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment)
                GetSQL_Update_GM_StockTransactionRequest &= ", [CancelType] = " & CStr(.CancelType)
                GetSQL_Update_GM_StockTransactionRequest &= ", [COD_AmountToCollect] = " & .COD_AmountToCollect.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_GM_StockTransactionRequest &= ", [NameOfPersonPaying] = " & typConnection.dbcConnector.Str2SQL(.NameOfPersonPaying)
                GetSQL_Update_GM_StockTransactionRequest &= ", [DocumentType] = " & CStr(.DocumentType)
                GetSQL_Update_GM_StockTransactionRequest &= ", [DownloadDate] = " & typConnection.dbcConnector.Date2SQL(.DownloadDate)
                GetSQL_Update_GM_StockTransactionRequest &= ", [Processed] = " & CStr(.Processed)
                GetSQL_Update_GM_StockTransactionRequest &= ", [ProcessedDate] = " & typConnection.dbcConnector.Date2SQL(.ProcessedDate)
                GetSQL_Update_GM_StockTransactionRequest &= ", [OrderID] = " & CStr(.OrderID)
                GetSQL_Update_GM_StockTransactionRequest &= ", [ConsignmentID] = " & CStr(.ConsignmentID)
                ' The row is matched by ID alone; every other column, including BatchNo and
                ' LineNumber, is overwritten from the object.
                GetSQL_Update_GM_StockTransactionRequest &= " WHERE "
                GetSQL_Update_GM_StockTransactionRequest &= " [ID] "
                GetSQL_Update_GM_StockTransactionRequest &= " = "
                ' The ID is a whole number, so CStr yields plain digits that need no quoting.
                GetSQL_Update_GM_StockTransactionRequest &= CStr(.ID)

            End With

        Catch exError As Exception
            GetSQL_Update_GM_StockTransactionRequest = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, vbCritical)

        End Try

    End Function

    ''' <summary>
    ''' Only builds the DELETE text for the object's ID; no method in this class executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_GM_StockTransactionRequest(ByVal typGM_StockTransactionRequest As cls_GM_StockTransactionRequest, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_GM_StockTransactionRequest = ""
        Try

            ' T-SQL accepts DELETE without FROM, so this form deletes from the named table.
            GetSQL_Delete_GM_StockTransactionRequest = " DELETE [GM_StockTransactionRequest] "
            GetSQL_Delete_GM_StockTransactionRequest &= " WHERE "
            ' Only the ID is read from the object, so the other properties may hold anything.
            GetSQL_Delete_GM_StockTransactionRequest &= " [ID] = " & CStr(typGM_StockTransactionRequest.ID)

        Catch exError As Exception
            GetSQL_Delete_GM_StockTransactionRequest = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, vbCritical)

        End Try

    End Function

    ''' <summary>
    ''' Returns a SELECT of every column, including ID, in the names
    ''' Populate_GM_StockTransactionRequest reads.
    ''' </summary>
    Public Shared Function GetSQL_GM_StockTransactionRequest(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_GM_StockTransactionRequest = ""

        Try

            GetSQL_GM_StockTransactionRequest = " SELECT "
            GetSQL_GM_StockTransactionRequest &= "  [ID] "
            GetSQL_GM_StockTransactionRequest &= ", [BatchNo] "
            GetSQL_GM_StockTransactionRequest &= ", [LineNumber] "
            GetSQL_GM_StockTransactionRequest &= ", [MessageType] "
            GetSQL_GM_StockTransactionRequest &= ", [CustomerOrderNo] "
            GetSQL_GM_StockTransactionRequest &= ", [CustomerOrderType] "
            GetSQL_GM_StockTransactionRequest &= ", [ProductCode] "
            GetSQL_GM_StockTransactionRequest &= ", [DocumentDate] "
            GetSQL_GM_StockTransactionRequest &= ", [TransactionQty] "
            GetSQL_GM_StockTransactionRequest &= ", [ShipName_Instructions1] "
            GetSQL_GM_StockTransactionRequest &= ", [ShipAdd1_Instructions2] "
            GetSQL_GM_StockTransactionRequest &= ", [ShipAdd2_Instructions3] "
            GetSQL_GM_StockTransactionRequest &= ", [ShipAdd3_Instructions4] "
            GetSQL_GM_StockTransactionRequest &= ", [Comment] "
            GetSQL_GM_StockTransactionRequest &= ", [CancelType] "
            GetSQL_GM_StockTransactionRequest &= ", [COD_AmountToCollect] "
            GetSQL_GM_StockTransactionRequest &= ", [NameOfPersonPaying] "
            GetSQL_GM_StockTransactionRequest &= ", [DocumentType] "
            GetSQL_GM_StockTransactionRequest &= ", [DownloadDate] "
            GetSQL_GM_StockTransactionRequest &= ", [Processed] "
            GetSQL_GM_StockTransactionRequest &= ", [ProcessedDate] "
            GetSQL_GM_StockTransactionRequest &= ", [OrderID] "
            GetSQL_GM_StockTransactionRequest &= ", [ConsignmentID] "
            ' The table name ends with a space so an appended condition still forms valid SQL.
            GetSQL_GM_StockTransactionRequest &= " FROM [GM_StockTransactionRequest] "
            ' sCondition is appended verbatim, so it must supply its own keyword such as WHERE or
            ' ORDER BY; the empty default selects every row.
            GetSQL_GM_StockTransactionRequest &= sCondition

        Catch exError As Exception
            GetSQL_GM_StockTransactionRequest = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, vbCritical)

        End Try

    End Function

    ''' <summary>
    ''' Loads one request by primary key by building a WHERE clause and delegating to the String
    ''' overload.
    ''' </summary>
    Public Shared Function GetGM_StockTransactionRequest(ByVal lGM_StockTransactionRequestID As Long, ByVal typConnection As clsConnectionVars) As cls_GM_StockTransactionRequest

        ' Pre-assigned so a failure in building or running the query still returns a default
        ' object.
        GetGM_StockTransactionRequest = New cls_GM_StockTransactionRequest

        Try

            ' Overload resolution picks the String version here because the first argument is a
            ' concatenated string.
            GetGM_StockTransactionRequest = GetGM_StockTransactionRequest(" WHERE [ID] = " & CStr(lGM_StockTransactionRequestID), typConnection)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, vbCritical)

        End Try

    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and fills an object from the result.
    ''' </summary>
    Public Shared Function GetGM_StockTransactionRequest(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_GM_StockTransactionRequest

        GetGM_StockTransactionRequest = New cls_GM_StockTransactionRequest

        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_GM_StockTransactionRequest(typConnection, sSearchClause)
            ' Only row 0 is read, so when the clause matches several rows the rest are ignored,
            ' and when it matches none the object is left at defaults.
            GetGM_StockTransactionRequest = Populate_GM_StockTransactionRequest(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, vbCritical)

        End Try

    End Function

    ''' <summary>
    ''' Marks the row identified by batch number and line number as processed, optionally storing
    ''' order and consignment IDs, and returns True only if the update ran and, when this method
    ''' owns the transaction, the commit succeeded.
    ''' </summary>
    Public Shared Function SetProcessed(ByVal sBatchNo As String, ByVal iLineNo As Integer, ByVal typConnection As clsConnectionVars, Optional ByVal lOrderID As Long = 0, Optional ByVal lConsignmentID As Long = 0, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        ' Stays False if an exception is thrown before ExecTransaction returns.
        SetProcessed = False

        Try

            Dim strSQL As String = ""

            With typConnection.dbcConnector

                strSQL = "UPDATE [GM_StockTransactionRequest] "
                strSQL &= " SET "
                ' CStr of the enum member writes its numeric value, the same form the INSERT and
                ' UPDATE builders use.
                strSQL &= " [Processed] = " & CStr(DBConnector.YesNoType.Yes)
                ' getdate() takes the timestamp from the database server clock, not the client's.
                strSQL &= " , [ProcessedDate] = getdate() "
                ' Zero or negative IDs leave the stored value alone; for example lOrderID = 42
                ' with lConsignmentID = 0 adds only ", [OrderID] = 42" to the SET list.
                If lOrderID > 0 Then strSQL &= " , [OrderID] = " & CStr(lOrderID)
                If lConsignmentID > 0 Then strSQL &= " , [ConsignmentID] = " & CStr(lConsignmentID)
                strSQL &= " WHERE "
                ' The row is found by BatchNo and LineNumber rather than ID, so every row sharing
                ' that pair is updated.
                strSQL &= " [BatchNo] = " & .Str2SQL(sBatchNo)
                strSQL &= " AND [LineNumber] = " & CStr(iLineNo)

                ' When bWithinTxn is True the caller has already begun a transaction on this
                ' connector and keeps responsibility for committing or rolling it back.
                If Not bWithinTxn Then .BeginTransaction()

                ' ExecTransaction is used in both modes, so the statement always runs on the
                ' connector's transaction.
                SetProcessed = .ExecTransaction(strSQL)

                If Not bWithinTxn Then
                    ' The commit is tried only after a successful update, and its own result
                    ' replaces the return value.
                    If SetProcessed Then SetProcessed = .CommitTransaction()
                    ' Rolls back when either the update or the commit returned False, so a failed
                    ' call leaves no partial change in its own transaction.
                    If Not SetProcessed Then .RollbackTransaction()
                End If

            End With

        Catch exError As Exception
            ' An exception is only reported here; the method returns False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, vbCritical)

        End Try

    End Function

End Class
