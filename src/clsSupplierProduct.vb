''' <summary>
''' Maps rows of the WMS_SupplierProduct table to and from cls_WMS_SupplierProduct records by
''' building SQL text and running it through the connector held in clsConnectionVars. Reads go
''' through one chain: each GetWMS_SupplierProduct overload or GetBestSupplier builds a WHERE/ORDER
''' BY clause, GetSQL_WMS_SupplierProduct wraps it in a SELECT, and Populate_WMS_SupplierProduct
''' turns the first returned row into a record. Writes build an INSERT or UPDATE and optionally a
''' statement that pushes other suppliers' rankings down, then run them inside a transaction that is
''' opened here unless the caller says one is already open. Every method reports errors through
''' chlHandler.Err_Handler, and the record-returning methods still return a new default record
''' instead of Nothing.
''' </summary>
Public Class clsSupplierProduct

    ''' <summary>
    ''' Fills a new record from row lRow (default 0, the first row) of the first table, so with an
    ''' ORDER BY in the query the top-sorted row wins. An empty dataset returns the untouched
    ''' default record with no error shown. Only the five date columns are checked for DBNull and
    ''' left at their defaults when null. A DBNull in any other directly assigned column throws,
    ''' lands in the Catch, and the record comes back filled only up to that column. Text columns
    ''' use ToString, so a null there becomes an empty string instead of throwing.
    ''' </summary>
    Public Shared Function Populate_WMS_SupplierProduct(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, _
                            Optional ByVal lRow As Long = 0) As cls_WMS_SupplierProduct
        Dim typNewRecord As New cls_WMS_SupplierProduct
        Dim datCurrentRecord As DataRow
        Dim iResult As DBConnector.TrueFalseErrorType
        Try
            ' DatasetIsEmpty gives a three-way answer: False means rows exist, True means none,
            ' and Error means the connector itself failed and holds the exception.
            iResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If iResult <> DBConnector.TrueFalseErrorType.Error Then
                If iResult = DBConnector.TrueFalseErrorType.False Then
                    datCurrentRecord = dtsDataset.Tables(0).Rows(lRow)
                    typNewRecord.ID = datCurrentRecord("ID")
                    typNewRecord.ProductID = datCurrentRecord("ProductID")
                    typNewRecord.SupplierID = datCurrentRecord("SupplierID")
                    typNewRecord.UOMID = datCurrentRecord("UOMID")
                    typNewRecord.ProductCode = datCurrentRecord("ProductCode").ToString
                    typNewRecord.ProductDescription = datCurrentRecord("ProductDescription").ToString
                    typNewRecord.CurrentPrice = datCurrentRecord("CurrentPrice")
                    If Not (IsDBNull(datCurrentRecord("CurrentDate"))) Then
                        typNewRecord.CurrentDate = datCurrentRecord("CurrentDate")
                    End If
                    typNewRecord.CurCurrencyID = datCurrentRecord("CurCurrencyID")
                    typNewRecord.PreviousPrice = datCurrentRecord("PreviousPrice")
                    If Not (IsDBNull(datCurrentRecord("PreviousDate"))) Then
                        typNewRecord.PreviousDate = datCurrentRecord("PreviousDate")
                    End If
                    typNewRecord.PrevCurrencyID = datCurrentRecord("PrevCurrencyID")
                    typNewRecord.Ranking = datCurrentRecord("Ranking")
                    typNewRecord.MinOrderQty = datCurrentRecord("MinOrderQty")
                    typNewRecord.LeadTime = datCurrentRecord("LeadTime")
                    typNewRecord.OrderMultiple = datCurrentRecord("OrderMultiple")
                    typNewRecord.FreightDetails = datCurrentRecord("FreightDetails").ToString
                    typNewRecord.Comments = datCurrentRecord("Comments").ToString
                    typNewRecord.TariffCode = datCurrentRecord("TariffCode").ToString
                    typNewRecord.ImportDutyPct = datCurrentRecord("ImportDutyPct").ToString
                    typNewRecord.PurchaseFreightPct = datCurrentRecord("PurchaseFreightPct").ToString
                    typNewRecord.Active = datCurrentRecord("Active")
                    If Not (IsDBNull(datCurrentRecord("LastUpdated"))) Then
                        typNewRecord.LastUpdated = datCurrentRecord("LastUpdated")
                    End If
                    typNewRecord.ApprovalStatusID = datCurrentRecord("ApprovalStatusID")
                    If Not (IsDBNull(datCurrentRecord("ApprovedDate"))) Then
                        typNewRecord.ApprovedDate = datCurrentRecord("ApprovedDate")
                    End If
                    If Not (IsDBNull(datCurrentRecord("ReviewDate"))) Then
                        typNewRecord.ReviewDate = datCurrentRecord("ReviewDate")
                    End If
                    typNewRecord.ApprovalNotes = datCurrentRecord("ApprovalNotes").ToString
                    typNewRecord.Barcode = datCurrentRecord("Barcode").ToString
                    typNewRecord.DelivMo = datCurrentRecord("DelivMo").ToString
                    typNewRecord.DelivTu = datCurrentRecord("DelivTu").ToString
                    typNewRecord.DelivWe = datCurrentRecord("DelivWe").ToString
                    typNewRecord.DelivTh = datCurrentRecord("DelivTh").ToString
                    typNewRecord.DelivFr = datCurrentRecord("DelivFr").ToString
                    typNewRecord.DelivSa = datCurrentRecord("DelivSa").ToString
                    typNewRecord.DelivSu = datCurrentRecord("DelivSu").ToString
                    typNewRecord.DirectDelivery = datCurrentRecord("DirectDeliveryFlag")

                    ' A second copy of the price, its date and its currency is kept apart from the
                    ' editable fields. These copies are not written by any of the SQL builders
                    ' below.
                    typNewRecord._OrigCurrentPrice = datCurrentRecord("CurrentPrice")
                    If Not (IsDBNull(datCurrentRecord("CurrentDate"))) Then
                        typNewRecord._OrigCurrentDate = datCurrentRecord("CurrentDate")
                    End If
                    typNewRecord._OrigCurCurrencyID = datCurrentRecord("CurCurrencyID")

                    datCurrentRecord = Nothing
                End If
            Else
                ' Connector failure: the stored exception is reported and the default record is
                ' still returned.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Populate_WMS_SupplierProduct = typNewRecord
    End Function

    '** Functions for WMS_SupplierProduct Table **

    Public Shared Function UpdateWMS_SupplierProduct(ByVal typWMS_SupplierProduct As cls_WMS_SupplierProduct, _
            ByVal typConnection As clsConnectionVars, _
            Optional ByVal bWithinTxn As Boolean = False) As Boolean
        ' Saves an existing row by its ID. When _UpdateOtherRankings is set, the ranking shift is
        ' appended to the same SQL batch, so both statements succeed or fail together in one
        ' ExecTransaction call. The record's ID is already known, so the shift can exclude it in
        ' the same batch.
        UpdateWMS_SupplierProduct = False 'Initialise function return value
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_WMS_SupplierProduct(typWMS_SupplierProduct, typConnection)
            If typWMS_SupplierProduct._UpdateOtherRankings Then
                sSQL &= GetSQL_UpdateOtherRankings(typWMS_SupplierProduct, typConnection)
            End If
            ' With bWithinTxn True the caller owns the transaction: nothing is begun, committed or
            ' rolled back here, and a False result is only reported. The caller must still roll
            ' back.
            If Not bWithinTxn Then
                UpdateWMS_SupplierProduct = typConnection.dbcConnector.BeginTransaction
            End If
            UpdateWMS_SupplierProduct = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Commit only when the statements succeeded and this method opened the transaction. A
            ' failed commit turns the result False and falls into the rollback below.
            If UpdateWMS_SupplierProduct And Not bWithinTxn Then
                UpdateWMS_SupplierProduct = typConnection.dbcConnector.CommitTransaction
            End If
            ' Any False result, whether from the execute or the commit, rolls back this method's
            ' own transaction and reports the connector's last exception.
            If Not UpdateWMS_SupplierProduct Then
                If Not bWithinTxn Then
                    typConnection.dbcConnector.RollbackTransaction()
                End If
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function InsertWMS_SupplierProduct(ByVal typWMS_SupplierProduct As cls_WMS_SupplierProduct, _
     ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim sSQL As String
        ' Adds a new row, then copies the database-assigned ID back into the passed record, so the
        ' caller's object is changed as well as the table.
        InsertWMS_SupplierProduct = False 'Initialise function return value
        Try
            sSQL = ""
            sSQL = GetSQL_Insert_WMS_SupplierProduct(typWMS_SupplierProduct, typConnection)
            If Not bWithinTxn Then
                InsertWMS_SupplierProduct = typConnection.dbcConnector.BeginTransaction
            End If
            ' The INSERT omits the ID column, and the new ID is read from the connector's Identity
            ' straight after a successful execute.
            InsertWMS_SupplierProduct = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertWMS_SupplierProduct Then
                typWMS_SupplierProduct.ID = typConnection.dbcConnector.Identity 'Update supplied record with new ID
            End If

            ' Unlike the update, the ranking shift runs as a second statement after the insert.
            ' The shift filters on ID <> the record's ID, and that ID only exists once Identity
            ' has been read. If it ran first, with the old ID, the newly inserted row would be
            ' shifted too.
            If (InsertWMS_SupplierProduct And typWMS_SupplierProduct._UpdateOtherRankings) Then
                sSQL = GetSQL_UpdateOtherRankings(typWMS_SupplierProduct, typConnection)
                InsertWMS_SupplierProduct = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Both statements share the transaction opened above, so a failed ranking shift also
            ' rolls back the insert when this method owns the transaction.
            If InsertWMS_SupplierProduct And Not bWithinTxn Then
                InsertWMS_SupplierProduct = typConnection.dbcConnector.CommitTransaction
            End If
            If Not InsertWMS_SupplierProduct Then
                If Not bWithinTxn Then
                    typConnection.dbcConnector.RollbackTransaction()
                End If
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE that moves every other row for the same product and UOMID, ranked at or
    ''' below this record's rank (numerically equal or higher), one place down to make room.
    ''' Example: rankings 1, 2, 3 with this record given 2 leaves 1, and the old 2 and 3 become 3
    ''' and 4. Rows ranked above it and gaps in the numbering are left alone. The record's own row
    ''' is excluded by ID.
    ''' </summary>
    Public Shared Function GetSQL_UpdateOtherRankings(ByVal typSupplierProduct As cls_WMS_SupplierProduct, ByVal typConnection As clsConnectionVars) As String
        GetSQL_UpdateOtherRankings = ""
        Try
            GetSQL_UpdateOtherRankings = " UPDATE WMS_SupplierProduct SET Ranking = Ranking + 1 WHERE ProductID = " & typSupplierProduct.ProductID
            GetSQL_UpdateOtherRankings &= " AND Ranking >= " & typSupplierProduct.Ranking
            GetSQL_UpdateOtherRankings &= " AND UOMID = " & typSupplierProduct.UOMID
            GetSQL_UpdateOtherRankings &= " AND ID <> " & typSupplierProduct.ID
        Catch excError As Exception
            ' On an exception the returned text becomes a call to LogCriticalError with the method
            ' name. A caller that executes the result runs that call instead of a half-built
            ' statement.
            GetSQL_UpdateOtherRankings = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The column list and the VALUES list are matched by position. Adding, removing or reordering
    ''' a column means changing both lists in the same place. ID is left out for the database to
    ''' assign, and LastUpdated comes from the server clock via getdate(), not from the record.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_SupplierProduct(ByVal typWMS_SupplierProduct As cls_WMS_SupplierProduct, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_WMS_SupplierProduct = ""
        Try
            With typWMS_SupplierProduct
                ' Text columns go through Str2SQL and dates through Date2SQL. Every other value,
                ' including the DelivXx fields that were read with ToString, is concatenated as it
                ' stands.
                GetSQL_Insert_WMS_SupplierProduct = " INSERT INTO [WMS_SupplierProduct] "
                GetSQL_Insert_WMS_SupplierProduct &= " ( "
                GetSQL_Insert_WMS_SupplierProduct &= "  [ProductID] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [SupplierID] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [UOMID] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [ProductCode] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [ProductDescription] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [CurrentPrice] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [CurrentDate] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [CurCurrencyID] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [PreviousPrice] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [PreviousDate] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [PrevCurrencyID] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [Ranking] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [MinOrderQty] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [LeadTime] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [OrderMultiple] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [FreightDetails] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [Comments] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [TariffCode] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [ImportDutyPct] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [PurchaseFreightPct] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [Active] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [ApprovalStatusID] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [ApprovedDate] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [ReviewDate] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [ApprovalNotes] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [Barcode] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [DelivMo] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [DelivTu] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [DelivWe] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [DelivTh] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [DelivFr] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [DelivSa] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [DelivSu] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [DirectDeliveryFlag] "
                GetSQL_Insert_WMS_SupplierProduct &= ", [LastUpdated] "
                GetSQL_Insert_WMS_SupplierProduct &= " ) "
                GetSQL_Insert_WMS_SupplierProduct &= " VALUES "
                GetSQL_Insert_WMS_SupplierProduct &= " ( "
                ' Value order from here must mirror the column order above: ProductID first, then
                ' the rest down to DirectDelivery, then getdate() for LastUpdated.
                GetSQL_Insert_WMS_SupplierProduct &= "  " & .ProductID
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .SupplierID
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .UOMID
                GetSQL_Insert_WMS_SupplierProduct &= ", " & typConnection.dbcConnector.Str2SQL(.ProductCode)
                GetSQL_Insert_WMS_SupplierProduct &= ", " & typConnection.dbcConnector.Str2SQL(.ProductDescription)
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .CurrentPrice
                GetSQL_Insert_WMS_SupplierProduct &= ", " & typConnection.dbcConnector.Date2SQL(.CurrentDate)
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .CurCurrencyID
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .PreviousPrice
                GetSQL_Insert_WMS_SupplierProduct &= ", " & typConnection.dbcConnector.Date2SQL(.PreviousDate)
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .PrevCurrencyID
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .Ranking
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .MinOrderQty
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .LeadTime
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .OrderMultiple
                GetSQL_Insert_WMS_SupplierProduct &= ", " & typConnection.dbcConnector.Str2SQL(.FreightDetails)
                GetSQL_Insert_WMS_SupplierProduct &= ", " & typConnection.dbcConnector.Str2SQL(.Comments)
                GetSQL_Insert_WMS_SupplierProduct &= ", " & typConnection.dbcConnector.Str2SQL(.TariffCode)
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .ImportDutyPct
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .PurchaseFreightPct
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .Active
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .ApprovalStatusID
                GetSQL_Insert_WMS_SupplierProduct &= ", " & typConnection.dbcConnector.Date2SQL(.ApprovedDate)
                GetSQL_Insert_WMS_SupplierProduct &= ", " & typConnection.dbcConnector.Date2SQL(.ReviewDate)
                GetSQL_Insert_WMS_SupplierProduct &= ", " & typConnection.dbcConnector.Str2SQL(.ApprovalNotes)
                GetSQL_Insert_WMS_SupplierProduct &= ", " & typConnection.dbcConnector.Str2SQL(.Barcode)
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .DelivMo
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .DelivTu
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .DelivWe
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .DelivTh
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .DelivFr
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .DelivSa
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .DelivSu
                GetSQL_Insert_WMS_SupplierProduct &= ", " & .DirectDelivery
                GetSQL_Insert_WMS_SupplierProduct &= ", getdate() "
                GetSQL_Insert_WMS_SupplierProduct &= " ) "
            End With
        Catch excError As Exception
            GetSQL_Insert_WMS_SupplierProduct = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every stored column of the row whose ID matches the record, and sets LastUpdated
    ''' to the server time. Each value is paired with its column name here, so the order of the SET
    ''' items, such as Active coming last, does not matter. ID itself is never changed.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_SupplierProduct(ByVal typWMS_SupplierProduct As cls_WMS_SupplierProduct, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_WMS_SupplierProduct = ""
        Try
            With typWMS_SupplierProduct
                GetSQL_Update_WMS_SupplierProduct = " UPDATE [WMS_SupplierProduct] "
                GetSQL_Update_WMS_SupplierProduct &= " SET "
                GetSQL_Update_WMS_SupplierProduct &= "  [ProductID] = " & .ProductID
                GetSQL_Update_WMS_SupplierProduct &= ", [SupplierID] = " & .SupplierID
                GetSQL_Update_WMS_SupplierProduct &= ", [UOMID] = " & .UOMID
                GetSQL_Update_WMS_SupplierProduct &= ", [ProductCode] = " & typConnection.dbcConnector.Str2SQL(.ProductCode)
                GetSQL_Update_WMS_SupplierProduct &= ", [ProductDescription] = " & typConnection.dbcConnector.Str2SQL(.ProductDescription)
                GetSQL_Update_WMS_SupplierProduct &= ", [CurrentPrice] = " & .CurrentPrice
                GetSQL_Update_WMS_SupplierProduct &= ", [CurrentDate] = " & typConnection.dbcConnector.Date2SQL(.CurrentDate)
                GetSQL_Update_WMS_SupplierProduct &= ", [CurCurrencyID] = " & .CurCurrencyID
                GetSQL_Update_WMS_SupplierProduct &= ", [PreviousPrice] = " & .PreviousPrice
                GetSQL_Update_WMS_SupplierProduct &= ", [PreviousDate] = " & typConnection.dbcConnector.Date2SQL(.PreviousDate)
                GetSQL_Update_WMS_SupplierProduct &= ", [PrevCurrencyID] = " & .PrevCurrencyID
                GetSQL_Update_WMS_SupplierProduct &= ", [Ranking] = " & .Ranking
                GetSQL_Update_WMS_SupplierProduct &= ", [MinOrderQty] = " & .MinOrderQty
                GetSQL_Update_WMS_SupplierProduct &= ", [LeadTime] = " & .LeadTime
                GetSQL_Update_WMS_SupplierProduct &= ", [OrderMultiple] = " & .OrderMultiple
                GetSQL_Update_WMS_SupplierProduct &= ", [FreightDetails] = " & typConnection.dbcConnector.Str2SQL(.FreightDetails)
                GetSQL_Update_WMS_SupplierProduct &= ", [Comments] = " & typConnection.dbcConnector.Str2SQL(.Comments)
                GetSQL_Update_WMS_SupplierProduct &= ", [TariffCode] = " & typConnection.dbcConnector.Str2SQL(.TariffCode)
                GetSQL_Update_WMS_SupplierProduct &= ", [ImportDutyPct] = " & .ImportDutyPct
                GetSQL_Update_WMS_SupplierProduct &= ", [PurchaseFreightPct] = " & .PurchaseFreightPct
                GetSQL_Update_WMS_SupplierProduct &= ", [ApprovalStatusID] = " & .ApprovalStatusID
                GetSQL_Update_WMS_SupplierProduct &= ", [ApprovedDate] = " & typConnection.dbcConnector.Date2SQL(.ApprovedDate)
                GetSQL_Update_WMS_SupplierProduct &= ", [ReviewDate] = " & typConnection.dbcConnector.Date2SQL(.ReviewDate)
                GetSQL_Update_WMS_SupplierProduct &= ", [ApprovalNotes] = " & typConnection.dbcConnector.Str2SQL(.ApprovalNotes)
                GetSQL_Update_WMS_SupplierProduct &= ", [Barcode] = " & typConnection.dbcConnector.Str2SQL(.Barcode)
                GetSQL_Update_WMS_SupplierProduct &= ", [DelivMo] = " & .DelivMo
                GetSQL_Update_WMS_SupplierProduct &= ", [DelivTu] = " & .DelivTu
                GetSQL_Update_WMS_SupplierProduct &= ", [DelivWe] = " & .DelivWe
                GetSQL_Update_WMS_SupplierProduct &= ", [DelivTh] = " & .DelivTh
                GetSQL_Update_WMS_SupplierProduct &= ", [DelivFr] = " & .DelivFr
                GetSQL_Update_WMS_SupplierProduct &= ", [DelivSa] = " & .DelivSa
                GetSQL_Update_WMS_SupplierProduct &= ", [DelivSu] = " & .DelivSu
                GetSQL_Update_WMS_SupplierProduct &= ", [DirectDeliveryFlag] = " & .DirectDelivery
                GetSQL_Update_WMS_SupplierProduct &= ", [Active] = " & .Active
                GetSQL_Update_WMS_SupplierProduct &= ", [LastUpdated] = getdate() "
                ' The WHERE clause uses only the record's ID. A record whose ID was never set from
                ' an insert or a load matches only a row that has that same ID value.
                GetSQL_Update_WMS_SupplierProduct &= " WHERE "
                GetSQL_Update_WMS_SupplierProduct &= " [ID] "
                GetSQL_Update_WMS_SupplierProduct &= " = "
                GetSQL_Update_WMS_SupplierProduct &= .ID

            End With
        Catch excError As Exception
            GetSQL_Update_WMS_SupplierProduct = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only builds the DELETE text for the record's ID. No method shown here executes it, so
    ''' running it and any transaction handling is left to the caller.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_SupplierProduct(ByVal typWMS_SupplierProduct As cls_WMS_SupplierProduct, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_WMS_SupplierProduct = ""
        Try
            GetSQL_Delete_WMS_SupplierProduct = " DELETE [WMS_SupplierProduct] "
            GetSQL_Delete_WMS_SupplierProduct &= " WHERE "
            GetSQL_Delete_WMS_SupplierProduct &= " [ID] = " & typWMS_SupplierProduct.ID
        Catch excError As Exception
            GetSQL_Delete_WMS_SupplierProduct = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the shared SELECT used by every loader here. Its column list has to supply every
    ''' column that Populate_WMS_SupplierProduct reads by name, or populating throws.
    ''' </summary>
    Public Shared Function GetSQL_WMS_SupplierProduct(ByVal typConnection As clsConnectionVars, _
                                    Optional ByVal sCondition As String = "", _
                                     Optional ByVal bTopOneOnly As Boolean = False) As String
        GetSQL_WMS_SupplierProduct = ""
        Try
            GetSQL_WMS_SupplierProduct = " SELECT "
            If bTopOneOnly Then
                ' TOP 1 goes straight after SELECT, so it limits rows in whatever order
                ' sCondition's ORDER BY gives.
                GetSQL_WMS_SupplierProduct &= " TOP 1 "
            End If
            GetSQL_WMS_SupplierProduct &= "  [ID] "
            GetSQL_WMS_SupplierProduct &= ", [ProductID] "
            GetSQL_WMS_SupplierProduct &= ", [SupplierID] "
            GetSQL_WMS_SupplierProduct &= ", [UOMID] "
            GetSQL_WMS_SupplierProduct &= ", [ProductCode] "
            GetSQL_WMS_SupplierProduct &= ", [ProductDescription] "
            GetSQL_WMS_SupplierProduct &= ", [CurrentPrice] "
            GetSQL_WMS_SupplierProduct &= ", [CurrentDate] "
            GetSQL_WMS_SupplierProduct &= ", [CurCurrencyID] "
            GetSQL_WMS_SupplierProduct &= ", [PreviousPrice] "
            GetSQL_WMS_SupplierProduct &= ", [PreviousDate] "
            GetSQL_WMS_SupplierProduct &= ", [PrevCurrencyID] "
            GetSQL_WMS_SupplierProduct &= ", [Ranking] "
            GetSQL_WMS_SupplierProduct &= ", [MinOrderQty] "
            GetSQL_WMS_SupplierProduct &= ", [LeadTime] "
            GetSQL_WMS_SupplierProduct &= ", [OrderMultiple] "
            GetSQL_WMS_SupplierProduct &= ", [FreightDetails] "
            GetSQL_WMS_SupplierProduct &= ", [Comments] "
            GetSQL_WMS_SupplierProduct &= ", [TariffCode] "
            GetSQL_WMS_SupplierProduct &= ", [ImportDutyPct]"
            GetSQL_WMS_SupplierProduct &= ", [PurchaseFreightPct]"
            GetSQL_WMS_SupplierProduct &= ", [Active] "
            GetSQL_WMS_SupplierProduct &= ", [ApprovalStatusID] "
            GetSQL_WMS_SupplierProduct &= ", [ApprovedDate] "
            GetSQL_WMS_SupplierProduct &= ", [ReviewDate] "
            GetSQL_WMS_SupplierProduct &= ", [ApprovalNotes] "
            GetSQL_WMS_SupplierProduct &= ", [Barcode] "
            GetSQL_WMS_SupplierProduct &= ", [DelivMo] "
            GetSQL_WMS_SupplierProduct &= ", [DelivTu] "
            GetSQL_WMS_SupplierProduct &= ", [DelivWe] "
            GetSQL_WMS_SupplierProduct &= ", [DelivTh] "
            GetSQL_WMS_SupplierProduct &= ", [DelivFr] "
            GetSQL_WMS_SupplierProduct &= ", [DelivSa] "
            GetSQL_WMS_SupplierProduct &= ", [DelivSu] "
            GetSQL_WMS_SupplierProduct &= ", [DirectDeliveryFlag] "
            GetSQL_WMS_SupplierProduct &= ", [LastUpdated] "
            GetSQL_WMS_SupplierProduct &= " FROM [WMS_SupplierProduct] "
            ' sCondition is appended verbatim, so the caller supplies the leading space and the
            ' WHERE or ORDER BY keywords. An empty condition selects every row in the table.
            GetSQL_WMS_SupplierProduct &= sCondition
        Catch excError As Exception
            GetSQL_WMS_SupplierProduct = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Loads by primary key. A missing ID gives a default record, not Nothing, so callers can't
    ''' tell "not found" from an empty record without checking its fields.
    ''' </summary>
    Public Shared Function GetWMS_SupplierProduct(ByVal lWMS_SupplierProductID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_SupplierProduct
        ' Set before the Try so that an exception still returns a usable empty record.
        GetWMS_SupplierProduct = New cls_WMS_SupplierProduct
        Try
            GetWMS_SupplierProduct = GetWMS_SupplierProduct(" WHERE [ID] = " & lWMS_SupplierProductID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetWMS_SupplierProduct(ByVal lSupplierID As Long, ByVal lProductID As Long, _
     ByVal lProdAltUOMID As Long, _
     ByVal typConnection As clsConnectionVars, _
     Optional ByVal bInclCurrencyDesc As Boolean = False, _
     Optional ByVal bInclInactive As Boolean = False, _
     Optional ByVal lUOMID As Long = 0L) As cls_WMS_SupplierProduct
        ' Finds the preferred row for a supplier and product. With several matches, Populate takes
        ' the first row of the ORDER BY Ranking result, so the lowest ranking number wins.
        GetWMS_SupplierProduct = New cls_WMS_SupplierProduct
        Try
            Dim sSearch As String
            sSearch = ""
            ' The UOMID column holds a product alternate-UOM ID. A plain UOM ID is converted
            ' through clsProdAltUOM only when no alternate-UOM ID was given, so an explicit
            ' lProdAltUOMID always takes precedence.
            If lUOMID > 0 And lProdAltUOMID = 0 Then
                lProdAltUOMID = clsProdAltUOM.GetProdAltUOM(typConnection, 0, lProductID, lUOMID).ID
            End If
            sSearch = " WHERE ProductID = " & lProductID
            sSearch &= " AND SupplierID = " & lSupplierID
            ' Zero or a negative value means no UOM filter, so rows of all units for the pair are
            ' candidates.
            If lProdAltUOMID > 0 Then
                sSearch &= " AND UOMID = " & lProdAltUOMID
            End If
            ' Only rows with Active = 1 are candidates unless inactive ones are asked for.
            If Not bInclInactive Then
                sSearch &= " AND Active = " & 1
            End If
            sSearch &= " ORDER BY Ranking "
            GetWMS_SupplierProduct = GetWMS_SupplierProduct(sSearch, typConnection)
            ' Looks up the code for the loaded CurCurrencyID under the CURRENCY_TYPE parameter. If
            ' no row was found, the lookup uses the default record's currency ID.
            If bInclCurrencyDesc Then
                GetWMS_SupplierProduct._CurrencyCode = typConnection.prmParameters.GetParamClass("CURRENCY_TYPE", GetWMS_SupplierProduct.CurCurrencyID).Code
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Core loader: wraps any clause in the standard SELECT and keeps only the first returned row.
    ''' bTopOneOnly limits the query to one row but does not change which row is used.
    ''' </summary>
    Public Shared Function GetWMS_SupplierProduct(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, _
    Optional ByVal bTopOneOnly As Boolean = False) _
    As cls_WMS_SupplierProduct
        GetWMS_SupplierProduct = New cls_WMS_SupplierProduct
        Try
            Dim sSQL As String
            sSQL = GetSQL_WMS_SupplierProduct(typConnection, sSearchClause, bTopOneOnly)
            GetWMS_SupplierProduct = Populate_WMS_SupplierProduct(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Picks the lowest-ranked active supplier row for an exact product and UOMID. Equal rankings
    ''' go to the newest CurrentDate, and in SQL Server rows with a null CurrentDate sort last under
    ''' DESC. Unlike the overload above, a UOMID of 0 is not a wildcard and only matches rows stored
    ''' with 0. ProductID in the ORDER BY has no effect because the WHERE already fixes it.
    ''' </summary>
    Public Shared Function GetBestSupplier(ByVal lProductID As Long, ByVal lProdAltUOMID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_SupplierProduct
        GetBestSupplier = New cls_WMS_SupplierProduct
        Try
            GetBestSupplier = GetWMS_SupplierProduct(" WHERE ProductID = " & lProductID & " AND UOMID = " & lProdAltUOMID & " AND Active = " & 1 & " ORDER BY ProductID, Ranking, CurrentDate DESC ", typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when some other row for the same product and UOMID already holds iRank.
    ''' lExcludeID lets a record being edited skip itself. A connector error or an exception also
    ''' returns False, so a False result can also mean the check itself failed, not only that the
    ''' rank is free.
    ''' </summary>
    Public Shared Function IsExistRanking(ByVal lProductID As Long, ByVal iRank As Integer, ByVal lProdAltUOMID As Long, ByVal lExcludeID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String
            Dim dtsDataset As DataSet
            sSQL = ""
            sSQL = "SELECT ID FROM WMS_SupplierProduct "
            sSQL &= " WHERE ProductID = " & lProductID
            sSQL &= " AND Ranking = " & iRank
            sSQL &= " AND UOMID = " & lProdAltUOMID
            sSQL &= " AND ID <> " & lExcludeID
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the highest ranking stored for the product and UOMID, ignoring Active, for example 4
    ''' when the rows hold 1 and 4.
    ''' </summary>
    Public Shared Function GetBiggestRanking(ByVal lProductID As Long, ByVal lProdAltUOMID As Long, ByVal typConnection As clsConnectionVars) As Integer
        Try
            Dim sSQL As String = ""
            Dim dstRank As DataSet
            ' MAX returns one row even when nothing matches, with a null Ranking. ToString of that
            ' null gives an empty string and Val of it gives 0, so "no rows" yields 0, not an
            ' error.
            sSQL = "SELECT MAX(Ranking) AS Ranking FROM WMS_SupplierProduct WHERE ProductID = " & lProductID & " AND UOMID = " & lProdAltUOMID
            dstRank = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstRank)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' Val reads the leading number from the text and CInt converts it. The
                    ' connector error path and the True case fall through with no Return and give
                    ' the Integer default of 0, the same value as "no rows".
                    Return CInt(Val(dstRank.Tables(0).Rows(0).Item("Ranking").ToString))
                Case DBConnector.TrueFalseErrorType.True
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
