' Finds the customer orders carried on a manifest and moves orders on and off a bulk pick slip.
' GetCustOrderManifestOrders returns one row per order with its status, delivery run, warehouse
' and current BulkPickSlipID. It reaches an order through a manifest line's customer order line
' or, for lines without one, through the line's consignment. UpdatesCustomerOrderPickSlip clears a
' slip from orders in three configured physical statuses and assigns it to a list of order IDs in
' those same statuses, sending both statements as one batch. The caller's connection object
' supplies the connector that runs the SQL and the handler that reports errors.
Imports ICS.Core.CentralHandlerLibrary
Imports ICS.Core.DBCommon
Imports ICS.Core.Constants

Public Class clsPrintManifestBulkSlip

    ''' <summary>
    ''' Returns Nothing if an exception is thrown. An empty result is returned as is. On a connector
    ''' error the error is reported, but whatever GetDataSet gave is still returned.
    ''' </summary>
    Public Shared Function GetCustOrderManifestOrders(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        GetCustOrderManifestOrders = Nothing
        Try
            Dim sSQL As String = ""
            Dim eResult As DBConnector.TrueFalseErrorType


            sSQL = "SELECT DISTINCT CustomerOrder.ID AS CustomerOrderID, CustomerOrder.OperationalStatusID, CustomerOrder.DeliveryRunID, CustomerOrder.BulkPickSlipID "
            sSQL += ", CustomerOrder.WarehouseID "
            sSQL += ", TMS_ManifestLine.ManifestID"
            sSQL += " FROM TMS_ManifestLine "
            sSQL += " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID "
            sSQL += " INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID"
            sSQL += " INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = TMS_CNItemLine.CustomerOrderLineID "
            ' First branch: manifest line to item line to customer order line to order. All joins
            ' are inner, so lines lacking an item line or an order line drop out here.
            sSQL += " INNER JOIN CustomerOrder ON CustomerOrderLine.ID IS NOT NULL AND CustomerOrder.ID = CustomerOrderLine.CustomerOrderID"
            sSQL += " WHERE TMS_ManifestLine.ManifestID = " & lManifestID
            ' Second branch takes lines with no customer order line and uses the consignment's
            ' order instead. UNION drops duplicates, so an order reached by both branches
            ' appears once.
            sSQL += " UNION "
            sSQL += "SELECT DISTINCT CustomerOrder.ID AS CustomerOrderID, CustomerOrder.OperationalStatusID, CustomerOrder.DeliveryRunID, CustomerOrder.BulkPickSlipID "
            sSQL += ", CustomerOrder.WarehouseID "
            sSQL += ", TMS_ManifestLine.ManifestID"
            sSQL += " FROM TMS_ManifestLine "
            sSQL += " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID "
            sSQL += " LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID"
            sSQL += " LEFT JOIN CustomerOrderLine ON CustomerOrderLine.ID = TMS_CNItemLine.CustomerOrderLineID "
            sSQL += " INNER JOIN CustomerOrder ON CustomerOrder.ID = TMS_Consignment.CustomerOrderID "
            ' The left joins keep lines whose item line or order line is missing, and the IS NULL
            ' filter keeps only those. The two branches therefore draw on separate sets of
            ' manifest lines.
            sSQL += " WHERE TMS_ManifestLine.ManifestID = " & lManifestID & " AND CustomerOrderLine.ID IS NULL  "


            ' ORDER BY after a UNION sorts the combined result and refers to the output column
            ' name. Descending order puts orders on the largest slip ID first.
            sSQL += " ORDER BY BulkPickSlipID DESC "


            GetCustOrderManifestOrders = typConnection.dbcConnector.GetDataSet(sSQL)
            eResult = typConnection.dbcConnector.DatasetIsEmpty(GetCustOrderManifestOrders)

            If eResult = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Builds a clear statement and an optional assign statement in one string and runs them with a
    ''' single ExecSQL call. The clear comes first, so an order that is both on the old slip and in
    ''' lstOrders ends with lBulkSlipID.
    ''' </summary>
    Public Shared Sub UpdatesCustomerOrderPickSlip(ByVal lstOrders As List(Of Long), ByVal lBulkSlipID As Long, ByVal typConnection As clsConnectionVars)
        Try
            Dim sSQL As String = ""
            Dim i As Integer

            ' Releases every order currently on this slip, but only those in the three statuses
            ' looked up below. Orders in any other status keep the slip ID.
            sSQL = sSQL & " UPDATE CustomerOrder SET BulkPickSlipID = 0 WHERE BulkPickSlipID = " & lBulkSlipID
            sSQL += " AND CustomerOrder.OperationalStatusID IN("
            ' The three status values come from the CUSTOMER_ORDER_PHYSICAL_STATUS parameter with
            ' keys 3, 5 and 4 and are inlined as numbers. The assign step repeats the same three
            ' lookups, so both steps act on the same status set.
            sSQL &= clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 3, ManageParameters.ReturnTypes.NumField1, False)
            sSQL += ", " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 5, ManageParameters.ReturnTypes.NumField1, False)
            sSQL += ", " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 4, ManageParameters.ReturnTypes.NumField1, False)
            ' The line break separates the two statements in the batch.
            sSQL += ")" & vbNewLine

            ' An empty list skips the assign step, so the call only clears the slip.
            If lstOrders.Count > 0 Then
                sSQL = sSQL & " UPDATE CustomerOrder SET BulkPickSlipID = " & lBulkSlipID
                sSQL += " WHERE ID IN ("
                ' Joins the IDs with commas. For example, {12, 40, 7} gives "WHERE ID IN (12, 40,
                ' 7)".
                For i = 0 To lstOrders.Count - 1
                    If i > 0 Then
                        sSQL += ", "
                    End If
                    sSQL &= lstOrders.Item(i)
                Next
                sSQL += ")"

                sSQL += " AND CustomerOrder.OperationalStatusID IN("
                sSQL &= clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 3, ManageParameters.ReturnTypes.NumField1, False)
                sSQL += ", " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 5, ManageParameters.ReturnTypes.NumField1, False)
                sSQL += ", " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 4, ManageParameters.ReturnTypes.NumField1, False)
                sSQL += ")"
            End If

            typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            ' Exceptions are reported and not rethrown, so the caller cannot tell whether the
            ' batch ran.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
