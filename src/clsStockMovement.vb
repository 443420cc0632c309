' Loads, saves and cancels stock movement headers, and drives the saving of their lines, packages,
' stock commitments and stock transactions. A read builds its SELECT with GetSQL_StockMovement,
' fills an object from one row with Populate_StockMovement, and then flags whether either
' warehouse is in stocktake. InsertStockMovement and UpdateStockMovement open a transaction unless
' the caller already holds one, write the header, then save lines and packages. They then either
' post paired out/in stock transactions (complete) or raise commitments and bin reservations (not
' complete), committing only when every step returned True. CancelStockMovement either marks a
' posted movement with a status or removes an unposted one together with its commitments, and
' GetDetails serves iGetDetails lookups by ID or by movement number.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports System.Reflection
Public Class clsStockMovement
    Implements iGetDetails
    ''' <summary>
    ''' Empty constructor. Every other method in the class is Shared except GetDetails, which needs
    ''' an instance so that the class can satisfy iGetDetails.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' MOVEMENT is pinned to 1, so by implicit increment TRANSFER is 2 and KIT_ASSEMBLY is 3.
    ''' </summary>
    Public Enum e_StockMovementType
        MOVEMENT = 1
        TRANSFER
        KIT_ASSEMBLY
    End Enum

#Region "clsStockMovement"
    ''' <summary>
    ''' Single-record lookup. It turns the ID into a search clause, for example 42 gives " WHERE
    ''' [ID] = 42", and defers to the clause overload so that the stocktake flag is set the same
    ''' way.
    ''' </summary>
    Public Shared Function GetStockMovement(lStockMovementID As Long, typConnection As clsConnectionVars) As cls_StockMovement
        'The single item version of calling the populate dataset function.
        GetStockMovement = New cls_StockMovement
        Try
            ' Passing a String selects the search-clause overload below; this is an overload call,
            ' not a recursive call to this same method.
            GetStockMovement = GetStockMovement(" WHERE [ID] = " & lStockMovementID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' sSearchClause is appended verbatim after the FROM clause, so it must be empty or start with
    ''' WHERE. Only row 0 of the result is read, even when the clause matches several rows.
    ''' </summary>
    Public Shared Function GetStockMovement(sSearchClause As String, typConnection As clsConnectionVars) As cls_StockMovement
        'multiple row version
        GetStockMovement = New cls_StockMovement
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_StockMovement(typConnection, sSearchClause)
            ' Populate_StockMovement is called with its default lRow of 0, which is the first row
            ' returned.
            GetStockMovement = Populate_StockMovement(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            'Doesn't rely on 'Special' fields for functionality.
            With GetStockMovement
                ' The movement counts as in stocktake if either warehouse is. The destination
                ' warehouse is only queried when the source warehouse is not in stocktake.
                ._WarehouseInStocktake = clsWarehouse.InStockTake(.FromWarehouseID, typConnection)
                If ._WarehouseInStocktake = False Then
                    ._WarehouseInStocktake = clsWarehouse.InStockTake(.ToWarehouseID, typConnection)
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' bHeaderOnly writes just the header row. bWithinTxn means the caller owns the transaction, so
    ''' this method neither begins, commits nor rolls back, and the caller must roll back when it
    ''' gets False. bComplete chooses between posting stock and raising commitments. Each step runs
    ''' only if every earlier one returned True, so the first failure skips all later steps.
    ''' </summary>
    Public Shared Function UpdateStockMovement(typStockMovement As cls_StockMovement, bInternal As Boolean, bComplete As Boolean, typConnection As clsConnectionVars, Optional bHeaderOnly As Boolean = False, Optional bWithinTxn As Boolean = False) As Boolean
        UpdateStockMovement = False
        Try
            Dim sSQL As String = ""
            ' Lines, packages, postings and commitments all execute through ExecTransaction, so
            ' they share this one transaction with the header update.
            If bWithinTxn = False Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            'Generate SQL
            sSQL = GetSQL_Update_StockMovement(typStockMovement, typConnection)

            'Execute SQL
            UpdateStockMovement = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' With bHeaderOnly set, only the header UPDATE runs; lines, packages, postings and
            ' commitments are left as they are in the database.
            If bHeaderOnly = False Then
                If UpdateStockMovement = True Then
                    'Save lines
                    UpdateStockMovement = clsStockMovementLine.SaveStockMovementLines(typStockMovement, typConnection)
                End If
                If UpdateStockMovement = True Then
                    UpdateStockMovement = clsStockMovementPackage.SaveStockMovementPackages(typStockMovement, typConnection)
                End If
                ' Completing posts the stock transactions and moves stock levels. Negative stock
                ' is never allowed on this path because False is passed, whereas
                ' InsertStockMovement forwards its bAllowNegative.
                If bComplete = True Then
                    If UpdateStockMovement = True Then
                        UpdateStockMovement = SaveTransactions(typStockMovement, typConnection, False)
                    End If
                Else
                    If UpdateStockMovement = True Then
                        UpdateStockMovement = UpdateCommitments(typStockMovement, bInternal, typConnection)
                    End If
                End If
            End If

            ' Only the owner of the transaction finishes it. If the commit itself fails, the
            ' result becomes False and the rollback below still runs.
            If bWithinTxn = False Then
                If UpdateStockMovement = True Then
                    UpdateStockMovement = typConnection.dbcConnector.CommitTransaction()
                End If

                If UpdateStockMovement = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' The error is taken from the connector's last exception, which is the failure
                    ' recorded by the database layer.
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                End If
            End If
        Catch ex As Exception
            ' On an exception inside a caller's transaction the error is reported but nothing is
            ' rolled back here. The function returns False and leaves the rollback to the caller.
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' This follows the same step order and transaction ownership rules as UpdateStockMovement. It
    ''' adds four things: the movement number is generated in the same SQL batch, the new identity
    ''' is captured, stock advice is created after posting, and bAllowNegative is passed through to
    ''' the stock level update.
    ''' </summary>
    Public Shared Function InsertStockMovement(typStockMovement As cls_StockMovement, bInternal As Boolean, bComplete As Boolean, typConnection As clsConnectionVars, Optional bHeaderOnly As Boolean = False, Optional bWithinTxn As Boolean = False, Optional bAllowNegative As Boolean = False) As Boolean
        InsertStockMovement = False
        Try
            Dim sSQL As String = ""
            If bWithinTxn = False Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            ' The movement number is produced inside the batch. A T-SQL variable is set from the
            ' expression that GenerateNumber returns, and the INSERT uses @OrderNo for
            ' StockMovementNo. Both parts must therefore run in the single ExecTransaction call
            ' below, and the number is limited to 20 characters by the declared type.
            sSQL &= "DECLARE @OrderNo as nvarchar(20)" & vbNewLine
            sSQL &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "STOCK_MOVEMENT", "", "", False, "", 0, False) & ")" & vbNewLine

            'Generate SQL
            sSQL &= GetSQL_Insert_StockMovement(typStockMovement, typConnection) & vbNewLine

            'Execute SQL
            InsertStockMovement = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertStockMovement = True Then
                ' The ID must be set before the later steps run, because PopulateTransaction
                ' writes typStockMovement.ID into each stock transaction's ReferenceID.
                typStockMovement.ID = typConnection.dbcConnector.Identity
            End If
            ' With bHeaderOnly set, only the header row and its number are written; lines,
            ' packages, postings, advice and commitments are all skipped.
            If bHeaderOnly = False Then
                If InsertStockMovement = True Then
                    'Save lines
                    InsertStockMovement = clsStockMovementLine.SaveStockMovementLines(typStockMovement, typConnection)
                End If

                If InsertStockMovement = True Then
                    InsertStockMovement = clsStockMovementPackage.SaveStockMovementPackages(typStockMovement, typConnection)
                End If

                ' Stock advice is created only on this insert path and only after the stock
                ' transactions have been saved successfully.
                If bComplete = True Then
                    If InsertStockMovement = True Then
                        InsertStockMovement = SaveTransactions(typStockMovement, typConnection, bAllowNegative)
                    End If
                    If InsertStockMovement = True Then
                        InsertStockMovement = CreateStockAdvice(typStockMovement, typConnection)
                    End If
                Else
                    If InsertStockMovement = True Then
                        InsertStockMovement = UpdateCommitments(typStockMovement, bInternal, typConnection)
                    End If
                End If
            End If

            If bWithinTxn = False Then
                If InsertStockMovement = True Then
                    InsertStockMovement = typConnection.dbcConnector.CommitTransaction()
                End If

                If InsertStockMovement = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' A step can return False without leaving a connector exception. In that case
                    ' the work is rolled back without reporting a second error here.
                    If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                    End If
                End If
            End If
        Catch ex As Exception
            ' As in UpdateStockMovement, the rollback happens only when this method began the
            ' transaction.
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' DatasetIsEmpty gives a three-way answer. On Error the failure is reported and a blank object
    ''' is returned. On True (no rows) no case matches, so a blank object is returned silently. On
    ''' False row lRow is read, and lRow must be below the row count; otherwise the exception is
    ''' caught and whatever was filled so far is returned.
    ''' </summary>
    Public Shared Function Populate_StockMovement(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_StockMovement
        Populate_StockMovement = New cls_StockMovement
        Try
            Dim xRowView As DataRow        'Used to Populate variables
            ' Holds the three-way empty/not-empty/error result that chooses the branch below.
            Dim xIsEmpty As DBConnector.TrueFalseErrorType      'Used for Checking is dataset is empty

            'Test if dataset is empty
            xIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case xIsEmpty

                Case DBConnector.TrueFalseErrorType.Error
                    'We dont do any processing for the current select row option...Did not populate anything then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Exit Function

                Case DBConnector.TrueFalseErrorType.False
                    'If the dataset is not empty then we populate all variable
                    'Set the return variable to the dataset we've built
                    'Pass back just the first record we've retrieved
                    xRowView = dtsDataset.Tables(0).Rows(lRow)

                    ' Non-date columns are assigned directly, so a DBNull in any of them throws,
                    ' and every field after that one stays unset. Text columns go through
                    ' ToString, which turns DBNull into "", and nullable dates are guarded with
                    ' IsDBNull.
                    Populate_StockMovement.ID = xRowView("ID")
                    Populate_StockMovement.StockMovementNo = xRowView("StockMovementNo").ToString
                    If IsDBNull(xRowView("StockMovementDate")) = False Then
                        Populate_StockMovement.StockMovementDate = xRowView("StockMovementDate")
                    End If
                    Populate_StockMovement.PrincipalID = xRowView("PrincipalID")
                    Populate_StockMovement.FromWarehouseID = xRowView("FromWarehouseID")
                    Populate_StockMovement.ToWarehouseID = xRowView("ToWarehouseID")
                    Populate_StockMovement.Reference = xRowView("Reference").ToString
                    Populate_StockMovement.Notes = xRowView("Notes").ToString
                    If IsDBNull(xRowView("CreatedDateTime")) = False Then
                        Populate_StockMovement.CreatedDateTime = xRowView("CreatedDateTime")
                    End If
                    Populate_StockMovement.UserID = xRowView("UserID")
                    Populate_StockMovement.StatusID = xRowView("StatusID")
                    If IsDBNull(xRowView("LastUpdated")) = False Then
                        Populate_StockMovement.LastUpdated = xRowView("LastUpdated")
                    End If

                    ' These location, assignment and grouping IDs are read unguarded like the
                    ' header IDs above, so the SELECT must return a non-null value for each.
                    Populate_StockMovement.FromWhsAreaID = xRowView("FromWhsAreaID")
                    Populate_StockMovement.FromWorkCentreID = xRowView("FromWorkCentreID")
                    Populate_StockMovement.ToWhsAreaID = xRowView("ToWhsAreaID")
                    Populate_StockMovement.ToWorkCentreID = xRowView("ToWorkCentreID")
                    Populate_StockMovement.AssignedToID = xRowView("AssignedToID")
                    Populate_StockMovement.ReplenishMethodID = xRowView("ReplenishMethodID")
                    Populate_StockMovement.ProdReportGroupID = xRowView("ProdReportGroupID")

                    ' The kit and type fields come back exactly as stored.
                    ' GetSQL_Insert_StockMovement and GetSQL_Update_StockMovement write the same
                    ' properties, so a round trip keeps them.
                    Populate_StockMovement.StockMovementType = xRowView("StockMovementType")
                    Populate_StockMovement.KitProductID = xRowView("KitProductID")
                    Populate_StockMovement.KitBinLocationID = xRowView("KitBinLocationID")
                    Populate_StockMovement.KitQuantity = xRowView("KitQuantity")
                    Populate_StockMovement.ConvertProduct = xRowView("ConvertProduct")
                    If IsDBNull(xRowView("MfgDate")) = False Then
                        Populate_StockMovement.MfgDate = xRowView("MfgDate")
                    End If
                    Populate_StockMovement.SellPrice = xRowView("SellPrice")
                    If IsDBNull(xRowView("ActualMovementDate")) = False Then
                        Populate_StockMovement.ActualMovementDate = xRowView("ActualMovementDate")
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function

    'Build SQL
    Public Shared Function GetSQL_Insert_StockMovement(typStockMovement As cls_StockMovement, typConnection As clsConnectionVars) As String
        ' Builds one INSERT for the header. Its 26 column names and 26 values must stay in the
        ' same order and count. ID is left to the database, and InsertStockMovement reads it back
        ' through the connector's Identity.
        GetSQL_Insert_StockMovement = ""
        Try
            With typStockMovement
                GetSQL_Insert_StockMovement = " INSERT INTO [StockMovement] "
                GetSQL_Insert_StockMovement &= " ( "
                GetSQL_Insert_StockMovement &= "  [StockMovementNo] "
                GetSQL_Insert_StockMovement &= ", [StockMovementDate] "
                GetSQL_Insert_StockMovement &= ", [PrincipalID] "
                GetSQL_Insert_StockMovement &= ", [FromWarehouseID] "
                GetSQL_Insert_StockMovement &= ", [ToWarehouseID] "
                GetSQL_Insert_StockMovement &= ", [Reference] "
                GetSQL_Insert_StockMovement &= ", [Notes] "
                GetSQL_Insert_StockMovement &= ", [CreatedDateTime] "
                GetSQL_Insert_StockMovement &= ", [UserID] "
                GetSQL_Insert_StockMovement &= ", [StatusID] "
                GetSQL_Insert_StockMovement &= ", [LastUpdated] "
                GetSQL_Insert_StockMovement &= ", [FromWhsAreaID] "
                GetSQL_Insert_StockMovement &= ", [FromWorkCentreID] "
                GetSQL_Insert_StockMovement &= ", [ToWhsAreaID] "
                GetSQL_Insert_StockMovement &= ", [ToWorkCentreID] "
                GetSQL_Insert_StockMovement &= ", [AssignedToID] "
                GetSQL_Insert_StockMovement &= ", [ReplenishMethodID] "
                GetSQL_Insert_StockMovement &= ", [ProdReportGroupID] "
                GetSQL_Insert_StockMovement &= ", [StockMovementType] "
                GetSQL_Insert_StockMovement &= ", [KitProductID] "
                GetSQL_Insert_StockMovement &= ", [KitBinLocationID] "
                GetSQL_Insert_StockMovement &= ", [KitQuantity] "
                GetSQL_Insert_StockMovement &= ", [ConvertProduct] "

                GetSQL_Insert_StockMovement &= ", [MfgDate] "
                GetSQL_Insert_StockMovement &= ", [SellPrice] "
                GetSQL_Insert_StockMovement &= ", [ActualMovementDate] "

                GetSQL_Insert_StockMovement &= " ) "
                GetSQL_Insert_StockMovement &= " VALUES "
                GetSQL_Insert_StockMovement &= " ( "
                ' @OrderNo only exists in the batch that InsertStockMovement builds, so this SQL
                ' cannot run on its own.
                GetSQL_Insert_StockMovement &= "  @OrderNo"
                GetSQL_Insert_StockMovement &= ", " & typConnection.dbcConnector.Date2SQL(.StockMovementDate)
                GetSQL_Insert_StockMovement &= ", " & .PrincipalID
                GetSQL_Insert_StockMovement &= ", " & .FromWarehouseID
                GetSQL_Insert_StockMovement &= ", " & .ToWarehouseID
                GetSQL_Insert_StockMovement &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                GetSQL_Insert_StockMovement &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                ' CreatedDateTime and LastUpdated take the server clock; whatever the object holds
                ' for them is ignored.
                GetSQL_Insert_StockMovement &= ", getdate() "
                GetSQL_Insert_StockMovement &= ", " & .UserID
                GetSQL_Insert_StockMovement &= ", " & .StatusID
                GetSQL_Insert_StockMovement &= ", getdate() "
                GetSQL_Insert_StockMovement &= ", " & .FromWhsAreaID
                GetSQL_Insert_StockMovement &= ", " & .FromWorkCentreID
                GetSQL_Insert_StockMovement &= ", " & .ToWhsAreaID
                GetSQL_Insert_StockMovement &= ", " & .ToWorkCentreID
                GetSQL_Insert_StockMovement &= ", " & .AssignedToID
                GetSQL_Insert_StockMovement &= ", " & .ReplenishMethodID
                GetSQL_Insert_StockMovement &= ", " & .ProdReportGroupID
                GetSQL_Insert_StockMovement &= ", " & .StockMovementType
                GetSQL_Insert_StockMovement &= ", " & .KitProductID
                GetSQL_Insert_StockMovement &= ", " & .KitBinLocationID
                GetSQL_Insert_StockMovement &= ", " & .KitQuantity
                GetSQL_Insert_StockMovement &= ", " & CInt(.ConvertProduct)

                GetSQL_Insert_StockMovement &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                GetSQL_Insert_StockMovement &= ", " & .SellPrice
                ' ActualMovementDate becomes the server's current time when the movement is dated
                ' today by the client's calendar. Otherwise it becomes the end of the movement's
                ' own day from DateEndofDay. Only the date part is compared, so a time on
                ' StockMovementDate does not change the choice.
                If .StockMovementDate.Date = Today Then
                    GetSQL_Insert_StockMovement &= ", GetDate() "
                Else
                    GetSQL_Insert_StockMovement &= ", " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(.StockMovementDate, typConnection))
                End If

                GetSQL_Insert_StockMovement &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller still gets runnable SQL: an EXEC of LogCriticalError naming
            ' this method, instead of an empty string.
            GetSQL_Insert_StockMovement = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same fields as the insert with three differences: CreatedDateTime is left alone,
    ''' StockMovementNo is written back from the object rather than regenerated, and LastUpdated is
    ''' stamped with server time. ActualMovementDate is recomputed by the insert rule. Saving a
    ''' movement dated today therefore moves it to the current time again, and saving a past-dated
    ''' one sets it to the end of that past day.
    ''' </summary>
    Public Shared Function GetSQL_Update_StockMovement(typStockMovement As cls_StockMovement, typConnection As clsConnectionVars) As String
        GetSQL_Update_StockMovement = ""
        Try
            With typStockMovement
                GetSQL_Update_StockMovement = " UPDATE [StockMovement] "
                GetSQL_Update_StockMovement &= " SET "
                GetSQL_Update_StockMovement &= " [StockMovementNo] = " & typConnection.dbcConnector.Str2SQL(.StockMovementNo)
                GetSQL_Update_StockMovement &= ", [StockMovementDate] = " & typConnection.dbcConnector.Date2SQL(.StockMovementDate)
                GetSQL_Update_StockMovement &= ", [PrincipalID] = " & .PrincipalID
                GetSQL_Update_StockMovement &= ", [FromWarehouseID] = " & .FromWarehouseID
                GetSQL_Update_StockMovement &= ", [ToWarehouseID] = " & .ToWarehouseID
                GetSQL_Update_StockMovement &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                GetSQL_Update_StockMovement &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_StockMovement &= ", [UserID] = " & .UserID
                GetSQL_Update_StockMovement &= ", [StatusID] = " & .StatusID
                GetSQL_Update_StockMovement &= ", [LastUpdated] = GetDate()"
                GetSQL_Update_StockMovement &= ", [FromWhsAreaID] = " & .FromWhsAreaID
                GetSQL_Update_StockMovement &= ", [FromWorkCentreID] = " & .FromWorkCentreID
                GetSQL_Update_StockMovement &= ", [ToWhsAreaID] = " & .ToWhsAreaID
                GetSQL_Update_StockMovement &= ", [ToWorkCentreID] = " & .ToWorkCentreID
                GetSQL_Update_StockMovement &= ", [AssignedToID] = " & .AssignedToID
                GetSQL_Update_StockMovement &= ", [ReplenishMethodID] = " & .ReplenishMethodID
                GetSQL_Update_StockMovement &= ", [ProdReportGroupID] = " & .ProdReportGroupID
                GetSQL_Update_StockMovement &= ", [StockMovementType] = " & .StockMovementType
                GetSQL_Update_StockMovement &= ", [KitProductID] = " & .KitProductID
                GetSQL_Update_StockMovement &= ", [KitBinLocationID] = " & .KitBinLocationID
                GetSQL_Update_StockMovement &= ", [KitQuantity] = " & .KitQuantity
                GetSQL_Update_StockMovement &= ", [ConvertProduct] = " & CInt(.ConvertProduct)
                GetSQL_Update_StockMovement &= ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                GetSQL_Update_StockMovement &= ", [SellPrice] = " & .SellPrice
                If .StockMovementDate.Date = Today Then
                    GetSQL_Update_StockMovement &= ", [ActualMovementDate] = GetDate() "
                Else
                    GetSQL_Update_StockMovement &= ", [ActualMovementDate] = " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(.StockMovementDate, typConnection))
                End If

                ' The row is found by ID alone, so the object must carry the ID it got from a load
                ' or from InsertStockMovement.
                GetSQL_Update_StockMovement &= " WHERE "
                GetSQL_Update_StockMovement &= " [ID] "
                GetSQL_Update_StockMovement &= " = "
                GetSQL_Update_StockMovement &= .ID
            End With
        Catch ex As Exception
            ' As in the insert builder, a failure yields an EXEC LogCriticalError batch naming
            ' this method so that the caller's execute step still has SQL to run.
            GetSQL_Update_StockMovement = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Populate_StockMovement reads columns by name, so column order here does not matter, but
    ''' every name it reads must be selected. "AssignedToId" still matches the "AssignedToID" lookup
    ''' because DataRow name lookup falls back to a case-insensitive match.
    ''' </summary>
    Public Shared Function GetSQL_StockMovement(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        GetSQL_StockMovement = ""
        Try
            GetSQL_StockMovement = " SELECT "
            GetSQL_StockMovement &= "  [ID] "
            GetSQL_StockMovement &= ", [StockMovementNo] "
            GetSQL_StockMovement &= ", [StockMovementDate] "
            GetSQL_StockMovement &= ", [PrincipalID] "
            GetSQL_StockMovement &= ", [FromWarehouseID] "
            GetSQL_StockMovement &= ", [ToWarehouseID] "
            GetSQL_StockMovement &= ", [Reference] "
            GetSQL_StockMovement &= ", [Notes] "
            GetSQL_StockMovement &= ", [CreatedDateTime] "
            GetSQL_StockMovement &= ", [UserID] "
            GetSQL_StockMovement &= ", [StatusID] "
            GetSQL_StockMovement &= ", [LastUpdated] "
            GetSQL_StockMovement &= ", [FromWhsAreaID] "
            GetSQL_StockMovement &= ", [FromWorkCentreID] "
            GetSQL_StockMovement &= ", [ToWhsAreaID] "
            GetSQL_StockMovement &= ", [ToWorkCentreID] "
            GetSQL_StockMovement &= ", [AssignedToId] "
            GetSQL_StockMovement &= ", [ReplenishMethodID] "
            GetSQL_StockMovement &= ", [ProdReportGroupID] "
            GetSQL_StockMovement &= ", [StockMovementType] "
            GetSQL_StockMovement &= ", [KitProductID] "
            GetSQL_StockMovement &= ", [KitBinLocationID] "
            GetSQL_StockMovement &= ", [KitQuantity] "
            GetSQL_StockMovement &= ", [ConvertProduct] "

            GetSQL_StockMovement &= ", [MfgDate] "
            GetSQL_StockMovement &= ", [SellPrice] "
            GetSQL_StockMovement &= ", [ActualMovementDate] "

            GetSQL_StockMovement &= " FROM [StockMovement] "
            ' The condition is appended after a trailing space with nothing else added, so it may
            ' carry a WHERE and anything that follows it.
            GetSQL_StockMovement &= sCondition
        Catch ex As Exception
            ' On failure this returns an EXEC LogCriticalError batch naming this method rather
            ' than a SELECT.
            GetSQL_StockMovement = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Raises reservations on the source warehouse in three layers. For each line it raises the
    ''' product-warehouse commitment, and for each of that line's batch details it raises the batch
    ''' commitment and the bin reservation. A line with three batch details therefore runs 1 + 3×2 =
    ''' 7 statements. The result starts True, so a movement with no lines succeeds, and the first
    ''' False stops all further work.
    ''' </summary>
    Public Shared Function UpdateCommitments(typStockMovement As cls_StockMovement, bInternal As Boolean, typConnection As clsConnectionVars) As Boolean
        UpdateCommitments = True
        'Go through each product line, and increase commitment...
        Try
            For i = 0 To typStockMovement.StockMovementLines.Length - 1
                'LEVEL PRODUCT WAREHOUSE
                UpdateCommitments = UpdateProductLineCommitment(typStockMovement, i, typConnection)
                If UpdateCommitments = False Then
                    Exit For
                End If
                'WMS BIT BATCH...
                For x = 0 To typStockMovement.StockMovementLines(i).BatchDetailLines.Count - 1
                    UpdateCommitments = UpdateBatchLineCommitment(typStockMovement, i, x, typConnection)
                    If UpdateCommitments = False Then
                        Exit For
                    End If
                    'WMS BIN RESERVATION
                    UpdateCommitments = UpdateBinReservation(typStockMovement, i, x, typConnection)
                    If UpdateCommitments = False Then
                        Exit For
                    End If

                Next
                If UpdateCommitments = False Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            UpdateCommitments = False
        End Try
    End Function
    ''' <summary>
    ''' Commits the line's SOHQuantity on the product-warehouse row for the source warehouse. For a
    ''' product that is not traceable, the part not covered by batch details is also committed on
    ''' the blank batch row. For example, SOHQuantity 10 with batch details of 4 and 3 leaves 3 for
    ''' the blank batch. A remainder of zero or less, or no blank batch row, adds nothing and still
    ''' returns True.
    ''' </summary>
    Public Shared Function UpdateProductLineCommitment(typStockMovement As cls_StockMovement, iLineCounter As Integer, typConnection As clsConnectionVars) As Boolean
        UpdateProductLineCommitment = True
        Try
            Dim sSQL As String = ""
            With typStockMovement.StockMovementLines(iLineCounter)
                Dim dCommitment = .SOHQuantity
                ' GetProdWHID returns 0 when no product-warehouse row matches, and that 0 is
                ' passed on into the SQL.
                Dim lProdWHID As Long = GetProdWHID(.ProductID, typStockMovement.FromWarehouseID, typStockMovement.PrincipalID, typConnection)
                sSQL = clsProductWarehouse.GetSQL_IncreaseAmounts(dCommitment, 0, lProdWHID, typConnection, False)
                UpdateProductLineCommitment = typConnection.dbcConnector.ExecTransaction(sSQL)
                If UpdateProductLineCommitment = False Then
                    Exit Function
                End If
                ' The traceability rule is looked up per line from the line's _TraceabilityID;
                ' only lines whose rule is not traceable get the remainder handling.
                If clsProductTraceability.GetProductTraceabilityRule(._TraceabilityID, typConnection).IsTraceable = False Then
                    For i As Int32 = 0 To .BatchDetailLines.Count - 1
                        dCommitment -= .BatchDetailLines(i).SOHQuantity
                    Next
                    If dCommitment > 0 Then
                        ' lProdWHID is reused here to hold the batch row ID. The blank batch is
                        ' matched with an empty batch number, grade 0 and no dates.
                        lProdWHID = clsProductWarehouseBatch.GetWMS_ProdWHBatchID(typStockMovement.PrincipalID,
                                                                                  .ProductID,
                                                                                  typStockMovement.FromWarehouseID,
                                                                                  "",
                                                                                  0,
                                                                                  Nothing,
                                                                                  Nothing,
                                                                                  typConnection)
                        If lProdWHID > 0 Then
                            sSQL = clsProductWarehouseBatch.GetSQL_IncreaseAmounts(dCommitment, 0, lProdWHID, typConnection)
                            UpdateProductLineCommitment = typConnection.dbcConnector.ExecTransaction(sSQL)
                            If UpdateProductLineCommitment = False Then
                                Exit Function
                            End If
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            UpdateProductLineCommitment = False
        End Try
    End Function

    ''' <summary>
    ''' Finds the batch row by principal, product, source warehouse, batch number, grade, use-by
    ''' date and manufacture date, then adds the batch detail's SOHQuantity to its commitment. The
    ''' result is never set before the Try, so an exception returns False.
    ''' </summary>
    Public Shared Function UpdateBatchLineCommitment(typStockMovement As cls_StockMovement, iLineCounter As Integer, iBatchCounter As Integer, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            With typStockMovement.StockMovementLines(iLineCounter)
                Dim iProdWHBatchID As Long   'We should obtain this from the ProductWarehouseBatch table
                Dim sBatchNumber As String = ""
                Dim lGradeID As Long
                Dim dtUseByDate As Date
                Dim dtMfgDate As Date
                Dim dBatchCommitment As Decimal = .BatchDetailLines(iBatchCounter).SOHQuantity
                sBatchNumber = .BatchDetailLines(iBatchCounter).SerialBatch
                lGradeID = .BatchDetailLines(iBatchCounter).GradeID
                dtUseByDate = .BatchDetailLines(iBatchCounter).UseByDate
                dtMfgDate = .BatchDetailLines(iBatchCounter).MfgDate
                iProdWHBatchID = clsProductWarehouseBatch.GetWMS_ProdWHBatchID(typStockMovement.PrincipalID, .ProductID, typStockMovement.FromWarehouseID, sBatchNumber, lGradeID, dtUseByDate, dtMfgDate, typConnection)
                sSQL = clsProductWarehouseBatch.GetSQL_IncreaseAmounts(dBatchCommitment, 0, iProdWHBatchID, typConnection)
                UpdateBatchLineCommitment = typConnection.dbcConnector.ExecTransaction(sSQL)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds the batch detail's SOHQuantity to the reservation on the source bin row
    ''' FromProdWHBatchBinID. As above, an exception leaves the result False.
    ''' </summary>
    Public Shared Function UpdateBinReservation(typStockMovement As cls_StockMovement, iLineCounter As Integer, iBatchDetailCounter As Integer, typConnection As clsConnectionVars) As Boolean
        Try
            Dim dIncrease As Decimal
            Dim sSQL As String = ""
            With typStockMovement.StockMovementLines(iLineCounter).BatchDetailLines(iBatchDetailCounter)
                dIncrease = .SOHQuantity
                sSQL &= clsProductWarehouseBatchBin.GetSQL_IncreaseAmounts(dIncrease, 0, .FromProdWHBatchBinID, typConnection)
                UpdateBinReservation = typConnection.dbcConnector.ExecTransaction(sSQL)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns the ID of the first product-warehouse row matching product, warehouse and principal.
    ''' When nothing matches or the query errors, it returns 0, the default for Long.
    ''' </summary>
    Public Shared Function GetProdWHID(lProductID As Long, lWarehouseID As Long, lPrincipalID As Long, typConnection As clsConnectionVars) As Long
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            sCondition = "WHERE ProductID = " & lProductID
            sCondition &= " AND WarehouseID = " & lWarehouseID
            sCondition &= " AND PrincipalID = " & lPrincipalID
            sSQL = clsProductWarehouse.GetSQL_WMS_ProdWH(typConnection, sCondition)
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                Case DBConnector.TrueFalseErrorType.False
                    GetProdWHID = dtsData.Tables(0).Rows(0).Item("ID")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function
#Region "StockTransaction"
    ''' <summary>
    ''' Builds two transactions per batch detail, an outgoing one from the source and an incoming
    ''' one to the destination, and adds each package's transactions. It inserts them all and then
    ''' updates bin stock levels. For example, lines with 1 and 2 batch details give 6 transactions
    ''' plus the package ones. Packages are updated even when no transactions were built, and an
    ''' exception returns False.
    ''' </summary>
    Public Shared Function SaveTransactions(typStockMovement As cls_StockMovement, typConnection As clsConnectionVars, Optional bAllowNegative As Boolean = False) As Boolean
        Try
            Dim lstStockTransactions As New List(Of cls_WMS_StockTransaction)
            For i As Int32 = 0 To typStockMovement.StockMovementLines.Length - 1
                For ii As Int32 = 0 To typStockMovement.StockMovementLines(i).BatchDetailLines.Count - 1
                    lstStockTransactions.Add(PopulateTransaction(typStockMovement, i, ii, True, typConnection))
                    lstStockTransactions.Add(PopulateTransaction(typStockMovement, i, ii, False, typConnection))
                Next
            Next
            For i As Int32 = 0 To typStockMovement.StockMovementPackages.Count - 1
                lstStockTransactions.AddRange(clsStockMovementPackage.PopulatePackageTransactions(typStockMovement, i, typConnection))
            Next
            If lstStockTransactions.Count > 0 Then
                SaveTransactions = clsStockTransaction.InsertStockTransactions(lstStockTransactions, typConnection)
                If SaveTransactions = True Then
                    ' Stock levels are changed only after all transaction rows are inserted.
                    ' bAllowNegative decides whether a bin may go below zero.
                    SaveTransactions = clsProductWarehouseBatchBin.UpdateStockLevels(lstStockTransactions, typConnection, bAllowNegative, False)
                End If
            Else
                SaveTransactions = True
            End If
            If SaveTransactions = True Then
                SaveTransactions = clsStockMovementPackage.UpdatePackages(typStockMovement, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' bFrom True gives the outgoing leg: source warehouse, source bin, original grade and negative
    ''' quantities. False gives the incoming leg: destination warehouse, destination bin, new grade,
    ''' positive quantities, and ToProductID when it is set and differs from ProductID. If
    ''' converting TransferQty 5 to stock-on-hand units gave 60, the legs would carry Qty -60 and
    ''' 60, with TransactionQty -5 and 5.
    ''' </summary>
    Public Shared Function PopulateTransaction(typStockMovement As cls_StockMovement, iLineCounter As Integer, iBatchDetailCounter As Integer, bFrom As Boolean, typConnection As clsConnectionVars) As cls_WMS_StockTransaction

        PopulateTransaction = New cls_WMS_StockTransaction
        Try
            With PopulateTransaction
                .PrincipalID = typStockMovement.PrincipalID
                ' TransactionDate is the moment of posting, while DocumentDate below keeps the
                ' movement's own date.
                .TransactionDate = Now()
                .TransactionType = StockTransType.STOCKMOVEMENT
                .ReferenceID = typStockMovement.ID
                ' The logged-in handler user takes precedence. The movement's user is used only
                ' when the handler user is 0, and if both are 0 UserID keeps the object's default.
                If Not typConnection.chlHandler.UserID = 0 Then
                    .UserID = typConnection.chlHandler.UserID
                Else
                    If typStockMovement.UserID <> 0 Then
                        .UserID = typStockMovement.UserID
                    End If
                End If
                .DocumentDate = typStockMovement.StockMovementDate
                Dim dQty As Decimal
                With typStockMovement.StockMovementLines(iLineCounter)
                    If bFrom = False And .ToProductID > 0 And .ToProductID <> .ProductID Then
                        PopulateTransaction.ProductID = .ToProductID
                    Else
                        PopulateTransaction.ProductID = .ProductID
                    End If
                    PopulateTransaction.UOMID = .UOMID
                    If bFrom = True Then
                        PopulateTransaction.WarehouseID = typStockMovement.FromWarehouseID
                    Else
                        PopulateTransaction.WarehouseID = typStockMovement.ToWarehouseID
                    End If
                    ' Qty is converted from the line's UOM to the stock-on-hand UOM, while
                    ' TransactionQty keeps the figure as entered.
                    dQty = .BatchDetailLines(iBatchDetailCounter).TransferQty
                    dQty = clsUnitOfMeasure.GetStockOnHandUOMQty(.UOMID, dQty, typConnection)
                    With .BatchDetailLines(iBatchDetailCounter)
                        PopulateTransaction.UseByDate = .UseByDate
                        PopulateTransaction.MfgDate = .MfgDate
                        PopulateTransaction.Serial_Batch = .SerialBatch
                        PopulateTransaction.ReasonID = .RegradeReasonID
                        PopulateTransaction._LastReceiptDate = ._LastReceiptDate

                        If bFrom = True Then
                            PopulateTransaction.GradeID = .GradeID
                            PopulateTransaction.BinLocationID = ._FromBinLocationID
                            PopulateTransaction.Qty = dQty * -1
                            PopulateTransaction.TransactionQty = (.TransferQty * -1)
                        Else
                            PopulateTransaction.GradeID = .NewGradeID
                            PopulateTransaction.BinLocationID = .ToBinLocationID
                            PopulateTransaction.Qty = dQty
                            PopulateTransaction.TransactionQty = (.TransferQty)
                        End If

                    End With
                End With
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Only movements for the principal configured as DEFAULT_PRINCIPAL in the ORDER_IMPORT
    ''' defaults get advice; a negative principal returns True at once. A batch detail whose grade
    ''' goes from nonzero to 0 adds advice with True and +TransferQty. One going from 0 to nonzero
    ''' adds advice with False and −TransferQty. Any other grade change adds nothing, and the first
    ''' failed advice stops the loops.
    ''' </summary>
    Private Shared Function CreateStockAdvice(typStockMovement As cls_StockMovement, typConnection As clsConnectionVars) As Boolean
        Try
            If typStockMovement.PrincipalID < 0 Then
                Return True
            End If
            Dim clsDefValues As clsDefaultValueVar = New clsDefaultValueVar(typConnection, "ORDER_IMPORT")
            ' Val reads the leading number of the setting, so a missing or non-numeric value
            ' becomes 0.
            Dim lDefaultPrincipal As Long = CLng(Val(clsDefValues.GetValue("DEFAULT_PRINCIPAL", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
            If typStockMovement.PrincipalID <> lDefaultPrincipal Then
                Return True
            End If
            Dim i As Int32
            Dim ii As Int32
            Dim bReturn As Boolean = True
            Dim sProductCode As String = ""
            For i = 0 To typStockMovement.StockMovementLines.Length - 1
                For ii = 0 To typStockMovement.StockMovementLines(i).BatchDetailLines.Count - 1
                    With typStockMovement.StockMovementLines(i).BatchDetailLines(ii)
                        sProductCode = typStockMovement.StockMovementLines(i)._ProductCode
                        If .GradeID <> .NewGradeID Then
                            If .GradeID > 0 And .NewGradeID = 0 Then
                                bReturn = clsGMStockTransactionAdvice.AddRegradeAdvice(True, .TransferQty, typStockMovement.Reference, sProductCode, typConnection)
                                If bReturn = False Then
                                    Exit For
                                End If
                            ElseIf .GradeID = 0 And .NewGradeID > 0 Then
                                bReturn = clsGMStockTransactionAdvice.AddRegradeAdvice(False, .TransferQty * -1, typStockMovement.Reference, sProductCode, typConnection)
                                If bReturn = False Then
                                    Exit For
                                End If
                            End If
                        End If
                    End With
                Next
                If bReturn = False Then
                    Exit For
                End If
            Next
            Return bReturn
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Refuses to act when the movement already has the status used below for posted movements, or
    ''' when the record lock check returns anything but False. A movement with posted stock
    ''' transactions only has its status changed. Any other movement has its commitments rolled back
    ''' and its package rows and header deleted in one transaction.
    ''' </summary>
    Public Shared Sub CancelStockMovement(lStockMovement As Long, typConnection As clsConnectionVars)
        Try
            Dim sSQL As String = ""
            Dim dsData As DataSet
            Dim typStockMovement As cls_StockMovement
            Dim bTxnSuccess As Boolean
            Dim sUser As String = ""
            typStockMovement = GetStockMovement(lStockMovement, typConnection)
            ' This is the same status that the posted branch below writes, so a movement already
            ' marked that way is not processed again.
            If typStockMovement.StatusID = clsParamVar.GetID(typConnection, "STOCK_MOVEMENT_STATUS", 2, ManageParameters.ReturnTypes.NumField1, False) Then
                typConnection.chlHandler.MLMsg_Handler("clsStockMovement_1", MsgBoxStyle.Exclamation, New String() {})
                Exit Sub
            End If
            ' Both a held lock and a failed check abort here; sUser is filled by CheckLock and
            ' shown in the message.
            If clsRecordLock.CheckLock(eRecordLockType.MOVEMENTORDER, lStockMovement, False, typConnection, sUser, "", 0) <> DBConnector.TrueFalseErrorType.False Then
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, New String() {sUser})
                Exit Sub
            End If
            ' One stock transaction referencing this movement is enough to treat it as posted, so
            ' TOP 1 is all the query needs.
            sSQL = "SELECT TOP 1 ID FROM WMS_StockTransaction WHERE TransactionType = " & StockTransType.STOCKMOVEMENT
            sSQL &= " AND ReferenceID = " & lStockMovement
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.False
                    typConnection.chlHandler.MLMsg_Handler("clsStockMovement_2", MsgBoxStyle.Exclamation, New String() {})
                    ' A posted movement is kept rather than deleted. Its status is set through
                    ' ExecSQL, outside any transaction, after the message is shown.
                    sSQL = "UPDATE StockMovement SET StatusID = " & clsParamVar.GetID(typConnection, "STOCK_MOVEMENT_STATUS", 2, ManageParameters.ReturnTypes.NumField1, False)
                    sSQL &= " WHERE ID = " & lStockMovement
                    typConnection.dbcConnector.ExecSQL(sSQL)
                    Exit Sub
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Exit Sub
            End Select
            'Unallocation...remove commitments and reservations
            bTxnSuccess = typConnection.dbcConnector.BeginTransaction
            If bTxnSuccess = True Then
                ' Commitments are rolled back against FromWarehouseID, the same warehouse that
                ' UpdateCommitments raised them on. The lines' rollback SQL comes first, then the
                ' package rows and then the header are deleted.
                sSQL = clsStockMovementLine.GetSQL_RollbackStockMovementLines(typStockMovement.FromWarehouseID, typStockMovement.ID, typConnection, False) & vbNewLine
                sSQL &= " DELETE FROM StockMovementPackage WHERE StockMovementID = " & lStockMovement & vbNewLine
                sSQL &= " DELETE FROM StockMovement WHERE ID = " & lStockMovement & vbNewLine
                bTxnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If bTxnSuccess = True Then
                bTxnSuccess = typConnection.dbcConnector.CommitTransaction
            End If
            ' This runs when the begin, the delete batch or the commit failed, and rolls back
            ' before reporting the connector's last exception.
            If bTxnSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

#Region "Public Functions"
    ''' <summary>
    ''' Resolves a movement either by ID or by StockMovementNo. sSearch1 = "1" limits a number
    ''' search to movements whose source and destination warehouses are the same, and a nonzero
    ''' sSearch2 limits it to that principal. True is returned only for exactly one row, and then
    ''' lID and sCode are filled and sDescription is cleared.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long,
                       ByRef sCode As String,
                       ByRef sDescription As String,
                       sSearch1 As String,
                       sSearch2 As String,
                       eSearch As eSearchField,
                       chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails

        Dim xIsEmpty As DBConnector.TrueFalseErrorType
        Dim dtsData As DataSet
        Dim sTemp As String = ""
        Try

            sTemp = " SELECT "
            ' Two rows are enough to tell a unique match from an ambiguous one, so a search that
            ' is not by ID asks for at most two.
            If eSearch <> eSearchField.ID Then
                sTemp &= " TOP 2 "
            End If
            sTemp &= "  [ID] "
            sTemp &= ", [StockMovementNo] "
            sTemp &= " FROM "
            sTemp &= "   [StockMovement] "
            If eSearch = eSearchField.ID Then
                sTemp &= " WHERE [StockMovement].[ID] = " & lID
            Else
                sTemp &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sTemp &= " [StockMovementNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
                If sSearch1 = "1" Then
                    sTemp &= " AND FromWarehouseID = ToWarehouseID "
                End If
                ' Val("15") gives 15 and adds " AND PrincipalID = 15", while an empty or
                ' non-numeric sSearch2 gives 0 and no principal filter.
                If Val(sSearch2) <> 0 Then
                    sTemp &= " AND PrincipalID = " & CLng(Val(sSearch2))
                End If
            End If

            dtsData = chlHandler.DatabaseObject.GetDataSet(sTemp)
            xIsEmpty = chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
            Select Case xIsEmpty
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' On an ambiguous match the ByRef arguments are left exactly as the caller
                    ' passed them.
                    If dtsData.Tables(0).Rows.Count > 1 Then
                        'More than one record was returned,
                        'so we populate the details as if a 
                        'record had not been found
                        Return False
                    End If
                    'populate details with default values
                    sCode = dtsData.Tables(0).Rows(0).Item("StockMovementNo")
                    sDescription = ""

                    lID = CType(dtsData.Tables(0).Rows(0).Item("ID"), Long)
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
        End Try
        ' Reached after an exception has been reported, so any failure in the lookup returns
        ' False.
        Return False
    End Function
#End Region

End Class
