' Builds and runs SQL for the WMS_ProdWHBatch table, whose rows hold stock quantities (on hand,
' committed, on order, in transit and work in progress) for each combination of principal,
' warehouse, product, serial/batch, grade, use-by date and manufacture date. Most GetSQL_
' functions only return SQL text, which callers run themselves. CreateProductWarehouseBatch and
' CreateDefault_ProdWhBatch run their SQL through ExecTransaction when bWithinTxn is set, and
' through CompleteTransaction otherwise. The SOH, on-order and in-transit updaters put an IF NOT
' EXISTS insert in front of a relative UPDATE, so the target row exists before its quantity
' changes. Reads go through GetSQL_WMS_ProdWHBatch and Populate_WMS_ProdWHBatchList, which also
' fills grade code and description from parameters. When a builder fails, it returns an EXEC
' LogCriticalError statement instead of partial SQL.
Imports DBConnector
Imports ICS_Security
Imports ManageParameters
Imports Multilingual
Imports tis = AdvancedTextBox.eSearchField

Imports CentralHandlerLibrary.Handler
''' <summary>
''' Holds shared helpers for the batch table, plus one instance method, GetDetails, that serves
''' AdvancedTextBox lookups through iGetDetails.
''' </summary>
Public Class clsProductWarehouseBatch
    Implements AdvancedTextBox.iGetDetails
    ''' <summary>
    ''' Inserts one batch row with Active set to Yes and the given grade, principal, product,
    ''' warehouse and serial. Every other column takes the value a new cls_WMS_ProdWHBatch holds. It
    ''' returns True on success and then writes dbcConnector.Identity into lProdWHBatchBinID. On an
    ''' exception it returns False and leaves lProdWHBatchBinID as the caller passed it.
    ''' </summary>
    Public Shared Function CreateProductWarehouseBatch(sSerial_Batch As String, lPrincipalID As Int64, lWarehouseID As Int64,
                                                       lProductID As Int64, typConnection As clsConnectionVars,
                                                       Optional bWithinTxn As Boolean = False,
                                                       Optional ByRef lProdWHBatchBinID As Int64 = 0,
                                                       Optional lGradeID As Int64 = 0) As Boolean
        ' Set False first so that the exception path and a failed execution both report failure.
        CreateProductWarehouseBatch = False
        Try
            Dim typWMS_ProdWHBatch As New cls_WMS_ProdWHBatch
            typWMS_ProdWHBatch.Active = YesNoType.Yes
            typWMS_ProdWHBatch.GradeID = lGradeID
            typWMS_ProdWHBatch.PrincipalID = lPrincipalID
            typWMS_ProdWHBatch.ProductID = lProductID
            typWMS_ProdWHBatch.WarehouseID = lWarehouseID
            typWMS_ProdWHBatch.Serial_Batch = sSerial_Batch
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_WMS_ProdWHBatch(typWMS_ProdWHBatch, typConnection)
            ' With bWithinTxn the caller already has a transaction open, so ExecTransaction runs
            ' the insert inside it and the caller keeps control of the commit. Otherwise the
            ' insert goes through CompleteTransaction.
            If bWithinTxn Then
                CreateProductWarehouseBatch = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                CreateProductWarehouseBatch = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If
            If CreateProductWarehouseBatch Then
                ' Identity is read only after a successful run, so a failed insert never
                ' overwrites the caller's variable.
                lProdWHBatchBinID = typConnection.dbcConnector.Identity
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Decides in two stages whether a serial may be used. Stage one looks for any active batch of
    ''' the product with this serial and SOHQty &gt; 0, in any warehouse. If there is none, the
    ''' serial is unique. If one exists and lReferenceID is 0, the serial is not unique. Stage two
    ''' looks, in the given warehouse, for a positive-quantity stock transaction of type 1 with this
    ''' product and serial whose Reference differs from lReferenceID. Example: serial A1 has stock,
    ''' and the only transaction that added it carries Reference 42. The call returns False with
    ''' reference 0 and True with reference 42.
    ''' </summary>
    Public Shared Function IsSerialUnique(typConnection As clsConnectionVars, lWarehouseID As Int64, lProductID As Int64, sSerial_Batch As String, Optional lReferenceID As Int64 = 0) As Boolean
        ' Stays False unless one of the early Return True lines is reached, so an exception also
        ' reports not unique.
        Dim bIsSerialUnique As Boolean = False
        Try

            Dim sWHBatchCondition As String = ""
            'Get the new prod_whBatchID The Way It Is 
            'ie......................... sSerial_Batch inside
            Dim typStockTrans As New cls_WMS_StockTransaction
            ' Starts at -1 and is replaced by 1 on the next lines, so stage two always filters on
            ' TransactionType = 1.
            Dim lAdditionTransactionTypeID As Integer = -1
            If lAdditionTransactionTypeID < 0 Then
                lAdditionTransactionTypeID = 1
            End If

            ' Stage one filters only on product and serial, not warehouse, so stock of the serial
            ' in any warehouse reaches stage two.
            sWHBatchCondition = " WHERE ProductID = " & lProductID
            sWHBatchCondition &= " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(sSerial_Batch)
            ' Only active batches that still hold stock count, so a batch that is empty or
            ' inactive does not block reuse of its serial.
            sWHBatchCondition &= " AND Active = 1 and SOHQty > 0"
            ' GetWMS_ProdWHBatch returns a new, unfilled object when nothing matches, and the
            ' check below relies on that object's ID being 0.
            Dim typWMS_ProdWHBatch As cls_WMS_ProdWHBatch = clsProductWarehouseBatch.GetWMS_ProdWHBatch(sWHBatchCondition, typConnection)
            'If the WHBatchId returns 0, thne the Serial_Batch is New
            If typWMS_ProdWHBatch.ID = 0 Then
                Return True
            Else
                'If the reference is zero and the whbatch is found, then it is an insert ==> the serial is not unique
                If lReferenceID = 0 Then
                    Return False
                End If
            End If
            'Get the old whBatchID 
            'ie ............. within the same warehouse
            sWHBatchCondition = " WHERE WarehouseID = " & lWarehouseID
            sWHBatchCondition &= " AND ProductID = " & lProductID
            sWHBatchCondition &= " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(sSerial_Batch)
            sWHBatchCondition &= " AND Qty > 0"
            sWHBatchCondition &= " AND TransactionType = " & lAdditionTransactionTypeID
            ' The own-reference exclusion is added only for positive references. A negative
            ' lReferenceID therefore checks against every matching addition.
            If lReferenceID > 0 Then
                sWHBatchCondition &= " AND (Reference <> " & lReferenceID
                sWHBatchCondition &= ")"
            End If
            ' Looks for an earlier addition of the serial into this warehouse by some other
            ' reference. A document being edited does not clash with its own addition.
            typStockTrans = clsStockTransaction.GetWMS_StockTransaction(sWHBatchCondition, typConnection)
            If typStockTrans.ID = 0 Then
                Return True
            End If
            ' A matching addition from another reference was found, so the serial is already in
            ' use in this warehouse.
            bIsSerialUnique = False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsSerialUnique
    End Function

    ''' <summary>
    ''' Builds an INSERT covering every column except ID. Values come straight from the object:
    ''' strings go through Str2SQL, dates go through Date2SQL, and numbers are concatenated as text.
    ''' Column order and value order must stay aligned if a column is added.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_ProdWHBatch(ByVal typWMS_ProdWHBatch As cls_WMS_ProdWHBatch, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_WMS_ProdWHBatch = ""
        Try
            With typWMS_ProdWHBatch
                GetSQL_Insert_WMS_ProdWHBatch = " INSERT INTO [WMS_ProdWHBatch] "
                GetSQL_Insert_WMS_ProdWHBatch &= " ( "
                GetSQL_Insert_WMS_ProdWHBatch &= "  [PrincipalID] "
                GetSQL_Insert_WMS_ProdWHBatch &= ", [WarehouseID] "
                GetSQL_Insert_WMS_ProdWHBatch &= ", [ProductID] "
                GetSQL_Insert_WMS_ProdWHBatch &= ", [Serial_Batch] "
                GetSQL_Insert_WMS_ProdWHBatch &= ", [GradeID] "
                GetSQL_Insert_WMS_ProdWHBatch &= ", [UseByDate] "
                GetSQL_Insert_WMS_ProdWHBatch &= ", [MfgDate] "
                GetSQL_Insert_WMS_ProdWHBatch &= ", [SOHQty] "
                GetSQL_Insert_WMS_ProdWHBatch &= ", [CommittedQty] "
                GetSQL_Insert_WMS_ProdWHBatch &= ", [OnOrderQty] "
                GetSQL_Insert_WMS_ProdWHBatch &= ", [InTransitQty] "
                GetSQL_Insert_WMS_ProdWHBatch &= ", [Active] "
                GetSQL_Insert_WMS_ProdWHBatch &= ", [WIPQty] "
                GetSQL_Insert_WMS_ProdWHBatch &= " ) "
                GetSQL_Insert_WMS_ProdWHBatch &= " VALUES "
                GetSQL_Insert_WMS_ProdWHBatch &= " ( "
                GetSQL_Insert_WMS_ProdWHBatch &= "  " & .PrincipalID
                GetSQL_Insert_WMS_ProdWHBatch &= ", " & .WarehouseID
                GetSQL_Insert_WMS_ProdWHBatch &= ", " & .ProductID
                GetSQL_Insert_WMS_ProdWHBatch &= ", " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                GetSQL_Insert_WMS_ProdWHBatch &= ", " & .GradeID
                GetSQL_Insert_WMS_ProdWHBatch &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                GetSQL_Insert_WMS_ProdWHBatch &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                GetSQL_Insert_WMS_ProdWHBatch &= ", " & .SOHQty
                GetSQL_Insert_WMS_ProdWHBatch &= ", " & .CommittedQty
                GetSQL_Insert_WMS_ProdWHBatch &= ", " & .OnOrderQty
                GetSQL_Insert_WMS_ProdWHBatch &= ", " & .InTransitQty
                GetSQL_Insert_WMS_ProdWHBatch &= ", " & .Active
                GetSQL_Insert_WMS_ProdWHBatch &= ", " & .WIPQty
                GetSQL_Insert_WMS_ProdWHBatch &= " ) "
            End With
        Catch ex As Exception
            ' Returning a logging statement instead of a half-built INSERT means that running the
            ' result records the failure rather than executing broken SQL.
            GetSQL_Insert_WMS_ProdWHBatch = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every column of the row with the given ID using absolute values. The object must
    ''' be fully loaded, for example through GetWMS_ProdWHBatch, or unset quantities are written
    ''' back as the object's defaults. For relative quantity changes use GetSQL_Update_SOHField or
    ''' GetSQL_IncreaseAmounts instead.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_ProdWHBatch(ByVal typWMS_ProdWHBatch As cls_WMS_ProdWHBatch, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_WMS_ProdWHBatch = ""
        Try
            With typWMS_ProdWHBatch
                GetSQL_Update_WMS_ProdWHBatch = " UPDATE [WMS_ProdWHBatch] "
                GetSQL_Update_WMS_ProdWHBatch &= " SET "
                GetSQL_Update_WMS_ProdWHBatch &= "  [PrincipalID] = " & .PrincipalID
                GetSQL_Update_WMS_ProdWHBatch &= ", [WarehouseID] = " & .WarehouseID
                GetSQL_Update_WMS_ProdWHBatch &= ", [ProductID] = " & .ProductID
                GetSQL_Update_WMS_ProdWHBatch &= ", [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                GetSQL_Update_WMS_ProdWHBatch &= ", [GradeID] = " & .GradeID
                GetSQL_Update_WMS_ProdWHBatch &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                GetSQL_Update_WMS_ProdWHBatch &= ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                GetSQL_Update_WMS_ProdWHBatch &= ", [SOHQty] = " & .SOHQty
                GetSQL_Update_WMS_ProdWHBatch &= ", [CommittedQty] = " & .CommittedQty
                GetSQL_Update_WMS_ProdWHBatch &= ", [OnOrderQty] = " & .OnOrderQty
                GetSQL_Update_WMS_ProdWHBatch &= ", [InTransitQty] = " & .InTransitQty
                GetSQL_Update_WMS_ProdWHBatch &= ", [Active] = " & .Active
                GetSQL_Update_WMS_ProdWHBatch &= ", [WIPQty] = " & .WIPQty
                GetSQL_Update_WMS_ProdWHBatch &= " WHERE "
                GetSQL_Update_WMS_ProdWHBatch &= " [ID] "
                GetSQL_Update_WMS_ProdWHBatch &= " = "
                GetSQL_Update_WMS_ProdWHBatch &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_WMS_ProdWHBatch = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the SELECT behind every read in this class. sCondition is appended verbatim, so it
    ''' must begin with a space and WHERE, or be empty to read all rows. The column list must keep
    ''' the names that Populate_WMS_ProdWHBatchList reads.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ProdWHBatch(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        GetSQL_WMS_ProdWHBatch = ""
        Try
            GetSQL_WMS_ProdWHBatch = " SELECT "
            GetSQL_WMS_ProdWHBatch &= "  [ID] "
            GetSQL_WMS_ProdWHBatch &= ", [PrincipalID] "
            GetSQL_WMS_ProdWHBatch &= ", [WarehouseID] "
            GetSQL_WMS_ProdWHBatch &= ", [ProductID] "
            GetSQL_WMS_ProdWHBatch &= ", [Serial_Batch] "
            GetSQL_WMS_ProdWHBatch &= ", [GradeID] "
            GetSQL_WMS_ProdWHBatch &= ", [UseByDate] "
            GetSQL_WMS_ProdWHBatch &= ", [MfgDate] "
            GetSQL_WMS_ProdWHBatch &= ", [SOHQty] "
            GetSQL_WMS_ProdWHBatch &= ", [CommittedQty] "
            GetSQL_WMS_ProdWHBatch &= ", [OnOrderQty] "
            GetSQL_WMS_ProdWHBatch &= ", [InTransitQty] "
            GetSQL_WMS_ProdWHBatch &= ", [Active] "
            GetSQL_WMS_ProdWHBatch &= ", [WIPQty] "
            GetSQL_WMS_ProdWHBatch &= " FROM [WMS_ProdWHBatch] "
            GetSQL_WMS_ProdWHBatch &= sCondition
        Catch ex As Exception
            GetSQL_WMS_ProdWHBatch = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE of the single row whose ID matches the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_ProdWHBatch(ByVal typWMS_ProdWHBatch As cls_WMS_ProdWHBatch, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_WMS_ProdWHBatch = ""
        Try
            GetSQL_Delete_WMS_ProdWHBatch = " DELETE [WMS_ProdWHBatch] "
            GetSQL_Delete_WMS_ProdWHBatch &= " WHERE "
            GetSQL_Delete_WMS_ProdWHBatch &= " [ID] = " & typWMS_ProdWHBatch.ID
        Catch ex As Exception
            GetSQL_Delete_WMS_ProdWHBatch = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Copies the key fields of a stock transaction into a fresh batch object and returns its
    ''' INSERT. The transaction's Qty is not copied. In GetSQL_Update_SOHField the UPDATE that
    ''' follows this insert adds the quantity.
    ''' </summary>
    Public Shared Function GetSQL_CreateDefaultProdWHBatch(ByVal typTransaction As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As String
        GetSQL_CreateDefaultProdWHBatch = ""
        Try
            Dim typProdWHBatch As New cls_WMS_ProdWHBatch
            With typTransaction
                typProdWHBatch.PrincipalID = .PrincipalID
                typProdWHBatch.WarehouseID = .WarehouseID
                typProdWHBatch.ProductID = .ProductID
                typProdWHBatch.Serial_Batch = .Serial_Batch
                typProdWHBatch.GradeID = .GradeID
                typProdWHBatch.UseByDate = .UseByDate
                typProdWHBatch.MfgDate = .MfgDate
            End With
            GetSQL_CreateDefaultProdWHBatch = GetSQL_Insert_WMS_ProdWHBatch(typProdWHBatch, typConnection)
        Catch ex As Exception
            GetSQL_CreateDefaultProdWHBatch = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Same insert as the transaction overload, built from separate values. The on-order,
    ''' in-transit and default-row builders use this one.
    ''' </summary>
    Public Shared Function GetSQL_CreateDefaultProdWHBatch(lPrincipalID As Int64, lWarehouseID As Int64, lProductID As Int64,
                                                            sSerial_Batch As String, lGradeID As Int64,
                                                            dteUseByDate As Date, dteMfgDate As Date,
                                                           ByVal typConnection As clsConnectionVars) As String
        GetSQL_CreateDefaultProdWHBatch = ""
        Try
            Dim typProdWHBatch As New cls_WMS_ProdWHBatch
            With typProdWHBatch
                .PrincipalID = lPrincipalID
                .WarehouseID = lWarehouseID
                .ProductID = lProductID
                .Serial_Batch = sSerial_Batch
                .GradeID = lGradeID
                .UseByDate = dteUseByDate
                .MfgDate = dteMfgDate
            End With
            GetSQL_CreateDefaultProdWHBatch = GetSQL_Insert_WMS_ProdWHBatch(typProdWHBatch, typConnection)
        Catch ex As Exception
            GetSQL_CreateDefaultProdWHBatch = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns two statements in one batch. First, an IF NOT EXISTS insert of the row matching all
    ''' seven key columns. Second, an UPDATE that adds typTransaction.Qty to that row. Example: Qty
    ''' -3 at a non-WIP location yields "[SOHQty] = [SOHQty] + -3", which lowers stock by 3. A
    ''' negative quantity therefore reduces stock without any separate branch.
    ''' </summary>
    Public Shared Function GetSQL_Update_SOHField(typTransaction As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_SOHField = ""
        Try
            'Handle the case where the current ProdWhBatch is 0
            Dim sCondition As String = ""
            sCondition &= " WHERE " & vbCrLf
            sCondition &= "   [PrincipalID] = " & typTransaction.PrincipalID & " " & vbCrLf
            sCondition &= "   AND " & vbCrLf
            sCondition &= "   [ProductID] = " & typTransaction.ProductID & " " & vbCrLf
            sCondition &= "   AND " & vbCrLf
            sCondition &= "   [WarehouseID] = " & typTransaction.WarehouseID & vbCrLf & vbCrLf
            sCondition &= "   AND " & vbCrLf
            sCondition &= "   [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(typTransaction.Serial_Batch)
            sCondition &= "   AND " & vbCrLf
            sCondition &= "   [GradeID] = " & typTransaction.GradeID
            sCondition &= "   AND " & vbCrLf

            ' A date whose Year is 1 (the default Date) counts as unset and is matched with IS
            ' NULL. An equality test against a NULL column never matches in SQL, so the existence
            ' check and the UPDATE would both miss the row.
            If typTransaction.UseByDate.Year > 1 Then
                sCondition &= "   UseByDate = " & typConnection.dbcConnector.Date2SQL(typTransaction.UseByDate)
            Else
                sCondition &= "   UseByDate IS NULL "
            End If
            sCondition &= "   AND " & vbCrLf
            If typTransaction.MfgDate.Year > 1 Then
                sCondition &= "   MfgDate = " & typConnection.dbcConnector.Date2SQL(typTransaction.MfgDate)
            Else
                sCondition &= "   MfgDate IS NULL "
            End If
            ' The existence check and the UPDATE share sCondition, so the insert guarantees the
            ' UPDATE has a row to change. The insert is built from the same transaction fields.
            GetSQL_Update_SOHField &= " IF NOT EXISTS (SELECT [ID] FROM [WMS_ProdWHBatch] " & sCondition & " ) "
            GetSQL_Update_SOHField &= " BEGIN " & vbCrLf
            GetSQL_Update_SOHField &= GetSQL_CreateDefaultProdWHBatch(typTransaction, typConnection) & vbCrLf
            GetSQL_Update_SOHField &= " END " & vbCrLf & vbCrLf

            GetSQL_Update_SOHField &= " UPDATE [WMS_ProdWHBatch] " & vbCrLf
            GetSQL_Update_SOHField &= " SET " & vbCrLf
            ' Quantity at a WIP location goes into WIPQty instead of SOHQty. The row key is the
            ' same either way.
            If typTransaction._IsWIPLocation Then
                GetSQL_Update_SOHField &= "   [WIPQty] = [WIPQty] + " & typTransaction.Qty & " " & vbCrLf
            Else
                GetSQL_Update_SOHField &= "   [SOHQty] = [SOHQty] + " & typTransaction.Qty & " " & vbCrLf
            End If
            ' If several rows match the full key, every one of them receives the quantity.
            GetSQL_Update_SOHField &= sCondition

        Catch ex As Exception
            GetSQL_Update_SOHField = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetSQL_Update_SOHField, but for OnOrderQty and from separate
    ''' values, with WarehouseID placed last in the condition. bIncrease chooses the sign. Example:
    ''' dQty 10 with bIncrease False yields "[OnOrderQty] = [OnOrderQty] - 10". A negative dQty
    ''' reverses the direction chosen.
    ''' </summary>
    Public Shared Function GetSQL_Update_OnOrderField(lPrincipalID As Int64, lWarehouseID As Int64,
                                                      lProductID As Int64, sSerial_Batch As String, lGradeID As Int64,
                                                      dteUseByDate As Date, dteMfgDate As Date, dQty As Double, typConnection As clsConnectionVars,
                                                      Optional bIncrease As Boolean = True) As String
        GetSQL_Update_OnOrderField = ""
        Try
            'Handle the case where the current ProdWhBatch is 0
            Dim sCondition As String = ""
            sCondition &= " WHERE " & vbCrLf
            sCondition &= "   [PrincipalID] = " & lPrincipalID & " " & vbCrLf
            sCondition &= "   AND " & vbCrLf
            sCondition &= "   [ProductID] = " & lProductID & " " & vbCrLf
            sCondition &= "   AND " & vbCrLf
            sCondition &= "   [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(sSerial_Batch)
            sCondition &= "   AND " & vbCrLf
            sCondition &= "   [GradeID] = " & lGradeID & vbCrLf
            sCondition &= "   AND " & vbCrLf
            ' Year 1 means no date, so the condition uses IS NULL, as in the SOH builder.
            If dteUseByDate.Year > 1 Then
                sCondition &= "   UseByDate = " & typConnection.dbcConnector.Date2SQL(dteUseByDate)
            Else
                sCondition &= "   UseByDate IS NULL "
            End If
            sCondition &= "   AND " & vbCrLf
            If dteMfgDate.Year > 1 Then
                sCondition &= "   MfgDate = " & typConnection.dbcConnector.Date2SQL(dteMfgDate)
            Else
                sCondition &= "   MfgDate IS NULL "
            End If
            sCondition &= "   AND " & vbCrLf
            sCondition &= "   [WarehouseID] = " & lWarehouseID & " "
            ' The missing row is inserted with the same key values before the relative UPDATE, so
            ' the change is never lost for want of a row.
            GetSQL_Update_OnOrderField &= " IF NOT EXISTS (SELECT [ID] FROM [WMS_ProdWHBatch] " & sCondition & " ) "
            GetSQL_Update_OnOrderField &= " BEGIN " & vbCrLf
            GetSQL_Update_OnOrderField &= GetSQL_CreateDefaultProdWHBatch(lPrincipalID, lWarehouseID, lProductID, sSerial_Batch, lGradeID, dteUseByDate, dteMfgDate, typConnection) & vbCrLf
            GetSQL_Update_OnOrderField &= " END " & vbCrLf & vbCrLf

            GetSQL_Update_OnOrderField &= " UPDATE [WMS_ProdWHBatch] " & vbCrLf
            GetSQL_Update_OnOrderField &= " SET " & vbCrLf
            If bIncrease Then
                GetSQL_Update_OnOrderField &= "   [OnOrderQty] = [OnOrderQty] + " & dQty & " " & vbCrLf
            Else
                GetSQL_Update_OnOrderField &= "   [OnOrderQty] = [OnOrderQty] - " & dQty & " " & vbCrLf
            End If
            GetSQL_Update_OnOrderField &= sCondition & vbCrLf

        Catch ex As Exception
            GetSQL_Update_OnOrderField = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Makes sure the default batch row exists for a principal, warehouse and product: empty
    ''' serial, grade 0, no use-by date and no manufacture date. It runs the IF NOT EXISTS insert in
    ''' the caller's transaction when bWithinTxn is set, and through CompleteTransaction otherwise.
    ''' It returns True on success and False on failure.
    ''' </summary>
    Public Shared Function CreateDefault_ProdWhBatch(lPrincipalID As Int64, lWarehouseID As Int64, lProductID As Int64,
                                                     typConnection As clsConnectionVars,
                                                     Optional bWithinTxn As Boolean = False) As Boolean
        Dim sSQL As String = ""
        Dim bSuccessful As Boolean = False
        Try
            'Handle the case where the current ProdWhBatch is 0
            Dim sCondition As String = ""
            ' A product ID below 1 means there is nothing to create. The call counts as success
            ' and no SQL runs.
            If lProductID < 1 Then Return True
            sCondition &= " WHERE  [PrincipalID] = " & lPrincipalID
            sCondition &= "  AND [ProductID] = " & lProductID
            sCondition &= "  AND [WarehouseID] = " & lWarehouseID
            ' These literal key values must match the arguments passed to
            ' GetSQL_CreateDefaultProdWHBatch below. Otherwise the existence check would never see
            ' the row it inserts.
            sCondition &= "  AND [Serial_Batch] = ''"
            sCondition &= "  AND [GradeID] = 0 "
            sCondition &= "  AND UseByDate IS NULL "
            sCondition &= "  AND MfgDate IS NULL "
            sSQL = " IF NOT EXISTS (SELECT [ID] FROM [WMS_ProdWHBatch] " & sCondition & " ) "
            sSQL &= " BEGIN " & vbCrLf
            ' Nothing for both dates gives the default Date, whose Year is 1. The other builders
            ' treat that as NULL when matching this row.
            sSQL &= GetSQL_CreateDefaultProdWHBatch(lPrincipalID, lWarehouseID, lProductID,
                                                    "", 0, Nothing, Nothing, typConnection)
            sSQL &= " END " & vbCrLf & vbCrLf
            If bWithinTxn Then
                bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bSuccessful = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccessful
    End Function
    ''' <summary>
    ''' Builds a relative UPDATE of CommittedQty and/or SOHQty for one row by ID. Example: commit 2,
    ''' SOH -2 and ID 15 give "UPDATE WMS_ProdWHBatch SET  [CommittedQty] =  [CommittedQty] + 2,
    ''' [SOHQty] = [SOHQty] + -2 WHERE [ID] = 15". Unlike the field updaters, it does not create a
    ''' missing row, so an unknown ID changes nothing.
    ''' </summary>
    Public Shared Function GetSQL_IncreaseAmounts(dCommitAmount As Double, dSOHAmt As Double, lProdWHBatchID As Int64, typConnection As clsConnectionVars) As String
        GetSQL_IncreaseAmounts = ""
        Dim sSQL As String = ""
        Try
            ' When both amounts are zero the result is an empty string, and callers must be ready
            ' to receive no SQL.
            If dCommitAmount = 0 And dSOHAmt = 0 Then Return sSQL
            Dim sUPDATE As String = ""
            sSQL = "UPDATE WMS_ProdWHBatch SET "
            If dCommitAmount <> 0 Then
                sUPDATE &= " [CommittedQty] =  [CommittedQty] + " & dCommitAmount
            End If
            If dSOHAmt <> 0 Then
                ' A comma is added only when the committed part is already present, so a SOH-only
                ' change still forms a valid SET list.
                If sUPDATE.Length > 0 Then
                    sUPDATE &= ", "
                End If
                sUPDATE &= " [SOHQty] = [SOHQty] + " & dSOHAmt
            End If
            sSQL &= sUPDATE
            sSQL &= " WHERE [ID] = " & lProdWHBatchID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The single assignment at the end also returns the logging statement set in the Catch.
        GetSQL_IncreaseAmounts = sSQL
    End Function


    ''' <summary>
    ''' Follows the same pattern as GetSQL_Update_OnOrderField, but for InTransitQty. It creates the
    ''' row if missing, then adds dQty or subtracts it according to bIncrease.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInTransitField(lPrincipalID As Int64, lWarehouseID As Int64,
                                                      lProductID As Int64, sSerial_Batch As String, lGradeID As Int64,
                                                     dteUseByDate As Date, dteMfgDate As Date, dQty As Double, typConnection As clsConnectionVars,
                                                     Optional bIncrease As Boolean = True) As String
        GetSQL_UpdateInTransitField = ""
        Try
            'Handle the case where the current ProdWhBatch is 0
            Dim sCondition As String = ""
            sCondition &= " WHERE " & vbCrLf
            sCondition &= "   [PrincipalID] = " & lPrincipalID & " " & vbCrLf
            sCondition &= "   AND " & vbCrLf
            sCondition &= "   [ProductID] = " & lProductID & " " & vbCrLf
            sCondition &= "   AND " & vbCrLf
            sCondition &= "   [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(sSerial_Batch)
            sCondition &= "   AND " & vbCrLf
            sCondition &= "   [GradeID] = " & lGradeID & vbCrLf
            sCondition &= "   AND " & vbCrLf
            If dteUseByDate.Year > 1 Then
                sCondition &= "   UseByDate = " & typConnection.dbcConnector.Date2SQL(dteUseByDate)
            Else
                sCondition &= "   UseByDate IS NULL "
            End If
            sCondition &= "   AND " & vbCrLf
            If dteMfgDate.Year > 1 Then
                sCondition &= "   MfgDate = " & typConnection.dbcConnector.Date2SQL(dteMfgDate)
            Else
                sCondition &= "   MfgDate IS NULL "
            End If
            sCondition &= "   AND " & vbCrLf
            sCondition &= "   [WarehouseID] = " & lWarehouseID & " "
            GetSQL_UpdateInTransitField &= " IF NOT EXISTS (SELECT [ID] FROM [WMS_ProdWHBatch] " & sCondition & " ) "
            GetSQL_UpdateInTransitField &= " BEGIN " & vbCrLf
            GetSQL_UpdateInTransitField &= GetSQL_CreateDefaultProdWHBatch(lPrincipalID, lWarehouseID, lProductID, sSerial_Batch, lGradeID, dteUseByDate, dteMfgDate, typConnection) & vbCrLf
            GetSQL_UpdateInTransitField &= " END " & vbCrLf & vbCrLf

            GetSQL_UpdateInTransitField &= " UPDATE [WMS_ProdWHBatch] " & vbCrLf
            GetSQL_UpdateInTransitField &= " SET " & vbCrLf
            ' The sign comes from bIncrease alone, so callers pass dQty as a positive amount.
            If bIncrease Then
                GetSQL_UpdateInTransitField &= "   [InTransitQty] = [InTransitQty] + " & dQty & " " & vbCrLf
            Else
                GetSQL_UpdateInTransitField &= "   [InTransitQty] = [InTransitQty] - " & dQty & " " & vbCrLf
            End If
            GetSQL_UpdateInTransitField &= sCondition & vbCrLf

        Catch ex As Exception
            GetSQL_UpdateInTransitField = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Looks up the PRODUCT_GRADE parameter for the object's GradeID and copies its code and
    ''' description into the underscore fields. No SQL builder here writes those fields to the
    ''' table. On failure it reports the error and leaves the fields as they were.
    ''' </summary>
    Public Shared Sub PopulateGrade(typProdWHBatch As cls_WMS_ProdWHBatch, typConnection As clsConnectionVars)
        Try
            Dim typGrade As cls_Param = typConnection.prmParameters.GetParamClass("PRODUCT_GRADE", typProdWHBatch.GradeID)
            typProdWHBatch._GradeCode = typGrade.Code
            typProdWHBatch._GradeDescription = typGrade.Description
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Maps each row of the first table to an object, filling grade details for every row. When the
    ''' dataset is empty, the result is an empty list. When the check reports Error, the connector's
    ''' exception goes to the handler and the list stays empty. An exception in mid-loop returns the
    ''' rows added so far.
    ''' </summary>
    Public Shared Function Populate_WMS_ProdWHBatchList(dtsDataset As DataSet, typConnection As clsConnectionVars) As List(Of cls_WMS_ProdWHBatch)
        Populate_WMS_ProdWHBatchList = New List(Of cls_WMS_ProdWHBatch)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    ' Only Tables(0) is read, which matches the single SELECT that
                    ' GetSQL_WMS_ProdWHBatch produces.
                    For Each drDatarow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typWMS_ProdWHBatch As New cls_WMS_ProdWHBatch

                        typWMS_ProdWHBatch.ID = drDatarow("ID")

                        typWMS_ProdWHBatch.PrincipalID = drDatarow("PrincipalID")

                        typWMS_ProdWHBatch.WarehouseID = drDatarow("WarehouseID")

                        typWMS_ProdWHBatch.ProductID = drDatarow("ProductID")

                        ' ToString turns a NULL serial into an empty string. The numeric columns
                        ' are assigned directly, and a NULL in any of them raises an exception
                        ' that the Catch below handles.
                        typWMS_ProdWHBatch.Serial_Batch = drDatarow("Serial_Batch").ToString

                        typWMS_ProdWHBatch.GradeID = drDatarow("GradeID")
                        ' Runs one parameter lookup per row, so large result sets cost one lookup
                        ' each.
                        PopulateGrade(typWMS_ProdWHBatch, typConnection)
                        ' NULL dates leave the object's default date, which the SQL builders then
                        ' treat as NULL again through the Year > 1 test.
                        If Not IsDBNull(drDatarow("UseByDate")) Then
                            typWMS_ProdWHBatch.UseByDate = drDatarow("UseByDate")
                        End If

                        If Not IsDBNull(drDatarow("MfgDate")) Then
                            typWMS_ProdWHBatch.MfgDate = drDatarow("MfgDate")
                        End If

                        typWMS_ProdWHBatch.SOHQty = drDatarow("SOHQty")

                        typWMS_ProdWHBatch.CommittedQty = drDatarow("CommittedQty")

                        typWMS_ProdWHBatch.OnOrderQty = drDatarow("OnOrderQty")

                        typWMS_ProdWHBatch.InTransitQty = drDatarow("InTransitQty")

                        ' CInt converts the stored Active value to the integer the Active property
                        ' takes.
                        typWMS_ProdWHBatch.Active = CInt(drDatarow("Active"))

                        typWMS_ProdWHBatch.WIPQty = drDatarow("WIPQty")
                        Populate_WMS_ProdWHBatchList.Add(typWMS_ProdWHBatch)

                    Next
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an unsaved batch object from a stock transaction and sets SOHQty to the transaction's
    ''' Qty. ID is left unset, so the object suits the INSERT builder rather than the UPDATE or
    ''' DELETE builders.
    ''' </summary>
    Public Shared Function Populate_WMS_ProdWHBatch(typStockTransaction As cls_WMS_StockTransaction, typConnection As clsConnectionVars) As cls_WMS_ProdWHBatch
        Populate_WMS_ProdWHBatch = New cls_WMS_ProdWHBatch
        Try
            With typStockTransaction
                Populate_WMS_ProdWHBatch.PrincipalID = .PrincipalID
                Populate_WMS_ProdWHBatch.WarehouseID = .WarehouseID
                Populate_WMS_ProdWHBatch.ProductID = .ProductID
                Populate_WMS_ProdWHBatch.Serial_Batch = .Serial_Batch
                Populate_WMS_ProdWHBatch.GradeID = .GradeID
                Populate_WMS_ProdWHBatch.UseByDate = .UseByDate
                Populate_WMS_ProdWHBatch.MfgDate = .MfgDate
                Populate_WMS_ProdWHBatch.SOHQty = .Qty
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds an unsaved batch object from a bin record, copying the key fields and the bin's
    ''' SOHQty. Other quantities keep their defaults.
    ''' </summary>
    Public Shared Function Populate_WMS_ProdWHBatch(typProdWHBatchBin As cls_WMS_ProdWHBatchBin, typConnection As clsConnectionVars) As cls_WMS_ProdWHBatch
        Populate_WMS_ProdWHBatch = New cls_WMS_ProdWHBatch
        Try
            With typProdWHBatchBin
                Populate_WMS_ProdWHBatch.PrincipalID = .PrincipalID
                Populate_WMS_ProdWHBatch.WarehouseID = .WarehouseID
                Populate_WMS_ProdWHBatch.ProductID = .ProductID
                Populate_WMS_ProdWHBatch.Serial_Batch = .Serial_Batch
                Populate_WMS_ProdWHBatch.GradeID = .GradeID
                Populate_WMS_ProdWHBatch.UseByDate = .UseByDate
                Populate_WMS_ProdWHBatch.MfgDate = .MfgDate
                Populate_WMS_ProdWHBatch.SOHQty = .SOHQty
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the SOH update from GetSQL_Update_SOHField through ExecTransaction only, so the caller
    ''' must already manage the transaction. It returns False if building or running the SQL throws.
    ''' </summary>
    Public Shared Function UpdateWMS_ProdWHBatch(typStockTransaction As cls_WMS_StockTransaction, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            With typConnection.dbcConnector
                sSQL = clsProductWarehouseBatch.GetSQL_Update_SOHField(typStockTransaction, typConnection)
                UpdateWMS_ProdWHBatch = .ExecTransaction(sSQL)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the ID of the row matching the full key, with Year 1 dates matched as NULL. It
    ''' returns the first row if several match. It returns 0 when none match or when an error
    ''' occurs, because an Int64 function that reaches its end returns 0.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatchID(lPrincipalID As Int64, lProductID As Int64, lWarehouseID As Int64,
                                                sSerialBatch As String, lGradeID As Int64, dteUseByDate As Date, dteMfgDate As Date,
                                                typConnection As clsConnectionVars) As Int64
        Try
            Dim sSQL As String = ""
            sSQL = " SELECT ID FROM WMS_ProdWHBatch "
            sSQL &= " WHERE [PrincipalID] = " & lPrincipalID
            sSQL &= " AND [ProductID] = " & lProductID
            sSQL &= " AND [WarehouseID] = " & lWarehouseID
            sSQL &= " AND [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(sSerialBatch)
            sSQL &= " AND [GradeID] = " & lGradeID
            If dteUseByDate.Year > 1 Then
                sSQL &= " AND [UseByDate] = " & typConnection.dbcConnector.Date2SQL(dteUseByDate)
            Else
                sSQL &= " AND [UseByDate] IS NULL "
            End If
            If dteMfgDate.Year > 1 Then
                sSQL &= " AND [MfgDate] = " & typConnection.dbcConnector.Date2SQL(dteMfgDate)
            Else
                sSQL &= " AND [MfgDate] IS NULL "
            End If
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    Return CLng(dtsDataset.Tables(0).Rows(0)("ID"))
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Looser lookup that ignores principal and both dates. Ordering by SOHQty descending makes the
    ''' row holding the most stock win. Example: matches with SOH 3 and SOH 8 return the ID of the
    ''' row with SOH 8. It returns 0 when nothing matches.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatchID(lProductID As Int64, lWarehouseID As Int64,
                                                sSerialBatch As String, lGradeID As Int64, typConnection As clsConnectionVars) As Int64
        Try
            Dim sSQL As String = ""
            sSQL = " SELECT ID FROM WMS_ProdWHBatch "
            sSQL &= " WHERE [ProductID] = " & lProductID
            sSQL &= " AND [WarehouseID] = " & lWarehouseID
            sSQL &= " AND [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(sSerialBatch)
            sSQL &= " AND [GradeID] = " & lGradeID
            sSQL &= " Order by SOHQTY DESC"
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    Return CLng(dtsDataset.Tables(0).Rows(0)("ID"))
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the search-clause overload with a WHERE on ID. An unknown ID yields a new, unfilled
    ''' object.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatch(lWMS_ProdWHBatchID As Int64, typConnection As clsConnectionVars) As cls_WMS_ProdWHBatch
        GetWMS_ProdWHBatch = New cls_WMS_ProdWHBatch
        Try
            GetWMS_ProdWHBatch = GetWMS_ProdWHBatch(" WHERE [ID] = " & lWMS_ProdWHBatchID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns the first row produced by sSearchClause, or a new, unfilled object when there is
    ''' none. Callers such as IsSerialUnique detect a miss through ID = 0. When several rows match,
    ''' the first row depends on the order the query returns them in.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatch(sSearchClause As String, typConnection As clsConnectionVars) As cls_WMS_ProdWHBatch
        GetWMS_ProdWHBatch = New cls_WMS_ProdWHBatch
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_ProdWHBatch(typConnection, sSearchClause)
            Dim lstTyps As List(Of cls_WMS_ProdWHBatch) = Populate_WMS_ProdWHBatchList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lstTyps.Count > 0 Then
                GetWMS_ProdWHBatch = lstTyps(0)
                ' Grade fields are filled here once more, after Populate_WMS_ProdWHBatchList has
                ' filled them.
                PopulateGrade(GetWMS_ProdWHBatch, typConnection)
            Else
                GetWMS_ProdWHBatch = New cls_WMS_ProdWHBatch
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns every row for sSearchClause. The list is empty when nothing matches or when an error
    ''' is reported.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatchList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_WMS_ProdWHBatch)
        GetWMS_ProdWHBatchList = New List(Of cls_WMS_ProdWHBatch)
        Try
            Dim sSQL As String = GetSQL_WMS_ProdWHBatch(typConnection, sSearchClause)
            GetWMS_ProdWHBatchList = Populate_WMS_ProdWHBatchList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Implementation of iGetDetails interface method
    ''' Since there is not actuall table to extract the details from, a custom view of a
    ''' joined table will be used.
    ''' The where condition is applied to the view.
    ''' Renamed the columns of the view to be returned back
    ''' eg  PrdWHBatchID is converted to ID to be populated in the textboxes... and grid.
    ''' </summary>
    ''' <param name="lID"></param>
    ''' <param name="sCode"></param>
    ''' <param name="sDescription"></param>
    ''' <param name="chlHandler"></param>
    ''' <returns></returns>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String,
                                      eSearch As AdvancedTextBox.eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        ' Builds its own connection variables from chlHandler on each call, then reads the stored
        ' SQL of the grid named dtlProductWarehouseBatch. On a match it fills sCode with
        ' Serial_Batch and sDescription with ProductDescription. It returns True only when a row
        ' is found, and lID is left unchanged.
        GetDetails = False
        Try
            Dim mngParams As New ManageParameters.clsManageParameters
            mngParams.CentralHandler = chlHandler
            Dim typConnection As clsConnectionVars = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, mngParams)
            Dim sql As String = clsGridInfo.GetSQLStatement("WHERE name = " & chlHandler.DatabaseObject.Str2SQL("dtlProductWarehouseBatch"), typConnection).SQL_Statement
            ' The WHERE is appended after a line break, so the stored grid statement must end at a
            ' point where a WHERE clause can follow.
            sql &= vbCrLf & "WHERE ProdWHBatchID = " & lID

            Dim curDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sql)
            ' Checks tables and rows directly, so an empty or failed result simply returns False
            ' without raising an error.
            If curDataset.Tables.Count > 0 AndAlso curDataset.Tables(0).Rows.Count > 0 Then
                sCode = curDataset.Tables(0).Rows(0)("Serial_Batch")
                sDescription = curDataset.Tables(0).Rows(0)("ProductDescription")
                GetDetails = True
            End If
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
