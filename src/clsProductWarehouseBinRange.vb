' Maps rows of the WMS_ProdWHBinRange table to cls_WMS_ProdWHBinRange objects and builds the SQL
' text that reads, inserts, updates and deletes them. Reads go through GetSQL_WMS_ProdWHBinRange,
' whose derived-table query joins the replenish method and the from and to bin locations. The
' result then goes to Populate_WMS_ProdWHBinRange for a single row, or to PopulateBinRanges for a
' product warehouse's whole array. Writes either run one statement at once or, in
' SaveProductWarehouseRanges, join INSERT, UPDATE and DELETE text for every range on a
' cls_WMS_ProdWH into one batch for the caller. GetMyBinsRange picks the best-ranked range whose
' bounds contain a given bin. Errors go to the connection's handler, and the methods return a
' default object, False, Nothing or a sentinel string instead of rethrowing.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsProductWarehouseBinRange

#Region "Mapping"

    ''' <summary>
    ''' Builds one range object from row lRow of the first table. lRow must lie within that table's
    ''' rows, or the outer Catch reports the error. An empty dataset or an emptiness-check error
    ''' yields a new unpopulated object, so callers cannot tell "not found" from "failed" by the
    ''' return type alone.
    ''' </summary>
    Public Shared Function Populate_WMS_ProdWHBinRange(ByVal typConnection As clsConnectionVars, _
                                                       ByVal dtsDataset As DataSet, _
                                                       Optional ByVal lRow As Long = 0) As cls_WMS_ProdWHBinRange

        ' The function name is the return variable, so whatever has been assigned when the Try
        ' exits is returned. If a later field throws, the caller gets an object filled only up to
        ' that field.
        Populate_WMS_ProdWHBinRange = New cls_WMS_ProdWHBinRange

        Try

            Dim dbcConnector As iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As Handler = typConnection.chlHandler
            Dim terError As TrueFalseErrorType = dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case terError
                Case TrueFalseErrorType.Error
                    'The function had an error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    'The dataset is empty so there is no object to populate
                Case TrueFalseErrorType.False
                    Dim dtrDataRow As DataRow
                    dtrDataRow = dtsDataset.Tables(0).Rows(CInt(lRow))
                    With Populate_WMS_ProdWHBinRange
                        ' BaseTable fields
                        .ID = CLng(dtrDataRow.Item("ID"))

                        .ProductWarehouseID = CLng(dtrDataRow.Item("ProductWarehouseID"))

                        ' Ranking goes through ToString first, so a DBNull becomes "" and CInt("")
                        ' throws into the outer Catch. The other fields are left unset in that
                        ' case.
                        .Ranking = CInt(dtrDataRow.Item("Ranking").ToString)

                        .BinLocationFromID = CLng(dtrDataRow.Item("BinLocationFromID"))

                        .BinLocationToID = CLng(dtrDataRow.Item("BinLocationToID"))

                        ' The stock levels have their own Try blocks, so a NULL or non-numeric
                        ' value only leaves that field at its prior value. It does not abort the
                        ' mapping of ReplenishMethodID and IsDeleted.
                        Try
                            .MinStockLevel = CDec(dtrDataRow.Item("MinStockLevel"))
                        Catch ex As Exception

                        End Try

                        Try
                            .MaxStockLevel = CDec(dtrDataRow.Item("MaxStockLevel"))
                        Catch ex As Exception

                        End Try

                        .ReplenishMethodID = CLng(dtrDataRow.Item("ReplenishMethodID"))

                        ' The SELECT in GetSQL_WMS_ProdWHBinRange supplies IsDeleted as a constant
                        ' 0, not a stored column. The flag is what SaveProductWarehouseRanges
                        ' later checks to decide on a DELETE.
                        ._IsDeleted = dtrDataRow.Item("IsDeleted") = YesNoType.Yes

                    End With
            End Select

            Exit Function
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try
        Exit Function

    End Function

#End Region

