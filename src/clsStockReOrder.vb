' Loads, saves and deletes stock re-order header records in the StockReOrder table by building SQL
' text and running it through the connection's database connector. GetStockReOrder builds its
' SELECT with GetSQL_StockReOrder, maps the first row with Populate_StockReOrder, then loads the
' warehouse and document child lists and sets the multiple-selection flags from them.
' InsertStockReOrder and UpdateStockReOrder write the header, then its lines, then warehouses and
' documents, stopping at the first failed step. When the caller passes bWithinTxn False, these
' methods begin the transaction themselves and then commit or roll it back. Every method catches
' its own exceptions and reports them through Err_Handler instead of throwing; the SQL builders
' then return a LogCriticalError call in place of the statement.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' The Shared methods are the data-access entry points and need no instance; only GetDetails is an
''' instance member, reached through the iGetDetails interface.
''' </summary>
Public Class clsStockReOrder
    Implements iGetDetails

#Region "Populate"
    ''' <summary>
    ''' Returns a new cls_StockReOrder in every case, so callers such as GetStockReOrder test ID
    ''' &gt; 0 to tell a found record from a miss. lRow picks the row of the first table and
    ''' defaults to the first row. If a field assignment throws part way through, the exception is
    ''' reported and the object keeps the fields already set.
    ''' </summary>
    Public Shared Function Populate_StockReOrder(ByVal dtsDataset As DataSet, _
        ByVal typConnection As clsConnectionVars, _
        Optional ByVal lRow As Long = 0) As cls_StockReOrder

        Dim tempObject As New cls_StockReOrder

        Try
            ' DatasetIsEmpty gives a three-way result. Error reports the connector's stored
            ' exception, and True (no rows) leaves every property at its default.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False

                    ' Only LastUpdated, DateEntered and DateGenerated are checked for DBNull
                    ' below; every other column is assigned directly, so those columns must hold
                    ' values in the row.
                    Dim currentRow As DataRow = dtsDataset.Tables(0).Rows(lRow)

                    tempObject.ID = currentRow.Item("ID")
                    ' Running StockReOrderNo through ToString turns a DBNull into an empty string
                    ' instead of failing the assignment; Description is handled the same way
                    ' further down.
                    tempObject.StockReOrderNo = currentRow.Item("StockReOrderNo").ToString
                    tempObject.SupplierID = currentRow.Item("SupplierID")
                    tempObject.WarehouseID = currentRow.Item("WarehouseID")
                    tempObject.PrincipalID = currentRow.Item("PrincipalID")
                    tempObject.UserID = currentRow.Item("UserID")
                    ' The three date columns are copied only when they are not DBNull, so a null
                    ' in the database leaves the property at its default.
                    If Not IsDBNull(currentRow.Item("LastUpdated")) Then
                        tempObject.LastUpdated = currentRow.Item("LastUpdated")
                    End If
                    tempObject.ProductID = currentRow.Item("ProductID")
                    tempObject.ProductGroupID = currentRow.Item("ProductGroupID")
                    tempObject.ProductTypeID = currentRow.Item("ProductTypeID")
                    tempObject.ReportGroupID = currentRow.Item("ReportGroupID")
                    tempObject.ServiceJobID = currentRow.Item("ServiceJobID")
                    tempObject.DepartmentID = currentRow.Item("DepartmentID")
                    tempObject.IncludeChildDepartmentsFlag = currentRow.Item("IncludeChildDepartmentsFlag")
                    tempObject.ProductStyleID = currentRow.Item("ProductStyleID")
                    tempObject.IsReplenishFlag = currentRow.Item("IsReplenishFlag")
                    tempObject.SourceWarehouseID = currentRow.Item("SourceWarehouseID")
                    tempObject.IncludeOnlySourceAvailQty = currentRow.Item("IncludeOnlySourceAvailQty")
                    tempObject.PurchaseOrderID = currentRow.Item("PurchaseOrderID")
                    tempObject.IsTemplate = currentRow.Item("IsTemplate")
                    tempObject.TemplateID = currentRow.Item("TemplateID")
                    tempObject.Active = currentRow.Item("Active")
                    tempObject.Description = currentRow.Item("Description").ToString
                    If Not IsDBNull(currentRow.Item("DateEntered")) Then
                        tempObject.DateEntered = currentRow.Item("DateEntered")
                    End If
                    tempObject.EnteredByID = currentRow.Item("EnteredByID")
                    tempObject.StatusID = currentRow.Item("StatusID")
                    If Not IsDBNull(currentRow.Item("DateGenerated")) Then
                        tempObject.DateGenerated = currentRow.Item("DateGenerated")
                    End If
                    tempObject.IncludeZeroReOrder = currentRow.Item("IncludeZeroReOrder")
                    tempObject.ReplenishToMax = currentRow.Item("ReplenishToMax")
                    tempObject.AllocateOverMax = currentRow.Item("AllocateOverMax")
                    tempObject.UseShippingUOMFlag = currentRow.Item("UseShippingUOMFlag")
                    tempObject.ActiveStockOnly = currentRow.Item("ActiveStockOnly")

                    currentRow = Nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return tempObject

    End Function
