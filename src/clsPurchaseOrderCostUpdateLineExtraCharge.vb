' Converts rows of the PurchaseOrderCostUpdateLineExtraCharge table into
' cls_PurchaseOrderCostUpdateLineExtraCharge objects, builds the SELECT, INSERT, UPDATE and DELETE
' text for that table, and saves a cost update's charges by deleting its existing rows and then
' inserting each charge in its LineExtraCharges list. Two lookups report whether purchase orders
' are already linked to another cost update, ignoring updates whose status matches a value read
' from the parameter table. All methods are Shared and keep no state; each receives the connection
' and its error handler through clsConnectionVars.
Imports DBConnector
Imports CentralHandlerLibrary


Public Class clsPurchaseOrderCostUpdateLineExtraCharge

    ''' <summary>
    ''' Copies only the columns that exist in the row's table, so a query that selects fewer columns
    ''' leaves the other properties at their defaults. ProductID is stored in _ProductID, and the
    ''' SELECT built by GetSQL_PurchaseOrderCostUpdateLineExtraCharge does not return ProductID, so
    ''' that value is set only when the caller's query adds the column. A DBNull in any copied
    ''' column makes CLng or CDbl throw. The handler then reports the error, and the partly filled
    ''' object is still returned.
    ''' </summary>
    Public Shared Function Populate_PurchaseOrderCostUpdateLineExtraCharge(rowLineExtraCharge As DataRowView, typConnection As clsConnectionVars) As cls_PurchaseOrderCostUpdateLineExtraCharge
        Dim typPurchaseOrderCostUpdateLineExtraCharge As New cls_PurchaseOrderCostUpdateLineExtraCharge
        Try
            With rowLineExtraCharge
                If rowLineExtraCharge.DataView.Table.Columns.Contains("ID") Then typPurchaseOrderCostUpdateLineExtraCharge.ID = CLng(.Item("ID"))
                If rowLineExtraCharge.DataView.Table.Columns.Contains("PurchaseOrderCostUpdateID") Then typPurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderCostUpdateID = CLng(.Item("PurchaseOrderCostUpdateID"))
                If rowLineExtraCharge.DataView.Table.Columns.Contains("PurchaseOrderLineID") Then typPurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderLineID = CLng(.Item("PurchaseOrderLineID"))
                If rowLineExtraCharge.DataView.Table.Columns.Contains("PurchaseOrderID") Then typPurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderID = CLng(.Item("PurchaseOrderID"))
                If rowLineExtraCharge.DataView.Table.Columns.Contains("ProductCost") Then typPurchaseOrderCostUpdateLineExtraCharge.ProductCost = CDbl(.Item("ProductCost"))
                If rowLineExtraCharge.DataView.Table.Columns.Contains("ExtraChargeID") Then typPurchaseOrderCostUpdateLineExtraCharge.ExtraChargeID = CLng(.Item("ExtraChargeID"))
                ' The stored value is cast directly to the YesNoType enum.
                If rowLineExtraCharge.DataView.Table.Columns.Contains("ManualOverrideFlag") Then typPurchaseOrderCostUpdateLineExtraCharge.ManualOverrideFlag = CType(.Item("ManualOverrideFlag"), YesNoType)
                If rowLineExtraCharge.DataView.Table.Columns.Contains("ProductCostPerc") Then typPurchaseOrderCostUpdateLineExtraCharge.ProductCostPerc = CDbl(.Item("ProductCostPerc"))
                If rowLineExtraCharge.DataView.Table.Columns.Contains("ProductID") Then typPurchaseOrderCostUpdateLineExtraCharge._ProductID = CLng(.Item("ProductID"))
            End With

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseOrderCostUpdateLineExtraCharge
    End Function

    ''' <summary>
    ''' Replaces rather than merges. Every existing row for this update is deleted first, then each
    ''' charge is inserted again. An empty LineExtraCharges list therefore leaves the update with no
    ''' rows. The method returns False at the first statement that fails, and statements already
    ''' sent through ExecTransaction are not undone here.
    ''' </summary>
    Public Shared Function SavePurchaseOrderCostUpdateLineExtraCharges(typPurchaseOrderCostUpdate As cls_PurchaseOrderCostUpdate, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "DELETE FROM PurchaseOrderCostUpdateLineExtraCharge WHERE PurchaseOrderCostUpdateID = " & typPurchaseOrderCostUpdate.ID
            If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then Return False
            For Each typLineExtraCharge As cls_PurchaseOrderCostUpdateLineExtraCharge In typPurchaseOrderCostUpdate.LineExtraCharges
                ' Stamps the parent ID on each charge before its INSERT is built, so every
                ' inserted row points at this update even if the charge object had no update ID
                ' when it was created.
                typLineExtraCharge.PurchaseOrderCostUpdateID = typPurchaseOrderCostUpdate.ID
                sSQL = clsPurchaseOrderCostUpdateLineExtraCharge.GetSQL_Insert_PurchaseOrderCostUpdateLineExtraCharge(typLineExtraCharge, typConnection)
                If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then Return False
            Next
            Return True
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True when any charge row ties the purchase order to a cost update other than
    ''' lExceptID whose status differs from the excluded one. Passing the ID of the update being
    ''' edited keeps that update's own rows from counting. A database error or an exception does not
    ''' return inside the Select and falls through to the final Return True.
    ''' </summary>
    Public Shared Function IsPurchaseOrderInCostUpdate(lPurchaseOrderID As Long, lExceptID As Long, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT TOP 1 PurchaseOrderCostUpdateLineExtraCharge.ID FROM PurchaseOrderCostUpdateLineExtraCharge "
            sSQL &= " INNER JOIN PurchaseOrderCostUpdate ON PurchaseOrderCostUpdate.ID = PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderCostUpdateID"
            sSQL &= " WHERE PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderID = " & lPurchaseOrderID
            sSQL &= " AND PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderCostUpdateID <> " & lExceptID
            ' The status to ignore is looked up through clsParamVar.GetID on each call, reading
            ' NumField1 of entry 3 in PURCHASE_COST_UPDATE_STATUS.
            sSQL &= " AND PurchaseOrderCostUpdate.StatusID <> " & clsParamVar.GetID(typConnection, "PURCHASE_COST_UPDATE_STATUS", 3, ManageParameters.ReturnTypes.NumField1, False)
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty returning False means rows were found, so the order is in use.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Return True
                Case Else
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Works like IsPurchaseOrderInCostUpdate for a list of orders, and also appends the matching
    ''' order numbers to sOrdersFound, which is never cleared first. Unlike the single-order check,
    ''' this one returns False on a database error or an exception.
    ''' </summary>
    Public Shared Function ArePurchaseOrdersInCostUpdate(lstPurchaseOrders As List(Of Long), lExceptID As Long, typConnection As clsConnectionVars, ByRef sOrdersFound As String) As Boolean
        Dim lCount As Integer
        Try
            Dim sSQL As String = ""
            ' Each order is listed as OrderNo-BackOrderNo. DISTINCT yields one entry per order and
            ' back order, even when several charge lines match it.
            sSQL = "SELECT DISTINCT PurchaseOrder.OrderNo + '-' + PurchaseOrder.BackOrderNo AS OrderNo FROM PurchaseOrderCostUpdateLineExtraCharge "
            sSQL &= " INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderID "
            sSQL &= " INNER JOIN PurchaseOrderCostUpdate ON PurchaseOrderCostUpdate.ID = PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderCostUpdateID"
            sSQL &= " WHERE PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderID IN (" & String.Join(",", lstPurchaseOrders) & ") "
            sSQL &= " AND PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderCostUpdateID <> " & lExceptID
            sSQL &= " AND PurchaseOrderCostUpdate.StatusID <> " & clsParamVar.GetID(typConnection, "PURCHASE_COST_UPDATE_STATUS", 3, ManageParameters.ReturnTypes.NumField1, False)
            Dim dtsOrders As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsOrders)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each row As DataRow In dtsOrders.Tables(0).Rows
                        lCount += 1
                        sOrdersFound &= vbCrLf & row("OrderNo").ToString
                        ' The count is checked after each number is appended, so at most six
                        ' numbers are listed. Rows 1 to 5 are appended with lCount reaching 5. Row
                        ' 6 makes lCount 6, which then adds "..." and stops, even if exactly six
                        ' orders matched.
                        If lCount > 5 Then
                            sOrdersFound &= vbCrLf & "..."
                            Exit For
                        End If
                    Next
                    Return True
                Case Else
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The ID column is left out of the INSERT. Every value is concatenated as a bare number with
    ''' no quoting, so only numeric properties are written.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseOrderCostUpdateLineExtraCharge(typPurchaseOrderCostUpdateLineExtraCharge As cls_PurchaseOrderCostUpdateLineExtraCharge, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typPurchaseOrderCostUpdateLineExtraCharge
                sSQL = " INSERT INTO [PurchaseOrderCostUpdateLineExtraCharge] "
                sSQL &= " ( "
                sSQL &= "  [PurchaseOrderCostUpdateID] "
                sSQL &= ", [PurchaseOrderLineID] "
                sSQL &= ", [PurchaseOrderID] "
                sSQL &= ", [ProductCost] "
                sSQL &= ", [ExtraChargeID] "
                sSQL &= ", [ManualOverrideFlag] "
                sSQL &= ", [ProductCostPerc] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .PurchaseOrderCostUpdateID
                sSQL &= ", " & .PurchaseOrderLineID
                sSQL &= ", " & .PurchaseOrderID
                ' InvariantCulture keeps the decimal point as "." on any machine locale, so 12.5
                ' is written as 12.5 and not as 12,5, which SQL would read as two values.
                sSQL &= ", " & .ProductCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .ExtraChargeID
                sSQL &= ", " & .ManualOverrideFlag
                sSQL &= ", " & .ProductCostPerc.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " ) "

            End With
        Catch Ex As Exception
            ' On failure the caller still receives runnable SQL. Executing it calls
            ' LogCriticalError with this method's name instead of running a partial INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites every column except ID on the single row whose ID matches, using the same
    ''' formatting rules as the INSERT builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseOrderCostUpdateLineExtraCharge(typPurchaseOrderCostUpdateLineExtraCharge As cls_PurchaseOrderCostUpdateLineExtraCharge, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPurchaseOrderCostUpdateLineExtraCharge
                sSQL = " UPDATE [PurchaseOrderCostUpdateLineExtraCharge] "
                sSQL &= " SET "
                sSQL &= "  [PurchaseOrderCostUpdateID] = " & .PurchaseOrderCostUpdateID
                sSQL &= ", [PurchaseOrderLineID] = " & .PurchaseOrderLineID
                sSQL &= ", [PurchaseOrderID] = " & .PurchaseOrderID
                sSQL &= ", [ProductCost] = " & .ProductCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [ExtraChargeID] = " & .ExtraChargeID
                sSQL &= ", [ManualOverrideFlag] = " & .ManualOverrideFlag
                sSQL &= ", [ProductCostPerc] = " & .ProductCostPerc.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch Ex As Exception
            ' As in the other builders, a failure returns a LogCriticalError call in place of the
            ' UPDATE.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for the one row matching the charge's ID. The bulk delete in
    ''' SavePurchaseOrderCostUpdateLineExtraCharges does not use this builder.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseOrderCostUpdateLineExtraCharge(typPurchaseOrderCostUpdateLineExtraCharge As cls_PurchaseOrderCostUpdateLineExtraCharge, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [PurchaseOrderCostUpdateLineExtraCharge] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPurchaseOrderCostUpdateLineExtraCharge.ID
        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so the caller supplies the whole
    ''' WHERE or ORDER BY text. The FROM line ends in a space, so no leading space is needed. With
    ''' the default empty condition, every row in the table is returned.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseOrderCostUpdateLineExtraCharge(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [PurchaseOrderCostUpdateID] "
            sSQL &= ", [PurchaseOrderLineID] "
            sSQL &= ", [PurchaseOrderID] "
            sSQL &= ", [ProductCost] "
            sSQL &= ", [ExtraChargeID] "
            sSQL &= ", [ManualOverrideFlag] "
            sSQL &= ", [ProductCostPerc] "
            ' ProductID is not among the selected columns, so objects filled from this query keep
            ' _ProductID at its default.
            sSQL &= " FROM [PurchaseOrderCostUpdateLineExtraCharge] "
            sSQL &= sCondition
        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

End Class
