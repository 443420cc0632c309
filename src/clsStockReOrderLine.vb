''' <summary>
''' Maps rows of the StockReOrderLine table to cls_StockReOrderLine objects and back by building SQL
''' text and running it through the connector held in clsConnectionVars. Reads go from
''' GetStockReOrderLine to GetSQL_StockReOrderLine (a SELECT plus a clause from the caller), then
''' through the connector's GetDataSet to Populate_StockReOrderLine, which copies one row into a new
''' object. Writes go from InsertStockReOrderLine or UpdateStockReOrderLine to the matching GetSQL
''' builder and then to ExecSQL. The SELECT list, the INSERT column and value lists and the UPDATE
''' SET list name the same 23 data columns in the same order, with ID added to the SELECT, so a new
''' column must be added to all of them and to Populate. Each method catches its own exceptions,
''' passes them to chlHandler.Err_Handler, and returns the value it set up front or whatever it had
''' built by then.
''' </summary>
Public Class clsStockReOrderLine

    ''' <summary>
    ''' Populate business object from dataset
    ''' </summary>
    Public Shared Function Populate_StockReOrderLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_StockReOrderLine
        ' Created before the Try so the caller always gets an object back. On an empty dataset, a
        ' connector error or an exception it keeps its field defaults (ID 0, ManuallyAddedLine
        ' No), or keeps the fields that were filled before the failure.
        Dim typStockReOrderLine As New cls_StockReOrderLine

        Try

            ' DatasetIsEmpty gives a three-way result, and only False leads to reading a row. The
            ' True branch does nothing, which leaves the object at its defaults.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.True ' Empty

                Case DBConnector.TrueFalseErrorType.False ' Ok

                    ' Reads only the row at index lRow, which is the first row by default, and
                    ' ignores any other rows. An lRow past the last row throws and is handled in
                    ' the Catch.
                    With dtsDataset.Tables(0).Rows(lRow)

                        ' Each column must be present and non-null. CType on a DBNull throws
                        ' InvalidCastException, which stops the filling at that field. The target
                        ' types follow the field declarations: Long for IDs, Decimal for OrderQty
                        ' and CostPrice, Double for the stock quantities.
                        typStockReOrderLine.ID = CType(.Item("ID"), Long)
                        typStockReOrderLine.StockReOrderID = CType(.Item("StockReOrderID"), Long)
                        typStockReOrderLine.ProductID = CType(.Item("ProductID"), Long)
                        typStockReOrderLine.ProductUOMID = CType(.Item("ProductUOMID"), Long)
                        typStockReOrderLine.OrderQty = CType(.Item("OrderQty"), Decimal)
                        typStockReOrderLine.CostPrice = CType(.Item("CostPrice"), Decimal)
                        typStockReOrderLine.SupplierID = CType(.Item("SupplierID"), Long)
                        typStockReOrderLine.PurchaseUOMID = CType(.Item("PurchaseUOMID"), Long)
                        typStockReOrderLine.WarehouseID = CType(.Item("WarehouseID"), Long)
                        ' The stored number is cast straight to the YesNoType enum. The insert and
                        ' update builders store the flag as that same number.
                        typStockReOrderLine.ManuallyAddedLine = CType(.Item("ManuallyAddedLine"), DBConnector.YesNoType)
                        typStockReOrderLine.StorageUOMID = CType(.Item("StorageUOMID"), Long)
                        typStockReOrderLine.SOHQty = CType(.Item("SOHQty"), Double)
                        typStockReOrderLine.InTransitQty = CType(.Item("InTransitQty"), Double)
                        typStockReOrderLine.CommittedQty = CType(.Item("CommittedQty"), Double)
                        typStockReOrderLine.OnOrderQty = CType(.Item("OnOrderQty"), Double)
                        typStockReOrderLine.MinStockLevel = CType(.Item("MinStockLevel"), Double)
                        typStockReOrderLine.MaxStockLevel = CType(.Item("MaxStockLevel"), Double)
                        typStockReOrderLine.CalcReorder = CType(.Item("CalcReorder"), Double)
                        typStockReOrderLine.StorageConversion = CType(.Item("StorageConversion"), Double)
                        typStockReOrderLine.StorageQty = CType(.Item("StorageQty"), Double)
                        typStockReOrderLine.SourceSOHQty = CType(.Item("SourceSOHQty"), Double)
                        typStockReOrderLine.SourceAvailQty = CType(.Item("SourceAvailQty"), Double)
                        typStockReOrderLine.OrdersOnTheWay = CType(.Item("OrdersOnTheWay"), Double)
                        typStockReOrderLine.WIPQty = CType(.Item("WIPQty"), Double)

                    End With

                Case DBConnector.TrueFalseErrorType.Error ' Error

                    ' The connector reports its own failure, so its stored exception is passed on
                    ' under this method's name.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typStockReOrderLine

    End Function

    ''' <summary>
    ''' Update the business object in database
    ''' </summary>
    Public Shared Function UpdateStockReOrderLine(ByVal typStockReOrderLine As cls_StockReOrderLine, ByVal typConnection As clsConnectionVars) As Boolean
        ' The function name serves as the return variable, so the result stays False if building
        ' or running the SQL throws.
        UpdateStockReOrderLine = False

        Try

            Dim sSQL As String = ""

            ' If GetSQL_Update fails, it reports the failure itself and returns a LogCriticalError
            ' call instead of the UPDATE, and this method then executes that text.
            sSQL = GetSQL_Update_StockReOrderLine(typStockReOrderLine, typConnection)

            ' ExecSQL's Boolean becomes the result. False leads to a report that carries the
            ' connector's stored exception.
            UpdateStockReOrderLine = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not UpdateStockReOrderLine Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Insert business object in database
    ''' </summary>
    Public Shared Function InsertStockReOrderLine(ByVal typStockReOrderLine As cls_StockReOrderLine, ByVal typConnection As clsConnectionVars) As Boolean
        ' Same pattern as the update: False until ExecSQL succeeds.
        InsertStockReOrderLine = False

        Try

            Dim sSQL As String = ""

            ' Called without the third argument, so the object's own StockReOrderID is written and
            ' must already hold the header's ID. The new row's ID is never read back, so the
            ' object's ID is unchanged after the insert.
            sSQL = GetSQL_Insert_StockReOrderLine(typStockReOrderLine, typConnection)

            InsertStockReOrderLine = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not InsertStockReOrderLine Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Format insert statement to insert object into database
    ''' </summary>
    Public Shared Function GetSQL_Insert_StockReOrderLine(ByVal typStockReOrderLine As cls_StockReOrderLine, ByVal typConnection As clsConnectionVars, Optional ByVal sSQL_StockReOrderID As String = "") As String
        ' Only builds text. typConnection is used only to report errors.
        GetSQL_Insert_StockReOrderLine = ""

        Try

            With typStockReOrderLine

                ' ID is left out of the column list, so the row's ID comes from the database and
                ' not from the object.
                GetSQL_Insert_StockReOrderLine = " INSERT INTO [StockReOrderLine] "
                GetSQL_Insert_StockReOrderLine &= " ( "
                GetSQL_Insert_StockReOrderLine &= "  [StockReOrderID] "
                GetSQL_Insert_StockReOrderLine &= ", [ProductID] "
                GetSQL_Insert_StockReOrderLine &= ", [ProductUOMID] "
                GetSQL_Insert_StockReOrderLine &= ", [OrderQty] "
                GetSQL_Insert_StockReOrderLine &= ", [CostPrice] "
                GetSQL_Insert_StockReOrderLine &= ", [SupplierID] "
                GetSQL_Insert_StockReOrderLine &= ", [PurchaseUOMID] "
                GetSQL_Insert_StockReOrderLine &= ", [WarehouseID] "
                GetSQL_Insert_StockReOrderLine &= ", [ManuallyAddedLine] "
                GetSQL_Insert_StockReOrderLine &= ", [StorageUOMID] "

                GetSQL_Insert_StockReOrderLine &= ", [SOHQty] "
                GetSQL_Insert_StockReOrderLine &= ", [InTransitQty] "
                GetSQL_Insert_StockReOrderLine &= ", [CommittedQty] "
                GetSQL_Insert_StockReOrderLine &= ", [OnOrderQty] "
                GetSQL_Insert_StockReOrderLine &= ", [MinStockLevel] "
                GetSQL_Insert_StockReOrderLine &= ", [MaxStockLevel] "
                GetSQL_Insert_StockReOrderLine &= ", [CalcReorder] "
                GetSQL_Insert_StockReOrderLine &= ", [StorageConversion] "
                GetSQL_Insert_StockReOrderLine &= ", [StorageQty] "
                GetSQL_Insert_StockReOrderLine &= ", [SourceSOHQty] "
                GetSQL_Insert_StockReOrderLine &= ", [SourceAvailQty] "
                GetSQL_Insert_StockReOrderLine &= ", [OrdersOnTheWay] "
                GetSQL_Insert_StockReOrderLine &= ", [WIPQty] "

                GetSQL_Insert_StockReOrderLine &= " ) "
                GetSQL_Insert_StockReOrderLine &= " VALUES "
                GetSQL_Insert_StockReOrderLine &= " ( "

                ' An empty sSQL_StockReOrderID means the object's StockReOrderID is used. Any
                ' other value is spliced in as raw SQL text, so the caller can supply an
                ' expression for the server to evaluate instead of a number known in advance.
                If sSQL_StockReOrderID = "" Then
                    GetSQL_Insert_StockReOrderLine &= "  " & .StockReOrderID
                Else
                    GetSQL_Insert_StockReOrderLine &= "  " & sSQL_StockReOrderID
                End If

                GetSQL_Insert_StockReOrderLine &= ", " & .ProductID
                GetSQL_Insert_StockReOrderLine &= ", " & .ProductUOMID
                ' Decimals and Doubles are formatted with InvariantCulture, so the decimal mark is
                ' always a dot. For example, 12.5 becomes "12.5", whereas a comma-decimal culture
                ' would give "12,5" and add a stray value to the VALUES list.
                GetSQL_Insert_StockReOrderLine &= ", " & .OrderQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_StockReOrderLine &= ", " & .CostPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_StockReOrderLine &= ", " & .SupplierID
                GetSQL_Insert_StockReOrderLine &= ", " & .PurchaseUOMID
                GetSQL_Insert_StockReOrderLine &= ", " & .WarehouseID
                ' Concatenating the enum gives its underlying number, not its name. Populate casts
                ' that number back.
                GetSQL_Insert_StockReOrderLine &= ", " & .ManuallyAddedLine
                GetSQL_Insert_StockReOrderLine &= ", " & .StorageUOMID

                GetSQL_Insert_StockReOrderLine &= ", " & .SOHQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_StockReOrderLine &= ", " & .InTransitQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_StockReOrderLine &= ", " & .CommittedQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_StockReOrderLine &= ", " & .OnOrderQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_StockReOrderLine &= ", " & .MinStockLevel.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_StockReOrderLine &= ", " & .MaxStockLevel.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_StockReOrderLine &= ", " & .CalcReorder.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_StockReOrderLine &= ", " & .StorageConversion.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_StockReOrderLine &= ", " & .StorageQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_StockReOrderLine &= ", " & .SourceSOHQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_StockReOrderLine &= ", " & .SourceAvailQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_StockReOrderLine &= ", " & .OrdersOnTheWay.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_StockReOrderLine &= ", " & .WIPQty.ToString(System.Globalization.CultureInfo.InvariantCulture)

                GetSQL_Insert_StockReOrderLine &= " ) "

            End With

        Catch ex As Exception
            ' On failure the half-built statement is replaced by a call to the LogCriticalError
            ' procedure with this method's name. A caller that executes the result therefore runs
            ' that call instead of a truncated INSERT.
            GetSQL_Insert_StockReOrderLine = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Format update statement to update object in database
    ''' </summary>
    Public Shared Function GetSQL_Update_StockReOrderLine(ByVal typStockReOrderLine As cls_StockReOrderLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_StockReOrderLine = ""

        Try

            With typStockReOrderLine

                ' The SET list follows the INSERT column order. ID appears only in the WHERE
                ' clause and is never changed.
                GetSQL_Update_StockReOrderLine = " UPDATE [StockReOrderLine] "
                GetSQL_Update_StockReOrderLine &= " SET "
                GetSQL_Update_StockReOrderLine &= "  [StockReOrderID] = " & .StockReOrderID
                GetSQL_Update_StockReOrderLine &= ", [ProductID] = " & .ProductID
                GetSQL_Update_StockReOrderLine &= ", [ProductUOMID] = " & .ProductUOMID
                GetSQL_Update_StockReOrderLine &= ", [OrderQty] = " & .OrderQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_StockReOrderLine &= ", [CostPrice] = " & .CostPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_StockReOrderLine &= ", [SupplierID] = " & .SupplierID
                GetSQL_Update_StockReOrderLine &= ", [PurchaseUOMID] = " & .PurchaseUOMID
                GetSQL_Update_StockReOrderLine &= ", [WarehouseID] = " & .WarehouseID
                GetSQL_Update_StockReOrderLine &= ", [ManuallyAddedLine] = " & .ManuallyAddedLine
                GetSQL_Update_StockReOrderLine &= ", [StorageUOMID] = " & .StorageUOMID

                GetSQL_Update_StockReOrderLine &= ", [SOHQty] = " & .SOHQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_StockReOrderLine &= ", [InTransitQty] = " & .InTransitQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_StockReOrderLine &= ", [CommittedQty] = " & .CommittedQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_StockReOrderLine &= ", [OnOrderQty] = " & .OnOrderQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_StockReOrderLine &= ", [MinStockLevel] = " & .MinStockLevel.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_StockReOrderLine &= ", [MaxStockLevel] = " & .MaxStockLevel.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_StockReOrderLine &= ", [CalcReorder] = " & .CalcReorder.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_StockReOrderLine &= ", [StorageConversion] = " & .StorageConversion.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_StockReOrderLine &= ", [StorageQty] = " & .StorageQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_StockReOrderLine &= ", [SourceSOHQty] = " & .SourceSOHQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_StockReOrderLine &= ", [SourceAvailQty] = " & .SourceAvailQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_StockReOrderLine &= ", [OrdersOnTheWay] = " & .OrdersOnTheWay.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_StockReOrderLine &= ", [WIPQty] = " & .WIPQty.ToString(System.Globalization.CultureInfo.InvariantCulture)

                ' Only rows whose ID equals the object's ID are changed. An object that came back
                ' from an empty load has ID 0, and the statement then matches only rows with ID 0.
                GetSQL_Update_StockReOrderLine &= " WHERE "
                GetSQL_Update_StockReOrderLine &= " [ID] "
                GetSQL_Update_StockReOrderLine &= " = "
                GetSQL_Update_StockReOrderLine &= .ID

            End With

        Catch ex As Exception
            ' Same fallback as the insert builder: the returned text becomes a LogCriticalError
            ' call.
            GetSQL_Update_StockReOrderLine = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Format delete statement to delete object from database
    ''' </summary>
    Public Shared Function GetSQL_Delete_StockReOrderLine(ByVal typStockReOrderLine As cls_StockReOrderLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_StockReOrderLine = ""

        Try

            ' Deletes the single line whose ID is the object's ID.
            GetSQL_Delete_StockReOrderLine = " DELETE [StockReOrderLine] "
            GetSQL_Delete_StockReOrderLine &= " WHERE "
            GetSQL_Delete_StockReOrderLine &= " [ID] = " & typStockReOrderLine.ID

        Catch ex As Exception
            GetSQL_Delete_StockReOrderLine = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Format delete statement to delete object from database
    ''' </summary>
    Public Shared Function GetSQL_Delete_StockReOrderLine(ByVal lStockReOrderID As Long, ByVal typConnection As clsConnectionVars) As String
        ' This overload shares its name with the one above, but a Long argument selects it, and it
        ' removes every line of one reorder header. A line ID passed here would be matched against
        ' StockReOrderID instead.
        GetSQL_Delete_StockReOrderLine = ""

        Try

            GetSQL_Delete_StockReOrderLine = " DELETE [StockReOrderLine] "
            GetSQL_Delete_StockReOrderLine &= " WHERE "
            GetSQL_Delete_StockReOrderLine &= " [StockReOrderID] = " & lStockReOrderID

        Catch ex As Exception
            GetSQL_Delete_StockReOrderLine = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Format delete statement to delete object from database
    ''' </summary>
    Public Shared Function GetSQL_Delete_StockReOrderLineByStockReOrderLineID(ByVal lStockReOrderLineID As Long, ByVal typConnection As clsConnectionVars) As String
        ' Produces the same statement as the object overload, for when only the line ID is known.
        GetSQL_Delete_StockReOrderLineByStockReOrderLineID = ""

        Try

            GetSQL_Delete_StockReOrderLineByStockReOrderLineID = " DELETE [StockReOrderLine] "
            GetSQL_Delete_StockReOrderLineByStockReOrderLineID &= " WHERE "
            GetSQL_Delete_StockReOrderLineByStockReOrderLineID &= " [ID] = " & lStockReOrderLineID

        Catch ex As Exception
            GetSQL_Delete_StockReOrderLineByStockReOrderLineID = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Build sql statement to get data from table
    ''' </summary>
    Public Shared Function GetSQL_StockReOrderLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_StockReOrderLine = ""

        Try

            ' The column names here are the ones Populate reads by name. A column dropped from
            ' this list makes Populate throw when it reaches that field.
            GetSQL_StockReOrderLine = " SELECT "
            GetSQL_StockReOrderLine &= "  [ID] "
            GetSQL_StockReOrderLine &= ", [StockReOrderID] "
            GetSQL_StockReOrderLine &= ", [ProductID] "
            GetSQL_StockReOrderLine &= ", [ProductUOMID] "
            GetSQL_StockReOrderLine &= ", [OrderQty] "
            GetSQL_StockReOrderLine &= ", [CostPrice] "
            GetSQL_StockReOrderLine &= ", [SupplierID] "
            GetSQL_StockReOrderLine &= ", [PurchaseUOMID] "
            GetSQL_StockReOrderLine &= ", [WarehouseID] "
            GetSQL_StockReOrderLine &= ", [ManuallyAddedLine] "
            GetSQL_StockReOrderLine &= ", [StorageUOMID] "

            GetSQL_StockReOrderLine &= ", [SOHQty] "
            GetSQL_StockReOrderLine &= ", [InTransitQty] "
            GetSQL_StockReOrderLine &= ", [CommittedQty] "
            GetSQL_StockReOrderLine &= ", [OnOrderQty] "
            GetSQL_StockReOrderLine &= ", [MinStockLevel] "
            GetSQL_StockReOrderLine &= ", [MaxStockLevel] "
            GetSQL_StockReOrderLine &= ", [CalcReorder] "
            GetSQL_StockReOrderLine &= ", [StorageConversion] "
            GetSQL_StockReOrderLine &= ", [StorageQty] "
            GetSQL_StockReOrderLine &= ", [SourceSOHQty] "
            GetSQL_StockReOrderLine &= ", [SourceAvailQty] "
            GetSQL_StockReOrderLine &= ", [OrdersOnTheWay] "
            GetSQL_StockReOrderLine &= ", [WIPQty] "

            GetSQL_StockReOrderLine &= " FROM [StockReOrderLine] "

            ' sCondition is appended as-is after the table name and its trailing space, so it must
            ' begin with a keyword, for example " WHERE [StockReOrderID] = 7". An empty condition
            ' selects every line in the table.
            GetSQL_StockReOrderLine &= sCondition

        Catch ex As Exception
            GetSQL_StockReOrderLine = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Search for one instance of the business object
    ''' </summary>
    Public Shared Function GetStockReOrderLine(ByVal lStockReOrderLineID As Long, ByVal typConnection As clsConnectionVars) As cls_StockReOrderLine
        ' Set before the Try so that an exception still returns a blank object rather than
        ' Nothing.
        GetStockReOrderLine = New cls_StockReOrderLine
        Try

            ' A string argument makes this call resolve to the String overload. For example, ID 42
            ' becomes the clause " WHERE [ID] = 42". A missing ID returns a default object whose
            ' ID is 0.
            GetStockReOrderLine = GetStockReOrderLine(" WHERE [ID] = " & lStockReOrderLineID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Search for one instance of the business object
    ''' </summary>
    Public Shared Function GetStockReOrderLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_StockReOrderLine
        GetStockReOrderLine = New cls_StockReOrderLine
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_StockReOrderLine(typConnection, sSearchClause)

            ' Populate reads only row 0, so a clause that matches several lines returns the first
            ' row the database sends back. An empty result gives a default object.
            GetStockReOrderLine = Populate_StockReOrderLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the products on manually added lines of one reorder header. DISTINCT collapses a
    ''' product that appears on several such lines, for example in different warehouses, into one
    ''' entry.
    ''' </summary>
    Public Shared Function GetManuallyAddedProducts(ByVal lStockReOrderID As Long, ByVal typConnection As clsConnectionVars) As List(Of Long)

        GetManuallyAddedProducts = New List(Of Long)
        Try
            ' YesNoType.Yes is concatenated as its number, which matches how the insert and update
            ' builders store the flag.
            Dim sSQL As String = "SELECT DISTINCT ProductID FROM StockReOrderLine WHERE ManuallyAddedLine = " & DBConnector.YesNoType.Yes & " AND StockReOrderID = " & lStockReOrderID

            Dim dtsProducts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty result and a connector error both leave the list empty. Only the error is
            ' reported, so the return value alone cannot tell the two cases apart.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsProducts)

                Case DBConnector.TrueFalseErrorType.True ' Empty

                Case DBConnector.TrueFalseErrorType.False ' Ok

                    For Each pDR As DataRow In dtsProducts.Tables(0).Rows
                        ' ProductID must be non-null. A DBNull throws in CType and is reported by
                        ' the Catch, and the products added before it stay in the returned list.
                        GetManuallyAddedProducts.Add(CType(pDR("ProductID"), Long))
                    Next

                Case DBConnector.TrueFalseErrorType.Error ' Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