#Region "Updating"

    ''' <summary>
    ''' Runs the UPDATE for one range immediately and returns True only when ExecSQL reports
    ''' success. If building the SQL threw, the string run is the LogCriticalError call, and its
    ''' result decides the return value.
    ''' </summary>
    Public Shared Function UpdateWMS_ProdWHBinRange(ByVal typWMS_ProdWHBinRange As cls_WMS_ProdWHBinRange, _
                                                    ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try

            Dim sSQL_To_Run As String = ""

            sSQL_To_Run = GetSQL_Update_WMS_ProdWHBinRange(typWMS_ProdWHBinRange, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL_To_Run) = True Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            Return bReturn
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try
        Return bReturn

    End Function

#End Region

#Region "Inserting"

    ''' <summary>
    ''' Inserts one range at once, passing an empty ID expression so the object's own
    ''' ProductWarehouseID is written as a literal. The new row's ID is not read back into the
    ''' object.
    ''' </summary>
    Public Shared Function InsertWMS_ProdWHBinRange(ByVal typWMS_ProdWHBinRange As cls_WMS_ProdWHBinRange, _
                                                    ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try

            Dim sSQL_To_Run As String = ""

            sSQL_To_Run = GetSQL_Insert_WMS_ProdWHBinRange(typWMS_ProdWHBinRange, typConnection, "")

            If typConnection.dbcConnector.ExecSQL(sSQL_To_Run) = True Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            Return bReturn
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try
        Return bReturn

    End Function

#End Region

#Region "SQL"

    ''' <summary>
    ''' Returns INSERT text without running it, so SaveProductWarehouseRanges can batch it. ID is
    ''' left out of the column list, so the object's ID is never written. On an exception the text
    ''' becomes a LogCriticalError call instead.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_ProdWHBinRange(ByVal typWMS_ProdWHBinRange As cls_WMS_ProdWHBinRange, _
                                                            ByVal typConnection As clsConnectionVars, _
                                                            Optional ByVal sProductWarehouseIDSQL As String = "") As String
        Dim sSQL As String = ""

        Try
            ' Please use this function to simply return a string that can be populated
            ' into a insert statement for this particular object
            With typWMS_ProdWHBinRange

                sSQL = " INSERT INTO [WMS_ProdWHBinRange] "
                sSQL += " ( "
                sSQL += "  [ProductWarehouseID] "
                sSQL += ", [Ranking] "
                sSQL += ", [BinLocationFromID] "
                sSQL += ", [BinLocationToID] "
                sSQL += ", [MinStockLevel] "
                sSQL += ", [MaxStockLevel] "
                sSQL += ", [ReplenishMethodID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' A non-empty sProductWarehouseIDSQL is spliced verbatim as the first value, so
                ' the caller can pass an SQL expression instead of a number. When it is empty, the
                ' object's ProductWarehouseID is used.
                If sProductWarehouseIDSQL.Length > 0 Then
                    sSQL += "  " & sProductWarehouseIDSQL
                Else
                    sSQL += "  " & .ProductWarehouseID
                End If
                sSQL += ", " & .Ranking
                sSQL += ", " & .BinLocationFromID
                sSQL += ", " & .BinLocationToID
                ' Invariant culture keeps the decimal point a dot. For example, 12.5 is written as
                ' "12.5"; under a comma-decimal culture it would be "12,5", which SQL would read
                ' as two values and so break the column count.
                sSQL += ", " & .MinStockLevel.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & .MaxStockLevel.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & .ReplenishMethodID
                sSQL += " ) "
            End With

            Return sSQL
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds UPDATE text keyed on ID that rewrites every mapped column, including
    ''' ProductWarehouseID. The leading space on each fragment lets several statements be joined in
    ''' a batch with no separator, as in ") UPDATE ...".
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_ProdWHBinRange(ByVal typWMS_ProdWHBinRange As cls_WMS_ProdWHBinRange, _
                                                            ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' Please use this function to simply return a string that can be populated
            ' into a update statement for this particular object
            With typWMS_ProdWHBinRange

                sSQL = " UPDATE [WMS_ProdWHBinRange] "
                sSQL += " SET "
                ' The comma for the next column sits at the end of this fragment, while later
                ' fragments put it at the start, so the SET list comes out as "ProductWarehouseID
                ' = 3,  [Ranking] = 1, [BinLocationFromID] = ...".
                sSQL += " [ProductWarehouseID] = " & .ProductWarehouseID & ", "
                sSQL += " [Ranking] = " & .Ranking
                sSQL += ", [BinLocationFromID] = " & .BinLocationFromID
                sSQL += ", [BinLocationToID] = " & .BinLocationToID
                sSQL += ", [MinStockLevel] = " & .MinStockLevel.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [MaxStockLevel] = " & .MaxStockLevel.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [ReplenishMethodID] = " & .ReplenishMethodID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With

            Return sSQL
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds DELETE text for the range's ID, such as " DELETE [WMS_ProdWHBinRange]  WHERE  [ID] =
    ''' 7", using T-SQL's optional FROM.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_ProdWHBinRange(ByVal typWMS_ProdWHBinRange As cls_WMS_ProdWHBinRange, _
                                                            ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            ' Please use this function to simply return a string that can be populated
            ' into a delete statement for this particular object
            sSQL = " DELETE [WMS_ProdWHBinRange] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typWMS_ProdWHBinRange.ID

            Return sSQL
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' The joined SELECT is wrapped in a derived table aliased WMS_ProdWHBinRange, so sCondition
    ''' can filter and sort on computed aliases such as BinLocationFromAisle or ReplenishMethod, and
    ''' on a plain [ID]. sCondition is appended as is, so it must begin with WHERE or ORDER BY; when
    ''' empty, every row is returned.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ProdWHBinRange(ByVal typConnection As clsConnectionVars, _
                                                     Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            Dim dbcConnector As iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As Handler = typConnection.chlHandler

            ' Select statement for the object based on the above table and fields
            sSQL = " SELECT * FROM ("
            sSQL += " SELECT "
            sSQL += " [WMS_ProdWHBinRange].[ID], "
            sSQL += " [ProductWarehouseID], "
            sSQL += " [Ranking], "
            sSQL += " [BinLocationFromID], "
            sSQL += " [BinLocationToID], "
            sSQL += " [MinStockLevel], "
            sSQL += " [MaxStockLevel], "
            sSQL += " [ReplenishMethodID], "
            sSQL += " PRM.Code as ReplenishMethod , "
            ' The multilingual code for each bin comes from the handler's generator, which is
            ' given the field name, the base table alias, the translation alias and the output
            ' column name. The from and to bins use separate aliases because the same tables are
            ' joined twice.
            sSQL += chlHandler.GenerateMLFieldStatement("Code", "FromBinLocation", "FromBinLocation_ML", "BinLocationFromCode")
            sSQL += " [FromBinLocation].[Aisle] AS [BinLocationFromAisle], "
            sSQL += " [FromBinLocation].[Bay] AS [BinLocationFromBay], "
            sSQL += " [FromBinLocation].[Height] AS [BinLocationFromHeight], "
            sSQL += chlHandler.GenerateMLFieldStatement("Code", "ToBinLocation", "ToBinLocation_ML", "BinLocationToCode")
            sSQL += " [ToBinLocation].[Aisle] AS [BinLocationToAisle], "
            sSQL += " [ToBinLocation].[Bay] AS [BinLocationToBay], "
            sSQL += " [ToBinLocation].[Height] AS [BinLocationToHeight], "
            sSQL += " 0 AS [IsDeleted] "
            sSQL += " FROM [WMS_ProdWHBinRange] "
            ' All joins are LEFT joins, so a range whose parameter or bin row is missing still
            ' appears, with NULLs in the joined columns.
            sSQL += " LEFT JOIN Param AS PRM ON PRM.ID = ReplenishMethodID "
            sSQL += " LEFT JOIN [WMS_BinLocation] AS [FromBinLocation] ON "
            sSQL += " FromBinLocation.ID = WMS_ProdWHBinRange.BinLocationFromID "
            sSQL += " LEFT JOIN [WMS_BinLocation_ML] AS [FromBinLocation_ML] ON "
            sSQL += " [FromBinLocation_ML].[WMS_BinLocationID] = [FromBinLocation].[ID] "
            ' The language filter sits in the join condition, not in a WHERE clause. A bin without
            ' a translation in the current language therefore keeps its row with a NULL code
            ' instead of dropping the range.
            sSQL += " AND [FromBinLocation_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            sSQL += " LEFT JOIN [WMS_BinLocation] AS [ToBinLocation] ON "
            sSQL += " ToBinLocation.ID = WMS_ProdWHBinRange.BinLocationToID "
            sSQL += " LEFT JOIN [WMS_BinLocation_ML] AS [ToBinLocation_ML] ON "
            sSQL += " [ToBinLocation_ML].[WMS_BinLocationID] = [ToBinLocation].[ID] "
            sSQL += " AND [ToBinLocation_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            sSQL += " ) as WMS_ProdWHBinRange "
            sSQL += sCondition
            'The above sCondition gives you the flexibility to call this function with different "Where" clauses

            Return sSQL
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Delegates to the (String, connection) overload with a WHERE on ID. Overload resolution
    ''' depends on argument order, since another overload takes (connection, Long).
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBinRange(ByVal lWMS_ProdWHBinRangeID As Long, _
                                                 ByVal typConnection As clsConnectionVars) As cls_WMS_ProdWHBinRange
        GetWMS_ProdWHBinRange = New cls_WMS_ProdWHBinRange

        Try
            GetWMS_ProdWHBinRange = GetWMS_ProdWHBinRange(" WHERE [ID] = " & lWMS_ProdWHBinRangeID, typConnection)

            Exit Function
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Loads one range by ID. The condition targets the derived table's [ID], which is the range's
    ''' own ID, because the inner select lists [WMS_ProdWHBinRange].[ID] without an alias.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBinRange(ByVal typConnection As clsConnectionVars, _
                                                 ByVal lWMS_ProdWHBinRangeID As Long) As cls_WMS_ProdWHBinRange
        GetWMS_ProdWHBinRange = New cls_WMS_ProdWHBinRange

        Try

            Dim dbcConnector As iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As Handler = typConnection.chlHandler
            Dim sSQL As String = ""
            Dim dtsGrid As DataSet
            Dim sCondition As String

            'Get based on ID
            sCondition = " WHERE [ID] = " & lWMS_ProdWHBinRangeID

            sSQL = GetSQL_WMS_ProdWHBinRange(typConnection, sCondition)

            dtsGrid = dbcConnector.GetDataSet(sSQL)

            ' Only row 0 is mapped. With no match, the caller gets a new unpopulated object.
            GetWMS_ProdWHBinRange = Populate_WMS_ProdWHBinRange(typConnection, dtsGrid, 0)

            Exit Function
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Same as the (String, connection) overload but with the arguments swapped. The search text
    ''' must be a full clause starting with WHERE or ORDER BY, and only the first resulting row is
    ''' returned.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBinRange(ByVal typConnection As clsConnectionVars, _
                                                 ByVal sSearch As String) As cls_WMS_ProdWHBinRange
        GetWMS_ProdWHBinRange = New cls_WMS_ProdWHBinRange

        Try

            Dim dbcConnector As iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As Handler = typConnection.chlHandler
            Dim sSQL As String = ""
            Dim dtsGrid As DataSet

            sSQL = GetSQL_WMS_ProdWHBinRange(typConnection, sSearch)

            dtsGrid = dbcConnector.GetDataSet(sSQL)

            GetWMS_ProdWHBinRange = Populate_WMS_ProdWHBinRange(typConnection, dtsGrid, 0)

            Exit Function
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Runs any caller-supplied clause against the joined query and maps only the first row, so a
    ''' clause matching several ranges returns whichever one the database lists first unless it
    ''' includes ORDER BY.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBinRange(ByVal sSearchClause As String, _
                                                 ByVal typConnection As clsConnectionVars) As cls_WMS_ProdWHBinRange
        GetWMS_ProdWHBinRange = New cls_WMS_ProdWHBinRange

        Try

            Dim dbcConnector As iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As Handler = typConnection.chlHandler
            Dim sSQL As String = ""
            Dim dtsGrid As DataSet

            sSQL = GetSQL_WMS_ProdWHBinRange(typConnection, sSearchClause)

            dtsGrid = dbcConnector.GetDataSet(sSQL)

            GetWMS_ProdWHBinRange = Populate_WMS_ProdWHBinRange(typConnection, dtsGrid, 0)

            Exit Function
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Exit Function

    End Function

#End Region

#Region "Bin Ranges"

    ''' <summary>
    ''' Replaces the product warehouse's BinRanges array with one object per dataset row, in dataset
    ''' order. It returns False without touching the array when the emptiness check errors.
    ''' </summary>
    Public Shared Function PopulateBinRanges(ByVal dtsDataset As DataSet, ByVal typProductWarehouse As cls_WMS_ProdWH, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim terError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If terError = TrueFalseErrorType.Error Then
                'The function had an error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            'Else process the dataset

            typProductWarehouse.BinRanges = (New cls_WMS_ProdWHBinRange() {})
            Dim I As Integer
            If dtsDataset.Tables(0).Rows.Count > 0 Then
                ' ReDim without Preserve allocates Count slots, indices 0 to Count - 1, and the
                ' loop below fills each one through Populate_WMS_ProdWHBinRange.
                ReDim typProductWarehouse.BinRanges(dtsDataset.Tables(0).Rows.Count - 1)
            End If
            For I = 0 To dtsDataset.Tables(0).Rows.Count - 1
                typProductWarehouse.BinRanges(I) = Populate_WMS_ProdWHBinRange(typConnection, dtsDataset, I)
            Next

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try
        Return False

    End Function

    ''' <summary>
    ''' Loads a product warehouse's ranges sorted by Ranking. It fills typProductWarehouse.BinRanges
    ''' as a side effect and also returns the raw dataset. The result of PopulateBinRanges is not
    ''' checked, and an exception yields Nothing.
    ''' </summary>
    Public Shared Function GetProductWarehouseBinRanges(ByVal typProductWarehouse As cls_WMS_ProdWH, ByVal typConnection As clsConnectionVars) As DataSet

        Try

            'Get the product warehouse's list of bin ranges
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_ProdWHBinRange(typConnection, "WHERE ProductWarehouseID = " & typProductWarehouse.ID & " ORDER BY Ranking")

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            PopulateBinRanges(dtsDataset, typProductWarehouse, typConnection)

            gcmlFunction.SetDefault(dtsDataset, "")
            Return dtsDataset

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds, without running, one SQL batch that brings the database in line with every range on
    ''' the product warehouse. The result is an empty string when there is nothing to do, and "-1"
    ''' when an exception occurred, which callers must check before executing.
    ''' </summary>
    Public Shared Function SaveProductWarehouseRanges(ByVal typProductWarehouse As cls_WMS_ProdWH, ByVal typConnection As clsConnectionVars, Optional ByVal sProductWarehouseIDSQL As String = "") As String
        Dim sSQL As String = ""

        Try

            If typProductWarehouse.BinRanges Is Nothing Then
                typProductWarehouse.BinRanges = New cls_WMS_ProdWHBinRange() {}
            End If

            Dim I As Integer = 0
            For I = 0 To typProductWarehouse.BinRanges.Length - 1
                ' Each range is stamped with the parent's ID before its SQL is built, so UPDATE
                ' and INSERT text always carry the current parent ID whatever the range held
                ' before.
                typProductWarehouse.BinRanges(I).ProductWarehouseID = typProductWarehouse.ID

                ' A deleted range with ID above zero produces a DELETE. A deleted range never
                ' saved, with ID 0 or below, produces nothing, because no row exists for it.
                If typProductWarehouse.BinRanges(I)._IsDeleted Then
                    If typProductWarehouse.BinRanges(I).ID > 0 Then
                        sSQL += clsProductWarehouseBinRange.GetSQL_Delete_WMS_ProdWHBinRange(typProductWarehouse.BinRanges(I), typConnection)
                    End If
                Else
                    ' UPDATE is used only for saved ranges when no ID expression is given. With an
                    ' ID expression every live range is inserted, even one with ID 5, because it
                    ' is written under a parent identified by that expression; with an empty
                    ' expression, ID 5 updates and ID 0 inserts.
                    If typProductWarehouse.BinRanges(I).ID > 0 And sProductWarehouseIDSQL = "" Then
                        sSQL += clsProductWarehouseBinRange.GetSQL_Update_WMS_ProdWHBinRange(typProductWarehouse.BinRanges(I), typConnection)
                    Else
                        sSQL += clsProductWarehouseBinRange.GetSQL_Insert_WMS_ProdWHBinRange(typProductWarehouse.BinRanges(I), typConnection, sProductWarehouseIDSQL)
                    End If
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = "-1"
        End Try
        Return sSQL

    End Function

#End Region

#Region "binranges"

    ''' <summary>
    ''' Finds the range that covers a bin for a product in a warehouse. It returns an unpopulated
    ''' object when the product warehouse has no ranges at all, and an object with ID -1 when ranges
    ''' exist but none contains the bin.
    ''' </summary>
    Public Shared Function GetMyBinsRange(ByVal typConnection As clsConnectionVars, ByVal lProductID As Long, ByVal lWarehouseID As Long,
                                          ByVal lBinLocation As Long, Optional ByVal lPrincipalID As Long = -1) As cls_WMS_ProdWHBinRange

        Dim sSQL As String = ""
        Dim sCondition As String = ""
        Dim errType As TrueFalseErrorType
        Dim dtsRecord As DataSet
        Dim typBinLocation As cls_WMS_BinLocation
        Dim lPHWD As Long
        Dim lID As Long
        Dim lRecCount As Integer = 0

        Dim typReturn As New cls_WMS_ProdWHBinRange

        Try
            Dim dbcConnector As iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As Handler = typConnection.chlHandler

            ' get bin location
            typBinLocation = clsBinLocation.GetWMS_BinLocation(lBinLocation, typConnection, False)

            ' get product warehouse ID value
            lPHWD = clsProductWarehouse.GetWMS_ProdWHID(lWarehouseID, lPrincipalID, lProductID, typConnection)

            ' get count of branges setup for the warehouse
            sSQL = "SELECT COUNT(ID) From WMS_ProdWHBinRange"
            sSQL += " WHERE ProductWarehouseID = " & lPHWD
            dtsRecord = dbcConnector.GetDataSet(sSQL)
            errType = dbcConnector.DatasetIsEmpty(dtsRecord)

            If errType = TrueFalseErrorType.False Then

                ' The count is read only when the dataset has a row and the value is not NULL, so
                ' lRecCount stays 0 otherwise and takes the early return below.
                If IsDBNull(dtsRecord.Tables(0).Rows(0)(0)) = False Then
                    lRecCount = CInt(dtsRecord.Tables(0).Rows(0)(0))
                End If

            End If
            ' if there are no binranges, return an empty range
            If lRecCount = 0 Then
                ' This return leaves typReturn untouched, unlike the -1 marker set when ranges
                ' exist but none matches.
                Return typReturn
            End If

            sCondition = "WHERE ProductWarehouseID = " & lPHWD

            ' Each coordinate is checked on its own against the from and to bin values. For
            ' example, a range from aisle 2, bay 1, height 1 to aisle 4, bay 5, height 3 contains
            ' a bin at aisle 3, bay 5, height 2. These aliases exist only because the condition is
            ' applied to the derived table.
            With typBinLocation
                sCondition += " AND ( "
                sCondition += " BinLocationFromAisle <= " & .Aisle
                sCondition += " AND BinLocationToAisle >= " & .Aisle
                sCondition += " AND BinLocationFromBay <= " & .Bay
                sCondition += " AND BinLocationToBay >= " & .Bay
                sCondition += " AND BinLocationFromHeight <= " & .Height
                sCondition += " AND BinLocationToHeight >= " & .Height
                sCondition += " )"
            End With

            ' Sorting by Ranking makes row 0 the lowest-ranked match, and that is the one chosen
            ' when several ranges overlap the bin.
            sCondition += " ORDER BY Ranking "

            lID = 0

            sSQL = GetSQL_WMS_ProdWHBinRange(typConnection, sCondition)
            dtsRecord = dbcConnector.GetDataSet(sSQL)

            errType = dbcConnector.DatasetIsEmpty(dtsRecord)

            If errType = TrueFalseErrorType.False Then
                lID = CLng(dtsRecord.Tables(0).Rows(0).Item("ID"))
                ' Only the ID is taken from the search result, and the full object is reloaded
                ' through the (connection, Long) overload.
                typReturn = GetWMS_ProdWHBinRange(typConnection, lID)
            End If


            ' lID stays 0 when the ranged search returns no rows or the check errors, so the -1 ID
            ' tells callers that configured ranges exist but none holds this bin.
            If lID = 0 Then
                typReturn.ID = -1
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return typReturn

    End Function

#End Region

End Class
