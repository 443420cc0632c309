' Builds and runs the SQL that keeps WMS_ProdWHBatchBin stock rows in step with stock
' transactions, reservations and picking, locating each row by principal, product, warehouse, bin,
' batch or serial, grade, use-by date and manufacture date. Most methods only return SQL text,
' built by concatenation with the connector's Str2SQL and Date2SQL. UpdateStockLevels drives the
' updates: each transaction goes through GetSQL_Update_SOHField, a check that stock has not gone
' negative, the warehouse, batch, bin-usage and receipt updates, and is then marked processed.
' AutoPopulateBins and its private helpers work on in-memory DataSets instead, splitting a line's
' quantity across bins by what each bin has free. Most routines report their own exceptions
' through chlHandler.Err_Handler, while AutoPopulateBins rethrows them.
#Region " Imports "

Imports System.Data.SqlClient
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA_Enums

#End Region

''' <summary>
''' Shared helpers for the WMS_ProdWHBatchBin table, plus the instance GetDetails that lets an
''' AdvancedTextBox resolve a typed bin code, description or ID to a single row; only GetDetails
''' needs an instance.
''' </summary>
Public Class clsProductWarehouseBatchBin
    Implements AdvancedTextBox.iGetDetails

#Region "ProductWarehouseBatchBin Creation / Modification"

    ''' <summary>
    ''' Builds an INSERT that lists fourteen columns and leaves out ID and InStockTake, so those
    ''' take whatever the table supplies. Numbers and the Active flag are concatenated as they are,
    ''' while text goes through Str2SQL and every date through Date2SQL. LastReceiptDate is written
    ''' here even when it is unset, unlike in the UPDATE builder below, so an unset date reaches the
    ''' table in whatever form Date2SQL gives it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_ProdWHBatchBin(ByVal typWMS_ProdWHBatchBin As cls_WMS_ProdWHBatchBin, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_ProdWHBatchBin
                'Generate Insert SQL
                sSQL = " INSERT INTO [WMS_ProdWHBatchBin] "
                sSQL += " ( "
                sSQL += "  [PrincipalID] "
                sSQL += ", [ProductID] "
                sSQL += ", [WarehouseID] "
                sSQL += ", [BinLocationID] "
                sSQL += ", [Serial_Batch] "
                sSQL += ", [GradeID] "
                sSQL += ", [SOHQty] "
                sSQL += ", [ReservedQty] "
                sSQL += ", [LastMovement] "
                sSQL += ", [LastStocktake] "
                sSQL += ", [UseByDate] "
                sSQL += ", [MfgDate] "
                sSQL += ", [Active] "
                sSQL += ", [LastReceiptDate] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .PrincipalID
                sSQL += ", " & .ProductID
                sSQL += ", " & .WarehouseID
                sSQL += ", " & .BinLocationID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL += ", " & .GradeID
                sSQL += ", " & .SOHQty
                sSQL += ", " & .ReservedQty
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.LastMovement)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.LastStocktake)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL += ", " & .Active
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.LastReceiptDate)
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On any exception the error is reported and the returned text becomes a call to the
            ' LogCriticalError procedure, named with this method. A caller that runs the string
            ' without checking it executes that call rather than a half-built statement. The same
            ' pattern closes every SQL builder in this class.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites every stored column except ID and InStockTake on the row whose ID matches the
    ''' object, so the object must already be loaded in full, for example through
    ''' Populate_WMS_ProdWHBatchBin. Any field still at its default overwrites the stored value.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_ProdWHBatchBin(ByVal typWMS_ProdWHBatchBin As cls_WMS_ProdWHBatchBin, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_ProdWHBatchBin
                'Generate Update SQL
                sSQL = " UPDATE [WMS_ProdWHBatchBin] "
                sSQL += " SET "
                sSQL += "  [PrincipalID] = " & .PrincipalID
                sSQL += ", [ProductID] = " & .ProductID
                sSQL += ", [WarehouseID] = " & .WarehouseID
                sSQL += ", [BinLocationID] = " & .BinLocationID
                sSQL += ", [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL += ", [GradeID] = " & .GradeID
                sSQL += ", [SOHQty] = " & .SOHQty
                sSQL += ", [ReservedQty] = " & .ReservedQty
                sSQL += ", [LastMovement] = " & typConnection.dbcConnector.Date2SQL(.LastMovement)
                sSQL += ", [LastStocktake] = " & typConnection.dbcConnector.Date2SQL(.LastStocktake)
                sSQL += ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL += ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL += ", [Active] = " & .Active

                ' Year 1 is the default Date value and stands for an unset date. The column is
                ' only written when a real date is present, so a stored LastReceiptDate survives
                ' an update from an object that never loaded one.
                If .LastReceiptDate.Year > 1 Then
                    sSQL &= ", [LastReceiptDate] = " & typConnection.dbcConnector.Date2SQL(.LastReceiptDate)
                End If

                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the column list that Populate_WMS_ProdWHBatchBin reads by name, including
    ''' InStockTake, which the insert and update builders never write. Adding a column on one side
    ''' needs the other side kept in step.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ProdWHBatchBin(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [PrincipalID] "
            sSQL += ", [ProductID] "
            sSQL += ", [WarehouseID] "
            sSQL += ", [BinLocationID] "
            sSQL += ", [Serial_Batch] "
            sSQL += ", [GradeID] "
            sSQL += ", [SOHQty] "
            sSQL += ", [ReservedQty] "
            sSQL += ", [LastMovement] "
            sSQL += ", [LastStocktake] "
            sSQL += ", [UseByDate] "
            sSQL += ", [MfgDate] "
            sSQL += ", [Active] "
            sSQL += ", [InStockTake] "
            sSQL += ", [LastReceiptDate] "
            sSQL += " FROM [WMS_ProdWHBatchBin] "
            ' sCondition is appended verbatim after the FROM clause, so it must bring its own
            ' leading keyword such as WHERE; an empty condition selects every row.
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes by ID alone; every other field of the passed object is ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_ProdWHBatchBin(ByVal typWMS_ProdWHBatchBin As cls_WMS_ProdWHBatchBin, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [WMS_ProdWHBatchBin] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typWMS_ProdWHBatchBin.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Produces one batch of SQL that first inserts a default row when none matches the
    ''' transaction's key, then adds the transaction quantity to that row's SOHQty and stamps
    ''' LastMovement with the server time. The default row is built without setting SOHQty from the
    ''' transaction, so the quantity is applied once, by the UPDATE, whether the row is new or not.
    ''' Example: a row holding 12 and a transaction Qty of -5 ends at 7, while a missing row is
    ''' first created and then receives the -5.
    ''' </summary>
    Public Shared Function GetSQL_Update_SOHField(ByVal typConnection As clsConnectionVars, ByVal typTransaction As cls_WMS_StockTransaction) As String
        Dim sSQL As String = ""
        Try
            With typConnection.dbcConnector
                Dim sFinder As String = ""
                ' The same finder text serves as the existence test and, appended at the end, as
                ' the UPDATE's WHERE clause, so both parts address the same key.
                sFinder &= clsProductWarehouseBatchBin.GetSQL_FindProdWHBatchBin(typTransaction, typConnection)

                sSQL &= " IF NOT EXISTS (SELECT [ID] FROM [WMS_ProdWHBatchBin] " & sFinder & " ) "

                sSQL &= " BEGIN " & vbNewLine
                sSQL &= clsProductWarehouseBatchBin.GetSQL_CreateDefaultProdWHBatchBin(typTransaction,
                                                                                        typConnection) & vbNewLine
                sSQL &= " END " & vbNewLine & vbNewLine

                sSQL &= " UPDATE [WMS_ProdWHBatchBin] " & vbNewLine
                sSQL &= " SET " & vbNewLine
                ' Qty is signed: removals pass a negative value, which renders as for example
                ' SOHQty + -5, valid arithmetic in T-SQL.
                sSQL &= "   [SOHQty] = [SOHQty] + " & typTransaction.Qty & " " & vbNewLine
                sSQL &= "   , [LastMovement] = getdate() " & vbNewLine

                With typTransaction
                    ' Only the transaction types listed below touch LastReceiptDate; any other
                    ' type, picks included, leaves the column as it was.
                    Select Case .TransactionType

                        Case StockTransType.STOCKRECEIPT,
                             StockTransType.MFGJOBCOMPLETION,
                             StockTransType.BATCHCARDCOMPLETION

                            ' For stock arriving by receipt or completion, LastReceiptDate is
                            ' overwritten with the document date outright, even when the row
                            ' already holds a later date.
                            Dim dteLastReceiptDate As Date = .DocumentDate
                            If dteLastReceiptDate.Year = 1 Then dteLastReceiptDate = Today 'If the document date is empty then use the current date.
                            sSQL &= ", LastReceiptDate = " & typConnection.dbcConnector.Date2SQL(dteLastReceiptDate)

                        ' A movement carries the receipt date of the stock it moves in
                        ' _LastReceiptDate.
                        Case StockTransType.STOCKMOVEMENT
                            sSQL &= ", LastReceiptDate = "
                            If ._LastReceiptDate.Year > 1 Then
                                ' Within one UPDATE, the columns on the right-hand side hold their
                                ' values from before the statement, so SOHQty = 0 tests the bin
                                ' before this quantity lands. The incoming date wins when the bin
                                ' was empty, had no date or held an older date; otherwise the bin
                                ' keeps its own date. Example: a stocked bin with a newer date
                                ' keeps that date when older stock moves in, but an empty bin
                                ' takes the older date.
                                sSQL &= " CASE WHEN SOHQty = 0 OR LastReceiptDate IS NULL OR LastReceiptDate < " & typConnection.dbcConnector.Date2SQL(._LastReceiptDate) & " THEN " & vbNewLine
                                sSQL &= typConnection.dbcConnector.Date2SQL(._LastReceiptDate) & vbNewLine
                                sSQL &= " ELSE " & vbNewLine
                                sSQL &= "      LastReceiptDate "
                                sSQL &= " END " & vbNewLine
                            Else
                                ' With no incoming receipt date, the value is written straight
                                ' through without the comparison, in whatever form Date2SQL gives
                                ' an unset date.
                                sSQL &= typConnection.dbcConnector.Date2SQL(typTransaction._LastReceiptDate)

                            End If

                    End Select
                End With


                ' The finder starts with WHERE, so appending it here closes the UPDATE; the
                ' receipt-date text above must therefore end without a trailing comma.
                sSQL &= sFinder

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the WHERE clause that identifies a stock row from a transaction: principal, product,
    ''' warehouse, batch or serial, grade, use-by date, manufacture date and bin must all match.
    ''' GetSQL_Update_SOHField, UpdateWMS_ProdWHBatchBin and the transaction overload of
    ''' GetWMS_ProdWHBatchBin all use it, so changing the key here changes which row each of them
    ''' reads and writes.
    ''' </summary>
    Private Shared Function GetSQL_FindProdWHBatchBin(ByVal typTransaction As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL &= " WHERE " & vbNewLine
            sSQL &= "   [PrincipalID] = " & typTransaction.PrincipalID & " " & vbNewLine
            sSQL &= "   AND " & vbNewLine
            sSQL &= "   [ProductID] = " & typTransaction.ProductID & " " & vbNewLine
            sSQL &= "   AND " & vbNewLine
            sSQL &= "   [WarehouseID] = " & typTransaction.WarehouseID & vbNewLine

            sSQL &= "   AND " & vbNewLine
            sSQL &= "   [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(typTransaction.Serial_Batch)
            sSQL &= "   AND " & vbNewLine
            sSQL &= "   GradeID = " & typTransaction.GradeID
            sSQL &= "   AND " & vbNewLine
            ' An unset date (year 1) is matched with IS NULL, because comparing a column to NULL
            ' with = never succeeds in SQL. A set date must match exactly, so two batches that
            ' differ only by use-by date stay separate rows.
            If typTransaction.UseByDate.Year > 1 Then
                sSQL &= "   UseByDate = " & typConnection.dbcConnector.Date2SQL(typTransaction.UseByDate)
            Else
                sSQL &= "   UseByDate IS NULL "
            End If
            sSQL &= "   AND " & vbNewLine
            If typTransaction.MfgDate.Year > 1 Then
                sSQL &= "   MfgDate = " & typConnection.dbcConnector.Date2SQL(typTransaction.MfgDate)
            Else
                sSQL &= "   MfgDate IS NULL "
            End If
            sSQL &= "   AND " & vbNewLine
            sSQL &= "   [BinLocationID] = " & typTransaction.BinLocationID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Fills a new record with the transaction's key fields, its TransactionDate as LastMovement
    ''' and a LastReceiptDate chosen by transaction type, then hands it to the insert builder.
    ''' SOHQty, ReservedQty and LastStocktake are not set here, so the row starts with whatever the
    ''' new record holds, and the quantity comes from the caller's UPDATE.
    ''' </summary>
    Public Shared Function GetSQL_CreateDefaultProdWHBatchBin(ByVal typTransaction As cls_WMS_StockTransaction,
                                                              ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            Dim typProductWHBatchBin As New cls_WMS_ProdWHBatchBin
            With typProductWHBatchBin
                'Use the data from the transaction to populate the BatchSerial record
                .PrincipalID = typTransaction.PrincipalID
                .WarehouseID = typTransaction.WarehouseID
                .ProductID = typTransaction.ProductID
                .Serial_Batch = typTransaction.Serial_Batch
                .GradeID = typTransaction.GradeID
                .BinLocationID = typTransaction.BinLocationID
                .LastMovement = typTransaction.TransactionDate
                .UseByDate = typTransaction.UseByDate
                .MfgDate = typTransaction.MfgDate

                ' The receipt-date rule matches the one in GetSQL_Update_SOHField. Receipts and
                ' completions use the document date, or today when it is unset, movements copy the
                ' moved stock's date, and other types leave the record's default.
                Select Case typTransaction.TransactionType
                    Case StockTransType.STOCKRECEIPT,
                         StockTransType.MFGJOBCOMPLETION,
                         StockTransType.BATCHCARDCOMPLETION
                        .LastReceiptDate = typTransaction.DocumentDate
                        If .LastReceiptDate.Year = 1 Then .LastReceiptDate = Today 'If the document date is empty then use the current date.
                    Case StockTransType.STOCKMOVEMENT
                        .LastReceiptDate = typTransaction._LastReceiptDate
                End Select

            End With

            'Generate the insert statement
            sSQL = GetSQL_Insert_WMS_ProdWHBatchBin(typProductWHBatchBin, typConnection)
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Returns SQL text even though the declared type is Object. The sum covers every grade, batch
    ''' and bin of the product. SUM over no rows yields NULL, which GetTotalReservedQuantity turns
    ''' into 0.
    ''' </summary>
    Private Shared Function GetSQLGetTotalReservedQuantity(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars, Optional lWarehouseID As Long = 0) As Object
        Dim sSQL As String = ""
        Try

            sSQL = "SELECT SUM(ReservedQty) As SumReserved FROM WMS_ProdWHBatchBin " &
                   " WHERE ProductID = " & lProductID

            ' A warehouse ID of zero or below leaves out the filter, so the sum covers all
            ' warehouses.
            If lWarehouseID > 0 Then
                sSQL &= " AND WarehouseID = " & lWarehouseID
            End If

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function


    ''' <summary>
    ''' Builds an unsaved record from a transaction, using the same field mapping and receipt-date
    ''' rule as GetSQL_CreateDefaultProdWHBatchBin, but with SOHQty preset to the transaction
    ''' quantity and no ID. Nothing is read from or written to the database here.
    ''' </summary>
    Public Shared Function PopulateWMS_ProdWHBatchBin(ByVal typStockTransaction As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As cls_WMS_ProdWHBatchBin
        Dim typProdWHBatchBin As New cls_WMS_ProdWHBatchBin

        Try
            With typProdWHBatchBin
                'Use the data from the transaction to populate the BatchSerial record
                .PrincipalID = typStockTransaction.PrincipalID
                .ProductID = typStockTransaction.ProductID
                .WarehouseID = typStockTransaction.WarehouseID
                .BinLocationID = typStockTransaction.BinLocationID
                .Serial_Batch = typStockTransaction.Serial_Batch
                .GradeID = typStockTransaction.GradeID
                .LastMovement = typStockTransaction.TransactionDate
                .UseByDate = typStockTransaction.UseByDate
                .MfgDate = typStockTransaction.MfgDate
                .SOHQty = typStockTransaction.Qty

                Select Case typStockTransaction.TransactionType
                    Case StockTransType.STOCKRECEIPT,
                    StockTransType.MFGJOBCOMPLETION,
                    StockTransType.BATCHCARDCOMPLETION
                        .LastReceiptDate = typStockTransaction.DocumentDate
                        If .LastReceiptDate.Year = 1 Then .LastReceiptDate = Today 'If the document date is empty then use the current date.
                    Case StockTransType.STOCKMOVEMENT : .LastReceiptDate = typStockTransaction._LastReceiptDate
                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProdWHBatchBin
    End Function

    ''' <summary>
    ''' Copies row lRow of the first table into a new record. DatasetIsEmpty reports False when
    ''' there is data, True when the dataset is empty and Error when the read failed. On empty or
    ''' error, the new record is returned unfilled.
    ''' </summary>
    Public Shared Function Populate_WMS_ProdWHBatchBin(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_ProdWHBatchBin
        Dim typProdWHBatchBin As New cls_WMS_ProdWHBatchBin
        Try
            Dim result As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case result
                Case TrueFalseErrorType.False 'Dataset contains a value
                    With dtsDataset.Tables(0).Rows(lRow)
                        typProdWHBatchBin.ID = .Item("ID")
                        typProdWHBatchBin.PrincipalID = .Item("PrincipalID")
                        typProdWHBatchBin.ProductID = .Item("ProductID")
                        typProdWHBatchBin.WarehouseID = .Item("WarehouseID")
                        typProdWHBatchBin.BinLocationID = .Item("BinLocationID")
                        typProdWHBatchBin.Serial_Batch = .Item("Serial_Batch").ToString
                        typProdWHBatchBin.GradeID = .Item("GradeID")
                        typProdWHBatchBin.SOHQty = .Item("SOHQty")
                        typProdWHBatchBin.ReservedQty = .Item("ReservedQty")
                        ' Only the five date columns are guarded against DBNull; a null date
                        ' leaves the record's default in place, which the builders above treat as
                        ' unset when its year is 1. A null in any other column raises an
                        ' exception, which the Catch reports, and the record comes back filled
                        ' only up to that column.
                        If Not IsDBNull(.Item("LastMovement")) Then
                            typProdWHBatchBin.LastMovement = .Item("LastMovement")
                        End If
                        If Not IsDBNull(.Item("LastStocktake")) Then
                            typProdWHBatchBin.LastStocktake = .Item("LastStocktake")
                        End If
                        If Not IsDBNull(.Item("UseByDate")) Then
                            typProdWHBatchBin.UseByDate = .Item("UseByDate")
                        End If
                        If Not IsDBNull(.Item("MfgDate")) Then
                            typProdWHBatchBin.MfgDate = .Item("MfgDate")
                        End If
                        typProdWHBatchBin.Active = .Item("Active")
                        typProdWHBatchBin.InStockTake = .Item("InStockTake")
                        If Not IsDBNull(.Item("LastReceiptDate")) Then
                            typProdWHBatchBin.LastReceiptDate = .Item("LastReceiptDate")
                        End If
                    End With
                Case TrueFalseErrorType.True 'Dataset is empty
                Case TrueFalseErrorType.Error 'Error retrieving data
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProdWHBatchBin
    End Function

    ''' <summary>
    ''' Updates the warehouse stock levels held against each product + Batch/Serial + warehouse.
    ''' </summary>
    ''' <param name="typStockTransactions">Array of Stock Movement types held in WMS_StockTransaction table.</param>
    ''' <returns>True is sucesfully updated.</returns>
    Public Shared Function UpdateStockLevels(ByVal typStockTransactions() As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars, Optional ByVal bAllowOverDespatch As Boolean = False, Optional ByVal bIsReversePick As Boolean = False) As Boolean
        ' Array overload: a Nothing array returns False without touching the database. Otherwise
        ' the elements are copied into a list and handed to the list overload with the same flags.
        UpdateStockLevels = False
        Try
            If typStockTransactions Is Nothing Then Return False
            Return UpdateStockLevels(typStockTransactions.ToList, typConnection, bAllowOverDespatch, bIsReversePick)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the warehouse stock levels held against each product + Batch/Serial + warehouse.
    ''' </summary>
    ''' <param name="lstStockTransactions">List of Stock Movement types held in WMS_StockTransaction table.</param>
    ''' <returns>True is sucesfully updated.</returns>
    Public Shared Function UpdateStockLevels(ByVal lstStockTransactions As List(Of cls_WMS_StockTransaction), ByVal typConnection As clsConnectionVars, Optional ByVal bAllowOverDespatch As Boolean = False, Optional ByVal bIsReversePick As Boolean = False) As Boolean
        ' Applies each transaction in order, stops at the first failure and then returns False; an
        ' empty list returns True without doing anything. A Nothing list gets past the
        ' reverse-pick test below but fails at the loop bound and ends in the Catch with False.
        ' This method does not undo transactions applied before a failure.
        Dim bSuccess As Boolean = True
        Try
            Dim iLoop As Integer
            Dim sSQL As String = ""

            ' Only the first transaction is inspected. If it is a STOCKPICK, the reverse-pick flag
            ' is switched on for every transaction in the list, as if the caller had passed it.
            If Not bIsReversePick AndAlso lstStockTransactions IsNot Nothing AndAlso lstStockTransactions.Count > 0 AndAlso lstStockTransactions(0).TransactionType = StockTransType.STOCKPICK Then
                bIsReversePick = True
            End If

            For iLoop = 0 To lstStockTransactions.Count - 1
                Dim typTransaction As cls_WMS_StockTransaction = lstStockTransactions(iLoop)

                ' A missing bin or product stops the whole run. The multilingual message is raised
                ' at severity 16 through ExecTransaction, the same path the stock updates use, and
                ' the method returns False.
                If typTransaction.BinLocationID < 1 Then
                    sSQL = "RAISERROR (" & typConnection.dbcConnector.Str2SQL(typConnection.chlHandler.GetMLMessage("clsProductWarehouseBatchBin", New String() {}))
                    sSQL &= ", 16, 1, N'')"
                    typConnection.dbcConnector.ExecTransaction(sSQL)
                    Return False
                End If

                If typTransaction.ProductID < 1 Then
                    sSQL = "RAISERROR (" & typConnection.dbcConnector.Str2SQL(typConnection.chlHandler.GetMLMessage("clsProductWarehouseBatchBin_2", New String() {}))
                    sSQL &= ", 16, 1, N'')"
                    typConnection.dbcConnector.ExecTransaction(sSQL)
                    Return False
                End If

                ' Each transaction updates four stores in this order: the bin-level row, the
                ' product-warehouse total, the product-warehouse-batch total, then bin usage. A
                ' failure at any step skips the rest of this transaction and all later ones.
                bSuccess = UpdateWMS_ProdWHBatchBin(typConnection, typTransaction, bAllowOverDespatch, bIsReversePick)
                If Not bSuccess Then Exit For

                bSuccess = clsProductWarehouse.UpdateWMS_ProdWH(typConnection, typTransaction)
                If Not bSuccess Then Exit For

                bSuccess = clsProductWarehouseBatch.UpdateWMS_ProdWHBatch(typTransaction, typConnection)
                If Not bSuccess Then Exit For

                bSuccess = clsBinUsage.Update(typConnection, typTransaction)
                If Not bSuccess Then Exit For

                'Mark the transaction as processed
                sSQL = "IF ISNULL(COL_LENGTH('WMS_StockTransaction','IsProcessed'),0) > 0 " & vbNewLine
                sSQL &= " BEGIN " & vbNewLine
                ' COL_LENGTH is NULL when the column does not exist, so ISNULL turns the test into
                ' 0 and the block is skipped on databases without IsProcessed. The UPDATE sits
                ' inside EXEC so it is only compiled when it runs; a direct reference to a missing
                ' column would fail when the batch is compiled.
                sSQL &= "     EXEC ('UPDATE WMS_StockTransaction SET IsProcessed = 1 WHERE ID = " & typTransaction.ID & "')"
                sSQL &= " END " & vbNewLine
                LogData("***** UpdateStockLevels (" & Threading.Thread.CurrentThread.ManagedThreadId & "): sSQL: " & sSQL.Replace(vbNewLine, " <br/> "))
                ' This marker runs through ExecSQL, while the stock changes made by
                ' UpdateWMS_ProdWHBatchBin go through ExecTransaction.
                bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
                LogData("***** UpdateStockLevels (" & Threading.Thread.CurrentThread.ManagedThreadId & "): Success: " & bSuccess)
                If Not bSuccess Then Exit For

                'Pass the receipt details on to the next transaction
                If iLoop < lstStockTransactions.Count - 1 Then
                    ' ReceiptDetails is handed forward, so each transaction starts with the
                    ' details left on the one before it; the last transaction's details are not
                    ' copied anywhere.
                    lstStockTransactions(iLoop + 1).ReceiptDetails = typTransaction.ReceiptDetails
                End If
            Next

        Catch ex As Exception
            bSuccess = False
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function


#End Region

#Region "Private Functions"

    'Return false if the update fails
    Private Shared Function UpdateWMS_ProdWHBatchBin(ByVal typConnection As clsConnectionVars, ByVal typStockTransaction As cls_WMS_StockTransaction, Optional ByVal bAllowOverDespatch As Boolean = False, Optional ByVal bIsReversePick As Boolean = False) As Boolean
        ' Applies one transaction to its stock row and refuses a removal that would leave the row
        ' negative, unless over-despatch is allowed. It then passes the transaction to
        ' clsProdWHBatchBinReceipt.ProcessTransaction with the reverse-pick flag. Returns False
        ' when a step fails or when the negative check trips.
        Dim bSuccess As Boolean
        Try
            Dim sSQL As String = ""
            With typConnection.dbcConnector
                'Update the quantity for existing products or create a new product
                'Stock Receipt should add the quantity to the SOHQty, Stock Movement should subtract it.
                sSQL = clsProductWarehouseBatchBin.GetSQL_Update_SOHField(typConnection, typStockTransaction)
                ' The SOH change is issued before the negative check, so the check below reads the
                ' quantity after this transaction has been applied.
                bSuccess = .ExecTransaction(sSQL)


                'make sure that we can remove stock
                If bSuccess And typStockTransaction.Qty < 0 AndAlso bAllowOverDespatch = False Then
                    ' Only removals (negative Qty) are checked, and only when over-despatch is not
                    ' allowed, so receipts never trip the check. The row is re-read through the
                    ' same finder the update used.
                    sSQL = " SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] "
                    sSQL &= clsProductWarehouseBatchBin.GetSQL_FindProdWHBatchBin(typStockTransaction, typConnection)

                    Dim dts As DataSet = .GetDataSet(sSQL)

                    ' An empty read skips the check. A read error is reported, but processing
                    ' carries on to the receipt step with bSuccess unchanged.
                    Select Case .DatasetIsEmpty(dts)
                        Case TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
                        Case TrueFalseErrorType.False
                            ' Example: a row holding 3 and a Qty of -5 reads back -2, which is
                            ' below zero, so the product and the bin are looked up to name the
                            ' stock in the error.
                            If gcmlFunction.GetValue(dts.Tables(0).Rows(0)("SOHQty").ToString, -1) < 0 Then
                                'Throw an error and exit
                                Dim typProduct As cls_Product

                                Dim sProductBatch As String = ""
                                sSQL = clsProduct.GetSQL_Product(typConnection, " WHERE ID = " & typStockTransaction.ProductID, False)
                                dts = .GetDataSet(sSQL)
                                typProduct = clsProduct.Populate_Product(typConnection, dts, 0, False)

                                Dim typBinLocation As cls_WMS_BinLocation
                                sSQL = clsBinLocation.GetSQL_WMS_BinLocation(typConnection, " WHERE ID = " & typStockTransaction.BinLocationID, False)
                                dts = .GetDataSet(sSQL)

                                typBinLocation = clsBinLocation.Populate_WMS_BinLocation(dts, typConnection, 0)
                                ' The message argument is the product code, the batch or serial
                                ' and the bin code, joined by " / ". It fills the StockMovement_1
                                ' multilingual message, which is raised at severity 16 through
                                ' ExecTransaction before False is returned.
                                sProductBatch = typProduct.Code & " / "
                                sProductBatch &= typStockTransaction.Serial_Batch & " / "
                                sProductBatch &= typBinLocation.Code

                                sSQL = "RAISERROR (" & .Str2SQL(typConnection.chlHandler.GetMLMessage("StockMovement_1", {sProductBatch}))
                                sSQL &= ", 16, 1, N'')"
                                .ExecTransaction(sSQL)
                                Return False
                            End If
                    End Select
                End If

                'Update the total quantity of the bin location held for this Product + Batch/Serial + Warehouse.
                If bSuccess Then bSuccess = clsProdWHBatchBinReceipt.ProcessTransaction(typStockTransaction, typConnection, bIsReversePick)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function


#End Region

#Region " Get Data "

    ''' <summary>
    ''' Loads one row by ID through the clause overload; an unknown ID returns an unfilled record.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatchBin(ByVal lWMS_ProdWHBatchBinID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_ProdWHBatchBin
        Dim typProdWHBatchBin As New cls_WMS_ProdWHBatchBin

        Try
            typProdWHBatchBin = GetWMS_ProdWHBatchBin(" WHERE [ID] = " & lWMS_ProdWHBatchBinID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProdWHBatchBin
    End Function

    ''' <summary>
    ''' Loads the row that matches a transaction's full key, using the same WHERE clause as the
    ''' stock update, so it reads the row that GetSQL_Update_SOHField would write.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatchBin(ByVal typTransaction As cls_WMS_StockTransaction,
                                               ByVal typConnection As clsConnectionVars) As cls_WMS_ProdWHBatchBin
        Dim typProdWHBatchBin As New cls_WMS_ProdWHBatchBin

        Try
            typProdWHBatchBin = GetWMS_ProdWHBatchBin(GetSQL_FindProdWHBatchBin(typTransaction, typConnection), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProdWHBatchBin
    End Function


    ''' <summary>
    ''' Runs the select with the given clause and fills a record from row 0 only. When the clause
    ''' matches several rows, the rest are ignored, and which one comes first depends on the order
    ''' the server returns them in.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatchBin(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_ProdWHBatchBin
        Dim typProdWHBatchBin As New cls_WMS_ProdWHBatchBin

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_ProdWHBatchBin(typConnection, sSearchClause)
            typProdWHBatchBin = Populate_WMS_ProdWHBatchBin(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProdWHBatchBin
    End Function

    ''' <summary>
    ''' Returns, without running it, SQL that adds dQty to one row's ReservedQty; a negative dQty
    ''' releases a reservation. The statement applies no bound to the result.
    ''' </summary>
    Public Shared Function UpdateReservation(ByVal lProdWHBatchBinID As Long, ByVal dQty As Double, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = "UPDATE WMS_ProdWHBatchBin SET ReservedQty = ReservedQty + " & dQty
            sSQL &= " WHERE ID = " & lProdWHBatchBinID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the SQL to increase the amounts of the reserve and SOH amounts for the selected product bin combination.
    ''' </summary>
    ''' <param name="dReserveAmount"></param>
    ''' <param name="dSOHAmt"></param>
    ''' <param name="lProdWHBatchBinID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns>The SQL to run.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_IncreaseAmounts(dReserveAmount As Double,
                                                  dSOHAmt As Double,
                                                  lProdWHBatchBinID As Long,
                                                  ByVal typConnection As clsConnectionVars) As String

        ' Returns SQL that adjusts ReservedQty, SOHQty or both on one row, found by ID, and only
        ' non-zero amounts appear in the SET list. Example: reserve 2 and SOH -1 on row 40 gives
        ' SET [ReservedQty] = [ReservedQty] + 2, [SOHQty] = [SOHQty] + -1 WHERE [ID] = 40 AND
        ' BinLocationID <> -99.
        Dim sSQL As String = ""
        Try
            ' With both amounts zero there is nothing to set, so an empty string is returned and
            ' the caller has to skip executing it.
            If dReserveAmount = 0 And dSOHAmt = 0 Then Return sSQL

            Dim sAmt As String = ""

            sSQL = "UPDATE WMS_ProdWHBatchBin SET "

            If dReserveAmount <> 0 Then
                sAmt &= " [ReservedQty] =  [ReservedQty] + " & dReserveAmount
            End If

            If dSOHAmt <> 0 Then
                ' The comma is only added when a reserve term came first, which keeps the SET list
                ' valid when either amount appears alone.
                If sAmt.Length > 0 Then sAmt &= ", "
                sAmt &= " [SOHQty] = [SOHQty] + " & dSOHAmt
            End If

            sSQL &= sAmt
            sSQL &= " WHERE [ID] = " & lProdWHBatchBinID
            ' This statement never changes rows on bin -99, the bin that PopulateShortStockBinLine
            ' uses for short-stock lines.
            sSQL &= " AND BinLocationID <> -99 "
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Creates the default product bin record if it doesn't exist.
    ''' </summary>
    ''' <param name="typTransaction"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="bReserve"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_IncreaseAmounts(ByVal typTransaction As cls_WMS_StockTransaction,
                                                  ByVal typConnection As clsConnectionVars,
                                                  Optional ByVal bReserve As Boolean = False) As String
        ' Transaction overload: makes sure the row for the transaction's key exists, inserting a
        ' default one if not. It then adds the transaction Qty to ReservedQty when bReserve is
        ' True, or to SOHQty otherwise. Unlike GetSQL_Update_SOHField, it leaves LastMovement and
        ' LastReceiptDate alone.
        Dim sSQL As String = ""
        Try

            Dim sFinderSQL As String = ""
            With typTransaction
                ' This finder repeats the key of GetSQL_FindProdWHBatchBin field for field, in a
                ' different order, and also matches unset dates as NULL. Keep the two in step, or
                ' this SQL and the other routines may address different rows.
                sFinderSQL = " WHERE PrincipalID = " & .PrincipalID
                sFinderSQL &= " AND ProductID = " & .ProductID
                sFinderSQL &= " AND WarehouseID = " & .WarehouseID
                sFinderSQL &= " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sFinderSQL &= " AND GradeID = " & .GradeID
                sFinderSQL &= " AND BinLocationID = " & .BinLocationID
                If .UseByDate.Year > 1 Then
                    sFinderSQL &= " AND UseByDate = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                Else
                    sFinderSQL &= " AND UseByDate IS NULL "
                End If
                sFinderSQL &= "   AND " & vbNewLine
                If .MfgDate.Year > 1 Then
                    sFinderSQL &= "   MfgDate = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                Else
                    sFinderSQL &= "   MfgDate IS NULL "
                End If

                ' The existence test and the UPDATE share sFinderSQL, so the row created inside
                ' BEGIN...END is the one the UPDATE then adjusts.
                sSQL = " IF NOT EXISTS( SELECT [ID] FROM [WMS_ProdWHBatchBin] " & sFinderSQL & " ) " & vbNewLine
                sSQL &= "   BEGIN " & vbNewLine
                sSQL &= clsProductWarehouseBatchBin.GetSQL_CreateDefaultProdWHBatchBin(typTransaction, typConnection) & vbNewLine
                sSQL &= "   END " & vbNewLine

                sSQL &= "UPDATE WMS_ProdWHBatchBin SET "
                If bReserve Then
                    sSQL &= " [ReservedQty] = [ReservedQty] + " & typTransaction.Qty
                Else
                    sSQL &= " [SOHQty] = [SOHQty] + " & typTransaction.Qty
                End If
                sSQL &= " " & sFinderSQL & vbNewLine

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function IsInStocktake(ByVal lWarehouseID As Long, ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal lBinLocationID As Long, ByVal sSerialBatch As String, ByVal typConnection As clsConnectionVars) As Boolean
        ' Returns True when any row for this warehouse, principal, product, bin and batch is
        ' flagged InStockTake = Yes, and False only when the lookup finds none. A read error or
        ' exception leaves the result True, so a failed check counts as being in stocktake.
        Dim bResult As Boolean = True
        Try
            'A check to see if the bin locations are available
            Dim sSQL As String = ""
            Dim dts As DataSet

            With typConnection.dbcConnector
                sSQL = " SELECT TOP 1 [ID] FROM [WMS_ProdWHBatchBin] "
                sSQL &= " WHERE "
                sSQL &= " [WarehouseID] = " & lWarehouseID
                sSQL &= " AND [PrincipalID] = " & lPrincipalID
                sSQL &= " AND [ProductID] = " & lProductID
                sSQL &= " AND [BinLocationID] = " & lBinLocationID
                sSQL &= " AND [Serial_Batch] = " & .Str2SQL(sSerialBatch)
                sSQL &= " AND [InStockTake] = " & CInt(YesNoType.Yes)

                dts = .GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dts)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.True
                        bResult = False
                End Select

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    Public Shared Function IsBinInStocktake(ByVal lWarehouseID As Long, ByVal lPrincipalID As Long, ByVal lBinLocationID As Long, ByVal typConnection As clsConnectionVars)
        ' Same check as IsInStocktake, but across every product and batch in the bin. One flagged
        ' row makes the whole bin report True, and a failed read also reports True.
        Dim bResult As Boolean = True
        Try
            'A check to see if the bin locations are available
            Dim sSQL As String = ""
            Dim dts As DataSet

            With typConnection.dbcConnector
                sSQL = " SELECT TOP 1 [ID] FROM [WMS_ProdWHBatchBin] "
                sSQL &= " WHERE "
                sSQL &= " [WarehouseID] = " & lWarehouseID
                sSQL &= " AND [PrincipalID] = " & lPrincipalID
                sSQL &= " AND [BinLocationID] = " & lBinLocationID
                sSQL &= " AND [InStockTake] = " & CInt(YesNoType.Yes)

                dts = .GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dts)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.True
                        bResult = False
                End Select

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    Public Shared Function CreateDefaultEntry(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal lBinLocationID As Long,
                                              ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As Long
        ' Makes sure a plain row (blank batch, grade 0, no dates) exists for the product,
        ' warehouse and bin, then reads back and returns its ID; an existing row is returned
        ' rather than duplicated. The lookup does not filter on PrincipalID, so a plain row held
        ' under any principal satisfies it, while a new row is inserted with lPrincipalID. Returns
        ' 0 when the product ID is below 1 or the read-back finds nothing, because Nothing
        ' converts to 0 for a Long.
        Dim lProdWHBatchBinID As Long
        Try
            Dim sSQL As String = ""
            Dim typProductWHBatchBin As New cls_WMS_ProdWHBatchBin
            Dim sFinder As String = ""


            If lProductID < 1 Then Return Nothing
            With typProductWHBatchBin
                .ProductID = lProductID
                .WarehouseID = lWarehouseID
                .BinLocationID = lBinLocationID
                .LastMovement = Now
                .PrincipalID = lPrincipalID

                ' sFinder is a complete SELECT, so it serves both inside IF NOT EXISTS and on its
                ' own as the read-back query after the insert.
                sFinder &= " SELECT ID FROM WMS_ProdWHBatchBin WHERE ProductID = " & lProductID
                sFinder &= " AND WarehouseID = " & lWarehouseID
                sFinder &= " AND Serial_batch = '' "
                sFinder &= " AND GradeID = 0 "
                sFinder &= " AND UseByDate IS NULL "
                sFinder &= " AND MfgDate IS NULL "
                sFinder &= " AND BinLocationID = " & lBinLocationID

                sSQL = "IF NOT EXISTS("
                sSQL &= sFinder
                sSQL &= ") " & vbNewLine & " BEGIN "
                sSQL &= GetSQL_Insert_WMS_ProdWHBatchBin(typProductWHBatchBin, typConnection)
                sSQL &= " END "

            End With
            ' The result of ExecSQL is not checked; the read-back below decides the return value.
            typConnection.dbcConnector.ExecSQL(sSQL)

            'And get it's identity
            Dim dtsNewRecord = typConnection.dbcConnector.GetDataSet(sFinder)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsNewRecord)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    lProdWHBatchBinID = dtsNewRecord.Tables(0).Rows(0)("ID")
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lProdWHBatchBinID
    End Function

    Public Shared Function CreateDefaultEntryIfMissing(ByVal typProdWhBatchBin As cls_WMS_ProdWHBatchBin, ByVal typConnection As clsConnectionVars) As Long
        ' Looks for a row that matches the record's full key and inserts one when it is missing.
        ' Returns -1 when the product or bin ID is below 1 or the lookup fails, 0 when the row
        ' already exists, and otherwise the connector's Identity after the insert, so callers must
        ' not treat 0 as a row ID. typNew only carries the lookup values and the new ID; the
        ' insert itself writes the caller's record.
        Dim lProdWHBatchBinID As Long
        Try
            Dim sSQL As String = ""
            Dim dts As DataSet
            Dim typNew As New cls_WMS_ProdWHBatchBin
            ' 1900-01-01 is the sentinel on both sides of the date comparison: unset dates are
            ' raised to it here, and ISNULL maps NULL columns to it in the query. Example: a
            ' record with an unset MfgDate (year 1) compares 1900-01-01 against ISNULL(MfgDate,
            ' '1900-01-01'), so it matches rows whose MfgDate is NULL.
            Dim lDefaultDateValue = CDate("1900-01-01")

            If typProdWhBatchBin.ProductID < 1 Then Return -1
            If typProdWhBatchBin.BinLocationID < 1 Then Return -1

            With typNew
                .ProductID = typProdWhBatchBin.ProductID
                .WarehouseID = typProdWhBatchBin.WarehouseID
                .BinLocationID = typProdWhBatchBin.BinLocationID
                .LastMovement = Now
                .PrincipalID = typProdWhBatchBin.PrincipalID
                .Serial_Batch = typProdWhBatchBin.Serial_Batch
                .GradeID = typProdWhBatchBin.GradeID
                If Not IsDBNull(typProdWhBatchBin.MfgDate) AndAlso typProdWhBatchBin.MfgDate.Year > 1 Then
                    .MfgDate = typProdWhBatchBin.MfgDate
                End If
                If Not IsDBNull(typProdWhBatchBin.UseByDate) AndAlso typProdWhBatchBin.UseByDate.Year > 1 Then
                    .UseByDate = typProdWhBatchBin.UseByDate
                End If
                Dim MFGDate As DateTime
                Dim ExpiryDate As DateTime
                If IsDBNull(.MfgDate) Then MFGDate = lDefaultDateValue Else MFGDate = .MfgDate
                If IsDBNull(.UseByDate) Then ExpiryDate = lDefaultDateValue Else ExpiryDate = .UseByDate
                If MFGDate < lDefaultDateValue Then MFGDate = lDefaultDateValue
                If ExpiryDate < lDefaultDateValue Then ExpiryDate = lDefaultDateValue

                sSQL = " SELECT ID FROM WMS_ProdWHBatchBin "
                sSQL &= " WHERE ProductID = " & .ProductID
                sSQL &= " AND WarehouseID = " & .WarehouseID
                sSQL &= " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL &= " AND BinLocationID = " & .BinLocationID
                sSQL &= " AND PrincipalID = " & .PrincipalID
                sSQL &= " AND GradeID = " & .GradeID
                sSQL &= " AND ISNULL(MfgDate, '1900-01-01') = " & typConnection.dbcConnector.Date2SQL(MFGDate)
                sSQL &= " AND ISNULL(UseByDate, '1900-01-01') = " & typConnection.dbcConnector.Date2SQL(ExpiryDate)
            End With
            typConnection.dbcConnector.ExecSQL(sSQL)


            ' The lookup query runs here to decide the outcome, then is wrapped in IF NOT EXISTS
            ' below, so the insert is still skipped if a matching row appears in between.
            dts = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.Error
                    'Error
                    Return -1
                Case TrueFalseErrorType.False
                    'The entry already exists
                    Return 0
                Case TrueFalseErrorType.True
                    'If no entry exists then create a default one for this Prod/Whse combo

            End Select

            sSQL = "IF NOT EXISTS(" & sSQL
            sSQL &= ") " & vbNewLine & " BEGIN "
            sSQL &= GetSQL_Insert_WMS_ProdWHBatchBin(typProdWhBatchBin, typConnection)
            sSQL &= " END "
            typConnection.dbcConnector.ExecSQL(sSQL)
            ' The new ID is taken from the connector's Identity once the insert has run.
            typNew.ID = typConnection.dbcConnector.Identity
            Return typNew.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lProdWHBatchBinID
    End Function

    Public Shared Function CreateProdWHBatchBin(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal lBinLocationID As Long,
                                                ByVal sSerial_Batch As String, ByVal lPrincipalID As Long,
                                                typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean
        ' Inserts a row for the product, warehouse, bin, batch and principal without first
        ' checking for an existing one. bWithinTxn sends the insert through ExecTransaction, the
        ' path the stock updates in UpdateWMS_ProdWHBatchBin use, instead of ExecSQL. Returns
        ' False when the product ID is below 1, since Nothing converts to False.
        Dim bSuccess As Boolean
        Try
            Dim sSQL As String = ""
            Dim typProdWHBatchBin As New cls_WMS_ProdWHBatchBin

            If lProductID < 1 Then Return Nothing
            With typProdWHBatchBin
                .ProductID = lProductID
                .WarehouseID = lWarehouseID
                .BinLocationID = lBinLocationID
                .Serial_Batch = sSerial_Batch
                .LastMovement = Now
                .PrincipalID = lPrincipalID

                sSQL = GetSQL_Insert_WMS_ProdWHBatchBin(typProdWHBatchBin, typConnection)

            End With
            If Not bWithinTxn Then
                bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            Else
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    Public Shared Function GetProdWHBatchBin(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal lBinLocationID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_ProdWHBatchBin
        ' Finds the plain row (blank batch, grade 0, no dates) for the product, warehouse and bin,
        ' always under PrincipalID -1; the next overload takes the principal as a parameter.
        Dim typProdWHBatchBin As New cls_WMS_ProdWHBatchBin
        Try
            typProdWHBatchBin = GetWMS_ProdWHBatchBin(" WHERE ProductID = " & lProductID &
                                                      " AND WarehouseID = " & lWarehouseID &
                                                      " AND Serial_Batch = '' " &
                                                      " AND BinLocationID = " & lBinLocationID &
                                                      " AND PrincipalID = " & -1 &
                                                      " AND GradeID = 0 AND UseByDate IS NULL AND MfgDate IS NULL " _
                                                      , typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProdWHBatchBin
    End Function

    Public Shared Function GetProdWHBatchBin(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal lBinLocationID As Long, ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_ProdWHBatchBin
        ' The same plain-row lookup, with the principal supplied by the caller.
        Dim typProdWHBatchBin As New cls_WMS_ProdWHBatchBin
        Try
            typProdWHBatchBin = GetWMS_ProdWHBatchBin(" WHERE ProductID = " & lProductID &
                                                      " AND WarehouseID = " & lWarehouseID &
                                                      " AND Serial_Batch = '' " &
                                                      " AND BinLocationID = " & lBinLocationID &
                                                      " AND PrincipalID = " & lPrincipalID &
                                                      " AND GradeID = 0 AND UseByDate IS NULL AND MfgDate IS NULL " _
                                                      , typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProdWHBatchBin
    End Function


    Public Shared Function GetProdWHBatchBin(ByVal lProductID As Long,
                                             ByVal lWarehouseID As Long,
                                             ByVal lBinLocationID As Long,
                                             ByVal lGradeID As Long,
                                             ByVal sSerialBatch As String,
                                             ByVal MFGDate As Date,
                                             ByVal UseByDate As Date,
                                             ByVal typConnection As clsConnectionVars) As cls_WMS_ProdWHBatchBin
        ' Finds the row for the product, warehouse, bin, grade, trimmed batch and both dates,
        ' without filtering on principal. Dates earlier than 1900-01-01, including the unset
        ' year-1 value, are raised to that sentinel, which ISNULL also gives NULL columns, so an
        ' unset date matches a NULL column.
        Dim typProdWHBatchBin As New cls_WMS_ProdWHBatchBin
        Try
            Dim lDefaultDateValue As Date = CDate("1900-01-01")
            If IsDBNull(MFGDate) Then MFGDate = lDefaultDateValue
            If IsDBNull(UseByDate) Then UseByDate = lDefaultDateValue
            If MFGDate < lDefaultDateValue Then MFGDate = lDefaultDateValue
            If UseByDate < lDefaultDateValue Then UseByDate = lDefaultDateValue

            typProdWHBatchBin = _
                GetWMS_ProdWHBatchBin(" WHERE ProductID = " & lProductID & _
                                        " AND WarehouseID = " & lWarehouseID & _
                                        " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(sSerialBatch.Trim) & _
                                        " AND BinLocationID = " & lBinLocationID & _
                                        " AND GradeID = " & lGradeID & _
                                        " AND ISNULL(MfgDate, '1900-01-01') = " & typConnection.dbcConnector.Date2SQL(MFGDate) & _
                                        " AND ISNULL(UseByDate, '1900-01-01') = " & typConnection.dbcConnector.Date2SQL(UseByDate) _
                                        , typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProdWHBatchBin
    End Function

    ''' <summary>
    ''' Splits one line's quantity across bins by writing rows into dtsBatches, and returns what is
    ''' still unplaced in base units (quantity times UOMConvQty); 0 or less means fully placed. It
    ''' first refills the batch rows already attached to the line, one batch at a time. Then, unless
    ''' bForSpecifiedBatchesOnly stops it, it takes the remainder from the ranked pick-bin list. A
    ''' bin's free quantity is SOHQty minus ReservedQty, plus what these rows reserved before, minus
    ''' what rows in this session already took.
    ''' </summary>
    Public Shared Function AutoPopulateBins(ByVal dtsProducts As DataSet, ByVal dtsBatches As DataSet, ByVal iProductRow As Integer, _
                                           ByVal decQuantity As Decimal, ByVal lWarehouseID As Long, ByVal dtePickDate As Date,
                                           ByVal sLineFieldName As String, ByVal sQuantityFieldName As String, ByVal lPrincipalID As Long, _
                                           ByVal typConnection As clsConnectionVars, Optional ByVal bForSpecifiedBatchesOnly As Boolean = False, _
                                           Optional ByVal bIgnoreAllocations As Boolean = False, _
                                           Optional ByVal lGradeID As Long = 0, Optional ByVal bGradedOnly As Boolean = False) As Decimal
        Try
            Dim sSQL As String = ""
            Dim dtsBins As DataSet
            Dim dvwFiltered As DataView
            Dim dvrBatchRow As DataRow

            'Shortcuts
            Dim decPrevRes As Decimal               'How much stock was reserved for this bin in the current picking session
            Dim lstProductIDs As New List(Of Long)
            Dim lProductID As Long                  'ProductID
            Dim decUOMConv As Decimal               'UOM Conv Qty
            Dim decLineQty As Decimal               'Keeps an eye on the line qty while populating the batch lines
            Dim decBinReq As Decimal                'How much of the selected bin quantity should we use.
            Dim iinsert As Integer
            Dim lForSerialBatchId As Long
            Dim bIsForSalesOrderBin As Boolean      'True for sales order picking
            Dim drvCurrentRow As DataRowView
            Dim drvSOHQty As DataView
            Dim decSOHQty As Decimal

            Dim decTmpBinReq As New Decimal
            Dim decTmpLineQty As New Decimal
            Dim decTmpTotExcess As New Decimal

            Dim bBatchQtyOrdered As Boolean = False
            Dim bIgnoreStockAllocations As Boolean = False

            Dim bForceNewRow As Boolean


            ' When the batch table has QtyOrdered, rows added for extra bins get their own
            ' QtyOrdered and the original row is reduced, so the line's total ordered quantity
            ' stays the same.
            If dtsBatches.Tables(0).Columns.Contains("QtyOrdered") Then
                bBatchQtyOrdered = True
            End If

            ' When USE_STOCK_ALLOCATIONS is Yes and the caller did not ask to ignore allocations,
            ' the line's SOHQtyAllocated caps each bin's free quantity in the main-list pass.
            ' Without that column, the cap is switched off again below.
            If clsClientPreferences.GetClientPrefDefaultID("USE_STOCK_ALLOCATIONS", typConnection) = clsYesNoVar.Yes(typConnection) And Not bIgnoreAllocations Then bIgnoreStockAllocations = True

            Dim bFromReserveBin As Boolean = False
            Dim decSpecifiedBinSOH As Decimal

            'Get details for the current data row. 
            With dtsProducts.Tables(0).Rows(iProductRow)
                'Exit if there are any problems with the product ID
                If .Item("ProductID") = 0 Then Return Nothing

                ' lForSerialBatchId is the line's own ID; it is used to find and clean the batch
                ' rows that point at this line.
                lForSerialBatchId = .Item("ID")

                lProductID = .Item("ProductID")
                decUOMConv = gcmlFunction.GetValue(.Item("UOMConvQty").ToString, 6)
                ' Example: a quantity of 2 on a line with UOMConvQty 6 gives decBinReq 12. All bin
                ' arithmetic runs in these base units and is divided back by UOMConvQty when
                ' written to a row.
                decBinReq = decQuantity * decUOMConv

                If bIgnoreStockAllocations AndAlso dtsProducts.Tables(0).Columns.Contains("SOHQtyAllocated") Then
                    decSpecifiedBinSOH = .Item("SOHQtyAllocated")
                Else
                    bIgnoreStockAllocations = False
                End If

                ' Lines flagged IsKitPick take their bins from GetPickBins_Kit in both passes and
                ' follow the kit rules near the end of the method.
                If dtsProducts.Tables(0).Columns.Contains("IsKitPick") Then
                    bIsForSalesOrderBin = .Item("IsKitPick") = YesNoType.Yes
                End If

                'first clean the batch details
                CleanBatchDetail(dtsBatches, lForSerialBatchId, sLineFieldName, sQuantityFieldName, typConnection)

                ' CleanBatchDetail zeroes the quantity on this line's batch rows and detaches the
                ' rows with no QtyOrdered by setting their line field to 0. A DataView follows
                ' changes to its table, so this view then holds only the rows still attached.
                drvSOHQty = GetBatchDetailDataView(dtsBatches,
                                                   .Item("ID"),
                                                   sLineFieldName, typConnection)
                dvwFiltered = New DataView(dtsBatches.Tables(0))
            End With

            ' First pass: for each batch row still attached, ask for bins that hold that row's
            ' SerialBatchID and GradeID. The row is filled from the first usable bin, and new rows
            ' are added for any further bins needed.
            For lforSerialBatch As Integer = 0 To drvSOHQty.Count - 1
                drvCurrentRow = drvSOHQty.Item(lforSerialBatch)
                decLineQty = drvCurrentRow("QtyOrdered") * decUOMConv
                decTmpTotExcess = 0

                Dim dtsSB As DataSet
                If Not bIsForSalesOrderBin Then
                    dtsSB = clsSalesOrderPickBin.GetPickBins(dtePickDate, lstProductIDs, lProductID, decLineQty, lWarehouseID, dvwFiltered, typConnection, drvCurrentRow("SerialBatchID"), bFromReserveBin, False, lPrincipalID, drvCurrentRow("GradeID"), False, False, 0, False, False)
                Else
                    dtsSB = clsSalesOrderPickBin.GetPickBins_Kit(
                                    dtePickDate, lstProductIDs, lProductID, decLineQty, lWarehouseID, dvwFiltered, typConnection,
                                    drvCurrentRow("SerialBatchID"), bFromReserveBin, False, lPrincipalID, drvCurrentRow("GradeID"), True)
                End If

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSB)
                    Case TrueFalseErrorType.Error
                        Throw typConnection.dbcConnector.GetErrorException
                    Case TrueFalseErrorType.False
                        bForceNewRow = False
                        For iSB As Integer = 0 To dtsSB.Tables(0).Rows.Count - 1
                            Dim dr = dtsSB.Tables(0).Rows(iSB)
                            ' The bin's free quantity is stock on hand less reservations, plus
                            ' reservations these batch rows made before, less what rows in this
                            ' session have already taken. Example: SOH 20 and reserved 8, of which
                            ' 3 came from these rows, with 4 already used, gives 20 - 8 + 3 - 4 =
                            ' 11.
                            decPrevRes = gcmlFunction.GetValue(dr("SOHQty").ToString, 6)
                            decPrevRes = decPrevRes - gcmlFunction.GetValue(dr("ReservedQty").ToString, 6)
                            decPrevRes += GetPreviousReserved(dtsBatches, dr("ID"), typConnection)
                            decPrevRes = decPrevRes - GetTotalUsed(dtsBatches, dtsProducts, dr("ID"), sLineFieldName, sQuantityFieldName, typConnection)
                            If decPrevRes > 0 Then
                                ' The first usable bin fills the existing batch row; every later
                                ' bin for the same batch gets a new row from the same table.
                                If bForceNewRow Then
                                    dvrBatchRow = drvSOHQty.Table.NewRow
                                Else
                                    dvrBatchRow = drvSOHQty.Item(lforSerialBatch).Row
                                End If

                                Call PopulateRow(dtsProducts, dtsSB, dvrBatchRow, iProductRow, iSB, decPrevRes, sLineFieldName, typConnection)
                                decTmpBinReq = decLineQty
                                ' decTmpLineQty holds a shortfall carried over from an earlier bin
                                ' and is added to the amount asked of this one. It is declared
                                ' outside the loop, so it also carries from one batch row to the
                                ' next.
                                If decTmpLineQty > 0 Then
                                    decTmpBinReq += decTmpLineQty
                                    decTmpLineQty = 0
                                End If
                                ' The free quantity is capped by what the whole line still needs,
                                ' so no bin gives more than decBinReq.
                                If decPrevRes > decBinReq Then decPrevRes = decBinReq
                                ' When the request is more than the bin can give, the excess is
                                ' carried forward and only the free quantity is taken. A bin with
                                ' a PackageID always gives its full capped free quantity, and the
                                ' difference, which may be negative, is still added to the carry.
                                If decTmpBinReq > decPrevRes Or Val(dr("PackageID").ToString) > 0 Then
                                    decTmpLineQty += decTmpBinReq - decPrevRes
                                    decTmpBinReq = decPrevRes
                                End If

                                ' Example: a line quantity of 10 with UOMConvQty 1, bin A free 6
                                ' and bin B free 8. The existing row gets 6 from A, a new row gets
                                ' 4 from B with QtyOrdered 4, and the original row's QtyOrdered
                                ' drops to 6, keeping the total at 10. Quantities written here are
                                ' rounded to two places.
                                dvrBatchRow.Item(sQuantityFieldName) = gcmlFunction.RoundNumber((decTmpBinReq / decUOMConv), 2)
                                decBinReq = decBinReq - decTmpBinReq
                                decLineQty = decLineQty - decTmpBinReq

                                ' Rows created for extra bins take a QtyOrdered equal to their
                                ' quantity, and their sum is kept in decTmpTotExcess to reduce the
                                ' original row afterwards.
                                If bForceNewRow Then
                                    If bBatchQtyOrdered Then
                                        dvrBatchRow.Item("QtyOrdered") = dvrBatchRow.Item(sQuantityFieldName)
                                    End If
                                    decTmpTotExcess += dvrBatchRow.Item(sQuantityFieldName)
                                End If

                                If bForceNewRow Then
                                    drvSOHQty.Table.Rows.Add(dvrBatchRow)
                                Else
                                    bForceNewRow = True
                                End If
                                If decLineQty <= 0 Or decBinReq <= 0 Then Exit For
                            End If
                        Next
                End Select

                ' Taking the extra rows' quantities off the original row keeps this batch's total
                ' QtyOrdered as it was before the split.
                If decTmpTotExcess > 0 Then
                    dvrBatchRow = drvSOHQty.Item(lforSerialBatch).Row()
                    If bBatchQtyOrdered Then dvrBatchRow.Item("QtyOrdered") -= decTmpTotExcess
                End If
            Next

            ' Commits the first-pass rows, leaving their RowState Unchanged, before the method may
            ' return.
            drvSOHQty.Table.AcceptChanges()
            'If their was extra qty then find it from the maun list
            If decBinReq <= 0 Then Return decBinReq

            'If all the batches were brought forward from a draft job then exit.
            If drvSOHQty.Count > 0 Then
                ' If the line already had batch rows and the caller asked for those batches only,
                ' the remainder is returned unplaced instead of being taken from other bins.
                If bForSpecifiedBatchesOnly Then
                    Return decBinReq
                End If
            End If

            'get the main list
            If Not bIsForSalesOrderBin Then
                ' Second pass: rank all usable bins for the product and grade filter; the kit
                ' version asks with batch 0 and grade -1.
                sSQL = GetPickBinsSQL(lProductID, decBinReq, lWarehouseID, dtePickDate, lPrincipalID, typConnection, 0, lGradeID, bGradedOnly)
                dtsBins = typConnection.dbcConnector.GetDataSet(sSQL)
            Else
                dtsBins = clsSalesOrderPickBin.GetPickBins_Kit(dtePickDate, lstProductIDs, lProductID, decBinReq, lWarehouseID, dvwFiltered, typConnection, 0, bFromReserveBin, False, lPrincipalID, -1, True)
            End If
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBins)
                Case TrueFalseErrorType.Error
                    Throw typConnection.dbcConnector.GetErrorException
                Case TrueFalseErrorType.True
                    'No bins with stock so do nothing
                Case TrueFalseErrorType.False
                    'Cycle through the bins and fetch what we need.
                    For iinsert = 0 To dtsBins.Tables(0).Rows.Count - 1
                        With dtsBins.Tables(0).Rows(iinsert)
                            Dim lCurProductID As Long
                            lCurProductID = lProductID
                            If bIsForSalesOrderBin Then
                                lCurProductID = .Item("ProductID")
                                decSOHQty = gcmlFunction.GetValue(.Item("SOHQty").ToString, 6)
                            Else
                                ' Non-kit bins use the same free-quantity formula as the first
                                ' pass, while kit rows use raw SOHQty with nothing deducted.
                                decSOHQty = gcmlFunction.GetValue(.Item("SOHQty").ToString, 6)
                                decSOHQty = decSOHQty - gcmlFunction.GetValue(.Item("ReservedQty").ToString, 6)
                                decSOHQty += GetPreviousReserved(dtsBatches, .Item("ID"), typConnection)
                                decSOHQty -= GetTotalUsed(dtsBatches, dtsProducts, .Item("ID"), sLineFieldName, sQuantityFieldName, typConnection)

                                ' With allocations in force, no single bin may give more than the
                                ' line's SOHQtyAllocated; the cap applies to each bin, not to the
                                ' total.
                                If bIgnoreStockAllocations And decSpecifiedBinSOH < decSOHQty Then
                                    decSOHQty = decSpecifiedBinSOH
                                End If
                            End If

                            If decSOHQty > 0 Then
                                dvrBatchRow = drvSOHQty.Table.NewRow
                                Call PopulateRow(dtsProducts, dtsBins, dvrBatchRow, iProductRow, iinsert, decSOHQty, sLineFieldName, typConnection) 'Populate the row. In this case creating new data.

                                'Deal with quantities
                                If lCurProductID = lProductID Then
                                    ' Each bin gives the lesser of its free quantity and what is
                                    ' still needed, written in line units rounded to six places.
                                    ' Example: 12 needed with UOMConvQty 6, and bins free 8 then
                                    ' 10. The first row gets 8/6, about 1.333333, leaving 4; the
                                    ' second gets 4/6, about 0.666667, leaving 0.
                                    If decBinReq > decSOHQty Then
                                        dvrBatchRow.Item(sQuantityFieldName) = gcmlFunction.RoundNumber(decSOHQty / decUOMConv, 6)
                                        decBinReq = decBinReq - decSOHQty
                                        decSOHQty = 0
                                    Else
                                        dvrBatchRow.Item(sQuantityFieldName) = gcmlFunction.RoundNumber(decBinReq / decUOMConv, 6)
                                        decSOHQty = decSOHQty - decBinReq
                                        decBinReq = 0
                                    End If
                                Else
                                    ' A kit bin that holds a different ProductID is added with
                                    ' QtyOrdered 0 and its whole SOHQty as shipped, and does not
                                    ' reduce decBinReq.
                                    decTmpBinReq = .Item("SOHQty")
                                    dvrBatchRow.Item("QtyOrdered") = 0
                                    dvrBatchRow.Item("QtyShipped") = decTmpBinReq
                                    dvrBatchRow.Item("SOHQtyShipped") = decTmpBinReq
                                End If

                                'Add the row and save
                                drvSOHQty.Table.Rows.Add(dvrBatchRow)
                                ' Non-kit lines stop once the need is met; kit lines go through
                                ' every returned bin.
                                If Not bIsForSalesOrderBin Then
                                    If decBinReq = 0 Then
                                        Exit For
                                    End If
                                End If
                            End If
                        End With
                    Next
                    drvSOHQty.Table.AcceptChanges()

            End Select

            ' For kit lines, any row in the batch table counts as fully placed, so 0 is returned
            ' whatever decBinReq was.
            If bIsForSalesOrderBin Then
                If drvSOHQty.Table.Rows.Count > 0 Then
                    decBinReq = 0
                End If
            End If

            Return decBinReq

        Catch ex As Exception
            Throw ex
        End Try

    End Function


    ''' <summary>
    ''' Sums PrevReservedQty over batch rows whose OrigProdWHBatchBinID is this bin.
    ''' AutoPopulateBins adds the sum back, so stock these rows already reserved counts as free for
    ''' them.
    ''' </summary>
    Private Shared Function GetPreviousReserved(ByVal dtsBatchDetails As DataSet, ByVal lProdWHBatchBinID As Long, ByVal typConnection As clsConnectionVars) As Decimal
        Dim decReserved As Decimal
        Try
            Dim dvw As New DataView(dtsBatchDetails.Tables(0))

            dvw.RowFilter = "OrigProdWHBatchBinID = " & lProdWHBatchBinID
            For iLoop As Integer = 0 To dvw.Count - 1
                decReserved += dvw.Item(iLoop).Item("PrevReservedQty")
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return decReserved
    End Function


    ''' <summary>
    ''' Sums, in base units, what batch rows already assigned to this bin take: each row's quantity
    ''' plus PendingQty, times the UOMConvQty of the line it points to. Rows whose line is not in
    ''' dtsLines add nothing. Example: a row with quantity 2 and PendingQty 1 on a line with
    ''' UOMConvQty 6 adds 18.
    ''' </summary>
    Private Shared Function GetTotalUsed(ByVal dtsBatchDetails As DataSet, ByVal dtsLines As DataSet, ByVal lProdWHBatchBinID As Long, _
                                         ByVal sLineFieldName As String, ByVal sQuantityFieldName As String, ByVal typConnection As clsConnectionVars) As Decimal
        Dim decUsed As Decimal
        Try
            Dim dvwBatchDetails As New DataView(dtsBatchDetails.Tables(0))
            Dim dvwLines As New DataView(dtsLines.Tables(0))
            Dim decReservedQty As Decimal
            Dim decPendingQty As Decimal
            Dim decUOMConv As Decimal

            dvwBatchDetails.RowFilter = "ProdWHBatchBinID = " & lProdWHBatchBinID
            For iLoop As Integer = 0 To dvwBatchDetails.Count - 1
                decReservedQty = gcmlFunction.GetValue(dvwBatchDetails.Item(iLoop).Item(sQuantityFieldName).ToString, 6)
                If dvwBatchDetails.Table.Columns.Contains("PendingQty") Then
                    decPendingQty = gcmlFunction.GetValue(dvwBatchDetails.Item(iLoop).Item("PendingQty").ToString, 6)
                End If
                ' PendingQty only exists in some batch tables; without the column it stays 0 for
                ' every row.
                If decReservedQty > 0 Or decPendingQty > 0 Then
                    dvwLines.RowFilter = "ID = " & dvwBatchDetails.Item(iLoop).Item(sLineFieldName)
                    If dvwLines.Count > 0 Then
                        decUOMConv = gcmlFunction.GetValue(dvwLines.Item(0).Item("UOMConvQty").ToString, 6)
                        decUsed += decReservedQty * decUOMConv
                        decUsed += decPendingQty * decUOMConv
                    End If
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return decUsed
    End Function

    ''' <summary>
    ''' Builds the ranked bin list from the dbo.GetPickBins table function and adds the bin code and
    ''' description in the current language. Only unbarred bins for the requested grade are kept.
    ''' Results are ordered highest PickRating first, then lowest AccessRating, then bin code.
    ''' </summary>
    Private Shared Function GetPickBinsSQL(lProductID As Long, decSOHQty As Decimal, lWarehouseID As Long, dtePickDate As Date, lPrincipalID As Long,
                                           typConnection As clsConnectionVars, Optional iMinShelfLifePerc As Integer = 0, Optional lGradeID As Long = 0,
                                           Optional bGradedOnly As Boolean = False) As String
        Dim sSQL As String = ""
        Try

            sSQL &= " SELECT * FROM ("

            sSQL &= "SELECT PickBins.* "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationDesc")
            sSQL &= " FROM dbo.GetPickBins(" & lProductID
            sSQL &= ", " & lPrincipalID
            sSQL &= ", " & lWarehouseID
            ' The pick date is passed without its time part.
            sSQL &= "," & typConnection.dbcConnector.Date2SQL(dtePickDate.Date)
            ' InvariantCulture keeps a period as the decimal separator whatever the user's
            ' culture, so the quantity stays a single numeric literal in the argument list.
            sSQL &= ", " & decSOHQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL &= ", 0, " & iMinShelfLifePerc & ", 0) as PickBins "
            sSQL &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = PickBins.BinLocationID "
            sSQL &= " LEFT JOIN WMS_BinLocation_ML ON (WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID "
            sSQL &= " AND WMS_BinLocation_ML.LanguageID = " & sysInfo.CurrentLanguageID & ")"
            sSQL &= " WHERE "
            ' Grade filter: a positive lGradeID matches that grade only, bGradedOnly matches any
            ' graded stock, and otherwise only ungraded stock (grade 0) is offered.
            If lGradeID > 0 Then
                sSQL &= " GradeID = " & lGradeID
            ElseIf bGradedOnly Then
                sSQL &= " GradeID > 0 "
            Else
                sSQL &= " GradeID = 0 "
            End If
            sSQL &= " AND BarredFlag = 0 "
            sSQL &= " ) AS Bins ORDER BY PickRating DESC, AccessRating, BinLocationCode "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Auto populates the datarow that we want to add quantities to.
    ''' </summary>
    ''' <param name="dtsLines">The dataset which holds the detail for the table we are passing in on the dtsBatchBins param.</param>
    ''' <param name="dtsBatchBins">This is the batch line table that we are adding records to.</param>
    ''' <param name="rowData">The line that we will need to populate information into.</param>
    ''' <param name="iProductRow">The line row that we the bin information is being added for.</param>
    ''' <param name="iDataRow">The available qty data row that we are taking the bin information from.</param>
    ''' <param name="decLineAvail">The quantity available for the warehouse bin that we are working with.</param>
    ''' <param name="sLineFieldName">The field name that holds the ID of the main line that we are working with.</param>
    Private Shared Sub PopulateRow(ByVal dtsLines As DataSet,
                                   ByVal dtsBatchBins As DataSet,
                                   ByVal rowData As DataRow,
                                   ByVal iProductRow As Integer,
                                   ByVal iDataRow As Integer,
                                   ByVal decLineAvail As Decimal,
                           ByVal sLineFieldName As String,
                           ByVal typConnection As clsConnectionVars)
        ' The line ID and UOMConvQty come from the products row, while the bin details come from
        ' row iDataRow of the bin result.
        Try
            Dim lLineID As Long, decUOMConv As Decimal
            lLineID = dtsLines.Tables(0).Rows(iProductRow).Item("ID")
            decUOMConv = gcmlFunction.GetValue(dtsLines.Tables(0).Rows(iProductRow).Item("UOMConvQty").ToString, 6)

            With dtsBatchBins.Tables(0).Rows(iDataRow)
                rowData.Item(sLineFieldName) = lLineID
                rowData.Item("ProductID") = .Item("ProductID")
                rowData.Item("SerialBatch") = .Item("Serial_Batch").ToString
                If rowData.Table.Columns.Contains("SerialBatchID") Then
                    rowData.Item("SerialBatchID") = .Item("ProdWHBatchID")
                End If
                rowData.Item("GradeID") = .Item("GradeID")
                ' GradeCode is looked up in the PRODUCT_GRADE parameters only for graded stock;
                ' for grade 0 the row keeps whatever it already held.
                If .Item("GradeID") > 0 Then
                    rowData.Item("GradeCode") = typConnection.prmParameters.GetParamClass("PRODUCT_GRADE", CLng(.Item("GradeID"))).Code
                End If
                rowData.Item("UseByDate") = .Item("UseByDate")
                rowData.Item("MfgDate") = .Item("MfgDate")
                rowData.Item("BinLocationID") = .Item("BinLocationID")
                rowData.Item("BinLocationCode") = .Item("BinLocationCode").ToString
                rowData.Item("BinLocationDesc") = .Item("BinLocationDesc").ToString
                rowData.Item("ProdWHBatchBinID") = .Item("ID")
                rowData.Item("LastReceiptDate") = .Item("LastReceiptDate")
                ' AvailQty is shown in line units rounded to two places; for example, 15 free in
                ' base units with UOMConvQty 6 shows 2.5.
                rowData.Item("AvailQty") = gcmlFunction.RoundNumber(decLineAvail / decUOMConv, 2)
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Removes any quanityities that have been assigned to product bin combinations.
    ''' </summary>
    ''' <param name="dtsBatches">The dataset which holds the white rows which are then returned.</param>
    ''' <param name="lLineID">The line ID that we are using to locateall the peinding bin records again.</param>
    ''' <param name="sLineFieldName">The field on the batch line record which will hold the line ID that we are using as reference.</param>
    ''' <param name="sQuantityFieldName">The field that we are going to set to zero as it will hold the line quanity</param>
    ''' <param name="typConnection"></param>
    Private Shared Sub CleanBatchDetail(ByVal dtsBatches As DataSet,
                                        ByVal lLineID As Long,
                                        ByVal sLineFieldName As String,
                                        ByVal sQuantityFieldName As String,
                                        ByVal typConnection As clsConnectionVars)
        ' AcceptChanges before and after leaves the batch rows Unchanged, so these resets do not
        ' show as edits in RowState. Rows with QtyOrdered 0, or every row when the column is
        ' absent, are detached by setting the line field to 0. Rows with an ordered quantity stay
        ' attached with quantity 0, for AutoPopulateBins to refill.
        Try
            Dim dvwTmp As DataView = GetBatchDetailDataView(dtsBatches, lLineID, sLineFieldName, typConnection)
            dvwTmp.Table.AcceptChanges()

            If dvwTmp.Count > 0 Then
                For iClean As Integer = 0 To dvwTmp.Count - 1
                    dvwTmp.Item(iClean).Item(sQuantityFieldName) = 0
                    If dtsBatches.Tables(0).Columns.Contains("QtyOrdered") Then
                        If dvwTmp.Item(iClean).Item("QtyOrdered") = 0 Then dvwTmp.Item(iClean).Item(sLineFieldName) = 0
                    Else
                        dvwTmp.Item(iClean).Item(sLineFieldName) = 0
                    End If
                Next
                dvwTmp.Table.AcceptChanges()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a dataset filter which can be used to streamline the process of pulling quantities from the main dataset.
    ''' </summary>
    ''' <param name="dtsBatches">The dataset which is used to create the dataview which will give access to the workings of the white rows.</param>
    ''' <param name="lLineID">The line ID which is used as the identifier for the batch line that we will be working with</param>
    ''' <param name="sLineFieldName">The field on the batch table which holds the common field.</param>
    ''' <param name="typConnection"></param>
    ''' <returns>The dataview filtered on the line and common field.</returns>
    Private Shared Function GetBatchDetailDataView(ByVal dtsBatches As DataSet,
                                                   ByVal lLineID As Long,
                                                   ByVal sLineFieldName As String,
                                                   ByVal typConnection As clsConnectionVars) As DataView
        ' The filter compares the named line field to the line ID. An exception is reported, and
        ' the function then returns Nothing.
        Try
            'create the filter
            Dim dvwTmp As New DataView(dtsBatches.Tables(0))
            dvwTmp.RowFilter = sLineFieldName & " = " & lLineID
            Return dvwTmp
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Adds one batch row on bin -99 that carries the whole given quantity, after
    ''' CreateDefaultEntry makes sure a plain stock row exists for that bin. decQuantity is divided
    ''' by UOMConvQty, so it is taken in base units, the same units AutoPopulateBins uses for its
    ''' remainder. Returns False when no stock row ID comes back.
    ''' </summary>
    Public Shared Function PopulateShortStockBinLine(ByVal dtsProducts As DataSet, ByVal dtsBatches As DataSet, ByVal iProductRow As Integer,
                                           ByVal decQuantity As Decimal, ByVal lWarehouseID As Long, ByVal dtePickDate As Date,
                                           ByVal sLineFieldName As String, ByVal sQuantityFieldName As String, ByVal lPrincipalID As Long,
                                           ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim lProductID As Long, decUOMConv As Decimal               'UOM Conv Qty
            With dtsProducts.Tables(0).Rows(iProductRow)
                decUOMConv = gcmlFunction.GetValue(.Item("UOMConvQty").ToString, 6)

                'Make sure there is an available quantity for the shortstock bin for this product, warehouse
                Dim lBinLocationID As Long = clsProductWarehouseBatchBin.CreateDefaultEntry(.Item("ProductID"), lWarehouseID, -99, lPrincipalID, typConnection)
                ' Despite its name, lBinLocationID holds the stock row ID from CreateDefaultEntry,
                ' which is 0 on failure; it is stored below as ProdWHBatchBinID.
                If lBinLocationID <= 0 Then Return False

                Dim lLineID As Long = .Item("ID")
                Dim drNew = dtsBatches.Tables(0).NewRow
                drNew.Item(sLineFieldName) = lLineID
                drNew.Item("ProductID") = .Item("ProductID")
                drNew.Item("SerialBatch") = ""
                drNew.Item("GradeID") = 0
                drNew.Item("GradeCode") = ""
                drNew.Item("BinLocationID") = -99
                drNew.Item("BinLocationCode") = "?????"
                drNew.Item("BinLocationDesc") = clsParamVar.GetValue(typConnection, "TRANSLATIONS",
                                                                     ManageParameters.ReturnTypes.Code,
                                                                     "Short Stock location",
                                                                     ManageParameters.ReturnTypes.Description, False, False)
                drNew.Item("ProdWHBatchBinID") = lBinLocationID
                drNew.Item("LastReceiptDate") = DBNull.Value
                drNew.Item("AvailQty") = 0
                ' Example: 4 base units with UOMConvQty 2 puts 2 on the row, while AvailQty is set
                ' to 0.
                drNew.Item(sQuantityFieldName) = gcmlFunction.RoundNumber(decQuantity / decUOMConv, 6)
                dtsBatches.Tables(0).Rows.Add(drNew)
            End With
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The SUM comes back in the first cell. A NULL sum converts through ToString to an empty
    ''' string, and Val of that is 0. An exception is reported, and the function then returns 0.
    ''' </summary>
    Public Shared Function GetTotalReservedQuantity(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars, Optional lWarehouseID As Long = 0) As Decimal
        Try
            Dim dvwTmp = typConnection.dbcConnector.GetDataView(GetSQLGetTotalReservedQuantity(lProductID, typConnection, lWarehouseID))
            Return Val(dvwTmp.Table.Rows(0)(0).ToString)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when some row for the product, warehouse, principal, batch and exact dates has
    ''' non-zero stock, in any bin or grade, and negative stock counts too. Unset dates (year 1)
    ''' match NULL columns. A read error is reported and returns False.
    ''' </summary>
    Public Shared Function DoesStockExist(ByVal lProductID As Long,
                                          ByVal lWarehouseID As Long,
                                          ByVal lPrincipalID As Long,
                                          ByVal sSerialBatch As String,
                                          ByVal dteUseByDate As Date,
                                          ByVal dteMfgDate As Date,
                                          ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = " SELECT TOP 1 ID FROM WMS_ProdWHBatchBin WHERE ProductID = " & lProductID
            sSQL &= " AND WarehouseID = " & lWarehouseID
            sSQL &= " AND PrincipalID = " & lPrincipalID
            sSQL &= " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(sSerialBatch)
            If dteUseByDate.Year > 1 Then
                sSQL &= " AND UseByDate = " & typConnection.dbcConnector.Date2SQL(dteUseByDate)
            Else
                sSQL &= " AND UseByDate IS NULL "
            End If
            If dteMfgDate.Year > 1 Then
                sSQL &= " AND MfgDate= " & typConnection.dbcConnector.Date2SQL(dteMfgDate)
            Else
                sSQL &= " AND MfgDate IS NULL "
            End If
            sSQL &= " AND SOHQty <> 0 "

            Dim dtsTmp As DataSet
            dtsTmp = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTmp)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Lookup for an AdvancedTextBox. By ID it reads that row directly, with no Active filter. By
    ''' Code or Description it searches active rows, narrowed by warehouse (sSearch1) and principal
    ''' (sSearch2) when they are given. On a single match, the ByRef ID, code and description are
    ''' filled and True is returned.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Dim sSQL As String

        Try
            sSQL = ""
            ' TOP 2 is enough to tell one match from several, and the subquery wrapper lets the
            ' outer WHERE use the plain Code and Description column names.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then sSQL &= " SELECT TOP 2 * FROM ("

            sSQL &= " SELECT "
            sSQL &= "  [WMS_ProdWHBatchBin].[ID] "
            sSQL &= ", [WMS_ProdWHBatchBin].[PrincipalID] " & vbNewLine
            sSQL &= ", [WMS_ProdWHBatchBin].[Active] " & vbNewLine
            sSQL &= ", [WMS_ProdWHBatchBin].[WarehouseID] " & vbNewLine
            sSQL &= ", [WMS_BinLocation].[Code] " & vbNewLine
            sSQL &= ", [WMS_BinLocation].[Description] " & vbNewLine
            sSQL &= " FROM [WMS_ProdWHBatchBin] "
            sSQL &= " LEFT JOIN [WMS_BinLocation] ON [WMS_ProdWHBatchBin].BinLocationID = WMS_BinLocation.ID "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [WMS_ProdWHBatchBin].[ID] = " & lID
            Else
                sSQL &= " ) As [ProductWHBatchBin] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code : sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description : sSQL &= " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                sSQL &= " AND Active = 1 "
                ' Val turns the search strings into numbers, so non-numeric text becomes 0.
                If sSearch1 <> "" Then sSQL &= " AND [WarehouseID] = " & Val(sSearch1)
                If sSearch2 <> "" Then sSQL &= " AND [PrincipalID] = " & Val(sSearch2)
            End If


            Dim dtsTmp As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsTmp)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows mean the typed value is ambiguous, and no ByRef value is changed
                    ' before False is returned.
                    If dtsTmp.Tables(0).Rows.Count > 1 Then
                        'Forces the code in the calling textfield to run the search routine so that the appropriate selection can be made.
                        Return False
                    Else
                        sCode = dtsTmp.Tables(0).Rows(0).Item("Code")
                        sDescription = dtsTmp.Tables(0).Rows(0).Item("Description").ToString
                        lID = dtsTmp.Tables(0).Rows(0).Item("ID")
                        Return True
                    End If
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

End Class
