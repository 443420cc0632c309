' Loads, lists and saves stock regrades, which move a stock-on-hand quantity in a warehouse bin
' from one grade to another. GetSQL_StockRegradeLines builds the candidate rows from bin stock,
' narrowed by the header's purchase order, batch card, job, product, customer and package
' settings. SaveStockRegrade runs inside one database transaction. It inserts the header, drops
' lines whose bin stock changed since loading, inserts the remaining lines and posts an out/in
' stock transaction pair per line. It then updates bin levels and package lines and commits, or
' rolls back on any failure. The SQL builders return text for the shared connector to run; on an
' exception they return a LogCriticalError call in place of the statement.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA_Enums
Imports StdGrid
Imports ManageParameters
Imports ICSGrid
Imports PdfSharp
''' <summary>
''' Holds Shared helpers that take the connection bundle (connector plus handler) as a parameter.
''' GetDetails is the one instance method, so an instance is only needed when the class serves as an
''' AdvancedTextBox lookup source.
''' </summary>
Public Class clsStockRegrade
    Implements AdvancedTextBox.iGetDetails

#Region "Declaration Functions"
#Region "Populate Functions"
    ''' <summary>
    ''' Copies row iRow (default 0) of the first table into a new cls_StockRegrade. If the dataset
    ''' is empty, the object comes back with its default values. On an error, the error is reported
    ''' and the object still comes back. Callers cannot tell a missing record from a failed read
    ''' except by checking ID.
    ''' </summary>
    Public Shared Function Populate_StockRegrade(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_StockRegrade
        Dim typStockRegrade As New cls_StockRegrade
        Try

            ' DatasetIsEmpty returns a three-way result, so an error is told apart from "no rows".
            ' Only the False case (rows exist) fills the object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)

                Case TrueFalseErrorType.False

                    ' Only the two date columns are checked for DBNull. A NULL in any CLng column
                    ' throws, which lands in the Catch and leaves the object partly filled up to
                    ' that column.
                    With dtsDataset.Tables(0).Rows(iRow)
                        typStockRegrade.ID = CLng(.Item("ID"))
                        typStockRegrade.RegradeNo = .Item("RegradeNo").ToString
                        If IsDBNull(.Item("RegradeDate")) = FALSE Then typStockRegrade.RegradeDate = CDate(.Item("RegradeDate"))
                        typStockRegrade.PurchaseOrderID = CLng(.Item("PurchaseOrderID"))
                        typStockRegrade.BatchCardID = CLng(.Item("BatchCardID"))
                        typStockRegrade.MFGJobID = CLng(.Item("MFGJobID"))
                        typStockRegrade.WarehouseID = CLng(.Item("WarehouseID"))
                        typStockRegrade.ProductID = CLng(.Item("ProductID"))
                        typStockRegrade.ProductGroupID = CLng(.Item("ProductGroupID"))
                        typStockRegrade.CustomerID = CLng(.Item("CustomerID"))
                        typStockRegrade.PrincipalID = CLng(.Item("PrincipalID"))
                        typStockRegrade.ReasonID = CLng(.Item("ReasonID"))
                        typStockRegrade.Notes = .Item("Notes").ToString
                        typStockRegrade.EnteredByID = CLng(.Item("EnteredByID"))
                        If IsDBNull(.Item("DateEntered")) = FALSE Then typStockRegrade.DateEntered = CDate(.Item("DateEntered"))
                    End With

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typStockRegrade
    End Function
#End Region

#Region "Save Functions"
    ''' <summary>
    ''' Returns TRUE when the whole save committed, and also when every line was dropped by the
    ''' stock check (see the existing note below). bAllLinesSaved is set False whenever at least one
    ''' line was skipped because its bin quantity changed after the grid was loaded. Callers need
    ''' both outputs to know what was actually regraded.
    ''' </summary>
    Public Shared Function SaveStockRegrade(ByVal typStockRegrade As cls_StockRegrade, ByRef bAllLinesSaved As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = FALSE
        Try

            Dim sSQL As String = "", i As Integer
            Dim lstStockTrans As New List(Of cls_WMS_StockTransaction)
            Dim typBinLoc As New cls_WMS_ProdWHBatchBin
            Dim lBinsAdded As New List(Of Long)
            ' Every ExecTransaction call below, including those in SavePackages and in the stock
            ' transaction and stock level helpers, runs inside this transaction. Every failure
            ' path ends in RollbackTransaction.
            typConnection.dbcConnector.BeginTransaction()

            ' The header insert refers to @RegradeNo, so the DECLARE, the SET and the INSERT must
            ' go to the server as one batch. GetSQL_Insert_StockRegrade cannot be run on its own.
            sSQL &= " DECLARE @RegradeNo AS nvarchar(20) "

            ' GenerateNumber returns an SQL expression rather than a finished number. The server
            ' evaluates it inside the transaction, so the regrade number is assigned only if the
            ' header insert runs.
            sSQL &= " SET @RegradeNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "STOCK_REGRADE") & ")"

            sSQL &= GetSQL_Insert_StockRegrade(typStockRegrade, typConnection)

            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Starts as TRUE and is only ever lowered by the stock check below, so FALSE means at
            ' least one line was skipped.
            bAllLinesSaved = TRUE
            sSQL = ""
            With typStockRegrade

                If bSuccess Then

                    For i = 0 To typStockRegrade.StockRegradeLines.Count - 1
                        With typStockRegrade.StockRegradeLines(i)
                            ' Each bin is checked once, using lBinsAdded. Example: lines A and B
                            ' share bin 7 and line C uses bin 9. If bin 7 was loaded with 10 and
                            ' now holds 8, A and B are both marked not to save and C is still
                            ' checked and saved.
                            If lBinsAdded.Contains(._WMS_WBatchBinID) = FALSE Then
                                Dim dSOH As Double = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(._WMS_WBatchBinID, typConnection).SOHQty
                                ' _WMS_SOHQty is the bin total captured when the grid was loaded,
                                ' not the package quantity. Any difference means the stock moved
                                ' in between, and regrading against the old figure would post the
                                ' wrong quantities.
                                If dSOH <> CDbl(._WMS_SOHQty) Then

                                    ._SaveLine = False
                                    ' The inner scan marks every line for the same bin, not just
                                    ' the current one. Lines later in the list for this bin are
                                    ' then skipped by the lBinsAdded check without a second
                                    ' lookup.
                                    For x As Integer = 0 To typStockRegrade.StockRegradeLines.Count - 1
                                        If typStockRegrade.StockRegradeLines(x)._WMS_WBatchBinID = ._WMS_WBatchBinID Then
                                            typStockRegrade.StockRegradeLines(x)._SaveLine = False
                                        End If
                                    Next

                                    bAllLinesSaved = False
                                End If
                                ' Added whether the check passed or failed, so a bin is looked up
                                ' at most once per save.
                                lBinsAdded.Add(._WMS_WBatchBinID)

                            End If
                        End With

                    Next

                    ' The header ID comes from the connector's Identity after the header insert
                    ' batch. It becomes the RegradeID of every line and the ReferenceID of the
                    ' stock transactions.
                    typStockRegrade.ID = typConnection.dbcConnector.Identity
                    ' Read back from the table because the number was produced on the server from
                    ' @RegradeNo. The object had no value for it until now.
                    typStockRegrade.RegradeNo = GetStockRegradeNo(typStockRegrade.ID, typConnection)
                    For i = 0 To typStockRegrade.StockRegradeLines.Count - 1

                        typStockRegrade.StockRegradeLines(i).RegradeID = typStockRegrade.ID

                        ' Skipped lines still get the RegradeID set above but are not inserted.
                        ' bSuccess keeps its previous value for them, so the Exit For below reacts
                        ' only to a failed insert.
                        If typStockRegrade.StockRegradeLines(i)._SaveLine Then
                            ' sSQL holds the SQL of the last inserted line. The check below relies
                            ' on it being empty when no line insert ran.
                            sSQL = clsStockRegradeLine.GetSQL_Insert_StockRegradeLine(typStockRegrade.StockRegradeLines(i), typConnection) & vbNewLine & vbNewLine
                            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                        End If
                        If bSuccess = FALSE Then Exit For

                    Next

                End If
            End With

            ' sSQL is only set when a line insert runs. After a successful header insert, an
            ' empty string with bAllLinesSaved False means the stock-on-hand check dropped every
            ' line. The header insert is then rolled back and TRUE is returned. bAllLinesSaved
            ' being False is what tells the caller that nothing was regraded. With no lines at
            ' all, the save fails and is rolled back below.
            If bSuccess AndAlso sSQL.Trim = String.Empty Then
                If bAllLinesSaved = FALSE Then
                    typConnection.dbcConnector.RollbackTransaction()
                    Return TRUE
                End If
                bSuccess = FALSE
            End If

            ' Each step runs only if every earlier one succeeded. The stock transactions are built
            ' from the lines marked to save, then inserted, then applied to bin levels, and
            ' package lines are adjusted last. Commit is attempted only after all four pass.
            If bSuccess Then bSuccess = PopulateStockTrans(typStockRegrade, lstStockTrans, typConnection)
            If bSuccess Then bSuccess = clsStockTransaction.InsertStockTransactions(lstStockTrans, typConnection)
            If bSuccess Then bSuccess = clsProductWarehouseBatchBin.UpdateStockLevels(lstStockTrans, typConnection)
            If bSuccess Then bSuccess = SavePackages(typStockRegrade, typConnection)

            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction

            ' A failed commit also lands here. The connector's stored exception is reported once
            ' and cleared, so it is not reported again by a later call on the same connector.
            If bSuccess = FALSE Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    typConnection.dbcConnector.ClearErrorException()
                End If

            End If


        Catch ex As Exception
            ' An exception anywhere after BeginTransaction undoes all work done so far, including
            ' the header and any inserted lines.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
            Return FALSE
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Appends two transactions to lstStockTrans for each line marked to save. The first posts the
    ''' regrade quantity out of the old grade and the second posts it into the new grade. Example:
    ''' SOHRegradeQty 5 gives Qty -5 at OldGradeID and +5 at NewGradeID, so the bin's total is
    ''' unchanged and only the grade split moves. Returns FALSE only on an exception.
    ''' </summary>
    Private Shared Function PopulateStockTrans(ByVal typStockRegrade As cls_StockRegrade, ByVal lstStockTrans As List(Of cls_WMS_StockTransaction), ByVal typConnection As clsConnectionVars) As Boolean
        Try
            ' This first instance is replaced inside the loop before any use.
            Dim typStockTransaction As New cls_WMS_StockTransaction
            With typStockRegrade
                For i As Integer = 0 To .StockRegradeLines.Count - 1
                    If .StockRegradeLines(i)._SaveLine Then
                        typStockTransaction = New cls_WMS_StockTransaction
                        typStockTransaction.TransactionType = StockTransType.STOCKREGRADE

                        ' TransactionDate is the time of posting, while DocumentDate carries the
                        ' regrade's own date from the header.
                        typStockTransaction.TransactionDate = Now
                        typStockTransaction.ReferenceID = .ID
                        typStockTransaction.Reference = .RegradeNo
                        typStockTransaction.ReasonID = .ReasonID
                        typStockTransaction.UserID = typConnection.chlHandler.UserID
                        typStockTransaction.DocumentDate = .RegradeDate

                        typStockTransaction.WarehouseID = .WarehouseID
                        typStockTransaction._IsWIPLocation = FALSE

                        With .StockRegradeLines(i)
                            typStockTransaction.PrincipalID = .PrincipalID
                            typStockTransaction.ProductID = .ProductID
                            ' The quantity is posted in the product's stock-on-hand unit, looked
                            ' up per line.
                            typStockTransaction.UOMID = clsProdAltUOM.GetProductSOH_UOMID(typConnection, .ProductID)

                            typStockTransaction.BinLocationID = .BinLocationID
                            typStockTransaction.Serial_Batch = .Serial_Batch
                            If IsDBNull(.UseByDate) = FALSE Then typStockTransaction.UseByDate = .UseByDate
                            If IsDBNull(.MfgDate) = FALSE Then typStockTransaction.MfgDate = .MfgDate

                            typStockTransaction.GradeID = .OldGradeID

                            typStockTransaction.Qty = .SOHRegradeQty * -1
                            typStockTransaction.TransactionQty = .SOHRegradeQty * -1
                            typStockTransaction.PackageID = .PackageID

                        End With

                        lstStockTrans.Add(typStockTransaction)

                        ' The clone is taken after the outgoing transaction is added, so flipping
                        ' the signs and the grade changes only the copy. Mutating
                        ' typStockTransaction without cloning would alter the entry already in the
                        ' list.
                        typStockTransaction = typStockTransaction.Clone(typConnection)
                        typStockTransaction.Qty *= -1
                        typStockTransaction.TransactionQty *= -1
                        typStockTransaction.GradeID = .StockRegradeLines(i).NewGradeID

                        lstStockTrans.Add(typStockTransaction)

                    End If

                Next

            End With
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the regraded quantity between package lines of the same package when the header uses
    ''' packages. Lines with a PackageID above zero are processed and the rest are left alone. Stops
    ''' at the first failed statement and returns its result; an exception returns FALSE.
    ''' </summary>
    Private Shared Function SavePackages(ByVal typRegrade As cls_StockRegrade, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = True
        Try
            Dim sSQL As String = "", sCondition As String = ""
            ' When packages are not used, the grid rows carry PackageID 0 and bin levels alone
            ' hold the stock, so there is nothing to adjust.
            If typRegrade._UsePackages = FALSE Then Return TRUE

            With typRegrade
                Dim typPackageLine As cls_WMS_PackageLine
                For i As Integer = 0 To .StockRegradeLines.Count - 1

                    With .StockRegradeLines(i)

                        If .PackageID > 0 Then

                            ' Describes the new-grade package line that is inserted only when the
                            ' package has no matching line at the new grade yet. Its Quantity is
                            ' the regrade quantity alone.
                            typPackageLine = New cls_WMS_PackageLine
                            typPackageLine.PackageID = .PackageID
                            typPackageLine.ProductID = .ProductID
                            typPackageLine.UseByDate = .UseByDate
                            typPackageLine.MfgDate = .MfgDate
                            typPackageLine.SerialBatch = .Serial_Batch
                            typPackageLine.Quantity = .SOHRegradeQty
                            typPackageLine.GradeID = .NewGradeID
                            ' sCondition identifies the package line by package, product,
                            ' serial/batch and both dates. Grade is added separately, so the same
                            ' condition can target the old-grade line and the new-grade line.
                            sCondition = " WHERE PackageID = " & .PackageID & vbNewLine
                            sCondition &= " AND ProductID = " & .ProductID & vbNewLine
                            sCondition &= " AND SerialBatch = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch) & vbNewLine

                            ' A date whose Year is 1 is the unset DateTime default, so it is
                            ' matched as SQL NULL rather than compared as a value.
                            If .UseByDate.Year > 1 Then
                                sCondition &= " AND UseByDate = " & typConnection.dbcConnector.Date2SQL(.UseByDate) & vbNewLine
                            Else
                                sCondition &= " AND UseByDate IS NULL " & vbNewLine
                            End If

                            If .MfgDate.Year > 1 Then
                                sCondition &= " AND MfgDate = " & typConnection.dbcConnector.Date2SQL(.MfgDate) & vbNewLine
                            Else
                                sCondition &= " AND MfgDate IS NULL " & vbNewLine
                            End If

                            sSQL = "UPDATE WMS_PackageLine " & vbNewLine
                            ' The quantity is written with the invariant culture so the decimal
                            ' separator is always a point. Example: 2.5 formatted under a culture
                            ' that uses a comma would give "2,5", which SQL would read as two
                            ' values.
                            sSQL &= " SET Quantity = Quantity - " & Convert.ToString(.SOHRegradeQty, Globalization.CultureInfo.InvariantCulture) & vbNewLine
                            sSQL &= sCondition & vbNewLine
                            sSQL &= " AND GradeID = " & .OldGradeID & vbNewLine

                            ' Checks whether the package already has a line at the new grade. If
                            ' so, the quantity is added to it; if not, a new line is inserted.
                            ' Repeated regrades into the same grade therefore accumulate on one
                            ' line rather than adding duplicates.
                            sSQL &= "IF NOT EXISTS(SELECT ID FROM WMS_PackageLine "
                            sSQL &= sCondition & "AND GradeID = " & .NewGradeID & ")" & vbNewLine
                            sSQL &= " BEGIN " & vbNewLine
                            sSQL &= "   " & clsPackageLine.GetSQL_Insert_WMS_PackageLine(typPackageLine, typConnection)
                            sSQL &= " END " & vbNewLine
                            sSQL &= " ELSE " & vbNewLine
                            sSQL &= " BEGIN " & vbNewLine
                            sSQL &= "   UPDATE WMS_PackageLine SET Quantity = Quantity + " & Convert.ToString(.SOHRegradeQty, Globalization.CultureInfo.InvariantCulture) & vbNewLine
                            sSQL &= sCondition & vbNewLine
                            sSQL &= " AND GradeID = " & .NewGradeID
                            sSQL &= " END " & vbNewLine

                            ' Removes any line of this package left at zero, typically the
                            ' old-grade line after its full quantity was regraded. Example: an
                            ' old-grade line of 4 with a regrade of 4 drops to 0 and is deleted.
                            sSQL &= " DELETE FROM WMS_PackageLine WHERE PackageID = " & .PackageID & " AND Quantity = 0 " & vbNewLine

                            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                            If bSuccess = FALSE Then Exit For

                        End If

                    End With

                Next
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
            Return FALSE
        End Try

        Return bSuccess
    End Function

    Public Shared Function GetSQL_Insert_StockRegrade(ByVal typStockRegrade As cls_StockRegrade, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typStockRegrade
                sSQL = " INSERT INTO [StockRegrade] "
                sSQL &= " ( "
                sSQL &= "  [RegradeNo] "
                sSQL &= ", [RegradeDate] "
                sSQL &= ", [PurchaseOrderID] "
                sSQL &= ", [BatchCardID] "
                sSQL &= ", [MFGJobID] "
                sSQL &= ", [WarehouseID] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [ProductGroupID] "
                sSQL &= ", [CustomerID] "
                sSQL &= ", [PrincipalID] "
                sSQL &= ", [ReasonID] "
                sSQL &= ", [Notes] "
                sSQL &= ", [EnteredByID] "
                sSQL &= ", [DateEntered] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  @RegradeNo "
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.RegradeDate)
                sSQL &= ", " & .PurchaseOrderID
                sSQL &= ", " & .BatchCardID
                sSQL &= ", " & .MFGJobID
                sSQL &= ", " & .WarehouseID
                sSQL &= ", " & .ProductID
                sSQL &= ", " & .ProductGroupID
                sSQL &= ", " & .CustomerID
                sSQL &= ", " & .PrincipalID
                sSQL &= ", " & .ReasonID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & .EnteredByID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                sSQL &= " ) "

            End With
        Catch ex As Exception
            ' On an exception the caller receives an EXEC LogCriticalError statement naming this
            ' method instead of the insert. Running the returned text then logs the failure rather
            ' than inserting a partial header.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE of every header column keyed on ID. An empty RegradeNo is reported and
    ''' produces an empty string, so callers should check for "" before executing.
    ''' </summary>
    Public Shared Function GetSQL_Update_StockRegrade(ByVal typStockRegrade As cls_StockRegrade, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typStockRegrade
                If .RegradeNo = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, "[RegradeNo] cannot be empty.", vbCritical)
                    Return sSQL
                End If
                sSQL = " UPDATE [StockRegrade] "
                sSQL &= " SET "
                sSQL &= "  [RegradeNo] = " & typConnection.dbcConnector.Str2SQL(.RegradeNo)
                sSQL &= ", [RegradeDate] = " & typConnection.dbcConnector.Date2SQL(.RegradeDate)
                sSQL &= ", [PurchaseOrderID] = " & .PurchaseOrderID
                sSQL &= ", [BatchCardID] = " & .BatchCardID
                sSQL &= ", [MFGJobID] = " & .MFGJobID
                sSQL &= ", [WarehouseID] = " & .WarehouseID
                sSQL &= ", [ProductID] = " & .ProductID
                sSQL &= ", [ProductGroupID] = " & .ProductGroupID
                sSQL &= ", [CustomerID] = " & .CustomerID
                sSQL &= ", [PrincipalID] = " & .PrincipalID
                sSQL &= ", [ReasonID] = " & .ReasonID
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [EnteredByID] = " & .EnteredByID
                sSQL &= ", [DateEntered] = " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE of the header row by ID. Only the StockRegrade table is touched, not any
    ''' lines.
    ''' </summary>
    Public Shared Function GetSQL_Delete_StockRegrade(ByVal typStockRegrade As cls_StockRegrade, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [StockRegrade] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typStockRegrade.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL

    End Function

#End Region

#Region "Get Functions"
    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must supply its own WHERE or ORDER BY
    ''' keyword. GetStockRegrade(Long), for example, passes " WHERE [ID] = n".
    ''' </summary>
    Public Shared Function GetSQL_StockRegrade(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [RegradeNo] "
            sSQL &= ", [RegradeDate] "
            sSQL &= ", [PurchaseOrderID] "
            sSQL &= ", [BatchCardID] "
            sSQL &= ", [MFGJobID] "
            sSQL &= ", [WarehouseID] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [ProductGroupID] "
            sSQL &= ", [CustomerID] "
            sSQL &= ", [PrincipalID] "
            sSQL &= ", [ReasonID] "
            sSQL &= ", [Notes] "
            sSQL &= ", [EnteredByID] "
            sSQL &= ", [DateEntered] "
            sSQL &= " FROM [StockRegrade] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Delegates to the string overload with an ID condition. A missing ID gives an object with
    ''' default values, as Populate_StockRegrade returns it.
    ''' </summary>
    Public Shared Function GetStockRegrade(ByVal lStockRegradeID As Long, ByVal typConnection As clsConnectionVars) As cls_StockRegrade
        Dim typStockRegrade As New cls_StockRegrade
        Try
            typStockRegrade = GetStockRegrade(" WHERE [ID] = " & lStockRegradeID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typStockRegrade
    End Function

    ''' <summary>
    ''' Only the first returned row is used, so a search clause matching several headers yields the
    ''' first one in whatever order the server returns.
    ''' </summary>
    Public Shared Function GetStockRegrade(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_StockRegrade
        Dim typStockRegrade As New cls_StockRegrade
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_StockRegrade(typConnection, sSearchClause)
            typStockRegrade = Populate_StockRegrade(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typStockRegrade
    End Function


    ''' <summary>
    ''' Builds an empty single-table dataset whose columns give the regrade grid its layout before
    ''' any data is loaded. Quantity columns are typed as strings here while the two dates are
    ''' DateTime.
    ''' </summary>
    Public Shared Function GetDefaultDataset(ByVal typConnection As clsConnectionVars) As DataSet
        Dim dtsDefault As New DataSet

        Try
            With dtsDefault

                .Tables.Add(New DataTable("Table"))

                With .Tables(0).Columns
                    .Add("Warehouse" _
                            , Type.GetType("System.String"))
                    .Add("Principal" _
                            , Type.GetType("System.String"))
                    .Add("ProdGroup" _
                            , Type.GetType("System.String"))
                    .Add("ProdCode" _
                            , Type.GetType("System.String"))
                    .Add("ProdDesc" _
                            , Type.GetType("System.String"))
                    .Add("SupplierDesc" _
                           , Type.GetType("System.String"))
                    .Add("UOM" _
                            , Type.GetType("System.String"))
                    .Add("UseByDate" _
                           , Type.GetType("System.DateTime"))
                    .Add("MfgDate" _
                           , Type.GetType("System.DateTime"))
                    .Add("Serial_Batch" _
                            , Type.GetType("System.String"))
                    .Add("OldGrade" _
                            , Type.GetType("System.String"))
                    .Add("SOHQty" _
                            , Type.GetType("System.String"))
                    .Add("NewGrade" _
                            , Type.GetType("System.String"))
                    .Add("SOHRegradeQty" _
                            , Type.GetType("System.String"))
                    .Add("BinLocation" _
                            , Type.GetType("System.String"))
                    .Add("Notes" _
                            , Type.GetType("System.String"))
                    .Add("CustomerCode" _
                            , Type.GetType("System.String"))
                    .Add("CustomerDesc" _
                            , Type.GetType("System.String"))

                End With

                Call gcmlFunction.SetDefault(dtsDefault, "")

            End With


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return dtsDefault

    End Function

    ''' <summary>
    ''' Builds the candidate rows for a regrade: one per bin row with nonzero stock, or one per
    ''' matching undespatched package line when packages are used. Each row gets display text in the
    ''' current language and starting values for the editable regrade columns. The query is wrapped
    ''' as a derived table named WMS_ProdWHBatchBin, so sCond can filter on computed aliases such as
    ''' ProdCode or PackageID.
    ''' </summary>
    Private Shared Function GetSQL_StockRegradeLines(ByVal typStockRegrade As cls_StockRegrade, ByVal typConnection As clsConnectionVars, Optional ByVal sCond As String = "") As String
        Dim sSQL As String = ""
        Try
            With typStockRegrade

                sSQL &= "SELECT TOP 999999999 * FROM ( " & vbNewLine
                sSQL &= "    SELECT  " & vbNewLine
                sSQL &= "        WMS_ProdWHBatchBin.ID " & vbNewLine
                sSQL &= "      , WMS_ProdWHBatchBin.ProductID " & vbNewLine
                sSQL &= "      , WMS_ProdWHBatchBin.PrincipalID " & vbNewLine
                sSQL &= "      , WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
                sSQL &= "      , WMS_ProdWHBatchBin.GradeID " & vbNewLine
                ' The bin total is kept as WMS_SOHQty even when SOHQty below is replaced by a
                ' package quantity. SaveStockRegrade compares against this total to detect stock
                ' that moved after loading.
                sSQL &= "      , WMS_ProdWHBatchBin.SOHQty AS WMS_SOHQty " & vbNewLine
                sSQL &= "      , WMS_ProdWHBatchBin.WarehouseID " & vbNewLine
                sSQL &= "      , WMS_ProdWHBatchBin.InStocktake " & vbNewLine

                ' With packages, a bin row that matches package lines appears once per package
                ' line, and SOHQty and ResultQty show that package's quantity. A bin row with no
                ' package match keeps the bin SOH and a NULL PackageID.
                If typStockRegrade._UsePackages Then
                    sSQL &= ", CASE WHEN PackageLines.PackageID IS NOT NULL THEN " & vbNewLine
                    sSQL &= "       [PackageLines].[Quantity]" & vbNewLine
                    sSQL &= "  ELSE " & vbNewLine
                    sSQL &= "       [WMS_ProdWHBatchBin].[SOHQty] " & vbNewLine
                    sSQL &= "  END AS [SOHQty] " & vbNewLine
                    sSQL &= ", CASE WHEN PackageLines.PackageID IS NOT NULL THEN " & vbNewLine
                    sSQL &= "       [PackageLines].[Quantity]" & vbNewLine
                    sSQL &= "  ELSE " & vbNewLine
                    sSQL &= "       [WMS_ProdWHBatchBin].[SOHQty] " & vbNewLine
                    sSQL &= "  END AS [ResultQty] " & vbNewLine
                    sSQL &= ", PackageLines.PackageID " & vbNewLine
                    sSQL &= ", PackageLines.PalletNo " & vbNewLine
                Else
                    ' Without packages, PackageID is a constant 0. SavePackages relies on this to
                    ' skip every line.
                    sSQL &= ", [WMS_ProdWHBatchBin].[SOHQty] " & vbNewLine
                    sSQL &= ", 0 AS PackageID " & vbNewLine
                    sSQL &= ", '' AS PackageNo " & vbNewLine
                End If

                sSQL &= "      , WMS_ProdWHBatchBin.UseByDate " & vbNewLine
                sSQL &= "      , WMS_ProdWHBatchBin.MfgDate " & vbNewLine
                sSQL &= "      , WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
                ' Each multilingual CASE prefers the _ML row for the current language and falls
                ' back to the base table's text when no translated row was joined.
                sSQL &= "      , CASE WHEN Product_ML.ID IS NULL THEN  " & vbNewLine
                sSQL &= "            Product.Code  " & vbNewLine
                sSQL &= "        ELSE  " & vbNewLine
                sSQL &= "            Product_ML.Code  " & vbNewLine
                sSQL &= "        END AS ProdCode  " & vbNewLine
                sSQL &= "      , CASE WHEN Product_ML.ID IS NULL THEN  " & vbNewLine
                sSQL &= "            Product.LongDescription  " & vbNewLine
                sSQL &= "        ELSE  " & vbNewLine
                sSQL &= "            Product_ML.LongDescription  " & vbNewLine
                sSQL &= "        END AS ProdDesc " & vbNewLine
                sSQL &= "      , CASE WHEN P_Group_ML.ID IS NULL THEN " & vbNewLine
                sSQL &= "            P_Group.Code" & vbNewLine
                sSQL &= "        ELSE " & vbNewLine
                sSQL &= "            P_Group_ML.Code" & vbNewLine
                sSQL &= "        END AS ProdGroup " & vbNewLine
                sSQL &= "      , CASE WHEN P_UOM_ML.ID IS NULL  THEN   " & vbNewLine
                sSQL &= "           P_UOM.Code  " & vbNewLine
                sSQL &= "        ELSE   " & vbNewLine
                sSQL &= "           P_UOM_ML.Code " & vbNewLine
                sSQL &= "        END AS UOM " & vbNewLine
                ' OldGradeID and NewGradeID both start as the bin row's current grade, so a line
                ' regrades nothing until the user picks a different new grade.
                sSQL &= "      , P_OldGrade.ID AS OldGradeID  " & vbNewLine
                sSQL &= "      , CASE WHEN P_OldGrade_ML.ID IS NULL THEN  " & vbNewLine
                sSQL &= "           P_OldGrade.Code " & vbNewLine
                sSQL &= "        ELSE  " & vbNewLine
                sSQL &= "           P_OldGrade_ML.Code  " & vbNewLine
                sSQL &= "        END AS OldGradeCode " & vbNewLine
                sSQL &= "      , P_OldGrade.ID AS NewGradeID  " & vbNewLine
                sSQL &= "      , CASE WHEN P_OldGrade_ML.ID IS NULL THEN  " & vbNewLine
                sSQL &= "           P_OldGrade.Code " & vbNewLine
                sSQL &= "        ELSE  " & vbNewLine
                sSQL &= "           P_OldGrade_ML.Code  " & vbNewLine
                sSQL &= "        END AS NewGradeCode " & vbNewLine
                sSQL &= "      , CASE WHEN Location_ML.ID IS NULL THEN  " & vbNewLine
                sSQL &= "            Location.Code  " & vbNewLine
                sSQL &= "        ELSE  " & vbNewLine
                sSQL &= "            Location_ML.Code  " & vbNewLine
                sSQL &= "        END AS BinLocation " & vbNewLine

                sSQL &= "      , CASE WHEN Debtor_ML.ID IS NULL THEN  " & vbNewLine
                sSQL &= "           Debtor.DebtorNo  " & vbNewLine
                sSQL &= "        ELSE  " & vbNewLine
                sSQL &= "           Debtor_ML.DebtorNo  " & vbNewLine
                sSQL &= "        END AS Principal  " & vbNewLine
                sSQL &= "      , Product.CustomerID " & vbNewLine
                sSQL &= "      , CASE WHEN Customer_ML.ID IS NULL THEN  " & vbNewLine
                sSQL &= "           Customer.DebtorNo  " & vbNewLine
                sSQL &= "        ELSE  " & vbNewLine
                sSQL &= "           Customer_ML.DebtorNo  " & vbNewLine
                sSQL &= "        END AS CustomerCode  " & vbNewLine
                sSQL &= "      , CASE WHEN Customer_ML.ID IS NULL THEN  " & vbNewLine
                sSQL &= "           Customer.DebtorName  " & vbNewLine
                sSQL &= "        ELSE  " & vbNewLine
                sSQL &= "           Customer_ML.DebtorName  " & vbNewLine
                sSQL &= "        END AS CustomerDesc  " & vbNewLine
                ' Regrade quantity starts at 0 with decimal(18,6) precision, and line notes start
                ' empty. Both are filled in by the user.
                sSQL &= "      , CAST(0 AS Decimal(18,6)) AS SOHRegradeQty " & vbNewLine
                sSQL &= "      , '' AS Notes  " & vbNewLine
                sSQL &= "      , ( " & vbNewLine
                ' Takes the name from the first active supplier row of the product ordered by
                ' Ranking ascending. SupplierDesc is NULL when the product has no active supplier.
                sSQL &= "      SELECT TOP(1) CRD.Name FROM WMS_SupplierProduct SPR " & vbNewLine
                sSQL &= "      LEFT JOIN Creditor CRD ON CRD.ID = SPR.SupplierID " & vbNewLine
                sSQL &= "      WHERE SPR.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
                sSQL &= "       AND SPR.Active = 1 " & vbNewLine
                sSQL &= "      ORDER BY SPR.Ranking " & vbNewLine
                sSQL &= "      ) AS SupplierDesc " & vbNewLine
                sSQL &= "      , ( " & vbNewLine
                ' Finds the most recent regrade line (highest ID) that moved this product, batch
                ' and dates into the grade the stock now holds. Each nullable column is compared
                ' so that two NULLs count as a match. The same search in the next column returns
                ' that line's notes.
                sSQL &= "      SELECT TOP(1) RegradeID FROM StockRegradeLine " & vbNewLine
                sSQL &= "      WHERE StockRegradeLine.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
                sSQL &= "      AND ((StockRegradeLine.Serial_Batch = WMS_ProdWHBatchBin.Serial_Batch) OR (StockRegradeLine.Serial_Batch IS NULL AND WMS_ProdWHBatchBin.Serial_Batch IS NULL)) " & vbNewLine
                sSQL &= "      AND ((StockRegradeLine.MfgDate = WMS_ProdWHBatchBin.MfgDate) OR (StockRegradeLine.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL)) " & vbNewLine
                sSQL &= "      AND ((StockRegradeLine.UseByDate = WMS_ProdWHBatchBin.UseByDate) OR (StockRegradeLine.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) " & vbNewLine
                sSQL &= "      AND (StockRegradeLine.NewGradeID = WMS_ProdWHBatchBin.GradeID) " & vbNewLine
                sSQL &= "      ORDER BY ID DESC " & vbNewLine
                sSQL &= "      ) AS OriginalStockRegradeID " & vbNewLine
                sSQL &= "      , ( " & vbNewLine
                sSQL &= "      SELECT TOP(1) Notes FROM StockRegradeLine " & vbNewLine
                sSQL &= "      WHERE StockRegradeLine.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
                sSQL &= "      AND ((StockRegradeLine.Serial_Batch = WMS_ProdWHBatchBin.Serial_Batch) OR (StockRegradeLine.Serial_Batch IS NULL AND WMS_ProdWHBatchBin.Serial_Batch IS NULL)) " & vbNewLine
                sSQL &= "      AND ((StockRegradeLine.MfgDate = WMS_ProdWHBatchBin.MfgDate) OR (StockRegradeLine.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL)) " & vbNewLine
                sSQL &= "      AND ((StockRegradeLine.UseByDate = WMS_ProdWHBatchBin.UseByDate) OR (StockRegradeLine.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) " & vbNewLine
                sSQL &= "      AND (StockRegradeLine.NewGradeID = WMS_ProdWHBatchBin.GradeID) " & vbNewLine
                sSQL &= "      ORDER BY ID DESC " & vbNewLine
                sSQL &= "      ) AS OriginalStockRegradeLineNotes " & vbNewLine
                sSQL &= "    FROM WMS_ProdWHBatchBin " & vbNewLine
                ' The product must belong to the same principal as the bin row, so bin rows whose
                ' product and principal disagree are dropped.
                sSQL &= "    INNER JOIN Product ON Product.ID = WMS_ProdWHBatchBin.ProductID AND Product.PrincipalID = WMS_ProdWHBatchBin.PrincipalID " & vbNewLine
                sSQL &= "    LEFT JOIN Product_ML ON Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
                sSQL &= "    LEFT JOIN Param as P_UOM on P_UOM.ID = Product.SOH_UOMID " & vbNewLine
                sSQL &= "    LEFT JOIN Param_ML as P_UOM_ML ON P_UOM_ML.ParamID = P_UOM.ID AND P_UOM_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
                sSQL &= "    LEFT JOIN Param AS P_Group ON P_Group.ID = Product.ProductGroupID  " & vbNewLine
                sSQL &= "    LEFT JOIN Param_ML AS P_Group_ML ON P_Group_ML.ParamID = P_Group.ID AND P_Group_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
                sSQL &= "    LEFT JOIN Param AS P_OldGrade ON P_OldGrade.ID = WMS_ProdWHBatchBin.GradeID  " & vbNewLine
                sSQL &= "    LEFT JOIN Param_ML AS P_OldGrade_ML ON P_OldGrade_ML.ParamID = P_OldGrade.ID AND P_OldGrade_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
                sSQL &= "    LEFT JOIN WMS_BinLocation AS Location ON Location.ID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
                sSQL &= "    LEFT JOIN WMS_BinLocation_ML AS Location_ML ON Location_ML.WMS_BinLocationID = Location.ID AND Location_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine

                ' With a principal chosen, the principal and its debtor must both exist for a row
                ' to appear. With none chosen, they are optional and Principal may come back NULL.
                If .PrincipalID > 0 Then
                    sSQL &= "    INNER JOIN WMS_Principal AS Principal ON Principal.ID = WMS_ProdWHBatchBin.PrincipalID " & vbNewLine
                    sSQL &= "    INNER JOIN Debtor ON Principal.CustomerID = Debtor.ID  " & vbNewLine
                Else
                    sSQL &= "    LEFT JOIN WMS_Principal AS Principal ON Principal.ID = WMS_ProdWHBatchBin.PrincipalID " & vbNewLine
                    sSQL &= "    LEFT JOIN Debtor ON Principal.CustomerID = Debtor.ID  " & vbNewLine
                End If

                sSQL &= "    LEFT JOIN Debtor_ML ON Debtor_ML.DebtorID = Debtor.ID AND Debtor_ML.LanguageID =  " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
                sSQL &= "    LEFT JOIN Debtor AS Customer ON Customer.ID = Product.CustomerID  " & vbNewLine
                sSQL &= "    LEFT JOIN Debtor_ML AS Customer_ML ON Customer_ML.DebtorID = Customer.ID AND Customer_ML.LanguageID =  " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine

                ' Limits rows to batches received on the chosen purchase order, matching product,
                ' serial/batch and both dates. Dates use null-safe equality.
                If .PurchaseOrderID > 0 Then
                    sSQL &= "    INNER JOIN " & vbNewLine
                    sSQL &= "      ( SELECT DISTINCT POL.ProductID, POBD.SerialBatch, POBD.UseByDate, POBD.MfgDate " & vbNewLine
                    sSQL &= "        FROM   PurchaseOrderLine AS POL " & vbNewLine
                    sSQL &= "        INNER JOIN PurchaseOrderBatchDetail AS POBD ON POBD.PurchaseOrderLineID = POL.ID " & vbNewLine
                    sSQL &= "        WHERE  POL.PurchaseOrderID = " & .PurchaseOrderID & vbNewLine
                    sSQL &= "      ) AS POBD  " & vbNewLine
                    sSQL &= "      ON  POBD.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
                    sSQL &= "      AND POBD.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
                    sSQL &= "      AND (POBD.UseByDate = WMS_ProdWHBatchBin.UseByDate OR (POBD.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) " & vbNewLine
                    sSQL &= "      AND (POBD.MfgDate = WMS_ProdWHBatchBin.MfgDate OR (POBD.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL)) " & vbNewLine
                End If

                If .BatchCardID > 0 Then
                    sSQL &= "    INNER JOIN " & vbNewLine
                    ' DATEADD(dd, DATEDIFF(dd, 0, x), 0) strips the time of day from
                    ' CompletionDate, so it compares against the bin's MfgDate as a plain date.
                    ' Only completions that are not reversed and have a positive actual quantity
                    ' count.
                    sSQL &= "      ( SELECT DISTINCT ProductID, SerialBatch, UseByDate, DATEADD(dd,DATEDIFF(dd,0,CompletionDate),0) AS MfgDate " & vbNewLine
                    sSQL &= "        FROM   FML_BatchCardCompletion AS BCC " & vbNewLine
                    sSQL &= "        WHERE  BCC.BatchCardID = " & .BatchCardID & vbNewLine
                    sSQL &= "        AND BCC.IsReversed = 0 AND BCC.ActualQty > 0 " & vbNewLine
                    sSQL &= "      ) AS BCC  " & vbNewLine
                    sSQL &= "      ON  BCC.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
                    sSQL &= "      AND BCC.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
                    sSQL &= "      AND (BCC.UseByDate = WMS_ProdWHBatchBin.UseByDate OR (BCC.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) " & vbNewLine
                    ' A bin row without a MfgDate still matches any completion of the same
                    ' product, batch and use-by date.
                    sSQL &= "      AND (BCC.MfgDate = WMS_ProdWHBatchBin.MfgDate OR WMS_ProdWHBatchBin.MfgDate IS NULL) " & vbNewLine
                End If

                ' Limits rows to product, serial/batch and use-by combinations completed on the
                ' chosen job. Manufacture date is not compared here.
                If .MFGJobID > 0 Then
                    sSQL &= "    INNER JOIN " & vbNewLine
                    sSQL &= "      ( SELECT DISTINCT Job.ProductID, JCL.SerialBatch, JCL.UseByDate " & vbNewLine
                    sSQL &= "        FROM   MFG_Job AS Job " & vbNewLine
                    sSQL &= "        INNER JOIN MFG_JobCompleteLine AS JCL ON JCL.JobID = Job.ID " & vbNewLine
                    sSQL &= "        WHERE  Job.ID = " & .MFGJobID & vbNewLine
                    sSQL &= "      ) AS JCL  " & vbNewLine
                    sSQL &= "      ON  JCL.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
                    sSQL &= "      AND JCL.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
                    sSQL &= "      AND (JCL.UseByDate = WMS_ProdWHBatchBin.UseByDate OR (JCL.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) " & vbNewLine
                End If
                If typStockRegrade._UsePackages Then
                    sSQL &= " LEFT JOIN (" & vbNewLine
                    sSQL &= "   SELECT WMS_PackageLine.Quantity" & vbNewLine
                    sSQL &= "    , WMS_PackageLine.PackageID" & vbNewLine
                    sSQL &= "    , WMS_Package.PalletNo" & vbNewLine
                    sSQL &= "    , WMS_PackageLine.ProductID " & vbNewLine
                    sSQL &= "    , WMS_PackageLine.SerialBatch" & vbNewLine
                    sSQL &= "    , WMS_PackageLine.GradeID " & vbNewLine
                    sSQL &= "    , WMS_Package.PrincipalID" & vbNewLine
                    sSQL &= "    , WMS_Package.WarehouseID" & vbNewLine
                    sSQL &= "    , WMS_PackageLine.UseByDate" & vbNewLine
                    sSQL &= "    , WMS_PackageLine.MfgDate" & vbNewLine
                    sSQL &= "    , WMS_Package.BinLocationID " & vbNewLine
                    sSQL &= "   FROM WMS_Package" & vbNewLine
                    sSQL &= "   LEFT JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID" & vbNewLine
                    ' A header PrincipalID or WarehouseID of 0 turns its test into 0 = 0, so that
                    ' filter passes every package. Only packages not yet despatched are joined.
                    sSQL &= "   WHERE (" & typStockRegrade.PrincipalID & " = 0 OR WMS_Package.PrincipalID = " & typStockRegrade.PrincipalID & ") AND (" & typStockRegrade.WarehouseID & " = 0 OR WMS_Package.WarehouseID = " & typStockRegrade.WarehouseID & ")" & vbNewLine
                    sSQL &= " AND WMS_Package.IsDespatched = 0 " & vbNewLine
                    sSQL &= " ) AS PackageLines ON PackageLines.PrincipalID = WMS_ProdWHBatchBin.PrincipalID"
                    sSQL &= " AND PackageLines.WarehouseID = WMS_ProdWHBatchBin.WarehouseID " & vbNewLine
                    sSQL &= " AND PackageLines.BinLocationID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
                    sSQL &= " AND PackageLines.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
                    sSQL &= " AND PackageLines.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
                    sSQL &= " AND PackageLines.GradeID = WMS_ProdWHBatchBin.GradeID " & vbNewLine
                    sSQL &= " AND (PackageLines.UseByDate = WMS_ProdWHBatchBin.UseByDate OR"
                    sSQL &= "  (PackageLines.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) " & vbNewLine
                    sSQL &= " AND (PackageLines.MfgDate = WMS_ProdWHBatchBin.MfgDate "
                    sSQL &= " OR (PackageLines.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL))" & vbNewLine
                End If

                ' Bin rows with zero stock are never offered. Negative stock rows are still
                ' included.
                sSQL &= vbTab & " WHERE WMS_ProdWHBatchBin.SOHQty <> 0 " & vbNewLine

                If .ProductID > 0 Then sSQL &= vbTab & " AND   Product.ID = " & .ProductID & vbNewLine
                If .ProductGroupID > 0 Then sSQL &= vbTab & " AND   Product.ProductGroupID = " & .ProductGroupID & vbNewLine
                If .WarehouseID > 0 Then sSQL &= vbTab & " AND   WMS_ProdWHBatchBin.WarehouseID = " & .WarehouseID & vbNewLine

                ' With no principal chosen, bin rows with PrincipalID 0 are still excluded, so
                ' every row belongs to some principal.
                If .PrincipalID = 0 Then
                    sSQL &= vbTab & " AND   WMS_ProdWHBatchBin.PrincipalID > 0 " & vbNewLine
                Else
                    sSQL &= vbTab & " AND   WMS_ProdWHBatchBin.PrincipalID = " & .PrincipalID & vbNewLine
                End If

                If .CustomerID > 0 Then sSQL &= "    AND   Product.CustomerID = " & .CustomerID & vbNewLine
                ' OnlyOwnStock keeps only products with CustomerID 0. Combined with a CustomerID
                ' above 0 above, no row can match.
                If .OnlyOwnStock = YesNoType.Yes Then sSQL &= "    AND   Product.CustomerID = 0 " & vbNewLine
                ' Unless ungraded stock is requested, bin rows with GradeID 0 are left out.
                If ._ShowUngraded <> YesNoType.Yes Then
                    sSQL &= "    AND   WMS_ProdWHBatchBin.GradeID > 0 " & vbNewLine
                End If
                ' Excludes work-in-progress bins. Because Location is a LEFT JOIN, bin rows with
                ' no matching location also drop out, since a comparison with NULL is not true.
                sSQL &= "    AND   Location.BinTypeID <> " & clsBinLocationTypeVar.GetID(BinLocationType.WorkInProgress, typConnection)
                sSQL &= ") AS [WMS_ProdWHBatchBin] " & vbNewLine

                ' sCond is applied to the outer query without its own WHERE keyword, so it can
                ' refer to any alias the inner SELECT produces.
                If sCond <> "" Then sSQL &= " WHERE " & sCond
                sSQL &= " ORDER BY ProdCode "
                sSQL &= " , [Serial_Batch] "

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Runs the candidate-line query and returns its dataset. An empty DataSet is returned if
    ''' building or running the query throws.
    ''' </summary>
    Public Shared Function GetStockRegradeLines(ByVal typStockRegrade As cls_StockRegrade, ByVal typConnection As clsConnectionVars, Optional ByVal sCond As String = "") As DataSet
        Dim dtsGetDetails As New DataSet
        Try
            Dim sSQL As String = ""


            sSQL &= GetSQL_StockRegradeLines(typStockRegrade, typConnection, sCond)
            dtsGetDetails = typConnection.dbcConnector.GetDataSet(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return dtsGetDetails
    End Function

    ''' <summary>
    ''' Reads back the number generated on the server for a header ID. Returns an empty string when
    ''' the row is missing or the read fails.
    ''' </summary>
    Private Shared Function GetStockRegradeNo(ByVal lStockRegradeID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sGetStockRegradeNo As String = ""
        Try
            Dim sSQL As String = ""
            Dim dtsGetStockRegradeNo As New DataSet

            sSQL = "SELECT [RegradeNo] FROM [StockRegrade] WHERE [ID] = " & lStockRegradeID
            With typConnection.dbcConnector
                dtsGetStockRegradeNo = .GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dtsGetStockRegradeNo)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, .GetErrorException, vbCritical)

                    Case TrueFalseErrorType.False
                        sGetStockRegradeNo = dtsGetStockRegradeNo.Tables(0).Rows(0).Item("RegradeNo").ToString

                End Select

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sGetStockRegradeNo
    End Function

    ''' <summary>
    ''' Serves AdvancedTextBox lookups on stock regrades. Returns TRUE and fills lID and sCode
    ''' (RegradeNo) only when exactly one header matches; sDescription is always blank. Returns
    ''' FALSE on no match, on more than one match or on an error.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try

            Dim sSQL As String = ""
            ' For non-ID searches the query is wrapped in TOP 2, which is enough to tell a unique
            ' match from an ambiguous one without reading every match.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then sSQL &= " SELECT TOP 2 * FROM ("

            sSQL &= " SELECT "
            sSQL &= "   [ID] "
            sSQL &= "  ,[RegradeNo] "
            sSQL &= " FROM [StockRegrade] "

            ' An ID search matches exactly on the primary key, so at most one row comes back and
            ' no wrapper is needed.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [ID] = " & lID
            Else
                sSQL &= " ) As [StockRegrade] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        ' A code search compares RegradeNo exactly against sCode, not as a partial
                        ' match.
                        sSQL &= " RegradeNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
            End If

            Dim dtsGetDetails As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsGetDetails)

                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return FALSE

                Case TrueFalseErrorType.True
                    Return FALSE

                Case TrueFalseErrorType.False

                    ' Two rows mean the code is not unique. The lookup is refused rather than
                    ' picking one, and the ByRef outputs are left unchanged.
                    If dtsGetDetails.Tables(0).Rows.Count > 1 Then Return FALSE 'Too many records

                    sCode = CStr(dtsGetDetails.Tables(0).Rows(0).Item("RegradeNo"))
                    sDescription = ""
                    lID = CLng(dtsGetDetails.Tables(0).Rows(0).Item("ID"))

                    Return TRUE

            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return FALSE
    End Function
#End Region
#End Region

End Class
