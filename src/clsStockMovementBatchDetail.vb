' Maps rows of the StockMovementBatchDetail table to and from cls_StockMovementBatchDetail
' objects, and keeps warehouse stock figures in step as those rows change. The GetSQL functions
' only build T-SQL text. The Get, Save and UpdateAdd functions run that text through the
' dbcConnector held by clsConnectionVars, which also carries the error handler and the current
' language. GetStockMovementBatches reads the joined select, and Populate_StockMovementBatchDetail
' turns one of its rows into an object. UpdateAddStockMovementBatchDetail saves one object and
' adjusts reservations on the source product, batch and bin; once put-away starts or the movement
' is in its transferred status, it hands over to TransferStock to write stock transactions. Each
' SQL builder returns an EXEC LogCriticalError statement instead of its query when building fails.
Imports DBConnector
Imports CentralHandlerLibrary
Imports ManageParameters

''' <summary>
''' Every member is Shared and the class holds no fields, so each call works only from its arguments
''' and the connection vars passed in.
''' </summary>
Public Class clsStockMovementBatchDetail

#Region "Populate Functions"

    ''' <summary>
    ''' This function populates the Structure that is passed as an argument with values from 
    ''' the dataview that is passed into the function depending on the row that is required.
    ''' </summary>
    ''' <param name="dtvView">DataView - Dataview that contains the values that are to be read in</param>
    ''' <param name="typConnection">clsConnectionVars - Connection vars required to access information</param>
    ''' <param name="lRow">Long - Integer that represents the row that the values are to be 
    ''' extracted from. Default = 0</param>
    ''' <returns>cls_StockMovementBatchDetail - Structure that is populated with values</returns>
    ''' <remarks>
    ''' <para>Date Created: 26/04/2016</para>
    ''' <para>Date Modified: 26/04/2016</para>
    ''' </remarks>
    Public Shared Function Populate_StockMovementBatchDetail(ByVal dtvView As DataView, _
                                               ByVal typConnection As clsConnectionVars, _
                                               Optional ByVal lRow As Long = 0) As cls_StockMovementBatchDetail

        Dim typTmp As cls_StockMovementBatchDetail

        ' The object is created before the Try, so the caller gets an object back even when
        ' nothing is read: default values when the view is missing or lRow is past the last row,
        ' and a partly filled one if reading a column throws part way through.
        typTmp = New cls_StockMovementBatchDetail
        Try

            If dtvView Is Nothing _
               OrElse dtvView.Table Is Nothing Then

                ' A missing view or table has no exception of its own, so the connector's last
                ' recorded error is reported; nothing is read and the default object is returned.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            ElseIf dtvView.Count > lRow Then

                ' Reading happens only when lRow is below Count; with a 3-row view, lRow 3 skips
                ' the block and the defaults come back. lRow indexes the view in its current sort
                ' and filter, not the underlying table.
                With dtvView.Item(lRow)

                    ' Apart from the three dates, SerialBatch and ManualReason, columns are
                    ' assigned without a DBNull check, so a NULL in one of them throws, is caught
                    ' below, and leaves the fields after it at their defaults.
                    typTmp.ID = .Item("ID")
                    typTmp.StockMovementLineID = .Item("StockMovementLineID")
                    typTmp.StockMovementID = .Item("StockMovementID")
                    typTmp.ProductID = .Item("ProductID")
                    ' ToString turns a NULL SerialBatch into an empty string instead of throwing;
                    ' ManualReason is read the same way.
                    typTmp.SerialBatch = .Item("SerialBatch").ToString
                    typTmp.GradeID = .Item("GradeID")
                    ' When the column is NULL, MfgDate and UseByDate keep the value the new object
                    ' started with.
                    If Not IsDBNull(.Item("MfgDate")) Then typTmp.MfgDate = .Item("MfgDate")
                    If Not IsDBNull(.Item("UseByDate")) Then typTmp.UseByDate = .Item("UseByDate")
                    typTmp.TransferQty = .Item("TransferQty")
                    typTmp.SOHQuantity = .Item("SOHQuantity")
                    typTmp.FromProdWHBatchBinID = .Item("FromProdWHBatchBinID")
                    typTmp.ToBinLocationID = .Item("ToBinLocationID")
                    typTmp.NewGradeID = .Item("NewGradeID")
                    typTmp.FromSOHQtyPicked = .Item("FromSOHQtyPicked")
                    typTmp.ToSOHQtyPutAway = .Item("ToSOHQtyPutAway")
                    typTmp.SOHQtyReserved = .Item("SOHQtyReserved")
                    typTmp.RegradeReasonID = .Item("RegradeReasonID")
                    typTmp.ManualReason = .Item("ManualReason").ToString
                    typTmp.ToProductID = .Item("ToProductID")
                    ' UOMID, FromBinLocationID and LastReceiptDate are not columns of
                    ' StockMovementBatchDetail itself but come from the joins in
                    ' GetSQL_StockMovementBatchDetail, so the view must be built from that query.
                    ' They go into the underscored members, which the insert and update statements
                    ' do not write back.
                    typTmp._UOMID = .Item("UOMID")
                    typTmp._FromBinLocationID = .Item("FromBinLocationID")
                    If Not IsDBNull(.Item("LastReceiptDate")) Then typTmp._LastReceiptDate = .Item("LastReceiptDate")

                End With

            End If

        Catch excError As Exception
            ' Any exception is reported here and the object is returned as filled so far rather
            ' than rethrown.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typTmp

    End Function

#End Region

#Region "GetSQL Functions"

    ''' <summary>
    ''' Create the insert statement from the structure passed in.
    ''' </summary>
    ''' <param name="typStockMovementBatchDetail">cls_StockMovementBatchDetail - Structure 
    ''' that is to be inserted into the database </param>
    ''' <param name="typConnection">clsConnection - Connection vars required to access information</param>
    ''' <returns>String that is used to insert the related information held in the structure 
    ''' that was passed into the function.</returns>
    ''' <remarks>
    ''' <para>Date Originally Created: 26/04/2016</para>
    ''' <para>Date Last Modified: 26/04/2016</para>
    ''' </remarks>
    Public Shared Function GetSQL_Insert_StockMovementBatchDetail( _
        ByVal typStockMovementBatchDetail As cls_StockMovementBatchDetail, _
        ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typStockMovementBatchDetail
                ' ID is left out of the column list; callers read the new key back from
                ' dbcConnector.Identity right after running this statement.
                strSQL = " INSERT INTO [StockMovementBatchDetail] "
                strSQL &= " ( "
                strSQL &= "  [StockMovementLineID] "
                strSQL &= ", [StockMovementID] "
                strSQL &= ", [ProductID] "
                strSQL &= ", [SerialBatch] "
                strSQL &= ", [GradeID] "
                strSQL &= ", [MfgDate] "
                strSQL &= ", [UseByDate] "
                strSQL &= ", [TransferQty] "
                strSQL &= ", [SOHQuantity] "
                strSQL &= ", [FromProdWHBatchBinID] "
                strSQL &= ", [ToBinLocationID] "
                strSQL &= ", [NewGradeID] "
                strSQL &= ", [FromSOHQtyPicked] "
                strSQL &= ", [ToSOHQtyPutAway] "
                strSQL &= ", [SOHQtyReserved] "
                strSQL &= ", [RegradeReasonID] "
                strSQL &= ", [ManualReason] "
                strSQL &= ", [ToProductID] "
                ' The VALUES list below must keep the same order and count as this column list:
                ' eighteen columns, from StockMovementLineID to ToProductID.
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                ' Numeric fields are concatenated, the quantities written in the invariant
                ' culture. Only text goes through Str2SQL and only dates through Date2SQL.
                strSQL &= "  " & .StockMovementLineID
                strSQL &= ", " & .StockMovementID
                strSQL &= ", " & .ProductID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                strSQL &= ", " & .GradeID
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                ' With the invariant culture, a quantity of 2.5 is written as 2.5 even where the
                ' user's culture writes 2,5, which inside the VALUES list would read as two
                ' separate values.
                strSQL &= ", " & .TransferQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .SOHQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .FromProdWHBatchBinID
                strSQL &= ", " & .ToBinLocationID
                strSQL &= ", " & .NewGradeID
                strSQL &= ", " & .FromSOHQtyPicked.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .ToSOHQtyPutAway.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .SOHQtyReserved.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .RegradeReasonID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ManualReason)
                strSQL &= ", " & .ToProductID
                strSQL &= " ) "
            End With

        Catch excError As Exception
            ' On any exception, the partly built text is replaced by a call to the
            ' LogCriticalError procedure carrying this method's name, so the caller still gets
            ' something to execute instead of a partial INSERT.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Create the update statement from the structure passed in.
    ''' </summary>
    ''' <param name="typStockMovementBatchDetail">cls_StockMovementBatchDetail - Structure 
    ''' that is to be updated in the database </param>
    ''' <param name="typConnection">clsConnection - Connection vars required to access information</param>
    ''' <returns>String that is used to update the related information held in the structure 
    ''' that was passed into the function.</returns>
    ''' <remarks>
    ''' <para>Date Originally Created: 26/04/2016</para>
    ''' <para>Date Last Modified: 26/04/2016</para>
    ''' </remarks>
    Public Shared Function GetSQL_Update_StockMovementBatchDetail( _
     ByVal typStockMovementBatchDetail As cls_StockMovementBatchDetail, _
     ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typStockMovementBatchDetail
                ' Writes the same eighteen columns as the insert. ID only selects the row, so
                ' changing ID on the object retargets the update rather than changing the key.
                strSQL = " UPDATE [StockMovementBatchDetail] "
                strSQL &= " SET "
                strSQL &= "  [StockMovementLineID] = " & .StockMovementLineID
                strSQL &= ", [StockMovementID] = " & .StockMovementID
                strSQL &= ", [ProductID] = " & .ProductID
                strSQL &= ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                strSQL &= ", [GradeID] = " & .GradeID
                strSQL &= ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                strSQL &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                strSQL &= ", [TransferQty] = " & .TransferQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [SOHQuantity] = " & .SOHQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [FromProdWHBatchBinID] = " & .FromProdWHBatchBinID
                strSQL &= ", [ToBinLocationID] = " & .ToBinLocationID
                strSQL &= ", [NewGradeID] = " & .NewGradeID
                strSQL &= ", [FromSOHQtyPicked] = " & .FromSOHQtyPicked.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [ToSOHQtyPutAway] = " & .ToSOHQtyPutAway.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [SOHQtyReserved] = " & .SOHQtyReserved.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [RegradeReasonID] = " & .RegradeReasonID
                strSQL &= ", [ManualReason] = " & typConnection.dbcConnector.Str2SQL(.ManualReason)
                strSQL &= ", [ToProductID] = " & .ToProductID
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With

        Catch excError As Exception
            ' Same fallback as the insert builder: the caller receives the LogCriticalError call
            ' instead of a partial UPDATE.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Create the delete statement from the structure passed in.
    ''' </summary>
    ''' <param name="typStockMovementBatchDetail">cls_StockMovementBatchDetail - Structure that 
    ''' is to be deleted from the database </param>
    ''' <param name="typConnection">clsConnection - Connection vars required to access 
    ''' information</param>
    ''' <returns>String that is used to delete the record in the database</returns>
    ''' <remarks>
    ''' <para>Date Originally Created: 26/04/2016</para>
    ''' <para>Date Last Modified: 26/04/2016</para>
    ''' </remarks>
    Public Shared Function GetSQL_Delete_StockMovementBatchDetail( _
     ByVal typStockMovementBatchDetail As cls_StockMovementBatchDetail, _
     ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            ' Only ID is read from the object, so the other fields do not matter here. The DELETE
            ' form without FROM is valid T-SQL.
            strSQL = " DELETE [StockMovementBatchDetail] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typStockMovementBatchDetail.ID


        Catch excError As Exception
            ' On failure the returned text logs the error instead of deleting anything.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Create the select statement for the table
    ''' </summary>
    ''' <param name="typConnection">clsConnection - Connection vars required to access 
    ''' information</param>
    ''' <param name="sCondition">Optional - sql statement after the join and before an order by 
    ''' statement</param>
    ''' <returns>String that is used to select records from the database</returns>
    ''' <remarks>
    ''' <para>Date Originally Created: 26/04/2016</para>
    ''' <para>Date Last Modified: 26/04/2016</para>
    ''' </remarks>
    Public Shared Function GetSQL_StockMovementBatchDetail(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try

            ' The first nineteen columns mirror the table one to one.
            ' Populate_StockMovementBatchDetail reads them by name, along with UOMID,
            ' FromBinLocationID and LastReceiptDate from further down.
            strSQL = " SELECT "
            strSQL &= "  [StockMovementBatchDetail].[ID] "
            strSQL &= ", [StockMovementBatchDetail].[StockMovementLineID] "
            strSQL &= ", [StockMovementBatchDetail].[StockMovementID] "
            strSQL &= ", [StockMovementBatchDetail].[ProductID] "
            strSQL &= ", [StockMovementBatchDetail].[SerialBatch] "
            strSQL &= ", [StockMovementBatchDetail].[GradeID] "
            strSQL &= ", [StockMovementBatchDetail].[MfgDate] "
            strSQL &= ", [StockMovementBatchDetail].[UseByDate] "
            strSQL &= ", [StockMovementBatchDetail].[TransferQty] "
            strSQL &= ", [StockMovementBatchDetail].[SOHQuantity] "
            strSQL &= ", [StockMovementBatchDetail].[FromProdWHBatchBinID] "
            strSQL &= ", [StockMovementBatchDetail].[ToBinLocationID] "
            strSQL &= ", [StockMovementBatchDetail].[NewGradeID] "
            strSQL &= ", [StockMovementBatchDetail].[FromSOHQtyPicked] "
            strSQL &= ", [StockMovementBatchDetail].[ToSOHQtyPutAway] "
            strSQL &= ", [StockMovementBatchDetail].[SOHQtyReserved] "
            strSQL &= ", [StockMovementBatchDetail].[RegradeReasonID] "
            strSQL &= ", [StockMovementBatchDetail].[ManualReason] "
            strSQL &= ", [StockMovementBatchDetail].[ToProductID] "

            ' Each GetSQL_MLField call yields one aliased column from a Param or bin table and its
            ' _ML counterpart. The table aliases passed here must match the join aliases below:
            ' P_Grade, P_NewGrade, FromBinLocation, ToBinLocation and P_Reason.
            strSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Grade", "P_Grade_ML", "GradeCode")
            strSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_Grade", "P_Grade_ML", "GradeDesc")

            strSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_NewGrade", "P_NewGrade_ML", "NewGradeCode")

            ' FromAvailQty is stock on hand less reserved in the source batch-bin; SOHQty 50 and
            ' ReservedQty 12 give 38. It is NULL when no WMS_ProdWHBatchBin row matches, because
            ' that join is a LEFT JOIN. GetStockMovementBatches later rewrites it per row.
            strSQL &= ", ([WMS_ProdWHBatchBin].[SOHQty]) - ([WMS_ProdWHBatchBin].[ReservedQty]) AS [FromAvailQty] "
            strSQL &= ", [StockMovementLine].[UOMID] as [UOMID] "
            ' SOHQuantity and FromProdWHBatchBinID are also returned under Orig aliases. These
            ' second columns keep the stored values even after the first ones are edited in the
            ' dataset.
            strSQL &= ", [StockMovementBatchDetail].[SOHQuantity] AS [OrigSOHQuantity] "
            strSQL &= ", [FromBinLocation].[ID] AS [FromBinLocationID] "
            strSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "FromBinLocation", "FromBinLocation_ML", "FromBinLocationCode")
            strSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ToBinLocation", "ToBinLocation_ML", "ToBinLocationCode")
            strSQL &= ", [StockMovementBatchDetail].[FromProdWHBatchBinID] AS [OrigFromProdWHBatchBinID] "
            strSQL &= ", [FromBinLocation].[Aisle] "
            strSQL &= ", [FromBinLocation].[Bay] "
            strSQL &= ", [FromBinLocation].[Height] "
            strSQL &= ", [WMS_ProdWHBatchBin].[LastReceiptDate] "

            strSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Reason", "P_Reason_ML", "RegradeReasonCode")
            ' When the reason's Flagfield1 is 1, the free-text ManualReason stands in for the
            ' description. Otherwise the description in the current language is used, falling back
            ' to the base Param description when no _ML row exists. ManualReasonFlag exposes the
            ' same flag to the caller.
            strSQL &= ", CASE WHEN P_Reason.Flagfield1 = 1 THEN "
            strSQL &= "      [StockMovementBatchDetail].[ManualReason] "
            strSQL &= "  ELSE "
            strSQL &= "      ISNULL(P_Reason_ML.Description, P_Reason.Description)"
            strSQL &= "  END AS RegradeReasonDesc "
            strSQL &= ", P_Reason.Flagfield1 AS ManualReasonFlag "

            ' Every join is a LEFT JOIN, so a detail row is kept even when its line, grade,
            ' reason, batch-bin or bin is missing; the columns from the missing table come back
            ' NULL.
            strSQL &= " FROM [StockMovementBatchDetail] "
            strSQL &= " LEFT JOIN [StockMovementLine] ON [StockMovementLine].[ID] = [StockMovementBatchDetail].[StockMovementLineID]"
            'Join Grade Table
            strSQL &= " LEFT JOIN Param AS [P_Grade] ON [P_Grade].[ID] = [StockMovementBatchDetail].[GradeID] "
            strSQL &= " LEFT JOIN Param_ML AS [P_Grade_ML] ON ([P_Grade_ML].[ParamID] = [P_Grade].[ID] "
            ' The language test sits in the ON clause rather than a WHERE, so a missing
            ' translation leaves the _ML columns NULL instead of dropping the row.
            strSQL &= " AND [P_Grade_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"

            'Join New Grade Table
            strSQL &= " LEFT JOIN Param AS [P_NewGrade] ON [P_NewGrade].[ID] = [StockMovementBatchDetail].[NewGradeID] "
            strSQL &= " LEFT JOIN Param_ML AS [P_NewGrade_ML] ON ([P_NewGrade_ML].[ParamID] = [P_NewGrade].[ID] "
            strSQL &= " AND [P_NewGrade_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"

            'Join Reason Table
            strSQL &= " LEFT JOIN Param AS [P_Reason] ON [P_Reason].[ID] = [StockMovementBatchDetail].[RegradeReasonID] "
            strSQL &= " LEFT JOIN Param_ML AS [P_Reason_ML] ON ([P_Reason_ML].[ParamID] = [P_Reason].[ID] "
            strSQL &= " AND [P_Reason_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"

            'Join Batch/Bin Stock Table
            strSQL &= " LEFT JOIN [WMS_ProdWHBatchBin] ON [WMS_ProdWHBatchBin].[ID] = [StockMovementBatchDetail].[FromProdWHBatchBinID] "
            ' The source bin is reached through the batch-bin row, while the target bin comes
            ' straight from ToBinLocationID on the detail.
            strSQL &= " LEFT JOIN [WMS_BinLocation] AS [FromBinLocation] ON [FromBinLocation].[ID] = [WMS_ProdWHBatchBin].[BinLocationID] "
            strSQL &= " LEFT JOIN [WMS_BinLocation_ML] AS [FromBinLocation_ML] ON [FromBinLocation_ML].[WMS_BinLocationID] = [FromBinLocation].[ID] "
            strSQL &= " AND [FromBinLocation_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

            strSQL &= " LEFT JOIN [WMS_BinLocation] AS [ToBinLocation] ON [ToBinLocation].[ID] = [StockMovementBatchDetail].[ToBinLocationID] "
            strSQL &= " LEFT JOIN [WMS_BinLocation_ML] AS [ToBinLocation_ML] ON [ToBinLocation_ML].[WMS_BinLocationID] = [ToBinLocation].[ID] "
            strSQL &= " AND [ToBinLocation_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

            ' sCondition is appended verbatim after the last join, so it must bring its own
            ' keyword, such as the "WHERE ..." that GetStockMovementBatches passes, and may add an
            ' ORDER BY. With the default empty string, every row is returned.
            strSQL &= sCondition

        Catch excError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Create the statements that release the committed and reserved quantities held 
    ''' by the batches of a stock movement and delete its batch details
    ''' </summary>
    ''' <param name="lWarehouseID">Long - Warehouse the batches were committed in</param>
    ''' <param name="lStockMovementID">Long - Mandatory parameter used to get from 
    ''' Batches that were part of the StockMovement with value StockMovementID
    ''' </param>
    ''' <param name="typConnection">clsConnection - Connection vars required to access 
    ''' information</param>
    ''' <returns>String that is used to roll back the records in the database</returns>
    ''' <remarks>
    ''' <para>Date Originally Created: 27/04/2016</para>
    ''' <para>Date Last Modified: 27/04/2016</para>
    ''' </remarks>
    Public Shared Function GetSQL_RollbackStockMovementBatchDetail(ByVal lWarehouseID As Long, ByVal lStockMovementID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            ' Builds one batch of three statements that must run in this order: lower CommittedQty
            ' on each warehouse batch, lower ReservedQty on each source batch-bin, then delete the
            ' movement's batch details. Both updates read those details, so the delete has to come
            ' last.
            strSQL &= "  UPDATE "
            strSQL &= " [WMS_ProdWHBatch] " & vbNewLine
            strSQL &= " SET " & vbNewLine
            strSQL &= " [CommittedQty] = [CommittedQty] - [StockMovementBatchDetail].[SOHQuantity] " & vbNewLine
            strSQL &= " FROM " & vbNewLine
            strSQL &= "  ( " & vbNewLine
            strSQL &= "       [WMS_ProdWHBatch] " & vbNewLine
            strSQL &= "   	INNER JOIN " & vbNewLine
            strSQL &= "        ( SELECT " & vbNewLine
            ' Details are summed per product, batch, grade and dates before the join, so each
            ' WMS_ProdWHBatch row meets one derived row and drops by the total. Two details of 4
            ' and 6 on the same batch cut CommittedQty by 10. ProductID here comes from the
            ' StockMovementLine, not from the detail row.
            strSQL &= "            Sum([StockMovementBatchDetail].[SOHQuantity]) as SOHQuantity " & vbNewLine
            strSQL &= "            , [StockMovementBatchDetail].[SerialBatch] "
            strSQL &= "            , [StockMovementBatchDetail].[GradeID] "
            strSQL &= "            , [StockMovementLine].[ProductID] "
            strSQL &= "            , [StockMovementBatchDetail].[UseByDate] "
            strSQL &= "            , [StockMovementBatchDetail].[MfgDate] "
            strSQL &= "          FROM " & vbNewLine
            strSQL &= "             [StockMovementBatchDetail] " & vbNewLine
            strSQL &= "          INNER JOIN StockMovementLine ON StockMovementLine.ID = StockMovementBatchDetail.StockMovementLineID " & vbNewLine
            strSQL &= " 		   WHERE [StockMovementBatchDetail].[StockMovementID] = " & lStockMovementID & vbNewLine
            strSQL &= " 		   GROUP BY [StockMovementLine].[ProductID], [SerialBatch], GradeID, UseByDate, MfgDate " & vbNewLine
            ' The derived table reuses the name StockMovementBatchDetail, so the SET expression
            ' above reads the summed SOHQuantity from it rather than from the base table.
            strSQL &= " 	     ) AS [StockMovementBatchDetail] " & vbNewLine
            strSQL &= "  	    ON " & vbNewLine
            strSQL &= "  	    ( " & vbNewLine
            strSQL &= "  		   [WMS_ProdWHBatch].[Serial_Batch] = [StockMovementBatchDetail].[SerialBatch]"
            strSQL &= "       AND [WMS_ProdWHBatch].[GradeID] = [StockMovementBatchDetail].[GradeID] "
            strSQL &= "       AND [WMS_ProdWHBatch].[ProductID] = [StockMovementBatchDetail].[ProductID] "
            ' Dates match when equal or when both are NULL. NULL = NULL is not true in SQL, so
            ' without the IS NULL branch, batches lacking a use-by or manufacture date would never
            ' match.
            strSQL &= "       AND ([WMS_ProdWHBatch].[UseByDate] = [StockMovementBatchDetail].[UseByDate] "
            strSQL &= "       OR ([WMS_ProdWHBatch].[UseByDate] IS NULL AND [StockMovementBatchDetail].[UseByDate] IS NULL))"
            strSQL &= "       AND ([WMS_ProdWHBatch].[MfgDate] = [StockMovementBatchDetail].[MfgDate] "
            strSQL &= "       OR ([WMS_ProdWHBatch].[MfgDate] IS NULL AND [StockMovementBatchDetail].[MfgDate] IS NULL))"
            ' Only batches in lWarehouseID are touched. The bin update below needs no warehouse
            ' test because it joins on the batch-bin ID itself.
            strSQL &= "       AND [WMS_ProdWHBatch].[WarehouseID] = " & lWarehouseID
            strSQL &= "       ) " & vbNewLine
            strSQL &= "  ) " & vbNewLine


            strSQL &= "  UPDATE "
            strSQL &= " [WMS_ProdWHBatchBin] " & vbNewLine
            strSQL &= " SET " & vbNewLine
            strSQL &= " [ReservedQty] = [ReservedQty] - [StockMovementBatchDetail].[SOHQuantity] " & vbNewLine
            strSQL &= " FROM " & vbNewLine
            strSQL &= "  ( " & vbNewLine
            strSQL &= "       [WMS_ProdWHBatchBin] " & vbNewLine
            strSQL &= "   	INNER JOIN " & vbNewLine
            strSQL &= "        ( SELECT " & vbNewLine
            ' Summing per FromProdWHBatchBinID works the same way: details of 5 and 3 drawn from
            ' one batch-bin lower its ReservedQty by 8.
            strSQL &= "            Sum([StockMovementBatchDetail].[SOHQuantity]) as SOHQuantity, " & vbNewLine
            strSQL &= "            [StockMovementBatchDetail].[FromProdWHBatchBinID] "
            strSQL &= "          FROM " & vbNewLine
            strSQL &= "             [StockMovementBatchDetail] " & vbNewLine
            strSQL &= " 		   WHERE [StockMovementBatchDetail].[StockMovementID] = " & lStockMovementID & vbNewLine
            strSQL &= " 		   GROUP BY [FromProdWHBatchBinID] " & vbNewLine
            strSQL &= " 	     ) AS [StockMovementBatchDetail] " & vbNewLine
            strSQL &= "  	    ON " & vbNewLine
            strSQL &= "  	    ( " & vbNewLine
            strSQL &= "  		   [WMS_ProdWHBatchBin].[ID] = [StockMovementBatchDetail].[FromProdWHBatchBinID]"
            strSQL &= "       ) " & vbNewLine
            strSQL &= "  ) " & vbNewLine

            ' The statements are separated only by whitespace, which T-SQL accepts within one
            ' batch. The delete removes every detail of the movement, whether or not it matched a
            ' batch above.
            strSQL &= " DELETE FROM StockMovementBatchDetail WHERE StockMovementID = " & lStockMovementID

        Catch excError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

#End Region

#Region "Get Functions"

    ''' <summary>
    ''' Returns a dataset containing all stock movement batches (even if zero repacked) on succesfull 
    ''' read and a check that the dataset is not empty
    ''' Populated with the fields necessary for the specified parameters
    ''' </summary>
    ''' <param name="typStockMovement">The StockMovement Structure used to Get
    ''' StockMovementBatches</param>
    ''' <param name="typConnection">The Connection Structure</param>
    ''' <returns>Dataset containing all relevant StockMovementBatches</returns>
    ''' <remarks>
    ''' <para>Date Created: April 2016</para></remarks>
    Public Shared Function GetStockMovementBatches(ByVal typStockMovement As cls_StockMovement, _
                                                   ByVal typConnection As clsConnectionVars) As DataSet

        Dim strSQL As String = ""
        Dim dstStockMovementBatches As DataSet
        Dim dstResult As TrueFalseErrorType
        Dim intRow As Integer
        Dim dtvFromLines As DataView
        Dim lTempOrderLineID As Long
        Dim lTempBinID As Long
        Dim dcTempQty As Decimal
        Dim decDivision As Decimal
        Dim dtvLines As DataView

        Try

            strSQL = ""

            ' The movement ID is concatenated into the condition that
            ' GetSQL_StockMovementBatchDetail appends after its joins.
            strSQL = GetSQL_StockMovementBatchDetail(typConnection, "WHERE StockMovementBatchDetail.StockMovementID = " & typStockMovement.ID)

            dstStockMovementBatches = typConnection.dbcConnector.GetDataSet(strSQL)
            ' DatasetIsEmpty yields True, False or Error, and only Error is reported. An empty
            ' result still goes through the defaults step and the loops, which then do nothing.
            dstResult = typConnection.dbcConnector.DatasetIsEmpty(dstStockMovementBatches)

            If dstResult = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else

                gcmlFunction.SetDefault(dstStockMovementBatches)
                gcmlFunction.MakeDefault(dstStockMovementBatches)

                ' Two views cover the same table. dtvFromLines, sorted by batch-bin, walks the
                ' rows so all rows of a batch-bin are consecutive. dtvLines, sorted by UOMID and
                ' filtered per batch-bin, visits that batch-bin's rows grouped by unit.
                dtvLines = New DataView(dstStockMovementBatches.Tables(0))
                dtvLines.Sort = "UOMID"

                dtvFromLines = New DataView(dstStockMovementBatches.Tables(0))
                dtvFromLines.Sort = "FromProdWHBatchBinID"

                For intRow = 0 To dtvFromLines.Count - 1

                    With dtvFromLines(intRow)

                        ' lTempBinID starts at 0 and holds the last batch-bin handled, so only the
                        ' first row of each batch-bin does the work and the rest are passed over.
                        ' A row whose batch-bin reads as 0, as a NULL does through Val of an empty
                        ' string, matches the starting value and is passed over too.
                        If Val(.Item("FromProdWHBatchBinID").ToString) = lTempBinID Then
                            'Do Nothing
                        Else
                            lTempBinID = .Item("FromProdWHBatchBinID")
                            ' FromAvailQty is read from this first row before any row of the
                            ' batch-bin is overwritten below, so it is still the raw SOHQty less
                            ' ReservedQty from the query.
                            dcTempQty = .Item("FromAvailQty")

                            'Work out total allocated so far for this binlocation.
                            dtvLines.RowFilter = "FromProdWHBatchBinID = " & lTempBinID
                            Dim intsubRow As Integer
                            For intsubRow = 0 To dtvLines.Count - 1
                                dcTempQty += dtvLines(intsubRow).Item("SOHQuantity")
                            Next
                            ' lTempOrderLineID holds the last UOMID converted, not an order line.
                            ' Resetting it to 0 forces a conversion for the first row of each
                            ' batch-bin.
                            lTempOrderLineID = 0

                            'For Each sublines on this FromProdWHBatchBinID, sort out value for qty allocated based on qty available etc.
                            For intsubRow = 0 To dtvLines.Count - 1

                                If lTempOrderLineID <> dtvLines(intsubRow).Item("UOMID") Then

                                    lTempOrderLineID = dtvLines(intsubRow).Item("UOMID")

                                    ' The batch-bin total is converted with the row's UOMID by
                                    ' GetFromStockOnHandUOMQty. Because dtvLines is sorted by
                                    ' UOMID, rows sharing a unit reuse decDivision, and each row
                                    ' of the batch-bin gets the same total expressed in its own
                                    ' unit.
                                    decDivision = clsUnitOfMeasure.GetFromStockOnHandUOMQty(lTempOrderLineID, dcTempQty, typConnection)

                                End If
                                ' Writing FromAvailQty does not reorder or refilter either view,
                                ' since neither sorts or filters on that column.
                                dtvLines(intsubRow).Item("FromAvailQty") = decDivision
                            Next

                        End If
                    End With
                Next
            End If

            ' AcceptChanges marks the recalculated FromAvailQty values as unchanged, so the
            ' dataset does not report them as pending edits. This also runs on the Error path.
            dstStockMovementBatches.AcceptChanges()
            gcmlFunction.SetDefault(dstStockMovementBatches)

            Return dstStockMovementBatches

        Catch excError As Exception
            ' After an exception the function ends without reaching a Return, so the caller gets
            ' Nothing rather than a dataset.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Save Functions"

    ''' <summary>
    ''' Save a list of StockMovementBatches that are passed into the function.
    ''' Each of them is inserted into the database.
    ''' </summary>
    ''' <param name="typStockMovementBatches">List of cls_StockMovementBatchDetail - Structures 
    ''' that are to be saved</param>
    ''' <param name="typConnection">clsConnection - Connection vars required to access information
    ''' </param>
    ''' <returns>Boolean - used to determine whether the insert was successful</returns>
    ''' <remarks>
    ''' <para>Date Originally Created: 28/04/2016</para>
    ''' <para>Date last Modified: 28/04/2016</para>
    ''' </remarks>
    Public Shared Function SaveStockMovementBatches(ByVal typStockMovementBatches As List(Of cls_StockMovementBatchDetail), _
                                                    ByVal typConnection As clsConnectionVars) As Boolean


        Dim strSQL As String = ""
        Dim intLoop As Integer
        Dim blnResult As Boolean
        Dim dcTmpQty As Decimal
        Dim dcTmpSOHQty As Decimal

        Try


            strSQL = ""

            ' An empty list returns True at once, with nothing executed.
            If typStockMovementBatches.Count = 0 Then
                Return True
            End If

            For intLoop = 0 To typStockMovementBatches.Count - 1

                With typStockMovementBatches(intLoop)

                    ' SOHQuantity is recalculated from TransferQty through the row's _UOMID before
                    ' the insert, overwriting any value the caller set. The object in the list is
                    ' changed in place.
                    dcTmpQty = .TransferQty
                    dcTmpSOHQty = clsUnitOfMeasure.GetStockOnHandUOMQty(._UOMID, dcTmpQty, typConnection)
                    .SOHQuantity = dcTmpSOHQty

                End With


                strSQL = GetSQL_Insert_StockMovementBatchDetail(typStockMovementBatches(intLoop), typConnection)
                ' Each row is executed on its own. The loop stops at the first failure, so later
                ' rows are not inserted, and earlier rows keep the IDs already set on them.
                blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)

                If Not blnResult Then
                    Return False
                Else

                    'Get the new primary key of the new batch detail
                    typStockMovementBatches(intLoop).ID = typConnection.dbcConnector.Identity

                End If

            Next

        Catch excError As Exception
            ' After an exception, False is returned.
            blnResult = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        ' After a full loop, blnResult holds the last insert's True.
        Return blnResult

    End Function

    ''' <summary>
    ''' Saves one batch detail: inserts when ID is 0 and updates otherwise, creating its stock
    ''' movement line if needed. It re-totals that line and shifts the reservation on the source
    ''' product, batch and batch-bin by the change in SOHQuantity. When put-away has begun or
    ''' lStatusID is the transferred status, it releases the reservation and writes stock
    ''' transactions. With bWithinTxn False it opens, commits or rolls back its own transaction;
    ''' with True, the caller must do so.
    ''' </summary>
    Public Shared Function UpdateAddStockMovementBatchDetail(ByVal typStockMovementBatchDetail As cls_StockMovementBatchDetail,
                                               ByVal typConnection As clsConnectionVars, ByVal bWithinTxn As Boolean,
                                               ByVal lStatusID As Long) As Boolean

        Dim strSQL As String
        Dim blnResult As Boolean
        Dim dcTransferDiff As Decimal = 0
        Dim dcOldReservedQty As Decimal = 0
        Dim lNewProductWHID As Long
        Dim lStockMovementLineID As Long = 0
        Dim strSQLResult As String = ""
        Dim dstOldResults As DataSet
        Dim lNewProductWHBatchID As Long = 0
        Dim typStockMovement As New cls_StockMovement
        Dim typStockMovementLine As New cls_StockMovementLine
        Dim lStockMovementTransferStatus As Long

        Try

            ' The ID of the Transferred status is taken from its NumField1, so it can be compared
            ' with lStatusID further down.
            lStockMovementTransferStatus = clsParamVar.GetID(typConnection, "STOCK_MOVEMENT_STATUS", StockMovementStatus.Transferred, ReturnTypes.NumField1)

            If typStockMovementBatchDetail.ID > 0 Then
                ' For an existing detail, the stored SOHQtyReserved is read before anything is
                ' written, because the reservation change below is worked out against it. A new
                ' detail starts from 0.
                strSQLResult = "SELECT SOHQtyReserved, ToSOHQtyPutAway  FROM StockMovementBatchDetail Where ID = " & typStockMovementBatchDetail.ID
                dstOldResults = typConnection.dbcConnector.GetDataSet(strSQLResult)
                If typConnection.dbcConnector.DatasetIsEmpty(dstOldResults) = TrueFalseErrorType.False Then

                    dcOldReservedQty = dstOldResults.Tables(0).Rows(0).Item("SOHQtyReserved")

                    Dim dcPut As Decimal = dstOldResults.Tables(0).Rows(0).Item("ToSOHQtyPutAway")

                End If
            End If
            ' The movement header supplies the source warehouse and principal used by the
            ' reservation and transfer steps.
            typStockMovement = clsStockMovement.GetStockMovement(typStockMovementBatchDetail.StockMovementID, typConnection)
            If typStockMovementBatchDetail.StockMovementLineID <= 0 Then
                ' Without a line ID, an existing line of the same movement, product, UOM and
                ' target product is looked up. When that yields 0, a line is created below.
                typStockMovementLine = clsStockMovementLine.GetStockMovementLine("WHERE StockMovementID = " & typStockMovementBatchDetail.StockMovementID & " AND ProductID = " & typStockMovementBatchDetail.ProductID & " AND UOMID = " & typStockMovementBatchDetail._UOMID & " AND ToProductID = " & typStockMovementBatchDetail.ToProductID, typConnection)
                typStockMovementBatchDetail.StockMovementLineID = typStockMovementLine.ID
            End If
            ' The lookups above run outside the transaction; from here on, each statement runs
            ' inside it.
            If bWithinTxn = False Then
                typConnection.dbcConnector.BeginTransaction()
            End If
            If typStockMovementBatchDetail.StockMovementLineID = 0 Then
                typStockMovementLine.ID = 0
                typStockMovementLine.ProductID = typStockMovementBatchDetail.ProductID
                typStockMovementLine.SOHQuantity = 0
                typStockMovementLine.StockMovementID = typStockMovement.ID
                typStockMovementLine.TransferQty = 0
                typStockMovementLine.UOMID = typStockMovementBatchDetail._UOMID
                typStockMovementLine.ToProductID = typStockMovementBatchDetail.ToProductID
                typStockMovementLine.ProductCost = typStockMovementBatchDetail._ProductCost

                ' The new line starts with zero quantities; the re-total further down fills them
                ' from the batch details.
                blnResult = clsStockMovementLine.InsertStockMovementLine(typStockMovementLine, typConnection, True)
                If Not blnResult Then
                    If bWithinTxn = False Then
                        typConnection.dbcConnector.RollbackTransaction()
                    End If
                    Return False
                End If
                ' Identity is read straight after the insert so that it belongs to the new line,
                ' and the detail is linked to it.
                typStockMovementLine.ID = typConnection.dbcConnector.Identity
                typStockMovementBatchDetail.StockMovementLineID = typStockMovementLine.ID
            End If
            typStockMovementLine = clsStockMovementLine.GetStockMovementLine(typStockMovementBatchDetail.StockMovementLineID, typConnection)

            ' An ID of 0 marks a detail that has not been saved yet.
            If typStockMovementBatchDetail.ID = 0 Then
                strSQL = GetSQL_Insert_StockMovementBatchDetail(typStockMovementBatchDetail, typConnection)
                blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                ' The new key is stored on the object so the reservation update and TransferStock
                ' below refer to this row.
                typStockMovementBatchDetail.ID = typConnection.dbcConnector.Identity
            Else
                strSQL = GetSQL_Update_StockMovementBatchDetail(typStockMovementBatchDetail, typConnection)
                blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If
            ' The line's quantities are rebuilt as sums over all its batch details rather than
            ' adjusted by a difference, so earlier details on the line count too. ProductCost is
            ' taken from this detail.
            If blnResult = True And typStockMovementBatchDetail.StockMovementLineID > 0 Then
                lStockMovementLineID = typStockMovementBatchDetail.StockMovementLineID
                strSQL = " UPDATE StockMovementLine "
                strSQL &= " SET SOHQuantity = (SELECT SUM(SOHQuantity) FROM StockMovementBatchDetail "
                strSQL &= " WHERE StockMovementLineID = " & lStockMovementLineID & ")"
                strSQL &= ", TransferQty = (SELECT SUM(TransferQty) FROM StockMovementBatchDetail "
                strSQL &= " WHERE StockMovementLineID = " & lStockMovementLineID & ")"
                strSQL &= ", ProductCost = " & typStockMovementBatchDetail._ProductCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= " WHERE ID = " & lStockMovementLineID
                blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If
            ' The reservation change is the new SOHQuantity less the stored reservation: 15 - 10 =
            ' 5 reserves five more. Once put-away has begun or the status is transferred, the
            ' whole stored reservation is released instead, so 10 becomes -10.
            dcTransferDiff = typStockMovementBatchDetail.SOHQuantity - dcOldReservedQty
            If typStockMovementBatchDetail.ToSOHQtyPutAway > 0 Or lStatusID = lStockMovementTransferStatus Then
                dcTransferDiff = dcOldReservedQty * -1
            End If
            ' A zero difference skips the three adjustments, and the SOHQtyReserved already on the
            ' object is written unchanged below.
            If dcTransferDiff <> 0 Then
                With typStockMovementBatchDetail
                    lNewProductWHID = clsStockMovement.GetProdWHID(.ProductID, typStockMovement.FromWarehouseID, typStockMovement.PrincipalID, typConnection)
                    ' The same difference is applied at three levels: product in the source
                    ' warehouse, batch, and the source batch-bin. AndAlso stops further statements
                    ' from executing once one has failed.
                    strSQL = clsProductWarehouse.GetSQL_IncreaseAmounts(dcTransferDiff, 0, lNewProductWHID, typConnection)
                    blnResult = blnResult AndAlso typConnection.dbcConnector.ExecTransaction(strSQL)

                    lNewProductWHBatchID = clsProductWarehouseBatch.GetWMS_ProdWHBatchID(typStockMovement.PrincipalID, .ProductID, typStockMovement.FromWarehouseID,
                                                           .SerialBatch, .GradeID, .UseByDate, .MfgDate, typConnection)
                    ' The batch is found by principal, product, source warehouse, batch, grade and
                    ' dates. When none matches, only the product and batch-bin levels change.
                    If lNewProductWHBatchID > 0 Then
                        strSQL = clsProductWarehouseBatch.GetSQL_IncreaseAmounts(dcTransferDiff, 0, lNewProductWHBatchID, typConnection)
                        blnResult = blnResult AndAlso typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If
                    strSQL = clsProductWarehouseBatchBin.GetSQL_IncreaseAmounts(dcTransferDiff, 0, .FromProdWHBatchBinID, typConnection)
                    blnResult = blnResult AndAlso typConnection.dbcConnector.ExecTransaction(strSQL)
                    ' SOHQtyReserved ends as the old value plus the difference: the new
                    ' SOHQuantity in the normal case, and 0 when the reservation is released.
                    .SOHQtyReserved = dcOldReservedQty + dcTransferDiff
                End With
            End If
            If blnResult = True Then
                ' Reservation and put-away figures are written in a separate update after the main
                ' insert or update, so they carry the adjustment just made.
                strSQL = "Update StockMovementBatchDetail SET SOHQtyReserved = " & typStockMovementBatchDetail.SOHQtyReserved.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= " , ToSOHQtyPutAway = " & typStockMovementBatchDetail.ToSOHQtyPutAway.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= " WHERE ID = " & typStockMovementBatchDetail.ID
                blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If
            ' TransferStock runs under the same condition that released the reservation, so the
            ' release and the stock move happen in the same transaction.
            If blnResult = True AndAlso (typStockMovementBatchDetail.ToSOHQtyPutAway > 0 Or lStatusID = lStockMovementTransferStatus) Then
                blnResult = TransferStock(typStockMovementBatchDetail, typStockMovement, typConnection)
            End If
            ' The commit happens only when every step succeeded. Any failure rolls back, and the
            ' connector's stored exception, if there is one, is reported.
            If bWithinTxn = False Then
                If blnResult Then
                    blnResult = typConnection.dbcConnector.CommitTransaction
                End If

                If Not blnResult Then
                    typConnection.dbcConnector.RollbackTransaction()

                    If typConnection.dbcConnector.GetErrorException Is Nothing = False Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If

                End If
            End If

        Catch excError As Exception
            ' After an exception, only a transaction this function opened is rolled back; one
            ' owned by the caller is left for the caller to handle.
            blnResult = False
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return blnResult

    End Function

    ' Called from UpdateAddStockMovementBatchDetail
    Private Shared Function TransferStock(ByVal typStockMovementBatchDetail As cls_StockMovementBatchDetail,
                                          ByVal typstockmovement As cls_StockMovement,
                                          ByVal typConnection As clsConnectionVars) As Boolean

        ' Writes the stock transactions for whatever part of ToSOHQtyPutAway this detail has not
        ' moved yet, then applies them to bin stock levels.
        Dim lTransactionType As StockTransType
        Dim blnResult As Boolean = False
        Dim typStockTransactions As List(Of cls_WMS_StockTransaction)
        Dim typSingleStockTransaction As cls_WMS_StockTransaction
        Dim dcTransferredQty As Decimal = 0
        Dim dcStockToTransfer As Decimal
        Dim lBinLocationID As Long = 0
        Dim strSQL As String = ""
        Dim dstBinLocationID As DataSet = New DataSet
        Dim blnNegativeAllowed As Boolean

        Try
            typStockTransactions = New List(Of cls_WMS_StockTransaction)

            lTransactionType = StockTransType.STOCKMOVEMENT

            ' Movement type 3 records a kit assembly instead of a stock movement, and for that
            ' type only the outgoing transaction is written.
            If typstockmovement.StockMovementType = 3 Then
                lTransactionType = StockTransType.KITASSEMBLY
            End If
            ' The source bin location comes from the batch-bin row. If that row is missing,
            ' lBinLocationID stays 0 and the transactions are written against bin 0.
            strSQL = "SELECT BinLocationID from WMS_ProdWHBatchBin Where ID = " & typStockMovementBatchDetail.FromProdWHBatchBinID
            dstBinLocationID = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstBinLocationID)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Exit Select
                Case TrueFalseErrorType.False
                    lBinLocationID = dstBinLocationID.Tables(0).Rows(0).Item("BinLocationID")
            End Select

            ' Earlier outgoing transactions for this movement, product, detail and source bin
            ' carry a negative Qty, so their sum is negated to give the amount already moved: -8
            ' becomes 8.
            dcTransferredQty = TransferStockGetTotal(lTransactionType, typstockmovement.ID, typStockMovementBatchDetail.ProductID, typStockMovementBatchDetail.ID, lBinLocationID, typConnection) * -1

            ' Only the gap is transferred: put-away 12 with 8 moved gives 4, and lowering put-away
            ' to 5 gives -3, which writes the reverse pair. When nothing changed, True is returned
            ' with no transaction.
            dcStockToTransfer = typStockMovementBatchDetail.ToSOHQtyPutAway - dcTransferredQty

            If dcStockToTransfer = 0 Then
                Return True
            End If

            With typStockMovementBatchDetail

                typSingleStockTransaction = New cls_WMS_StockTransaction
                typSingleStockTransaction.TransactionDate = Now()
                typSingleStockTransaction.TransactionType = lTransactionType
                typSingleStockTransaction.ReferenceID = typstockmovement.ID
                typSingleStockTransaction.ReferenceDetailLineID = typStockMovementBatchDetail.ID
                typSingleStockTransaction.UserID = typConnection.chlHandler.UserID
                typSingleStockTransaction.DocumentDate = typstockmovement.StockMovementDate

                typSingleStockTransaction.WarehouseID = typstockmovement.FromWarehouseID
                typSingleStockTransaction.PrincipalID = typstockmovement.PrincipalID
                typSingleStockTransaction.ProductID = .ProductID
                typSingleStockTransaction.BinLocationID = lBinLocationID
                typSingleStockTransaction.Serial_Batch = .SerialBatch
                typSingleStockTransaction.GradeID = .GradeID
                typSingleStockTransaction.ReasonID = .RegradeReasonID
                typSingleStockTransaction.ManualReason = .ManualReason
                typSingleStockTransaction._LastReceiptDate = ._LastReceiptDate

                If Not IsDBNull(.UseByDate) Then
                    typSingleStockTransaction.UseByDate = .UseByDate
                End If

                If Not IsDBNull(.MfgDate) Then
                    typSingleStockTransaction.MfgDate = .MfgDate
                End If

                ' The outgoing row takes stock off the source bin as a negative Qty, -4 in the
                ' example above, in the detail's unit.
                typSingleStockTransaction.Qty = dcStockToTransfer * -1
                typSingleStockTransaction.TransactionQty = typSingleStockTransaction.Qty
                typSingleStockTransaction.UOMID = ._UOMID
                typSingleStockTransaction._IsWIPLocation = False

                typStockTransactions.Add(typSingleStockTransaction)

                If lTransactionType <> StockTransType.KITASSEMBLY Then
                    ' The incoming row is a clone of the outgoing one with the target bin, new
                    ' grade, target warehouse and a positive quantity. Its product changes only
                    ' when ToProductID is set and differs from ProductID.
                    typSingleStockTransaction = typSingleStockTransaction.Clone(typConnection)

                    'Change Bin location
                    typSingleStockTransaction.BinLocationID = .ToBinLocationID
                    typSingleStockTransaction.Qty = dcStockToTransfer
                    typSingleStockTransaction.TransactionQty = typSingleStockTransaction.Qty
                    typSingleStockTransaction.GradeID = .NewGradeID

                    'Change WH and prod code in case
                    typSingleStockTransaction.WarehouseID = typstockmovement.ToWarehouseID

                    If .ToProductID > 0 _
                        And .ToProductID <> .ProductID Then
                        typSingleStockTransaction.ProductID = .ToProductID
                    End If


                    typSingleStockTransaction._IsWIPLocation = False
                    typStockTransactions.Add(typSingleStockTransaction)
                End If

            End With

            ' The ALLOW_NEGATIVE client preference is passed on to UpdateStockLevels.
            If clsClientPreferences.GetClientPrefYesNo("ALLOW_NEGATIVE", typConnection) = YesNoType.Yes Then
                blnNegativeAllowed = True
            End If

            If typStockTransactions.Count > 0 Then
                ' Stock levels are updated only after the transactions were inserted successfully.
                blnResult = clsStockTransaction.InsertStockTransactions(typStockTransactions, typConnection)

                If blnResult Then
                    blnResult = clsProductWarehouseBatchBin.UpdateStockLevels(typStockTransactions, typConnection, blnNegativeAllowed)
                End If
            Else
                blnResult = True
            End If

            Return blnResult

        Catch excError As Exception
            ' Errors are reported under a fixed name and return False. When
            ' UpdateAddStockMovementBatchDetail owns the transaction, it then rolls back.
            typConnection.chlHandler.Err_Handler("StockMovementTransferStock", excError, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sums the Qty of earlier stock transactions for one movement detail at one bin; TransferStock
    ''' uses the result to know how much has already moved.
    ''' </summary>
    Private Shared Function TransferStockGetTotal(ByVal lTransactionType As Long, ByVal lStockMovementID As Long, ByVal lProductID As Long, ByVal lStockMovementBatchDetailID As Long, ByVal lBinLocationID As Long, ByVal typConnection As clsConnectionVars) As Decimal

        Dim strSQL As String = ""
        Dim dstResults As DataSet
        Dim dcTmpResult As Decimal = 0

        Try
            ' The filter includes the bin, so only transactions recorded at the bin passed in are
            ' counted.
            strSQL = "SELECT SUM(Qty) From WMS_StockTransaction Where ReferenceID = " & lStockMovementID
            strSQL &= " AND TransactionType = " & lTransactionType
            strSQL &= " AND ProductID = " & lProductID
            strSQL &= " AND ReferenceDetailLineID = " & lStockMovementBatchDetailID
            strSQL &= " AND BinLocationID = " & lBinLocationID
            dstResults = typConnection.dbcConnector.GetDataSet(strSQL)

            ' SUM over no rows returns one row holding NULL, which leaves the result at 0. An
            ' Error result or an exception also gives 0.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstResults)
                Case TrueFalseErrorType.False
                    If IsDBNull(dstResults.Tables(0).Rows(0).Item(0)) = False Then
                        dcTmpResult = dstResults.Tables(0).Rows(0).Item(0)
                    End If

            End Select


        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return (dcTmpResult)

    End Function

#End Region

End Class