#End Region

#Region "Create/Update"
    ''' <summary>
    ''' Rewrites an existing header by ID, then replaces its lines wholesale: every line stored for
    ''' that ID is deleted and each entry in StockReOrderLines is inserted again. Warehouses and
    ''' documents are saved after the lines, and each step runs only when the previous one
    ''' succeeded. Returns True only if every step succeeded, including the commit when this method
    ''' owns the transaction.
    ''' </summary>
    Public Shared Function UpdateStockReOrder(ByVal typStockReOrder As cls_StockReOrder, _
        ByVal typConnection As clsConnectionVars, ByVal bWithinTxn As Boolean) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            ' With bWithinTxn False this method owns the transaction: it begins it here and
            ' commits or rolls back below. With True the caller has already begun one, and nothing
            ' is committed here even on success.
            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            sSQL = GetSQL_Update_StockReOrder(typStockReOrder, typConnection)

            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturn = True Then
                'Delete existing stock reorder lines
                sSQL = clsStockReOrderLine.GetSQL_Delete_StockReOrderLine(typStockReOrder.ID, typConnection)
                ' Because lines are deleted and then reinserted, a line removed from the in-memory
                ' array disappears from the database; an empty array leaves the header with no
                ' lines.
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                If bReturn = True Then
                    'Update all the Stock ReOrder Lines
                    For bIndex As Integer = 0 To typStockReOrder.StockReOrderLines.Length - 1
                        ' Each line is stamped with the header ID before its INSERT is built.
                        ' StockReOrderLines must not be Nothing, while a zero-length array simply
                        ' skips the loop.
                        typStockReOrder.StockReOrderLines(bIndex).StockReOrderID = typStockReOrder.ID
                        sSQL = clsStockReOrderLine.GetSQL_Insert_StockReOrderLine(typStockReOrder.StockReOrderLines(bIndex), typConnection, "")
                        bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                        ' The first failing line insert ends the loop with bReturn False. That
                        ' skips the warehouse and document saves and leads to a rollback when this
                        ' method owns the transaction.
                        If bReturn = False Then
                            Exit For
                        End If
                    Next
                End If
            End If

            If bReturn = True Then
                ' The warehouse and document saves receive the whole object and the connection,
                ' but not bWithinTxn.
                bReturn = clsStockReOrderWarehouse.SaveStockReOrderWarehouses(typStockReOrder, typConnection)
            End If

            If bReturn = True Then
                bReturn = clsStockReOrderDocuments.SaveStockReOrderDocuments(typStockReOrder, typConnection)
            End If


            If Not bWithinTxn Then
                If bReturn = True Then
                    ' CommitTransaction's result replaces bReturn, so a failed commit also takes
                    ' the rollback path below.
                    bReturn = typConnection.dbcConnector.CommitTransaction()
                End If

                ' A failed step and a failed commit both arrive here. The rollback discards every
                ' statement run since BeginTransaction, and the connector's last error is
                ' reported.
                If bReturn = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            ' This rollback runs only when this method began the transaction. A transaction the
            ' caller started is left for the caller to roll back.
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            ' The exception is reported rather than rethrown, so the caller sees only a False
            ' return.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' typStockReOrder is ByRef, and its ID is overwritten with the connector's Identity after the
    ''' header INSERT, so the caller's object carries the new key afterward. bIsTemplate goes only
    ''' to the SQL builder, where it decides how the order number is set. The line, warehouse,
    ''' document and transaction handling matches UpdateStockReOrder, except that no lines are
    ''' deleted first.
    ''' </summary>
    Public Shared Function InsertStockReOrder(ByRef typStockReOrder As cls_StockReOrder, _
        ByVal typConnection As clsConnectionVars, ByVal bWithinTxn As Boolean, Optional ByVal bIsTemplate As Boolean = False) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            'Insert the Stock ReOrder
            sSQL = GetSQL_Insert_StockReOrder(typStockReOrder, typConnection, bIsTemplate)

            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Identity is read whether or not the INSERT succeeded. When bReturn is False, the
            ' lines are skipped and the ID carries whatever the connector reported.
            typStockReOrder.ID = typConnection.dbcConnector.Identity

            If bReturn = True Then
                'Insert all the Stock ReOrder Lines
                For bIndex As Integer = 0 To typStockReOrder.StockReOrderLines.Length - 1
                    ' Every line receives the newly assigned header ID, so lines must be attached
                    ' to the object before this call.
                    typStockReOrder.StockReOrderLines(bIndex).StockReOrderID = typStockReOrder.ID
                    sSQL = clsStockReOrderLine.GetSQL_Insert_StockReOrderLine(typStockReOrder.StockReOrderLines(bIndex), typConnection, "")
                    bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bReturn = False Then
                        Exit For
                    End If
                Next
            End If

            If bReturn Then
                ' Warehouses and documents are saved only after the header and all lines succeed,
                ' so they can rely on the new ID already being set on typStockReOrder.
                bReturn = clsStockReOrderWarehouse.SaveStockReOrderWarehouses(typStockReOrder, typConnection)
            End If

            If bReturn = True Then
                bReturn = clsStockReOrderDocuments.SaveStockReOrderDocuments(typStockReOrder, typConnection)
            End If

            If Not bWithinTxn Then
                If bReturn = True Then
                    bReturn = typConnection.dbcConnector.CommitTransaction()
                End If

                If bReturn = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            ' This rollback runs only when this method began the transaction. A transaction the
            ' caller started is left for the caller to roll back.
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    Public Shared Function GetSQL_Insert_StockReOrder(ByVal typStockReOrder As cls_StockReOrder, _
        ByVal typConnection As clsConnectionVars, Optional ByVal bIsTemplate As Boolean = False) As String

        Dim sSQL As String = ""

        Try
            Dim typTempObject As cls_StockReOrder = typStockReOrder

            sSQL = "DECLARE @OrderNo AS Nvarchar(50) "
            ' For templates the caller's StockReOrderNo is used as-is, quoted through Str2SQL.
            ' Otherwise the text returned by GenerateNumber for STOCK_REORDER is wrapped in
            ' parentheses as a subquery.
            If bIsTemplate Then
                sSQL &= " SET @OrderNo = " & typConnection.dbcConnector.Str2SQL(typStockReOrder.StockReOrderNo) & vbNewLine
            Else
                sSQL &= " SET @OrderNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "STOCK_REORDER", "", "", False, "", 0, False) & ")"
            End If

            sSQL &= " INSERT INTO [StockReOrder] "
            sSQL &= " ( "
            sSQL &= "  [StockReOrderNo] "
            sSQL &= ", [SupplierID] "
            sSQL &= ", [WarehouseID] "
            sSQL &= ", [PrincipalID] "
            sSQL &= ", [UserID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [ProductGroupID] "
            sSQL &= ", [ProductTypeID] "
            sSQL &= ", [ReportGroupID] "
            sSQL &= ", [ServiceJobID] "
            sSQL &= ", [DepartmentID] "
            sSQL &= ", [IncludeChildDepartmentsFlag] "
            sSQL &= ", [ProductStyleID] "
            sSQL &= ", [IsReplenishFlag] "
            sSQL &= ", [SourceWarehouseID] "
            sSQL &= ", [IncludeOnlySourceAvailQty] "
            sSQL &= ", [PurchaseOrderID] "
            sSQL &= ", [IsTemplate] "
            sSQL &= ", [TemplateID] "
            sSQL &= ", [Active] "
            sSQL &= ", [Description] "
            sSQL &= ", [DateEntered] "
            sSQL &= ", [EnteredByID] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [DateGenerated] "
            sSQL &= ", [IncludeZeroReOrder] "
            sSQL &= ", [ReplenishToMax] "
            sSQL &= ", [AllocateOverMax] "
            sSQL &= ", [UseShippingUOMFlag] "
            sSQL &= ", [ActiveStockOnly] "
            sSQL &= " ) "
            sSQL &= " VALUES "
            sSQL &= " ( "
            sSQL &= "  @OrderNo "
            ' Numeric and flag properties are concatenated directly without quoting, so each
            ' value's string form goes into the SQL as written. Only Description passes through
            ' Str2SQL and DateGenerated through Date2SQL.
            sSQL &= ", " & typTempObject.SupplierID
            sSQL &= ", " & typTempObject.WarehouseID
            sSQL &= ", " & typTempObject.PrincipalID
            sSQL &= ", " & typTempObject.UserID
            sSQL &= ", getdate() "
            sSQL &= ", " & typTempObject.ProductID
            sSQL &= ", " & typTempObject.ProductGroupID
            sSQL &= ", " & typTempObject.ProductTypeID
            sSQL &= ", " & typTempObject.ReportGroupID
            sSQL &= "," & typTempObject.ServiceJobID
            sSQL &= ", " & typTempObject.DepartmentID
            sSQL &= ", " & typTempObject.IncludeChildDepartmentsFlag
            sSQL &= ", " & typTempObject.ProductStyleID
            sSQL &= ", " & typTempObject.IsReplenishFlag
            sSQL &= ", " & typTempObject.SourceWarehouseID
            sSQL &= ", " & typTempObject.IncludeOnlySourceAvailQty
            sSQL &= ", " & typTempObject.PurchaseOrderID
            ' The IsTemplate column comes from the object's property, not from the bIsTemplate
            ' parameter; the two are set independently.
            sSQL &= ", " & typTempObject.IsTemplate
            sSQL &= ", " & typTempObject.TemplateID
            sSQL &= ", " & typTempObject.Active
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typTempObject.Description)
            sSQL &= ", GetDate() "
            sSQL &= ", " & typTempObject.EnteredByID
            sSQL &= ", " & typTempObject.StatusID
            sSQL &= ", " & typConnection.dbcConnector.Date2SQL(typTempObject.DateGenerated)
            sSQL &= ", " & typTempObject.IncludeZeroReOrder
            sSQL &= ", " & typTempObject.ReplenishToMax
            sSQL &= ", " & typTempObject.AllocateOverMax
            sSQL &= ", " & typTempObject.UseShippingUOMFlag
            sSQL &= ", " & typTempObject.ActiveStockOnly
            sSQL &= " ) "


            typTempObject = Nothing
        Catch ex As Exception
            ' On an exception the builder returns a call to LogCriticalError naming this method
            ' instead of partial SQL, so the caller runs that call rather than a half-built
            ' INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Produces a single UPDATE keyed by ID that writes every column except StockReOrderNo, so this
    ''' statement never changes the order number. LastUpdated is stamped by the server. DateEntered
    ''' and DateGenerated are written back from the object, so the object must carry the values
    ''' loaded by Populate_StockReOrder. For example, ID 42 ends the statement with " WHERE  [ID]  =
    ''' 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_StockReOrder(ByVal typStockReOrder As cls_StockReOrder, _
        ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            Dim typTempObject As cls_StockReOrder = typStockReOrder

            sSQL = " UPDATE [StockReOrder] "
            sSQL &= " SET "
            sSQL &= " [SupplierID] = " & typTempObject.SupplierID
            sSQL &= ", [WarehouseID] = " & typTempObject.WarehouseID
            sSQL &= ", [PrincipalID] = " & typTempObject.PrincipalID
            sSQL &= ", [UserID] = " & typTempObject.UserID
            sSQL &= ", [LastUpdated] = getdate() "
            sSQL &= ", [ProductID] = " & typTempObject.ProductID
            sSQL &= ", [ProductGroupID] = " & typTempObject.ProductGroupID
            sSQL &= ", [ProductTypeID] = " & typTempObject.ProductTypeID
            sSQL &= ", [ReportGroupID] = " & typTempObject.ReportGroupID
            sSQL &= ", [ServiceJobID] = " & typTempObject.ServiceJobID
            sSQL &= ", [DepartmentID] = " & typTempObject.DepartmentID
            sSQL &= ", [IncludeChildDepartmentsFlag] = " & typTempObject.IncludeChildDepartmentsFlag
            sSQL &= ", [ProductStyleID] = " & typTempObject.ProductStyleID
            sSQL &= ", [IsReplenishFlag] = " & typTempObject.IsReplenishFlag
            sSQL &= ", [SourceWarehouseID] = " & typTempObject.SourceWarehouseID
            sSQL &= ", [IncludeOnlySourceAvailQty] = " & typTempObject.IncludeOnlySourceAvailQty
            sSQL &= ", [PurchaseOrderID] = " & typTempObject.PurchaseOrderID
            sSQL &= ", [IsTemplate] = " & typTempObject.IsTemplate
            sSQL &= ", [TemplateID] = " & typTempObject.TemplateID
            sSQL &= ", [Active] = " & typTempObject.Active
            sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(typTempObject.Description)
            sSQL &= ", [DateEntered] = " & typConnection.dbcConnector.Date2SQL(typTempObject.DateEntered)
            sSQL &= ", [EnteredByID] = " & typTempObject.EnteredByID
            sSQL &= ", [StatusID] = " & typTempObject.StatusID
            sSQL &= ", [DateGenerated] = " & typConnection.dbcConnector.Date2SQL(typTempObject.DateGenerated)
            sSQL &= ", [IncludeZeroReOrder] = " & typTempObject.IncludeZeroReOrder
            sSQL &= ", [ReplenishToMax] = " & typTempObject.ReplenishToMax
            sSQL &= ", [AllocateOverMax] = " & typTempObject.AllocateOverMax
            sSQL &= ", [UseShippingUOMFlag] = " & typTempObject.UseShippingUOMFlag
            sSQL &= ", [ActiveStockOnly] = " & typTempObject.ActiveStockOnly
            sSQL &= " WHERE "
            sSQL &= " [ID] "
            sSQL &= " = "
            sSQL &= typTempObject.ID

            typTempObject = Nothing
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region "Delete"
    ''' <summary>
    ''' Deletes only the header row for the given ID; lines, warehouses and documents are untouched,
    ''' which is why DeleteStockReOrder prepends the line delete.
    ''' </summary>
    Public Shared Function GetSQL_Delete_StockReOrder(ByVal lStockReOrderID As Long, _
        ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [StockReOrder] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & lStockReOrderID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region "Get"
    ''' <summary>
    ''' The column list must match the columns Populate_StockReOrder reads by name. A column read
    ''' there but missing here makes Item throw. sCondition is appended as-is after FROM (for
    ''' example " WHERE [ID] = 5" or an ORDER BY), and an empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_StockReOrder(ByVal typConnection As clsConnectionVars, _
        Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [StockReOrderNo] "
            sSQL &= ", [SupplierID] "
            sSQL &= ", [WarehouseID] "
            sSQL &= ", [PrincipalID] "
            sSQL &= ", [UserID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [ProductGroupID] "
            sSQL &= ", [ProductTypeID] "
            sSQL &= ", [ReportGroupID] "
            sSQL &= ", [ServiceJobID] "
            sSQL &= ", [DepartmentID] "
            sSQL &= ", [IncludeChildDepartmentsFlag] "
            sSQL &= ", [ProductStyleID] "
            sSQL &= ", [IsReplenishFlag] "
            sSQL &= ", [SourceWarehouseID] "
            sSQL &= ", [IncludeOnlySourceAvailQty] "
            sSQL &= ", [PurchaseOrderID] "
            sSQL &= ", [IsTemplate] "
            sSQL &= ", [TemplateID] "
            sSQL &= ", [Active] "
            sSQL &= ", [Description] "
            sSQL &= ", [DateEntered] "
            sSQL &= ", [EnteredByID] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [DateGenerated] "
            sSQL &= ", [IncludeZeroReOrder] "
            sSQL &= ", [ReplenishToMax] "
            sSQL &= ", [AllocateOverMax] "
            sSQL &= ", [UseShippingUOMFlag] "
            sSQL &= ", [ActiveStockOnly] "
            sSQL &= " FROM [StockReOrder] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Wraps the ID into a WHERE clause and delegates to the string overload; for example, 17
    ''' becomes " WHERE [ID] = 17".
    ''' </summary>
    Public Shared Function GetStockReOrder(ByVal lStockReOrderID As Long, _
        ByVal typConnection As clsConnectionVars) As cls_StockReOrder

        Dim typReturn As New cls_StockReOrder

        Try
            typReturn = GetStockReOrder(" WHERE [ID] = " & lStockReOrderID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

    ''' <summary>
    ''' Populate_StockReOrder reads only the first row, so a clause matching several records returns
    ''' whichever row the database lists first. The child lists are loaded only when ID &gt; 0,
    ''' meaning a row was found.
    ''' </summary>
    Public Shared Function GetStockReOrder(ByVal sSearchClause As String, _
        ByVal typConnection As clsConnectionVars) As cls_StockReOrder

        Dim typReturn As New cls_StockReOrder

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_StockReOrder(typConnection, sSearchClause)
            typReturn = Populate_StockReOrder(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If typReturn.ID > 0 Then
                typReturn.Warehouses = clsStockReOrderWarehouse.GetStockReOrderWarehouseList("WHERE StockReOrderID = " & typReturn.ID, typConnection)
                If typReturn.Warehouses.Count > 0 Then
                    ' _MultipleWarehouses is set True when any warehouse row exists and is never
                    ' set False here, so otherwise it keeps its default.
                    typReturn._MultipleWarehouses = True
                End If
                typReturn.MultipleDocuments = clsStockReOrderDocuments.GetStockReOrderDocumentsList("WHERE StockReOrderID = " & typReturn.ID, typConnection)
                For Each currDoc As cls_StockReOrderDocuments In typReturn.MultipleDocuments
                    ' The table name is upper-cased so matching ignores case. For example,
                    ' "Creditor" sets _MultipleSuppliers, and any other table name sets no flag.
                    Dim sDocType As String = currDoc._DocumentTypeTable.ToUpper
                    Select Case sDocType
                        Case "PRODUCT"
                            typReturn._MultipleProducts = True
                        Case "WMS_DEPARTMENT"
                            typReturn._MultipleDepartments = True
                        Case "CREDITOR"
                            typReturn._MultipleSuppliers = True
                    End Select
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function
#End Region

#Region "Delete"

    ''' <summary>
    ''' Rereads the record and deletes it only if its stored StatusID equals lExpectedStatusID. On a
    ''' mismatch it shows message clsStockReOrder_1 with the order number and returns False. A
    ''' missing ID yields a default object, and its StatusID is compared the same way. Warehouse and
    ''' document rows are not removed here.
    ''' </summary>
    Public Shared Function DeleteStockReOrder(ByVal lStockReOrderID As Long, ByVal typConnection As clsConnectionVars, _
        ByVal lExpectedStatusID As Long, Optional ByVal bWithinTransaction As Boolean = False) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim typNewstockReOrder As cls_StockReOrder = GetStockReOrder(lStockReOrderID, typConnection)

            If typNewstockReOrder.StatusID <> lExpectedStatusID Then
                typConnection.chlHandler.MLMsg_Handler("clsStockReOrder_1", MsgBoxStyle.Exclamation, New String() {typNewstockReOrder.StockReOrderNo})
                Return False
            End If

            ' The line delete comes first in the same batch as the header delete, so the lines are
            ' removed before their header.
            sSQL = clsStockReOrderLine.GetSQL_Delete_StockReOrderLine(lStockReOrderID, typConnection)
            sSQL &= GetSQL_Delete_StockReOrder(lStockReOrderID, typConnection)

            ' With bWithinTransaction True the batch runs in the caller's open transaction;
            ' otherwise it is handed to clsCommonFunctions.CompleteTransaction.
            If bWithinTransaction = True Then
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bReturn = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Looks up one stock re-order by ID, by code (StockReOrderNo) or by description, and on
    ''' success fills all three ByRef values. Returns True only when exactly one row matches. No
    ''' match, an ambiguous match or an error returns False and leaves the ByRef values unchanged.
    ''' It queries through chlHandler.DatabaseObject rather than a clsConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, _
      ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, _
      ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""
            ' For code and description searches, the query is wrapped as a derived table aliased
            ' StockReOrder so the outer WHERE can filter on the Code alias. TOP 2 is enough rows
            ' to tell a unique match from an ambiguous one.
            If eSearch <> eSearchField.ID Then sSQL &= " SELECT TOP 2 * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [StockReOrder].[ID] "
            sSQL &= " ,StockReOrderNo As [Code] "
            sSQL &= " ,StockReOrder.[Description] "
            sSQL &= " FROM [StockReOrder] "
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [StockReOrder].[ID] = " & lID
            Else
                sSQL &= " ) As [StockReOrder] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL &= " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            ' The ID search has no TOP and filters inside the inner SELECT, so it returns every
            ' row carrying that ID.
            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False
                    ' More than one row means the code or description matches several records, so
                    ' nothing is filled. For example, two re-orders sharing a description return
                    ' two rows and the method returns False.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        ' Code is assigned without ToString, so it relies on StockReOrderNo being
                        ' non-null. Description goes through ToString, so a null description
                        ' becomes an empty string.
                        sCode = dtsDataset.Tables(0).Rows(0).Item("Code")
                        sDescription = dtsDataset.Tables(0).Rows(0).Item("Description").ToString
                        lID = dtsDataset.Tables(0).Rows(0).Item("ID")
                        Return True
                    End If

            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, or when DatasetIsEmpty gives none of its three results,
        ' since each Select case returns on its own.
        Return False
    End Function

#End Region

End Class
