''' <summary>
''' Reads, writes and deletes rows of the WMS_ReceiptTransaction table by building SQL text and
''' handing it to the connection's connector. The GetSQL_ functions only build statements.
''' InsertWMS_ and UpdateWMS_ wrap their statement in a begin, execute, commit or rollback sequence.
''' GetWMS_ runs the select from GetSQL_WMS_ReceiptTransaction and maps the first row through
''' Populate_WMS_ReceiptTransaction. Each function catches its own exceptions and passes them to the
''' connection's handler, so callers read failure from the result: False, a default record, or a
''' LogCriticalError call in place of the SQL.
''' </summary>
Public Class clsWMS_ReceiptTransaction
    Public Shared Function Populate_WMS_ReceiptTransaction(ByVal dtsDataset As DataSet, _
                                                           ByVal typConnection As clsConnectionVars, _
                                                           Optional ByVal iRow As Integer = 0) As cls_WMS_ReceiptTransaction

        Dim typWMS_ReceiptTransaction As New cls_WMS_ReceiptTransaction

        Try
            ' The False answer is the case treated as having data to read. An empty (True) result
            ' matches neither case, so the caller gets the new record with ID still 0.
            Dim dbsResult As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case dbsResult
                Case DBConnector.TrueFalseErrorType.[False]
                    ' iRow picks the row of the first table. A row past the end throws, the Catch
                    ' reports it, and the unfilled record is returned.
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' ID, ReceiptID, TransactionQty and TransactionType are converted without
                        ' a DBNull check, so a null in any of them throws and the record comes
                        ' back filled only up to that column. The two dates keep their default
                        ' when null.
                        typWMS_ReceiptTransaction.ID = CLng(.Item("ID"))
                        typWMS_ReceiptTransaction.ReceiptID = CLng(.Item("ReceiptID"))
                        If Not IsDBNull(.Item("DocumentDate")) Then typWMS_ReceiptTransaction.DocumentDate = CDate(.Item("DocumentDate"))
                        If Not IsDBNull(.Item("TransactionDate")) Then typWMS_ReceiptTransaction.TransactionDate = CDate(.Item("TransactionDate"))
                        typWMS_ReceiptTransaction.TransactionQty = CDbl(.Item("TransactionQty"))
                        typWMS_ReceiptTransaction.TransactionType = CInt(.Item("TransactionType"))
                    End With

                Case DBConnector.TrueFalseErrorType.Error
                    ' The connector's stored exception is reported, and the record returned is
                    ' still the empty one.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Populate_WMS_ReceiptTransaction = typWMS_ReceiptTransaction

    End Function
    Public Shared Function UpdateWMS_ReceiptTransaction(ByVal typWMS_ReceiptTransaction As cls_WMS_ReceiptTransaction, _
                                                        ByVal typConnection As clsConnectionVars) As Boolean
        UpdateWMS_ReceiptTransaction = False

        Try
            Dim sSQL As String = ""

            ' The update runs inside its own transaction, so the result is True only when both the
            ' statement and the commit succeed.
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_WMS_ReceiptTransaction(typWMS_ReceiptTransaction, typConnection)
            UpdateWMS_ReceiptTransaction = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit is tried only after a successful execute. Its result replaces the return
            ' value, so a failed commit also leads to the rollback and report below.
            If UpdateWMS_ReceiptTransaction = True Then UpdateWMS_ReceiptTransaction = typConnection.dbcConnector.CommitTransaction()

            If UpdateWMS_ReceiptTransaction = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Shared Function InsertWMS_ReceiptTransaction(ByVal typWMS_ReceiptTransaction As cls_WMS_ReceiptTransaction, _
                                                        ByVal typConnection As clsConnectionVars) As Boolean
        InsertWMS_ReceiptTransaction = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            ' Overload resolution picks the GetSQL_Insert_WMS_ReceiptTransaction that takes a
            ' cls_WMS_ReceiptTransaction, so ReceiptID must already be set on the record.
            sSQL = GetSQL_Insert_WMS_ReceiptTransaction(typWMS_ReceiptTransaction, typConnection)
            InsertWMS_ReceiptTransaction = typConnection.dbcConnector.ExecTransaction(sSQL)

            If InsertWMS_ReceiptTransaction = True Then InsertWMS_ReceiptTransaction = typConnection.dbcConnector.CommitTransaction()

            If InsertWMS_ReceiptTransaction = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' After the report, the connector's stored error is cleared.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Insert_WMS_ReceiptTransaction(ByVal typBinReceipt As cls_WMS_ProdWHBatchBinReceipt, ByVal typTransaction As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typBinReceipt
                sSQL &= " DECLARE @BinReceiptID AS BigInt " & vbNewLine
                sSQL &= " SET @BinReceiptID = "
                ' A positive ID is written as is, while zero or a negative ID switches to the
                ' subquery below.
                If .ID > 0 Then
                    sSQL &= "  " & .ID & vbNewLine
                Else
                    'get receipt id
                    sSQL &= " ( SELECT TOP 1 ID " & vbNewLine
                    sSQL &= "   FROM WMS_ProdWHBatchBinReceipt " & vbNewLine
                    ' The subquery matches on bin, reference type, reference ID and flag. TOP 1
                    ' with no ORDER BY takes any one matching row when several exist, and no match
                    ' leaves @BinReceiptID NULL.
                    sSQL &= "   WHERE ProdWHBatchBinID = " & .ProdWHBatchBinID
                    sSQL &= "   AND ReferenceTypeID = " & .ReferenceTypeID & " AND ReferenceID = " & .ReferenceID & vbNewLine

                    ' ReceiptDate is matched only when NegativeReceiptFlag is No; for any other
                    ' flag the date plays no part. .Date drops the time before Date2SQL formats
                    ' it.
                    If .NegativeReceiptFlag = DBConnector.YesNoType.No Then
                        sSQL &= " AND ReceiptDate = " & typConnection.dbcConnector.Date2SQL(.ReceiptDate.Date) & vbNewLine
                    End If

                    sSQL &= "   AND NegativeReceiptFlag = " & .NegativeReceiptFlag & vbNewLine
                    sSQL &= " ) " & vbNewLine

                End If
            End With

            With typTransaction
                sSQL &= " INSERT INTO [WMS_ReceiptTransaction] " & vbNewLine
                sSQL &= " ( "
                sSQL &= "  [ReceiptID] "
                sSQL &= ", [DocumentDate] "
                sSQL &= ", [TransactionDate] "
                sSQL &= ", [TransactionQty] "
                sSQL &= ", [TransactionType] "
                sSQL &= " ) " & vbNewLine
                sSQL &= " VALUES " & vbNewLine
                sSQL &= " ( "
                sSQL &= "  @BinReceiptID "
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DocumentDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TransactionDate)
                ' The quantity takes its sign from the transaction's Qty and its size from the
                ' receipt's SOHQty. For example, Qty -3 with SOHQty 10 writes -10, Qty 5 with
                ' SOHQty -10 writes 10, and Qty 0 writes 0.
                sSQL &= ", " & Math.Sign(.Qty) * Math.Abs(typBinReceipt.SOHQty)
                sSQL &= ", " & .TransactionType
                sSQL &= " ) " & vbNewLine
            End With
        Catch excError As Exception
            ' On error the returned text is an EXEC LogCriticalError call with this method's name,
            ' so running it calls that procedure instead of a partial statement. The other
            ' builders below do the same.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_WMS_ReceiptTransaction = sSQL
    End Function

    ''' <summary>
    ''' Writes a receipt transaction whose ReceiptID is already known. ID is not part of the insert.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_ReceiptTransaction(ByVal typWMS_ReceiptTransaction As cls_WMS_ReceiptTransaction, _
                                                                ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_ReceiptTransaction
                sSQL = " INSERT INTO [WMS_ReceiptTransaction] "
                sSQL &= " ( "
                sSQL &= "  [ReceiptID] "
                sSQL &= ", [DocumentDate] "
                sSQL &= ", [TransactionDate] "
                sSQL &= ", [TransactionQty] "
                sSQL &= ", [TransactionType] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & CStr(.ReceiptID)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DocumentDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TransactionDate)
                sSQL &= ", " & CStr(.TransactionQty)
                sSQL &= ", " & CStr(.TransactionType)
                sSQL &= " ) "
            End With
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_WMS_ReceiptTransaction = sSQL
    End Function
    ''' <summary>
    ''' Every column except ID is overwritten from the record, so an unset field such as a default
    ''' date replaces the stored value. Only the row whose ID matches is changed.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_ReceiptTransaction(ByVal typWMS_ReceiptTransaction As cls_WMS_ReceiptTransaction, _
                                                                ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_ReceiptTransaction
                sSQL = " UPDATE [WMS_ReceiptTransaction] "
                sSQL &= " SET "
                sSQL &= "  [ReceiptID] = " & CStr(.ReceiptID)
                sSQL &= ", [DocumentDate] = " & typConnection.dbcConnector.Date2SQL(.DocumentDate)
                sSQL &= ", [TransactionDate] = " & typConnection.dbcConnector.Date2SQL(.TransactionDate)
                sSQL &= ", [TransactionQty] = " & CStr(.TransactionQty)
                sSQL &= ", [TransactionType] = " & CStr(.TransactionType)
                sSQL &= " WHERE [ID] = " & CStr(.ID)
            End With
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_WMS_ReceiptTransaction = sSQL
    End Function
    ''' <summary>
    ''' Only the record's ID is read, and its other fields play no part.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_ReceiptTransaction(ByVal typWMS_ReceiptTransaction As cls_WMS_ReceiptTransaction, _
                                                                ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [WMS_ReceiptTransaction] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & CStr(typWMS_ReceiptTransaction.ID)
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        GetSQL_Delete_WMS_ReceiptTransaction = sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended straight after the table name with no separator, so it must begin
    ''' with a space, e.g. " WHERE [ID] = 5". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ReceiptTransaction(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ReceiptID] "
            sSQL &= ", [DocumentDate] "
            sSQL &= ", [TransactionDate] "
            sSQL &= ", [TransactionQty] "
            sSQL &= ", [TransactionType] "
            sSQL &= " FROM [WMS_ReceiptTransaction] "
            sSQL &= sCondition
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        GetSQL_WMS_ReceiptTransaction = sSQL
    End Function
    Public Shared Function GetWMS_ReceiptTransaction(ByVal lWMS_ReceiptTransactionID As Long, _
                                                     ByVal typConnection As clsConnectionVars) As cls_WMS_ReceiptTransaction
        Dim typWMS_ReceiptTransaction As New cls_WMS_ReceiptTransaction
        Try
            ' The ID becomes a WHERE clause, and the string overload runs the query and does the
            ' mapping.
            typWMS_ReceiptTransaction = GetWMS_ReceiptTransaction(" WHERE [ID] = " & CStr(lWMS_ReceiptTransactionID), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        GetWMS_ReceiptTransaction = typWMS_ReceiptTransaction
    End Function
    Public Shared Function GetWMS_ReceiptTransaction(ByVal sSearchClause As String, _
                                                     ByVal typConnection As clsConnectionVars) As cls_WMS_ReceiptTransaction
        Dim typWMS_ReceiptTransaction As New cls_WMS_ReceiptTransaction
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_ReceiptTransaction(typConnection, sSearchClause)
            ' Only row 0 is mapped, so extra matching rows are ignored, and unless the clause adds
            ' ORDER BY the query does not fix which row is first. No match returns a new record
            ' with ID 0.
            typWMS_ReceiptTransaction = Populate_WMS_ReceiptTransaction(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        GetWMS_ReceiptTransaction = typWMS_ReceiptTransaction
    End Function

End Class
