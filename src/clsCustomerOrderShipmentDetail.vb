' Reads, writes and totals shipment detail rows in the OrderShipmentDetail table and their barcode
' labels in OrderShipmentDetailLabel, mapping them to and from cls_CustomerOrderShipmentDetail
' objects held on a cls_CustomerOrder. The GetSQL_ functions build SQL text, the connector in
' typConnection runs it, and the Populate_ functions copy the returned DataSet rows into objects.
' Loading a detail also loads its labels and points each label back at that detail. Saving
' replaces rather than edits: SaveOrderShipmentDetails deletes all of the order's detail rows,
' reinserts them and takes each new database identity as the detail's ID.
' SaveOrderShipmentDetailLabels must then run, because its label inserts read that new ID through
' each label's back-reference. Every method catches its own exceptions, reports them through the
' connection's error handler and returns its preset or fallback value instead of throwing.
Imports DBConnector
Imports DBConnector.clsDBConnector
Imports CentralHandlerLibrary.CentralHandler
Imports SystemPublicInterface

''' <summary>
''' The class holds only Shared functions and keeps no state of its own. The only state shared
''' between calls is the typConnection passed to each one: its dbcConnector runs the SQL and the
''' transactions, and its chlHandler reports errors.
''' </summary>
Public Class clsCustomerOrderShipmentDetail
    ''' <summary>
    ''' Builds the detail query with the caller's clause and fills one object from the first
    ''' returned row. The clause must be complete SQL text such as "WHERE [ID] = 7", because it is
    ''' appended unchanged after the derived table. If nothing matches, the object comes back
    ''' unfilled. This function does the same work as the string overload of GetOrderShipmentDetail.
    ''' </summary>
    Public Shared Function GetCustomerOrderShipmentDetail(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_CustomerOrderShipmentDetail
        ' Preset so that a caller still receives an object rather than Nothing when building,
        ' running or mapping the query throws.
        GetCustomerOrderShipmentDetail = New cls_CustomerOrderShipmentDetail
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_CustomerOrderShipmentDetail(typConnection, sSearchClause)
            GetCustomerOrderShipmentDetail = Populate_OrderShipmentDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the join in a derived table named CustomerOrderShipmentDetail so that sCondition can
    ''' filter and sort on the output names without table prefixes, including the computed
    ''' PackageCode and CommodityID. With the default empty condition, every detail row is returned.
    ''' </summary>
    Public Shared Function GetSQL_CustomerOrderShipmentDetail(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_CustomerOrderShipmentDetail = ""
        Try
            GetSQL_CustomerOrderShipmentDetail = " SELECT * FROM (" & vbNewLine
            GetSQL_CustomerOrderShipmentDetail &= " SELECT " & vbNewLine
            ' ID is qualified because the joined PARAM table also has an ID column, as the join
            ' condition below shows.
            GetSQL_CustomerOrderShipmentDetail &= "  OrderShipmentDetail.[ID] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetail &= ", [ReferenceTypeID] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetail &= ", [ReferenceID] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetail &= ", [Qty] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetail &= ", [PackageTypeID] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetail &= ", P_PACKAGETYPE.Code AS PackageCode " & vbNewLine
            GetSQL_CustomerOrderShipmentDetail &= ", [PackageWeight] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetail &= ", [TotalWeight] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetail &= ", [Length] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetail &= ", [Width] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetail &= ", [Height] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetail &= ", [Volume] " & vbNewLine
            ' CommodityID is not stored on the detail row. Like PackageCode above, it is read from
            ' the package type's PARAM record.
            GetSQL_CustomerOrderShipmentDetail &= ", CommodityID = P_PACKAGETYPE.NumField8 " & vbNewLine
            GetSQL_CustomerOrderShipmentDetail &= " FROM OrderShipmentDetail " & vbNewLine
            ' This is an inner join, so a detail whose PackageTypeID has no matching PARAM row is
            ' left out of every query built here.
            GetSQL_CustomerOrderShipmentDetail &= " JOIN PARAM P_PACKAGETYPE ON OrderShipmentDetail.PackageTypeID = P_PACKAGETYPE.ID "
            GetSQL_CustomerOrderShipmentDetail &= " ) AS [CustomerOrderShipmentDetail] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetail &= sCondition & vbNewLine
        Catch ex As Exception
            ' On failure the text becomes a call to LogCriticalError naming this method, so a
            ' caller that runs the result executes that call instead of a half-built query.
            GetSQL_CustomerOrderShipmentDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Appends one object per dataset row to the order's CustomerOrderShipmentDetails without
    ''' clearing the list first, so calling it twice on the same order doubles the list. Each row
    ''' goes through Populate_OrderShipmentDetail, which checks the dataset again and runs one label
    ''' query per row. The result is False only when an exception reaches this method's handler.
    ''' </summary>
    Public Shared Function PopulateOrderShipmentDetails(ByVal typCustomerOrder As cls_CustomerOrder, ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim typOrderShipmentDetail As cls_CustomerOrderShipmentDetail
            With typCustomerOrder
                ' An empty table gives no iterations, so an order with no shipment rows still
                ' returns True.
                For iRow As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                    typOrderShipmentDetail = Populate_OrderShipmentDetail(dtsDataset, typConnection, iRow)
                    .CustomerOrderShipmentDetails.Add(typOrderShipmentDetail)
                Next
            End With
            PopulateOrderShipmentDetails = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            PopulateOrderShipmentDetails = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the order's details as an editable DataSet rather than as objects. The single table
    ''' is renamed ShipmentDetails, and its ID column becomes an auto-increment primary key so that
    ''' rows added on the client get keys of their own.
    ''' </summary>
    Public Shared Function GetCustomerOrderShipmentDetails(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As DataSet
        Try
            Dim dtsOrderShipmentDetail As DataSet
            Dim sSQL As String = ""
            ' For an order with ID 1001, the condition reads WHERE ReferenceTypeID = (integer of
            ' ReferenceType.CustomerOrder) AND ReferenceID = 1001 ORDER BY ID. It is applied to
            ' the derived table built by GetSQL_CustomerOrderShipmentDetail.
            sSQL = GetSQL_CustomerOrderShipmentDetail(typConnection, "WHERE ReferenceTypeID = " & ReferenceType.CustomerOrder & " AND ReferenceID = " & typCustomerOrder.ID & " ORDER BY ID")
            dtsOrderShipmentDetail = typConnection.dbcConnector.GetDataSet(sSQL)
            ' An empty result is handled like a filled one, so an order with no details still gets
            ' a named, keyed table that rows can be added to.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsOrderShipmentDetail)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case Else 'Nothing or false
                    gcmlFunction.SetDefault(dtsOrderShipmentDetail, "")
                    gcmlFunction.MakeDefault(dtsOrderShipmentDetail, "")
                    dtsOrderShipmentDetail.Tables(0).TableName = "ShipmentDetails"
                    ' AcceptChanges runs after the defaults are applied so those changes are not
                    ' seen as pending edits; every loaded row then counts as Unchanged.
                    dtsOrderShipmentDetail.AcceptChanges()
            End Select
            ' The default value is cleared because an auto-increment column supplies its own
            ' values for new rows.
            dtsOrderShipmentDetail.Tables(0).Columns("ID").DefaultValue = Nothing
            dtsOrderShipmentDetail.Tables(0).Columns("ID").AutoIncrement = True
            ' DateTime.Ticks counts 100-nanosecond intervals, so the seed is a very large number
            ' that grows with each call. With the default step of 1, new rows get IDs counting up
            ' from that clock value.
            dtsOrderShipmentDetail.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks
            Dim parent_dc(0) As DataColumn
            parent_dc(0) = dtsOrderShipmentDetail.Tables(0).Columns("ID")
            ' Setting PrimaryKey makes ID unique within the table. Rows.Find can then locate a row
            ' by ID, and adding a row with an existing ID raises an error.
            dtsOrderShipmentDetail.Tables(0).PrimaryKey = parent_dc
            GetCustomerOrderShipmentDetails = dtsOrderShipmentDetail
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fills one object from row iRow of the first table, but only when the connector reports the
    ''' dataset as not empty. For an empty dataset or a reported error, the blank object created
    ''' here is returned. iRow must be a valid row index; otherwise the exception is caught and the
    ''' partly filled object is returned.
    ''' </summary>
    Public Shared Function Populate_OrderShipmentDetail(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_CustomerOrderShipmentDetail
        Populate_OrderShipmentDetail = New cls_CustomerOrderShipmentDetail
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim dtrDatarow As DataRow = dtsDataset.Tables(0).Rows(iRow)
                    With Populate_OrderShipmentDetail
                        ' Values are assigned straight from the row with no DBNull checks. A null
                        ' in a column whose property type cannot hold DBNull raises an exception,
                        ' which is caught below and leaves the later fields unset.
                        .ID = dtrDatarow("ID")
                        .ReferenceTypeID = dtrDatarow("ReferenceTypeID")
                        .ReferenceID = dtrDatarow("ReferenceID")
                        .Qty = dtrDatarow("Qty")
                        .PackageTypeID = dtrDatarow("PackageTypeID")
                        .PackageWeight = dtrDatarow("PackageWeight")
                        .TotalWeight = dtrDatarow("TotalWeight")
                        .Length = dtrDatarow("Length")
                        .Width = dtrDatarow("Width")
                        .Height = dtrDatarow("Height")
                        .Volume = dtrDatarow("Volume")
                        ._CommodityID = dtrDatarow("CommodityID")
                        ' Labels are loaded by this detail's ID, so .ID must be assigned first.
                        ' The loop then gives each label a reference back to this detail, which
                        ' GetSQL_Insert_OrderShipmentDetailLabel later reads to get the parent ID.
                        ._CustomerOrderShipmentDetailLabels = GetOrderShipmentDetailLabels(.ID, typConnection)
                        ' GetOrderShipmentDetailLabels returns Nothing when mapping the label rows
                        ' throws, hence this check.
                        If ._CustomerOrderShipmentDetailLabels IsNot Nothing Then
                            For Each typLabel As cls_CustomerOrderShipmentDetailLabel In ._CustomerOrderShipmentDetailLabels
                                typLabel._CustomerOrderShipmentDetail = Populate_OrderShipmentDetail
                            Next
                        End If
                    End With
                    dtrDatarow = Nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs one UPDATE inside its own transaction and commits only when execution succeeded. If
    ''' either execution or commit fails, it rolls back and reports the connector's stored error.
    ''' The result is True only after a successful commit.
    ''' </summary>
    Public Shared Function UpdateOrderShipmentDetail(ByVal typOrderShipmentDetail As cls_CustomerOrderShipmentDetail, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateOrderShipmentDetail = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_OrderShipmentDetail(typOrderShipmentDetail, typConnection)
            UpdateOrderShipmentDetail = typConnection.dbcConnector.ExecTransaction(sSQL)
            If UpdateOrderShipmentDetail Then UpdateOrderShipmentDetail = typConnection.dbcConnector.CommitTransaction()
            If Not UpdateOrderShipmentDetail Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' Rollback is attempted here too, because the exception may be raised after
            ' BeginTransaction has already opened a transaction.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same begin, execute, then commit or roll back sequence as
    ''' UpdateOrderShipmentDetail, but for one INSERT. Unlike SaveOrderShipmentDetails, it does not
    ''' read the new row's identity back into the object.
    ''' </summary>
    Public Shared Function InsertOrderShipmentDetail(ByVal typOrderShipmentDetail As cls_CustomerOrderShipmentDetail, ByVal typConnection As clsConnectionVars) As Boolean
        InsertOrderShipmentDetail = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_OrderShipmentDetail(typOrderShipmentDetail, typConnection)
            InsertOrderShipmentDetail = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertOrderShipmentDetail Then InsertOrderShipmentDetail = typConnection.dbcConnector.CommitTransaction()
            If Not InsertOrderShipmentDetail Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Clears the connector's stored error after reporting it, so that error is no
                ' longer held for later calls. UpdateOrderShipmentDetail does not take this step.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' ID is left out so that the database assigns it. PackageCode and CommodityID are not written
    ''' either, since the read query takes them from the PARAM join. Each value is joined in as VB's
    ''' string form of the property, with no quotes around it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_OrderShipmentDetail(ByVal typOrderShipmentDetail As cls_CustomerOrderShipmentDetail, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_OrderShipmentDetail = ""
        Try
            With typOrderShipmentDetail
                GetSQL_Insert_OrderShipmentDetail = " INSERT INTO [OrderShipmentDetail] "
                GetSQL_Insert_OrderShipmentDetail &= " ( "
                GetSQL_Insert_OrderShipmentDetail &= "  [ReferenceTypeID] "
                GetSQL_Insert_OrderShipmentDetail &= ", [ReferenceID] "
                GetSQL_Insert_OrderShipmentDetail &= ", [Qty] "
                GetSQL_Insert_OrderShipmentDetail &= ", [PackageTypeID] "
                GetSQL_Insert_OrderShipmentDetail &= ", [PackageWeight] "
                GetSQL_Insert_OrderShipmentDetail &= ", [TotalWeight] "
                GetSQL_Insert_OrderShipmentDetail &= ", [Length] "
                GetSQL_Insert_OrderShipmentDetail &= ", [Width] "
                GetSQL_Insert_OrderShipmentDetail &= ", [Height] "
                GetSQL_Insert_OrderShipmentDetail &= ", [Volume] "
                GetSQL_Insert_OrderShipmentDetail &= " ) "
                GetSQL_Insert_OrderShipmentDetail &= " VALUES "
                GetSQL_Insert_OrderShipmentDetail &= " ( "
                ' The VALUES list must follow the same column order as the list above. For
                ' example, ReferenceTypeID 2, ReferenceID 1001 and Qty 3 start it as ( 2, 1001, 3.
                GetSQL_Insert_OrderShipmentDetail &= "  " & .ReferenceTypeID
                GetSQL_Insert_OrderShipmentDetail &= ", " & .ReferenceID
                GetSQL_Insert_OrderShipmentDetail &= ", " & .Qty
                GetSQL_Insert_OrderShipmentDetail &= ", " & .PackageTypeID
                GetSQL_Insert_OrderShipmentDetail &= ", " & .PackageWeight
                GetSQL_Insert_OrderShipmentDetail &= ", " & .TotalWeight
                GetSQL_Insert_OrderShipmentDetail &= ", " & .Length
                GetSQL_Insert_OrderShipmentDetail &= ", " & .Width
                GetSQL_Insert_OrderShipmentDetail &= ", " & .Height
                GetSQL_Insert_OrderShipmentDetail &= ", " & .Volume
                GetSQL_Insert_OrderShipmentDetail &= " ) "
            End With
        Catch ex As Exception
            GetSQL_Insert_OrderShipmentDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the sql insert statement for an orders shipment detail label.
    ''' </summary>
    Public Shared Function GetSQL_Insert_OrderShipmentDetailLabel(ByVal typOrderShipmentDetailLabel As cls_CustomerOrderShipmentDetailLabel, ByVal typConnection As clsConnectionVars) As String
        ' Preset to an empty string, which is what the function returns if building fails. Unlike
        ' the detail insert, this function has no LogCriticalError fallback.
        GetSQL_Insert_OrderShipmentDetailLabel = ""
        Try
            With typOrderShipmentDetailLabel
                GetSQL_Insert_OrderShipmentDetailLabel = " INSERT INTO [OrderShipmentDetailLabel] "
                GetSQL_Insert_OrderShipmentDetailLabel &= " ( "
                GetSQL_Insert_OrderShipmentDetailLabel &= "  [OrderShipmentDetailID] "
                GetSQL_Insert_OrderShipmentDetailLabel &= ", [ItemNo] "
                GetSQL_Insert_OrderShipmentDetailLabel &= ", [Barcode] "
                GetSQL_Insert_OrderShipmentDetailLabel &= ", [BarcodeFormatEnum] "
                GetSQL_Insert_OrderShipmentDetailLabel &= " ) "
                GetSQL_Insert_OrderShipmentDetailLabel &= " VALUES "
                GetSQL_Insert_OrderShipmentDetailLabel &= " ( "
                ' The parent ID comes from the label's back-reference, not from the detail the
                ' caller is looping over. The reference must therefore point at a detail that
                ' already holds its saved database ID.
                GetSQL_Insert_OrderShipmentDetailLabel &= "  " & ._CustomerOrderShipmentDetail.ID
                GetSQL_Insert_OrderShipmentDetailLabel &= ", " & .ItemNo
                ' Barcode is the only text value, and it passes through the connector's Str2SQL
                ' before being joined into the statement. The numeric values are joined directly.
                GetSQL_Insert_OrderShipmentDetailLabel &= ", " & typConnection.dbcConnector.Str2SQL(.Barcode)
                ' The enum is written as its underlying integer, and
                ' Populate_OrderShipmentDetailLabels reads that integer back into
                ' BarcodeFormatEnum.
                GetSQL_Insert_OrderShipmentDetailLabel &= ", " & CInt(.BarcodeFormatEnum)
                GetSQL_Insert_OrderShipmentDetailLabel &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every stored column except ID on the row whose ID matches the object, so all
    ''' fields must be set on the object, not only the changed ones. An ID that matches no row
    ''' leaves the table unchanged.
    ''' </summary>
    Public Shared Function GetSQL_Update_OrderShipmentDetail(ByVal typOrderShipmentDetail As cls_CustomerOrderShipmentDetail, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_OrderShipmentDetail = ""
        Try
            With typOrderShipmentDetail
                GetSQL_Update_OrderShipmentDetail = " UPDATE [OrderShipmentDetail] "
                GetSQL_Update_OrderShipmentDetail &= " SET "
                GetSQL_Update_OrderShipmentDetail &= "  [ReferenceTypeID] = " & .ReferenceTypeID
                GetSQL_Update_OrderShipmentDetail &= ", [ReferenceID] = " & .ReferenceID
                GetSQL_Update_OrderShipmentDetail &= ", [Qty] = " & .Qty
                GetSQL_Update_OrderShipmentDetail &= ", [PackageTypeID] = " & .PackageTypeID
                GetSQL_Update_OrderShipmentDetail &= ", [PackageWeight] = " & .PackageWeight
                GetSQL_Update_OrderShipmentDetail &= ", [TotalWeight] = " & .TotalWeight
                GetSQL_Update_OrderShipmentDetail &= ", [Length] = " & .Length
                GetSQL_Update_OrderShipmentDetail &= ", [Width] = " & .Width
                GetSQL_Update_OrderShipmentDetail &= ", [Height] = " & .Height
                GetSQL_Update_OrderShipmentDetail &= ", [Volume] = " & .Volume
                GetSQL_Update_OrderShipmentDetail &= " WHERE "
                GetSQL_Update_OrderShipmentDetail &= " [ID] "
                GetSQL_Update_OrderShipmentDetail &= " = "
                GetSQL_Update_OrderShipmentDetail &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes one detail by its ID. Its labels in OrderShipmentDetailLabel are not touched by this
    ''' statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_OrderShipmentDetail(ByVal typOrderShipmentDetail As cls_CustomerOrderShipmentDetail, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_OrderShipmentDetail = ""
        Try
            GetSQL_Delete_OrderShipmentDetail = " DELETE [OrderShipmentDetail] "
            GetSQL_Delete_OrderShipmentDetail &= " WHERE "
            GetSQL_Delete_OrderShipmentDetail &= " [ID] = " & typOrderShipmentDetail.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every detail stored under the order. Rows are matched on both ReferenceID and
    ''' ReferenceTypeID, so rows of other reference types that share the same ID are kept. For order
    ''' 1001, the clause is WHERE [ReferenceID] = 1001 AND [ReferenceTypeID] = followed by the
    ''' CustomerOrder value.
    ''' </summary>
    Public Shared Function GetSQL_Delete_CustomerOrderShipmentDetail(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_CustomerOrderShipmentDetail = ""
        Try
            GetSQL_Delete_CustomerOrderShipmentDetail = " DELETE [OrderShipmentDetail] "
            GetSQL_Delete_CustomerOrderShipmentDetail &= " WHERE "
            GetSQL_Delete_CustomerOrderShipmentDetail &= " [ReferenceID] = " & typCustomerOrder.ID
            GetSQL_Delete_CustomerOrderShipmentDetail &= " AND [ReferenceTypeID] = " & ReferenceType.CustomerOrder
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Returns the sql delete statement for an orders shipment detail labels.
    ''' </summary>
    ''' <param name="typCustomerOrderShipmentDetail">Reference shipment detail object passed in.</param>
    Public Shared Function GetSQL_Delete_CustomerOrderShipmentDetailLabels(ByVal typCustomerOrderShipmentDetail As cls_CustomerOrderShipmentDetail, ByVal typConnection As clsConnectionVars) As String
        ' Matches labels by their parent detail ID, so the detail passed in must carry the ID its
        ' labels are stored under.
        GetSQL_Delete_CustomerOrderShipmentDetailLabels = ""
        Try
            GetSQL_Delete_CustomerOrderShipmentDetailLabels = " DELETE [OrderShipmentDetailLabel] "
            GetSQL_Delete_CustomerOrderShipmentDetailLabels &= " WHERE "
            GetSQL_Delete_CustomerOrderShipmentDetailLabels &= " [OrderShipmentDetailID] = " & typCustomerOrderShipmentDetail.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Produce an orders shipment detail.
    ''' </summary>
    Public Shared Function GetOrderShipmentDetail(ByVal lOrderShipmentDetailID As Long, ByVal typConnection As clsConnectionVars) As cls_CustomerOrderShipmentDetail
        GetOrderShipmentDetail = New cls_CustomerOrderShipmentDetail
        Try
            ' Hands a full clause to the string overload; for ID 57 the clause is " WHERE [ID] =
            ' 57".
            GetOrderShipmentDetail = GetOrderShipmentDetail(" WHERE [ID] = " & lOrderShipmentDetailID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Produce an orders shipment detail.
    ''' </summary>
    Public Shared Function GetOrderShipmentDetail(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_CustomerOrderShipmentDetail
        ' Takes the same steps as GetCustomerOrderShipmentDetail: build the detail query with the
        ' clause, run it, and map only the first row.
        GetOrderShipmentDetail = New cls_CustomerOrderShipmentDetail
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_CustomerOrderShipmentDetail(typConnection, sSearchClause)
            GetOrderShipmentDetail = Populate_OrderShipmentDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Save orders shipment details.
    ''' </summary>
    ''' <param name="typCustomerOrder">The orders details are those in the orders object.</param>
    Public Shared Function SaveOrderShipmentDetails(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As Boolean
        ' Unlike InsertOrderShipmentDetail, this method neither begins nor commits a transaction,
        ' so opening and closing one is left to the caller. Because the rows are deleted and
        ' reinserted, every save gives the details new IDs.
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Delete_CustomerOrderShipmentDetail(typCustomerOrder, typConnection)
            SaveOrderShipmentDetails = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Inserts are attempted only after the delete succeeds. A failed delete returns False
            ' without changing the objects.
            If SaveOrderShipmentDetails Then
                ' Each detail is rebound to this order before its INSERT is built, so details
                ' taken from elsewhere are saved under this order.
                For Each typOrderShipmentDetail As cls_CustomerOrderShipmentDetail In typCustomerOrder.CustomerOrderShipmentDetails
                    With typOrderShipmentDetail
                        .ReferenceID = typCustomerOrder.ID
                        .ReferenceTypeID = ReferenceType.CustomerOrder
                    End With
                    sSQL = GetSQL_Insert_OrderShipmentDetail(typOrderShipmentDetail, typConnection)
                    SaveOrderShipmentDetails = typConnection.dbcConnector.ExecTransaction(sSQL)
                    ' The detail takes its new ID, which its labels are saved under.
                    If SaveOrderShipmentDetails Then typOrderShipmentDetail.ID = typConnection.dbcConnector.Identity
                    ' Stops at the first failed insert. Details after it keep their previous IDs
                    ' and are not inserted.
                    If SaveOrderShipmentDetails = False Then Exit For
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Delete and re/insert all orders shipment detail labels.
    ''' </summary>
    Public Shared Function SaveOrderShipmentDetailLabels(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As Boolean
        ' Builds one batch of statements separated by new lines. For each detail, the batch
        ' deletes that detail's stored labels and then inserts each label, and the whole text is
        ' passed to clsCommonFunctions.CompleteTransaction. This must run after
        ' SaveOrderShipmentDetails, because the deletes use each detail's current ID and the
        ' inserts read it through each label's back-reference. With no details, the batch text is
        ' empty.
        Try
            Dim sSQL As String = ""

            ' Every detail must carry a label list, even an empty one. Iterating a list that is
            ' Nothing throws, and the method then returns False without running any part of the
            ' batch.
            For Each typCustomerOrderShipmentDetail As cls_CustomerOrderShipmentDetail In typCustomerOrder.CustomerOrderShipmentDetails
                'Delete labels for this detail
                sSQL &= GetSQL_Delete_CustomerOrderShipmentDetailLabels(typCustomerOrderShipmentDetail, typConnection) & vbNewLine

                'Insert labels for this detail
                For Each typCustomerOrderShipmentDetailLabel As cls_CustomerOrderShipmentDetailLabel In typCustomerOrderShipmentDetail._CustomerOrderShipmentDetailLabels
                    sSQL &= GetSQL_Insert_OrderShipmentDetailLabel(typCustomerOrderShipmentDetailLabel, typConnection) & vbNewLine
                Next
            Next

            SaveOrderShipmentDetailLabels = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the subcontractors offered for the order's customer and destination. When a row has
    ''' Default = 1, its ID, ChargeAccountID and CalculateAccountID are copied onto the order. The
    ''' result is True only in that case; an empty result, no default row, a reported query error or
    ''' an exception all give False.
    ''' </summary>
    Public Shared Function GetDefaultSubcontractor(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_GetDefaultSubcontractor(typCustomerOrder.CustomerID, typCustomerOrder.DestinationID, typConnection)

            Dim dtsSubcontractors As DataSet
            dtsSubcontractors = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSubcontractors)
                ' The error case does not return here; it falls through to the final Return False.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    'Find Default
                    Dim dtrDefault As DataRow = (From dtrRow As DataRow In dtsSubcontractors.Tables(0) Where dtrRow.Item("Default") = 1).FirstOrDefault()

                    If dtrDefault Is Nothing Then
                        Return False
                    Else
                        typCustomerOrder.SubcontractorID = dtrDefault.Item("ID")
                        typCustomerOrder.SubcontractorChargeAccountID = dtrDefault.Item("ChargeAccountID")
                        typCustomerOrder.SubcontractorCalcAccountID = dtrDefault.Item("CalculateAccountID")
                        Return True
                    End If
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' The SQL text is not built here. It is the statement stored for the grid named
    ''' frmDeliveryChargeAccountListbox, fetched through clsGridInfo, with its placeholders replaced
    ''' by the two IDs. GetDefaultSubcontractor passes CustomerID as the debtor and DestinationID as
    ''' the sender or receiver.
    ''' </summary>
    Public Shared Function GetSQL_GetDefaultSubcontractor(ByVal lDebtorID As Long, ByVal lSenderReceiverID As Long, ByVal typConnection As clsConnectionVars) As String
        Try
            Dim sSql As String = clsGridInfo.GetSQLStatement("WHERE Name = 'frmDeliveryChargeAccountListbox' ", typConnection).SQL_Statement
            ' Replace swaps every occurrence; for debtor 12 and destination 40, each
            ' %SENDERRECEIVERID% becomes 40 and each %DEBTORID% becomes 12. A placeholder that is
            ' absent leaves the text unchanged.
            sSql = Replace(sSql, "%SENDERRECEIVERID%", lSenderReceiverID)
            sSql = Replace(sSql, "%DEBTORID%", lDebtorID)
            GetSQL_GetDefaultSubcontractor = sSql
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Loads a detail's labels by its ID and returns an empty list when there are none. When
    ''' mapping the rows throws, it returns Nothing.
    ''' </summary>
    Private Shared Function GetOrderShipmentDetailLabels(ByVal ID As Int64, ByVal typConnection As clsConnectionVars) As List(Of cls_CustomerOrderShipmentDetailLabel)
        GetOrderShipmentDetailLabels = New List(Of cls_CustomerOrderShipmentDetailLabel)
        Try
            Dim sSQL As String = ""

            ' For detail ID 15, the condition is WHERE OrderShipmentDetailID = 15.
            sSQL = GetSQL_CustomerOrderShipmentDetailLabels(typConnection, $"WHERE OrderShipmentDetailID = {ID}")
            GetOrderShipmentDetailLabels = Populate_OrderShipmentDetailLabels(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same derived-table shape as the detail query, so the condition refers to plain
    ''' column names. There is no join here, and the condition argument is required.
    ''' </summary>
    Private Shared Function GetSQL_CustomerOrderShipmentDetailLabels(ByVal typConnection As clsConnectionVars, ByVal sCondition As String) As String
        GetSQL_CustomerOrderShipmentDetailLabels = ""
        Try
            GetSQL_CustomerOrderShipmentDetailLabels = " SELECT * FROM (" & vbNewLine
            GetSQL_CustomerOrderShipmentDetailLabels &= " SELECT " & vbNewLine
            GetSQL_CustomerOrderShipmentDetailLabels &= "  [ID] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetailLabels &= ", [OrderShipmentDetailID] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetailLabels &= ", [ItemNo] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetailLabels &= ", [Barcode] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetailLabels &= ", [BarcodeFormatEnum] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetailLabels &= " FROM OrderShipmentDetailLabel " & vbNewLine
            GetSQL_CustomerOrderShipmentDetailLabels &= " ) AS [CustomerOrderShipmentDetailLabel] " & vbNewLine
            GetSQL_CustomerOrderShipmentDetailLabels &= sCondition & vbNewLine
        Catch ex As Exception
            GetSQL_CustomerOrderShipmentDetailLabels = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Maps every row of the first table without a DatasetIsEmpty check, so an empty table yields
    ''' an empty list. OrderShipmentDetailID is selected but not copied;
    ''' Populate_OrderShipmentDetail links each label to its detail instead. When an exception is
    ''' caught, the function ends without a Return and so yields Nothing.
    ''' </summary>
    Private Shared Function Populate_OrderShipmentDetailLabels(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_CustomerOrderShipmentDetailLabel)
        Try
            Dim typOrderShipmentDetailLabels As New List(Of cls_CustomerOrderShipmentDetailLabel)
            Dim typOrderShipmentDetailLabel As cls_CustomerOrderShipmentDetailLabel

            For Each dtrDatarow As DataRow In dtsDataset.Tables(0).Rows()
                typOrderShipmentDetailLabel = New cls_CustomerOrderShipmentDetailLabel
                With typOrderShipmentDetailLabel
                    .ID = dtrDatarow("ID")
                    .ItemNo = dtrDatarow("ItemNo")
                    .Barcode = dtrDatarow("Barcode")
                    .BarcodeFormatEnum = dtrDatarow("BarcodeFormatEnum")
                End With
                typOrderShipmentDetailLabels.Add(typOrderShipmentDetailLabel)
            Next

            Return typOrderShipmentDetailLabels
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sums package weight, total weight and volume over all detail rows under one reference, for
    ''' any reference type. Each value goes through ToString and Val. When no rows match, each sum
    ''' is NULL, which becomes an empty string and then 0; two rows with TotalWeight 12 and 8 give
    ''' 20.
    ''' </summary>
    Public Shared Function GetShipmentTotals(iReferenceTypeID As ReferenceType, lReferenceID As Int64, typConnection As clsConnectionVars) As cls_CustomerOrderShipmentTotals
        GetShipmentTotals = New cls_CustomerOrderShipmentTotals
        Try
            Dim dtsOrderShipmentDetail As DataSet

            Dim sSQL As String = ""
            sSQL = GetSQL_GetShipmentTotals(iReferenceTypeID, lReferenceID, typConnection)
            dtsOrderShipmentDetail = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsOrderShipmentDetail)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Left empty on purpose: with no result rows, the totals keep the values the new
                ' object starts with.
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    With GetShipmentTotals
                        .PackageWeight = Val(dtsOrderShipmentDetail.Tables(0).Rows(0).Item("PackageWeight").ToString())
                        .TotalWeight = Val(dtsOrderShipmentDetail.Tables(0).Rows(0).Item("TotalWeight").ToString())
                        .TotalVolume = Val(dtsOrderShipmentDetail.Tables(0).Rows(0).Item("TotalVolume").ToString())
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This is an aggregate without GROUP BY, so the query returns one row even when no detail
    ''' matches, with NULL in each sum. The enum is joined in as its integer value.
    ''' </summary>
    Private Shared Function GetSQL_GetShipmentTotals(iReferenceTypeID As ReferenceType, lReferenceID As Int64, typConnection As clsConnectionVars) As String
        Try
            GetSQL_GetShipmentTotals = ""
            GetSQL_GetShipmentTotals &= " SELECT " & vbNewLine
            GetSQL_GetShipmentTotals &= "    SUM(PackageWeight) AS PackageWeight " & vbNewLine
            GetSQL_GetShipmentTotals &= "  , SUM(TotalWeight) AS TotalWeight " & vbNewLine
            GetSQL_GetShipmentTotals &= "  , SUM(Volume) AS TotalVolume " & vbNewLine
            GetSQL_GetShipmentTotals &= " FROM OrderShipmentDetail " & vbNewLine
            GetSQL_GetShipmentTotals &= " WHERE ReferenceTypeID = " & iReferenceTypeID & vbNewLine
            GetSQL_GetShipmentTotals &= " AND   ReferenceID = " & lReferenceID & vbNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
