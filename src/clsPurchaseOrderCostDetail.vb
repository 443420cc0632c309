' Loads, saves and recalculates the extra cost rows attached to a purchase order, using SQL text
' built by string concatenation and run through typConnection.dbcConnector. Query results are
' mapped to cls_PurchaseOrderCostDetail objects and stored in
' typPurchaseOrder.PurchaseOrderCostDetails. InitialiseCosts fills a DataView of cost rows from
' PURCHASE_COST entries in PARAM, or from a chosen template. RecalcCosts then computes CostBasis
' and CostResult for each row from the order's lines and extra charges, and rebuilds the order's
' list from the processed rows. InsertPurchaseOrderCostDetail_List saves that list back in three
' phases: deactivate, upsert, then delete rows left inactive. Errors are passed to
' typConnection.chlHandler.Err_Handler or ignored; they are not rethrown to callers.
Imports System.Reflection
Imports DBConnector

''' <summary>
''' Holds only Shared members and keeps no state of its own; every call works on the
''' cls_PurchaseOrder, DataView and clsConnectionVars passed in.
''' </summary>
Public Class clsPurchaseOrderCostDetail

    ''' <summary>
    ''' Copies row iRow (the first row by default) of the first table in dtsDataset into a new
    ''' detail object. Column names must match those produced by GetSQL_PurchaseOrderCostDetail,
    ''' including the underscore-prefixed columns that come from the joins. An empty dataset gives
    ''' an object with default values; a failure partway through gives an object with only the
    ''' fields set before it.
    ''' </summary>
    Public Shared Function Populate_PurchaseOrderCostDetail(ByVal dtsDataset As System.Data.DataSet _
            , ByVal typConnection As clsConnectionVars _
            , Optional ByVal iRow As Integer = 0 _
            ) As cls_PurchaseOrderCostDetail
        ' Created before the Try so that callers receive a non-null object on every path,
        ' including empty or failing input.
        Dim typPurchaseOrderCostDetail As New cls_PurchaseOrderCostDetail
        Try
            ' True means the dataset is empty, and Exit Try skips the mapping so the defaults are
            ' returned. Error is reported first and then skipped the same way. Only False reaches
            ' the mapping below.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    Exit Try
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select
            ' An iRow past the last row throws here; the Catch below reports it, and the default
            ' object is returned.
            With dtsDataset.Tables(0).Rows(iRow)
                ' A DBNull in any of these stored columns makes its conversion throw, which stops
                ' the mapping at that field.
                typPurchaseOrderCostDetail.ID = CLng(.Item("ID"))
                typPurchaseOrderCostDetail.PurchaseOrderID = CLng(.Item("PurchaseOrderID"))
                typPurchaseOrderCostDetail.PurchaseOrderLineID = CLng(.Item("PurchaseOrderLineID"))
                typPurchaseOrderCostDetail.PurchaseCostID = CLng(.Item("PurchaseCostID"))
                typPurchaseOrderCostDetail.PurchaseCostMethodID = CLng(.Item("PurchaseCostMethodID"))
                typPurchaseOrderCostDetail.CostMethodENum = CInt(.Item("CostMethodEnum"))
                typPurchaseOrderCostDetail.CostLevel = CInt(.Item("CostLevel"))
                typPurchaseOrderCostDetail.CostBasis = CDbl(.Item("CostBasis"))
                typPurchaseOrderCostDetail.Rate1 = CDbl(.Item("Rate1"))
                typPurchaseOrderCostDetail.Rate1IsPercent = CType(.Item("Rate1IsPercent"), DBConnector.YesNoType)
                typPurchaseOrderCostDetail.Rate2Multiply = CDbl(.Item("Rate2Multiply"))
                typPurchaseOrderCostDetail.Rate3Divide = CDbl(.Item("Rate3Divide"))
                typPurchaseOrderCostDetail.CostResult = CDbl(.Item("CostResult"))
                typPurchaseOrderCostDetail.Active = CType(.Item("Active"), DBConnector.YesNoType)

                ' These display fields come from the PARAM joins, which wrap them in isnull, so a
                ' missing PARAM entry yields an empty string or 0 instead of DBNull.
                typPurchaseOrderCostDetail._CostCode = CStr(.Item("_CostCode"))
                typPurchaseOrderCostDetail._CostDescription = CStr(.Item("_CostDescription"))
                typPurchaseOrderCostDetail._CostMethodCode = CStr(.Item("_CostMethodCode"))
                typPurchaseOrderCostDetail._CostMethodDescription = CStr(.Item("_CostMethodDescription"))
                typPurchaseOrderCostDetail._DisplaySequence = CInt(.Item("_DisplaySequence"))

                typPurchaseOrderCostDetail._CostRate1Des = CStr(.Item("_CostRate1Des"))
                typPurchaseOrderCostDetail._CostRate2Des = CStr(.Item("_CostRate2Des"))
                typPurchaseOrderCostDetail._CostRate3Des = CStr(.Item("_CostRate3Des"))


            End With

        Catch ex As Exception
            ' The exception is reported and not rethrown, so the function still returns the partly
            ' filled object.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPurchaseOrderCostDetail

    End Function

    ''' <summary>
    ''' Runs the UPDATE from GetSQL_Update_PurchaseOrderCostDetail in its own transaction. It
    ''' returns True only when both the execution and the commit succeed. Otherwise it rolls back
    ''' and reports the error held by the connector.
    ''' </summary>
    Public Shared Function UpdatePurchaseOrderCostDetail(ByVal typPurchaseOrderCostDetail As cls_PurchaseOrderCostDetail _
          , ByVal typConnection As clsConnectionVars _
          ) As Boolean
        ' The function name is used as the result variable; it starts False so that every
        ' exception path returns False.
        UpdatePurchaseOrderCostDetail = False
        Try
            Dim sSQL As String = ""

            ' The transaction begins before the SQL is built. If the builder fails, it returns its
            ' EXEC LogCriticalError text, and that text is executed inside this transaction
            ' instead.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_PurchaseOrderCostDetail(typPurchaseOrderCostDetail, typConnection)
            UpdatePurchaseOrderCostDetail = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' A commit is attempted only after a successful execution. A failed commit turns the
            ' result to False, which sends control into the rollback branch below.
            If UpdatePurchaseOrderCostDetail Then
                UpdatePurchaseOrderCostDetail = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not UpdatePurchaseOrderCostDetail Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' The exception path also rolls back; the result keeps its False value.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Saves the order-level costs (PurchaseOrderLineID = 0) of typPurchaseOrder. All such rows are
    ''' first marked inactive. Each qualifying cost is then updated or inserted as active, and rows
    ''' still inactive are deleted at the end. No return type is declared, so the result is an
    ''' Object holding the Boolean from the last ExecSQL that ran.
    ''' </summary>
    Public Shared Function InsertPurchaseOrderCostDetail_List(ByVal typPurchaseOrder As cls_PurchaseOrder _
        , ByVal typConnection As clsConnectionVars _
        )
        Dim bResult As Boolean
        Try

            Dim sSQL As String = ""
            Dim dts As DataSet

            ' Deactivating first lets the loop reactivate only costs still in the list. Rows for
            ' costs that were removed or skipped stay at Active = 0 and are deleted at the end.
            sSQL = "UPDATE PurchaseOrderCostDetail Set Active = 0 WHERE "
            sSQL = sSQL & " PurchaseOrderID = " & typPurchaseOrder.ID
            sSQL = sSQL & " AND PurchaseOrderLineID = 0 "
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            ' Each cost object in the caller's list is changed in place (PurchaseOrderID,
            ' PurchaseOrderLineID, Active and possibly ID), so the caller sees these values after
            ' the call.
            For Each cost As cls_PurchaseOrderCostDetail In typPurchaseOrder.PurchaseOrderCostDetails
                ' Entries with no cost reference (PurchaseCostID 0 or less) are not saved.
                If cost.PurchaseCostID <= 0 Then
                    Continue For
                End If
                ' Only costs with a positive method value are dropped when both Rate1 and
                ' CostResult are zero. For example, CostMethodENum 3 with Rate1 0 and CostResult 0
                ' is skipped, so an existing row for it is deleted at the end. CostMethodENum -1
                ' with the same zeros is still saved.
                If cost.CostMethodENum > 0 Then
                    If cost.Rate1 = 0 And cost.CostResult = 0 Then
                        Continue For
                    End If
                End If

                cost.PurchaseOrderID = typPurchaseOrder.ID
                cost.PurchaseOrderLineID = 0
                cost.Active = DBConnector.YesNoType.Yes

                ' Looks for a row already stored for this order and cost among the order-level
                ' rows, which the first phase made inactive. Reusing its ID turns the save into an
                ' update instead of a second insert; when several rows match, the first returned
                ' is used.
                sSQL = "SELECT ID from PurchaseOrderCostDetail WHERE "
                sSQL = sSQL & " PurchaseOrderID = " & cost.PurchaseOrderID
                sSQL = sSQL & " AND PurchaseCostID = " & cost.PurchaseCostID
                sSQL = sSQL & " AND PurchaseOrderLineID = 0 "
                sSQL = sSQL & " AND Active = 0 "
                dts = typConnection.dbcConnector.GetDataSet(sSQL)

                If typConnection.dbcConnector.DatasetIsEmpty(dts) = DBConnector.TrueFalseErrorType.False Then
                    ' The cell is an Object, so this comparison and the assignment below rely on
                    ' late-bound conversion to a number and to Long.
                    If dts.Tables(0).Rows(0).Item(0) > 0 Then
                        cost.ID = dts.Tables(0).Rows(0).Item(0)
                    End If
                End If

                ' An ID already set on the object counts as well, so a cost loaded earlier is
                ' updated by its own ID even when the lookup above found nothing.
                If cost.ID > 0 Then
                    ' The Boolean results of the update and insert are ignored; their failures are
                    ' reported inside those methods and do not change bResult. Each save commits
                    ' in its own transaction, separately from the deactivate and delete
                    ' statements.
                    UpdatePurchaseOrderCostDetail(cost, typConnection)
                Else
                    InsertPurchaseOrderCostDetail(cost, typConnection)
                End If

            Next

            ' Removes the order-level rows that no saved cost reactivated.
            sSQL = "DELETE from PurchaseOrderCostDetail WHERE Active = 0 AND "
            sSQL = sSQL & " PurchaseOrderID = " & typPurchaseOrder.ID
            sSQL = sSQL & " AND PurchaseOrderLineID = 0 "
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            ' do nothing
        End Try
        ' The Catch swallows any exception, so the result is the last ExecSQL value assigned
        ' before it, or False if none was assigned.
        InsertPurchaseOrderCostDetail_List = bResult
    End Function

    ''' <summary>
    ''' Runs the INSERT from GetSQL_Insert_PurchaseOrderCostDetail in its own transaction, in the
    ''' same way as UpdatePurchaseOrderCostDetail. The new row's ID is not read back, so the
    ''' object's ID stays as it was.
    ''' </summary>
    Public Shared Function InsertPurchaseOrderCostDetail(ByVal typPurchaseOrderCostDetail As cls_PurchaseOrderCostDetail _
        , ByVal typConnection As clsConnectionVars _
        ) As Boolean
        InsertPurchaseOrderCostDetail = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_PurchaseOrderCostDetail(typPurchaseOrderCostDetail, typConnection)
            InsertPurchaseOrderCostDetail = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertPurchaseOrderCostDetail Then
                InsertPurchaseOrderCostDetail = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not InsertPurchaseOrderCostDetail Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Unlike the update path, the insert path clears the connector's stored error
                ' after reporting it.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an INSERT of 13 columns from the object's values, concatenated without quotes. ID is
    ''' left out, so the database supplies it. The enum fields Rate1IsPercent and Active are written
    ''' as their numeric values.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseOrderCostDetail(ByVal typPurchaseOrderCostDetail As cls_PurchaseOrderCostDetail _
        , ByVal typConnection As clsConnectionVars _
        ) As String
        GetSQL_Insert_PurchaseOrderCostDetail = ""
        Try
            With typPurchaseOrderCostDetail
                GetSQL_Insert_PurchaseOrderCostDetail = " INSERT INTO [PurchaseOrderCostDetail] "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & " ( "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & "  [PurchaseOrderID] "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", [PurchaseOrderLineID] "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", [PurchaseCostID] "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", [PurchaseCostMethodID] "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", [CostMethodENum] "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", [CostLevel] "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", [CostBasis] "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", [Rate1] "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", [Rate1IsPercent] "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", [Rate2Multiply] "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", [Rate3Divide] "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", [CostResult] "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", [Active] "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & " ) "
                ' The VALUES list follows the column list position by position, so a column added
                ' to one list must be added to the other at the same place.
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & " VALUES "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & " ( "
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & "  " & .PurchaseOrderID
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", " & .PurchaseOrderLineID
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", " & .PurchaseCostID
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", " & .PurchaseCostMethodID
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", " & .CostMethodENum
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", " & .CostLevel
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", " & .CostBasis
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", " & .Rate1
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", " & .Rate1IsPercent
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", " & .Rate2Multiply
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", " & .Rate3Divide
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", " & .CostResult
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & ", " & .Active
                GetSQL_Insert_PurchaseOrderCostDetail = GetSQL_Insert_PurchaseOrderCostDetail & " ) "
            End With
        Catch ex As Exception
            ' On failure the text becomes an EXEC of LogCriticalError with this method's name, so
            ' a caller that executes the result runs that procedure instead of a broken statement.
            GetSQL_Insert_PurchaseOrderCostDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every stored column except ID and identifies the row by [ID]
    ''' = .ID. An object whose ID is 0 produces WHERE [ID] = 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseOrderCostDetail(ByVal typPurchaseOrderCostDetail As cls_PurchaseOrderCostDetail _
        , ByVal typConnection As clsConnectionVars _
        ) As String
        GetSQL_Update_PurchaseOrderCostDetail = ""
        Try
            With typPurchaseOrderCostDetail
                GetSQL_Update_PurchaseOrderCostDetail = " UPDATE [PurchaseOrderCostDetail] "
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & " SET "
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & "  [PurchaseOrderID] = " & .PurchaseOrderID
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & ", [PurchaseOrderLineID] = " & .PurchaseOrderLineID
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & ", [PurchaseCostID] = " & .PurchaseCostID
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & ", [PurchaseCostMethodID] = " & .PurchaseCostMethodID
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & ", [CostMethodENum] = " & .CostMethodENum
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & ", [CostLevel] = " & .CostLevel
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & ", [CostBasis] = " & .CostBasis
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & ", [Rate1] = " & .Rate1
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & ", [Rate1IsPercent] = " & .Rate1IsPercent
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & ", [Rate2Multiply] = " & .Rate2Multiply
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & ", [Rate3Divide] = " & .Rate3Divide
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & ", [CostResult] = " & .CostResult
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & ", [Active] = " & .Active
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & " WHERE "
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & " [ID] "
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & " = "
                GetSQL_Update_PurchaseOrderCostDetail = GetSQL_Update_PurchaseOrderCostDetail & .ID
            End With
        Catch ex As Exception
            GetSQL_Update_PurchaseOrderCostDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE for a single row by ID. On failure it returns the same LogCriticalError text
    ''' as the other builders.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseOrderCostDetail(ByVal typPurchaseOrderCostDetail As cls_PurchaseOrderCostDetail _
        , ByVal typConnection As clsConnectionVars _
        ) As String
        GetSQL_Delete_PurchaseOrderCostDetail = ""
        Try
            GetSQL_Delete_PurchaseOrderCostDetail = " DELETE [PurchaseOrderCostDetail] "
            GetSQL_Delete_PurchaseOrderCostDetail = GetSQL_Delete_PurchaseOrderCostDetail & " WHERE "
            GetSQL_Delete_PurchaseOrderCostDetail = GetSQL_Delete_PurchaseOrderCostDetail & " [ID] = " & typPurchaseOrderCostDetail.ID
        Catch ex As Exception
            GetSQL_Delete_PurchaseOrderCostDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the SELECT used by every loader here. It returns all stored columns plus display
    ''' fields from two LEFT JOINs on PARAM: P_COST on PurchaseCostID and P_COSTM on
    ''' PurchaseCostMethodID. sCondition is appended verbatim, so it must be a complete clause such
    ''' as " WHERE PurchaseOrderCostDetail.[ID] = 12". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseOrderCostDetail(ByVal typConnection As clsConnectionVars _
        , Optional ByVal sCondition As String = "" _
     ) As String
        GetSQL_PurchaseOrderCostDetail = ""
        Try
            GetSQL_PurchaseOrderCostDetail = " SELECT "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & "  PurchaseOrderCostDetail.[ID] "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", PurchaseOrderCostDetail.[PurchaseOrderID] "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", PurchaseOrderCostDetail.[PurchaseOrderLineID] "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", PurchaseOrderCostDetail.[PurchaseCostID] "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", PurchaseOrderCostDetail.[PurchaseCostMethodID] "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", PurchaseOrderCostDetail.[CostMethodENum] "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", PurchaseOrderCostDetail.[CostLevel] "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", PurchaseOrderCostDetail.[CostBasis] "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", PurchaseOrderCostDetail.[Rate1] "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", PurchaseOrderCostDetail.[Rate1IsPercent] "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", PurchaseOrderCostDetail.[Rate2Multiply] "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", PurchaseOrderCostDetail.[Rate3Divide] "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", PurchaseOrderCostDetail.[CostResult] "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", PurchaseOrderCostDetail.[Active] "
            ' isnull keeps these aliased columns non-null, which Populate_PurchaseOrderCostDetail
            ' needs for its CStr and CInt calls. P_COST.NumField3 serves as the display sequence,
            ' and TextField1 to TextField3 serve as the labels for the three rates.
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", isnull(P_COST.Code, '') as _CostCode"
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", isnull(P_COST.Description, '') as _CostDescription"
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", isnull(P_COSTM.Code, '') as _CostMethodCode"
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", isnull(P_COSTM.Description, '') as _CostMethodDescription"
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", isnull(P_COST.NumField3,0) as _DisplaySequence"
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", isnull(P_COST.TextField1, '') as _CostRate1Des"
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", isnull(P_COST.TextField2, '') as _CostRate2Des"
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & ", isnull(P_COST.TextField3, '') as _CostRate3Des"
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & " FROM [PurchaseOrderCostDetail] "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & " LEFT JOIN PARAM AS P_COST ON P_COST.ID = PurchaseOrderCostDetail.PurchaseCostID "
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & " LEFT JOIN PARAM AS P_COSTM ON P_COSTM.ID = PurchaseOrderCostDetail.PurchaseCostMethodID "
            ' The join text before this ends with a space, so a condition starting with WHERE can
            ' be appended directly.
            GetSQL_PurchaseOrderCostDetail = GetSQL_PurchaseOrderCostDetail & sCondition

        Catch ex As Exception
            GetSQL_PurchaseOrderCostDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the string overload. The ID column is qualified with the table name because
    ''' both PARAM aliases also have an ID column.
    ''' </summary>
    Public Shared Function GetPurchaseOrderCostDetail(ByVal lPurchaseOrderCostDetailID As Long, ByVal typConnection As clsConnectionVars) As cls_PurchaseOrderCostDetail
        GetPurchaseOrderCostDetail = New cls_PurchaseOrderCostDetail
        Try
            GetPurchaseOrderCostDetail = GetPurchaseOrderCostDetail(" WHERE PurchaseOrderCostDetail.[ID] = " & lPurchaseOrderCostDetailID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns only the first matching row. With no match, Populate_PurchaseOrderCostDetail returns
    ''' a detail with default values.
    ''' </summary>
    Public Shared Function GetPurchaseOrderCostDetail(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PurchaseOrderCostDetail
        GetPurchaseOrderCostDetail = New cls_PurchaseOrderCostDetail
        Try
            Dim sSQL As String = ""
            Dim dts As DataSet

            sSQL = GetSQL_PurchaseOrderCostDetail(typConnection, sSearchClause)
            dts = typConnection.dbcConnector.GetDataSet(sSQL)
            GetPurchaseOrderCostDetail = Populate_PurchaseOrderCostDetail(dts, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw DataSet of the query. If the query throws before assignment, the empty
    ''' DataSet created above is returned.
    ''' </summary>
    Public Shared Function GetPurchaseOrderCostDetail_Dataset(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As DataSet
        Dim typPurchaseOrderCostDetail As New cls_PurchaseOrderCostDetail
        GetPurchaseOrderCostDetail_Dataset = New DataSet
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_PurchaseOrderCostDetail(typConnection, sSearchClause)
            GetPurchaseOrderCostDetail_Dataset = typConnection.dbcConnector.GetDataSet(sSQL)
            typPurchaseOrderCostDetail = Populate_PurchaseOrderCostDetail(GetPurchaseOrderCostDetail_Dataset, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Replaces typPurchaseOrder.PurchaseOrderCostDetails with every stored row for the order, with
    ''' no filter on PurchaseOrderLineID or Active. The result is set to True at the start and never
    ''' changed, so errors show only through Err_Handler.
    ''' </summary>
    Public Shared Function GetPurchaseOrderCostDetail_List(ByRef typPurchaseOrder As cls_PurchaseOrder _
        , ByVal typConnection As clsConnectionVars _
    ) As Boolean
        Dim typPurchaseOrderCostDetail As New cls_PurchaseOrderCostDetail
        Dim dts As DataSet
        GetPurchaseOrderCostDetail_List = True
        Dim iRow As Integer = -1

        Try
            Dim sSearch As String
            Dim sSQL As String

            sSearch = "WHERE PurchaseOrderID = " & typPurchaseOrder.ID
            sSQL = ""
            sSQL = GetSQL_PurchaseOrderCostDetail(typConnection, sSearch)
            dts = typConnection.dbcConnector.GetDataSet(sSQL)

            ' The list is cleared only after GetDataSet returns, so a query that throws leaves the
            ' existing list untouched.
            typPurchaseOrder.PurchaseOrderCostDetails.Clear()
            iRow = -1
            ' iRow follows the loop position so that Populate_PurchaseOrderCostDetail re-reads the
            ' same row from Tables(0) by its index.
            For Each dtrPurchaseOrderCostDetail As DataRow In dts.Tables(0).Rows
                iRow = iRow + 1
                typPurchaseOrderCostDetail = Populate_PurchaseOrderCostDetail(dts, typConnection, iRow)
                typPurchaseOrder.PurchaseOrderCostDetails.Add(typPurchaseOrderCostDetail)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Computes CostBasis and CostResult for each cost row in dtvCosts.Table, writes them back into
    ''' the row, and appends each processed row to typPurchaseOrder.PurchaseOrderCostDetails, which
    ''' is cleared first. An iRow of -1 processes every row; an iRow of 0 or more processes only
    ''' that table position. If dtvCosts is Nothing, a view is built from the order's list, which is
    ''' loaded from the database when empty. The ByRef parameter gives the new view back to the
    ''' caller.
    ''' </summary>
    Public Shared Function RecalcCosts(ByRef typPurchaseOrder As cls_PurchaseOrder _
         , ByRef dtvCosts As DataView _
         , ByVal iRow As Integer _
         , ByVal typConnection As clsConnectionVars _
    ) As String
        Dim sSQL As String = ""
        Try
            ' These totals are built once from the order lines and extra charges before the cost
            ' loop, and every cost method draws its basis from them.
            Dim dProductExtCost As Decimal = DecimalZero
            Dim dUnitCost As Decimal
            Dim dPurchaseCostTotal As Decimal = DecimalZero
            Dim dInvoiceCostTotal As Decimal = DecimalZero
            Dim dTotalPackages As Decimal = DecimalZero
            Dim iLineCount As Integer = 0
            Dim dTotalQuantity As Decimal = DecimalZero
            Dim typProdAltUOM As cls_ProdAltUOM
            Dim dTotalWeight As Decimal = DecimalZero
            Dim dTotalVolume As Decimal = DecimalZero
            Dim dTotalLength As Decimal = DecimalZero
            Dim iRowIndex As Integer = 0
            Dim iRowMax As Integer = 0
            ' Running totals of CostResult by CostLevel, indexes 0 to 30, filled in table order.
            ' PercentOnCostsSubTotal rows use them to total the levels below their own.
            Dim dCostRunningTotal(30) As Decimal
            Dim iCostLevel As Integer = 0
            Dim iCostLevelIndex As Integer = 0
            Dim dSubTotal As Decimal = DecimalZero

            Dim typPurchaseOrderCostDetail As New cls_PurchaseOrderCostDetail
            Dim dtrCosts As DataTable

            ' With no view, the order's list becomes the data source. Its public fields are turned
            ' into columns by ConvertListToDataTable.
            If IsNothing(dtvCosts) Then
                If typPurchaseOrder.PurchaseOrderCostDetails.Count = 0 Then
                    GetPurchaseOrderCostDetail_List(typPurchaseOrder, typConnection)
                End If
                dtrCosts = New DataTable
                dtrCosts = ConvertListToDataTable(typPurchaseOrder.PurchaseOrderCostDetails)
                dtvCosts = New DataView(dtrCosts)
            End If

            ' The list is rebuilt below from the processed rows, so rows skipped by the loop do
            ' not return to it.
            typPurchaseOrder.PurchaseOrderCostDetails.Clear()
            iRowMax = dtvCosts.Count
            If dtvCosts.Count > 0 Then
                iRowMax = 0
                For Each dtrPOCostDetail As DataRow In dtvCosts.Table.Rows
                    ' The DBNull check must come first: a late-bound comparison of DBNull with 0
                    ' throws.
                    If IsDBNull(dtrPOCostDetail.Item("PurchaseCostID")) Then
                        Continue For
                    End If
                    If dtrPOCostDetail.Item("PurchaseCostID") > 0 Then
                        iRowMax += 1
                    End If
                Next
            End If
            ' An empty view is filled by InitialiseCosts with bDoNotCalcCosts True, so it does not
            ' call back into this method; the loop below then computes the new rows. The list was
            ' just cleared, so InitialiseCosts takes its PARAM query path. An order with ID 0
            ' leaves the view empty.
            If dtvCosts.Count = 0 Then
                InitialiseCosts(typPurchaseOrder, dtvCosts, Nothing, typConnection, True)
            End If

            ' For each line, the quantity is QtyReceived once anything has been received,
            ' otherwise QtyOrdered. Weight, volume and length are that quantity times the per-unit
            ' figures of the line's alternate unit. For example, 10 ordered and 0 received with a
            ' unit weight of 2.5 adds 10 units and 25 weight; once 8 are received, it adds 8 and
            ' 20.
            For Each orderLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                ' One lookup per order line; the per-unit weight, volume and length come from it.
                typProdAltUOM = clsProdAltUOM.GetProdAltUOM(orderLine.ProductUOMID, typConnection)
                dProductExtCost = orderLine.LocalExtendedCost
                dPurchaseCostTotal = dPurchaseCostTotal + dProductExtCost
                iLineCount = iLineCount + 1
                If orderLine.QtyReceived = DblZero Then
                    dTotalQuantity = dTotalQuantity + orderLine.QtyOrdered
                    dTotalWeight = dTotalWeight + orderLine.QtyOrdered * typProdAltUOM.Weight
                    dTotalVolume = dTotalVolume + orderLine.QtyOrdered * typProdAltUOM.Volume
                    dTotalLength = dTotalLength + orderLine.QtyOrdered * typProdAltUOM.Length
                Else
                    dTotalQuantity = dTotalQuantity + orderLine.QtyReceived
                    dTotalWeight = dTotalWeight + orderLine.QtyReceived * typProdAltUOM.Weight
                    dTotalVolume = dTotalVolume + orderLine.QtyReceived * typProdAltUOM.Volume
                    dTotalLength = dTotalLength + orderLine.QtyReceived * typProdAltUOM.Length
                End If
            Next
            ' Rounded once after summing, so the line amounts themselves are not rounded
            ' individually.
            dPurchaseCostTotal = Math.Round(dPurchaseCostTotal, 2)
            ' Charges with a positive ChargeID go into dInvoiceCostTotal, the basis for
            ' IsPurchaseCosts and PercentOnProductPlusOrderCosts. All other charges go into
            ' dTotalPackages.
            For Each charge As cls_PurchaseOrderExtraCharges In typPurchaseOrder.PurchaseOrderExtraCharges
                If charge.ChargeID > 0 Then
                    dInvoiceCostTotal = CDec(dInvoiceCostTotal + charge.LocalChargeTotal)
                Else
                    dTotalPackages = CDec(dTotalPackages + charge.LocalChargeTotal)
                End If
            Next

            ' Positions count rows of the underlying table in table order, not the view's order.
            ' With an iRow, earlier rows are skipped and the loop stops after that row.
            iRowIndex = -1
            For Each dtrCnt As DataRow In dtvCosts.Table.Rows
                iRowIndex = iRowIndex + 1
                If iRow >= 0 Then
                    If iRowIndex > iRow Then
                        Exit For
                    End If
                    If iRowIndex < iRow Then
                        Continue For
                    End If
                End If
                ' Rows without a cost reference are neither computed nor added back to the list.
                If IsDBNull(dtrCnt.Item("PurchaseCostID")) Then
                    Continue For
                End If
                If dtrCnt.Item("PurchaseCostID") = 0 Then
                    Continue For
                End If
                ' DBNull values are replaced with 0 so that the late-bound arithmetic below never
                ' meets DBNull. A missing method also resets the level to 0.
                If IsDBNull(dtrCnt.Item("CostMethodENum")) Then
                    dtrCnt.Item("CostMethodENum") = 0
                    dtrCnt.Item("CostLevel") = 0
                End If
                If IsDBNull(dtrCnt.Item("Rate1")) Then
                    dtrCnt.Item("Rate1") = 0
                End If
                If IsDBNull(dtrCnt.Item("Rate1IsPercent")) Then
                    dtrCnt.Item("Rate1IsPercent") = 0
                End If
                If IsDBNull(dtrCnt.Item("Rate2Multiply")) Then
                    dtrCnt.Item("Rate2Multiply") = 0
                End If
                If IsDBNull(dtrCnt.Item("Rate3Divide")) Then
                    dtrCnt.Item("Rate3Divide") = 0
                End If
                If IsDBNull(dtrCnt.Item("CostResult")) Then
                    dtrCnt.Item("CostResult") = 0
                End If

                ' The cell is an Object, so each Case compares it with the enum value by late
                ' binding.
                Select Case dtrCnt.Item("CostMethodENum")
                    ' The whole basis is the cost itself. The rates are zeroed so that the
                    ' multiply and divide steps below leave it unchanged.
                    Case ePurchaseCostMethod.IsPurchaseValue
                        dtrCnt.Item("CostBasis") = dPurchaseCostTotal
                        dtrCnt.Item("Rate1") = 0
                        dtrCnt.Item("Rate2Multiply") = 0
                        dtrCnt.Item("Rate3Divide") = 0
                        dtrCnt.Item("CostResult") = dtrCnt.Item("CostBasis")
                    Case ePurchaseCostMethod.IsPurchaseCosts
                        dtrCnt.Item("CostBasis") = dInvoiceCostTotal
                        dtrCnt.Item("Rate1") = 0
                        dtrCnt.Item("Rate2Multiply") = 0
                        dtrCnt.Item("Rate3Divide") = 0
                        dtrCnt.Item("CostResult") = dtrCnt.Item("CostBasis")
                    ' This case changes nothing: the stored CostBasis and CostResult are kept, and
                    ' that CostResult still goes through the Rate2Multiply and Rate3Divide steps
                    ' below.
                    Case ePurchaseCostMethod.IsPurchaseCosts3rdParty
                    ' The basis is the rounded purchase value and Rate1 is a percentage: a basis
                    ' of 2000.00 with Rate1 5 gives 100.
                    Case ePurchaseCostMethod.PercentOnProductCost
                        dtrCnt.Item("CostBasis") = dPurchaseCostTotal
                        dtrCnt.Item("CostResult") = dtrCnt.Item("CostBasis") * (dtrCnt.Item("Rate1") * 0.01)
                    ' The basis is product value plus positive-ChargeID charges: 2000 + 300 =
                    ' 2300, and Rate1 2 gives 46.
                    Case ePurchaseCostMethod.PercentOnProductPlusOrderCosts
                        dtrCnt.Item("CostBasis") = CDec(dPurchaseCostTotal + dInvoiceCostTotal)
                        dtrCnt.Item("CostResult") = dtrCnt.Item("CostBasis") * (dtrCnt.Item("Rate1") * 0.01)
                    ' The basis is the sum of running totals for the levels below this row's
                    ' CostLevel, from rows earlier in table order. For example, level 0 totalling
                    ' 100 and level 1 totalling 20, with this row at level 2 and Rate1 10, give a
                    ' basis of 120 and a result of 12. Level 0 gives a basis of 0. A level above
                    ' 31 overruns the array here, outside the inner Try, which ends the pass.
                    Case ePurchaseCostMethod.PercentOnCostsSubTotal
                        dSubTotal = 0
                        iCostLevel = dtrCnt.Item("CostLevel") - 1
                        If iCostLevel >= 0 Then
                            iCostLevelIndex = 0
                            For iCostLevelIndex = 0 To iCostLevel
                                dSubTotal = CDec(dSubTotal + dCostRunningTotal(iCostLevelIndex))
                            Next
                        End If
                        dtrCnt.Item("CostBasis") = dSubTotal
                        dtrCnt.Item("CostResult") = dtrCnt.Item("CostBasis") * (dtrCnt.Item("Rate1") * 0.01)
                    ' The fixed amount is Rate1 on a basis of 1: Rate1 150 gives 150, or 1.5 when
                    ' Rate1IsPercent is 1.
                    Case ePurchaseCostMethod.RatePerOrder
                        dtrCnt.Item("CostBasis") = 1
                        dtrCnt.Item("CostResult") = dtrCnt.Item("Rate1")
                        If dtrCnt.Item("Rate1IsPercent") = 1 Then
                            dtrCnt.Item("CostResult") = dtrCnt.Item("CostResult") * 0.01
                        End If
                    ' The basis is the number of order lines: 4 lines with Rate1 12.5 give 50.
                    Case ePurchaseCostMethod.RatePerOrderLine
                        dtrCnt.Item("CostBasis") = iLineCount
                        dtrCnt.Item("CostResult") = dtrCnt.Item("CostBasis") * dtrCnt.Item("Rate1")
                        If dtrCnt.Item("Rate1IsPercent") = 1 Then
                            dtrCnt.Item("CostResult") = dtrCnt.Item("CostResult") * 0.01
                        End If
                    ' The basis is the total quantity from the line loop: 18 units with Rate1 0.75
                    ' give 13.5.
                    Case ePurchaseCostMethod.RatePerUnit
                        dtrCnt.Item("CostBasis") = dTotalQuantity
                        dtrCnt.Item("CostResult") = dtrCnt.Item("CostBasis") * dtrCnt.Item("Rate1")
                        If dtrCnt.Item("Rate1IsPercent") = 1 Then
                            dtrCnt.Item("CostResult") = dtrCnt.Item("CostResult") * 0.01
                        End If
                    ' The same pattern as the per-unit rate, with total weight as the basis.
                    Case ePurchaseCostMethod.RatePerWeightUnit
                        dtrCnt.Item("CostBasis") = dTotalWeight
                        dtrCnt.Item("CostResult") = dtrCnt.Item("CostBasis") * dtrCnt.Item("Rate1")
                        If dtrCnt.Item("Rate1IsPercent") = 1 Then
                            dtrCnt.Item("CostResult") = dtrCnt.Item("CostResult") * 0.01
                        End If
                    ' The same pattern, with total volume as the basis.
                    Case ePurchaseCostMethod.RatePerVolumeUnit
                        dtrCnt.Item("CostBasis") = dTotalVolume
                        dtrCnt.Item("CostResult") = dtrCnt.Item("CostBasis") * dtrCnt.Item("Rate1")
                        If dtrCnt.Item("Rate1IsPercent") = 1 Then
                            dtrCnt.Item("CostResult") = dtrCnt.Item("CostResult") * 0.01
                        End If
                    ' The same pattern, with total length as the basis.
                    Case ePurchaseCostMethod.RatePerLengthUnit
                        dtrCnt.Item("CostBasis") = dTotalLength
                        dtrCnt.Item("CostResult") = dtrCnt.Item("CostBasis") * dtrCnt.Item("Rate1")
                        If dtrCnt.Item("Rate1IsPercent") = 1 Then
                            dtrCnt.Item("CostResult") = dtrCnt.Item("CostResult") * 0.01
                        End If
                    ' A method value not listed above zeroes the row, so it adds nothing to the
                    ' totals.
                    Case Else
                        dtrCnt.Item("CostBasis") = 0
                        dtrCnt.Item("Rate1") = 0
                        dtrCnt.Item("Rate2Multiply") = 0
                        dtrCnt.Item("Rate3Divide") = 0
                        dtrCnt.Item("CostResult") = 0
                End Select
                ' Both factors apply after every method, and 0 counts as unset, which avoids
                ' multiplying by zero or dividing by zero. For example, 100 with Rate2Multiply 3
                ' and Rate3Divide 4 gives 75.
                If dtrCnt.Item("Rate2Multiply") <> 0 Then
                    dtrCnt.Item("CostResult") = dtrCnt.Item("CostResult") * dtrCnt.Item("Rate2Multiply")
                End If
                If dtrCnt.Item("Rate3Divide") <> 0 Then
                    dtrCnt.Item("CostResult") = dtrCnt.Item("CostResult") / dtrCnt.Item("Rate3Divide")
                End If

                ' The per-unit figure is taken from the unrounded result, while the stored
                ' CostResult is rounded to 2 places. For example, 13.5 over 18 units gives 0.75.
                ' The table must have a _CostPerUnit column, or this assignment throws and the
                ' outer Catch ends the pass.
                dUnitCost = CDec(dtrCnt.Item("CostResult"))
                dtrCnt.Item("CostResult") = Math.Round(dUnitCost, 2)
                ' With no quantity, a fixed "0.00" is written instead of dividing by zero.
                If dTotalQuantity = DecimalZero Then
                    dtrCnt.Item("_CostPerUnit") = "0.00"
                Else
                    dtrCnt.Item("_CostPerUnit") = Math.Round(dUnitCost / dTotalQuantity, 2)
                End If
                ' The rounded result is added to its level's running total. A level outside 0 to
                ' 30 throws IndexOutOfRangeException, which the empty Catch ignores, so that row
                ' adds nothing to any subtotal.
                iCostLevelIndex = dtrCnt.Item("CostLevel")
                Try
                    dCostRunningTotal(iCostLevelIndex) += dtrCnt.Item("CostResult")
                Catch
                End Try

                ' Each processed row is converted back into a detail object and appended, so the
                ' list follows table order.
                Populate_PurchaseOrderCostDetail_inPurchaseOrderClass(typPurchaseOrder, dtrCnt, typConnection)
            Next

        Catch ex As Exception
            ' An exception ends the pass; rows already processed stay in the list, and later rows
            ' are not added.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        RecalcCosts = sSQL
    End Function

    ''' <summary>
    ''' Makes sure dtvCosts holds cost rows for the order, then recalculates unless bDoNotCalcCosts
    ''' is set. An order with ID 0 returns False. If the order already has details and no template
    ''' is given, those details are copied into the view and recalculated. Otherwise rows are built
    ''' from PURCHASE_COST entries in PARAM. dtvCosts must not be Nothing; a missing view throws,
    ''' the outer Catch reports it, and the function still returns True.
    ''' </summary>
    Public Shared Function InitialiseCosts(ByRef typPurchaseOrder As cls_PurchaseOrder _
            , ByRef dtvCosts As DataView _
            , ByVal typTemplateSelected As cls_PurchaseOrderCostDetailTemplate _
            , ByVal typConnection As clsConnectionVars _
            , Optional ByVal bDoNotCalcCosts As Boolean = False _
            ) As Boolean

        InitialiseCosts = True
        Try
            Dim dtsCosts As DataSet
            ' PARAM cost entries whose NumField7 equals this value are the ones offered when no
            ' template is chosen.
            Dim lCostsUsedInvoices As Long = CLng(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID))
            Dim sCondition As String = ""
            Dim typPOCostDetail As New cls_PurchaseOrderCostDetail
            Dim iRowIndex As Integer = 0
            Dim bTemplateIsActive As Boolean = False
            Dim sCostIDList As String = ""
            Dim typTemplate As New cls_PurchaseOrderCostDetailTemplate


            ' Nothing is loaded for an unsaved order, and the view is left as it was.
            If typPurchaseOrder.ID = 0 Then
                Return False
            End If

            ' The template key uses the first order line's product and package type, plus the
            ' header's supplier, incoterm and order type. With no lines, ProductID stays 0, which
            ' later prevents the default template lookup.
            typTemplate.ProductID = 0
            If typPurchaseOrder.PurchaseOrderLines.Count > 0 Then
                typTemplate.ProductID = typPurchaseOrder.PurchaseOrderLines(0).ProductID
                typTemplate.PackageTypeID = typPurchaseOrder.PurchaseOrderLines(0).PackageTypeID
            End If
            typTemplate.SupplierID = typPurchaseOrder.SupplierID
            typTemplate.IncotermID = typPurchaseOrder.IncotermID
            typTemplate.OrderTypeID = typPurchaseOrder.OrderTypeID
            ' A chosen template replaces the whole key and clears both the view and the list, so
            ' every row is rebuilt from that template.
            If Not IsNothing(typTemplateSelected) Then
                bTemplateIsActive = True
                typTemplate.ProductID = typTemplateSelected.ProductID
                typTemplate.SupplierID = typTemplateSelected.SupplierID
                typTemplate.IncotermID = typTemplateSelected.IncotermID
                typTemplate.OrderTypeID = typTemplateSelected.OrderTypeID
                typTemplate.PackageTypeID = typTemplateSelected.PackageTypeID
                dtvCosts.Table.Rows.Clear()
                typPurchaseOrder.PurchaseOrderCostDetails.Clear()
            End If

            Try
                ' Details already on the order take precedence over PARAM. They are copied into
                ' the view's existing table and recalculated, and the function exits with True.
                If typPurchaseOrder.PurchaseOrderCostDetails.Count > 0 Then
                    Dim dt As DataTable = New DataTable
                    ' Passing the view's table makes ConvertListToDataTable clear and refill that
                    ' same table, keeping its columns, including ones with no matching field.
                    dt = ConvertListToDataTable(typPurchaseOrder.PurchaseOrderCostDetails, dtvCosts.Table)
                    dtvCosts.Table = dt
                    RecalcCosts(typPurchaseOrder, dtvCosts, -1, typConnection)
                    Exit Function
                End If
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                InitialiseCosts = False
                Exit Function
            End Try

            ' Builds a comma-separated list of the PurchaseCostID values in the chosen template,
            ' for the IN filter below. When no template row matches, the list is empty and the IN
            ' clause has no items.
            If bTemplateIsActive Then
                sCondition = "select PurchaseCostID from PurchaseOrderCostDetailTemplate where ProductID = " & typTemplateSelected.ProductID
                sCondition = sCondition & " and SupplierID = " & typTemplateSelected.SupplierID
                sCondition = sCondition & " and IncotermID = " & typTemplateSelected.IncotermID
                sCondition = sCondition & " and OrderTypeID = " & typTemplateSelected.OrderTypeID
                sCondition = sCondition & " and PackageTypeID = " & typTemplateSelected.PackageTypeID
                dtsCosts = typConnection.dbcConnector.GetDataSet(sCondition)
                sCostIDList = ""
                For Each dtrCost As DataRow In dtsCosts.Tables(0).Rows
                    ' The string comparison is True once the list holds any text, so a separator
                    ' goes before every ID except the first.
                    If sCostIDList > "" Then
                        sCostIDList = sCostIDList & ", "
                    End If
                    sCostIDList = sCostIDList & dtrCost.Item("PurchaseCostID")
                Next
            End If

            ' Selects every PURCHASE_COST entry whose method's NumField1 is negative, plus either
            ' the template's costs or the entries flagged by NumField7. Each row carries its
            ' method value from NumField1, and any saved detail for this order (PO_CostID and
            ' PO_PurchaseOrderID, 0 when there is none). Rows are ordered by method value, then
            ' NumField2 (level), then NumField3 (display sequence).
            sCondition = "SELECT Isnull(PO_Cost.ID, 0) As PO_CostID, P_Cost.*"
            sCondition = sCondition & ", isnull(P_Method.NumField1, 0) As CostMethodENum "
            sCondition = sCondition & ", Isnull(PO_Cost.PurchaseOrderID, 0) As PO_PurchaseOrderID "
            sCondition = sCondition & ", isnull(P_Method.ID, 0) As P_MethodID, isnull(P_Method.Code,'') as P_MethodCode "
            sCondition = sCondition & ", isnull(P_Method.Description,'') as P_MethodDescription "
            sCondition = sCondition & " From Param P_Cost  " & vbCrLf
            sCondition = sCondition & " LEFT JOIN param P_Method on P_Method.ID = P_Cost.NumField1 "
            ' The join does not filter on PurchaseOrderLineID or Active, so any saved row for this
            ' order and cost counts. Several saved rows repeat the PARAM entry in the result.
            sCondition = sCondition & " LEFT JOIN PurchaseOrderCostDetail PO_Cost on PO_Cost.PurchaseOrderID = " & typPurchaseOrder.ID & " AND PO_Cost.PurchaseCostID = P_Cost.ID " & vbCrLf

            sCondition = sCondition & " WHERE P_Cost.PARAM = 'PURCHASE_COST' " & vbCrLf
            sCondition = sCondition & " and  ( P_Method.NumField1 < 0 "

            If bTemplateIsActive Then
                sCondition = sCondition & " OR P_Cost.ID IN (" & sCostIDList & ")"
            Else
                sCondition = sCondition & " OR P_Cost.NumField7 = " & lCostsUsedInvoices
            End If

            sCondition = sCondition & ")"
            sCondition = sCondition & " Order by P_Method.NumField1, P_Cost.NumField2, P_Cost.NumField3"
            dtsCosts = typConnection.dbcConnector.GetDataSet(sCondition)

            Dim bInsertNewRow As Boolean = False
            ' An empty view takes every returned entry. A non-empty view only gains entries with a
            ' negative method value and no saved row, so those costs are always present.
            If dtvCosts.Table.Rows.Count = 0 Then
                bInsertNewRow = True
            End If
            For Each dtrPOCosts As DataRow In dtsCosts.Tables(0).Rows
                If (dtrPOCosts.Item("PO_CostID") = 0 And dtrPOCosts.Item("CostMethodENum") < 0) Or bInsertNewRow Then

                    ' One object is reused for every entry. All rate fields are reset from PARAM
                    ' before the template step, so values never carry over from the previous
                    ' entry.
                    With typPOCostDetail
                        .ID = 0
                        .CostMethodENum = dtrPOCosts.Item("CostMethodENum")

                        .PurchaseCostID = dtrPOCosts.Item("ID")
                        .PurchaseCostMethodID = dtrPOCosts.Item("P_MethodID")

                        .PurchaseOrderID = typPurchaseOrder.ID
                        .PurchaseOrderLineID = CLng(0)
                        ' Maps PARAM fields to the detail: NumField2 is the level, NumField4
                        ' Rate1, FlagField1 the percent flag, NumField5 Rate2Multiply and
                        ' NumField6 Rate3Divide. A DBNull here fails the late-bound conversion and
                        ' ends the loop through the outer Catch.
                        .CostLevel = dtrPOCosts.Item("Numfield2")
                        .Rate1 = dtrPOCosts.Item("Numfield4")
                        .Rate1IsPercent = dtrPOCosts.Item("FlagField1")
                        .Rate2Multiply = dtrPOCosts.Item("Numfield5")
                        .Rate3Divide = dtrPOCosts.Item("Numfield6")
                        .Active = CType(1, DBConnector.YesNoType)
                        .CostBasis = DblZero
                        .CostResult = DblZero

                        ' these are temp values to hold the description in the costs array
                        ._DisplaySequence = dtrPOCosts.Item("Numfield3")
                        ._CostCode = dtrPOCosts.Item("Code")
                        ._CostDescription = dtrPOCosts.Item("Description")
                        ._CostMethodCode = dtrPOCosts.Item("P_MethodCode")
                        ._CostMethodDescription = dtrPOCosts.Item("P_MethodDescription")
                        ._CostRate1Des = dtrPOCosts.Item("TextField1")
                        ._CostRate2Des = dtrPOCosts.Item("TextField2")
                        ._CostRate3Des = dtrPOCosts.Item("TextField3")

                        ' Default template rates apply only to costs not yet saved for this order,
                        ' and only when the key has a product. A chosen template is always
                        ' applied.
                        If Val(dtrPOCosts.Item("PO_PurchaseOrderID").ToString()) = 0 And typTemplate.ProductID > 0 And bTemplateIsActive = False Then
                            SetCostDetailRateFromTemplate(typPOCostDetail, typTemplate, typConnection)
                        End If
                        If bTemplateIsActive Then
                            SetCostDetailRateFromTemplate(typPOCostDetail, typTemplate, typConnection)
                        End If

                        ' The new row is reached through the view at index Count. This finds it
                        ' only when the view has no sort or filter, so that the appended row is
                        ' last.
                        iRowIndex = dtvCosts.Count
                        dtvCosts.Table.Rows.Add(dtvCosts.Table.NewRow)
                        ' CostResult and Active are not written, so CostResult stays DBNull until
                        ' RecalcCosts sets it to 0 and then computes it.
                        dtvCosts.Item(iRowIndex).Item("ID") = .ID
                        dtvCosts.Item(iRowIndex).Item("PurchaseOrderID") = .PurchaseOrderID
                        dtvCosts.Item(iRowIndex).Item("PurchaseOrderLineID") = .PurchaseOrderLineID
                        dtvCosts.Item(iRowIndex).Item("_CostCode") = ._CostCode
                        dtvCosts.Item(iRowIndex).Item("_CostDescription") = ._CostDescription
                        dtvCosts.Item(iRowIndex).Item("PurchaseCostID") = .PurchaseCostID
                        dtvCosts.Item(iRowIndex).Item("_CostMethodCode") = ._CostMethodCode
                        dtvCosts.Item(iRowIndex).Item("_CostMethodDescription") = ._CostMethodDescription
                        dtvCosts.Item(iRowIndex).Item("CostMethodENum") = .CostMethodENum
                        dtvCosts.Item(iRowIndex).Item("CostBasis") = .CostBasis
                        dtvCosts.Item(iRowIndex).Item("_CostRate1Des") = ._CostRate1Des
                        dtvCosts.Item(iRowIndex).Item("_CostRate2Des") = ._CostRate2Des
                        dtvCosts.Item(iRowIndex).Item("_CostRate3Des") = ._CostRate3Des

                        dtvCosts.Item(iRowIndex).Item("PurchaseCostMethodID") = .PurchaseCostMethodID
                        dtvCosts.Item(iRowIndex).Item("Rate1") = .Rate1
                        dtvCosts.Item(iRowIndex).Item("Rate1IsPercent") = .Rate1IsPercent
                        dtvCosts.Item(iRowIndex).Item("Rate2Multiply") = .Rate2Multiply
                        dtvCosts.Item(iRowIndex).Item("Rate3Divide") = .Rate3Divide
                        dtvCosts.Item(iRowIndex).Item("CostLevel") = .CostLevel
                        dtvCosts.Item(iRowIndex).Item("_DisplaySequence") = ._DisplaySequence


                    End With
                End If
            Next

            ' RecalcCosts passes True here to avoid calling itself again; other callers get rows
            ' already computed.
            If Not bDoNotCalcCosts Then
                RecalcCosts(typPurchaseOrder, dtvCosts, -1, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns one order figure by name. "cost_details_total", matched case-sensitively, sums
    ''' CostResult over the order's list. "qty", in any case, returns total quantity using the same
    ''' received-over-ordered rule as RecalcCosts. Any other name, or an exception, returns 0.
    ''' </summary>
    Public Shared Function Get_PO_Total(ByVal typPurchaseOrder As cls_PurchaseOrder _
        , ByVal sTotalName As String _
        , ByVal typConnection As clsConnectionVars _
        ) As Decimal
        Get_PO_Total = DecimalZero
        Try
            Dim dProductExtCost As Decimal = DecimalZero
            Dim dPurchaseCostTotal As Decimal = DecimalZero
            Dim iLineCount As Integer = 0
            Dim dTotalQuantity As Decimal = DecimalZero
            Dim typProdAltUOM As cls_ProdAltUOM
            Dim dTotalWeight As Decimal = DecimalZero
            Dim dTotalVolume As Decimal = DecimalZero

            Dim typCalc As New cls_PurchaseOrderCostDetail
            ' Only this exact spelling takes the early return; "Cost_Details_Total" falls through
            ' and returns 0.
            If sTotalName = "cost_details_total" Then
                For Each calc As cls_PurchaseOrderCostDetail In typPurchaseOrder.PurchaseOrderCostDetails
                    dPurchaseCostTotal = dPurchaseCostTotal + calc.CostResult
                Next
                Return dPurchaseCostTotal
            End If

            ' Every line gets a unit lookup even when only the quantity is wanted.
            For Each dtrPurchaseOrderLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                typProdAltUOM = clsProdAltUOM.GetProdAltUOM(dtrPurchaseOrderLine.ProductUOMID, typConnection)
                dProductExtCost = dtrPurchaseOrderLine.LocalExtendedCost
                dPurchaseCostTotal = dPurchaseCostTotal + dProductExtCost
                iLineCount = iLineCount + 1
                If dtrPurchaseOrderLine.QtyReceived = DblZero Then
                    dTotalQuantity = dTotalQuantity + dtrPurchaseOrderLine.QtyOrdered
                    dTotalWeight = dTotalWeight + dtrPurchaseOrderLine.QtyOrdered * typProdAltUOM.Weight
                    dTotalVolume = dTotalVolume + dtrPurchaseOrderLine.QtyOrdered * typProdAltUOM.Volume
                Else
                    dTotalQuantity = dTotalQuantity + dtrPurchaseOrderLine.QtyReceived
                    dTotalWeight = dTotalWeight + dtrPurchaseOrderLine.QtyReceived * typProdAltUOM.Weight
                    dTotalVolume = dTotalVolume + dtrPurchaseOrderLine.QtyReceived * typProdAltUOM.Volume
                End If
            Next


            If sTotalName.ToLower = "qty" Then
                Return dTotalQuantity
            End If
        Catch ex As Exception
            ' do nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies a list into a DataTable through reflection on the public fields of T; properties are
    ''' not read. Without dtaTable, one column is created per field, with the field's type. With
    ''' dtaTable, that same table is cleared and refilled, and only columns named like fields are
    ''' set. An empty list gives a table with columns and no rows.
    ''' </summary>
    Public Shared Function ConvertListToDataTable(Of T)(list As IList(Of T), Optional dtaTable As DataTable = Nothing) As DataTable
        ' New table.
        Dim dtaReturnTable As New DataTable()
        ' GetFields with no arguments returns only public fields, so private fields are never
        ' copied.
        Dim arrFields = GetType(T).GetFields()

        If dtaTable Is Nothing Then

            For Each info As FieldInfo In arrFields
                dtaReturnTable.Columns.Add(info.Name, info.FieldType)
            Next

        Else

            dtaReturnTable = dtaTable
            dtaReturnTable.Rows.Clear()

        End If

        ' Add in all of the contents.
        For Each item As T In list
            Dim row As DataRow = dtaReturnTable.NewRow()

            For Each info As FieldInfo In arrFields
                ' The name check lets a caller's table carry extra columns (such as _CostPerUnit)
                ' and drop fields it does not need.
                If dtaReturnTable.Columns.Contains(info.Name) Then
                    row(info.Name) = info.GetValue(item)
                End If
            Next
            dtaReturnTable.Rows.Add(row)
        Next

        ' Return the table.
        Return dtaReturnTable

    End Function

    ''' <summary>
    ''' Looks up the template that matches the key and this cost, and copies only its nonzero rates
    ''' onto the detail; Rate1IsPercent is copied only together with Rate1. For example, a template
    ''' with Rate1 0 and Rate2Multiply 1.2 replaces only Rate2Multiply. With no match, the detail is
    ''' left unchanged.
    ''' </summary>
    Public Shared Function SetCostDetailRateFromTemplate(ByRef typPurchaseOrderCostDetail As cls_PurchaseOrderCostDetail _
                                                         , ByVal typTemplate As cls_PurchaseOrderCostDetailTemplate _
        , ByVal typConnection As clsConnectionVars _
     )

        Try
            ' typTemplate is ByVal, so assigning the lookup result here does not change the
            ' caller's template object.
            typTemplate = clsPurchaseOrderCostDetailTemplate.GetPurchaseOrderCostDetailTemplate(
            "WHERE ProductID  = " & typTemplate.ProductID _
                    & " AND SupplierID = " & typTemplate.SupplierID _
                    & " AND IncotermID = " & typTemplate.IncotermID _
                    & " AND OrderTypeID = " & typTemplate.OrderTypeID _
                    & " AND PackageTypeID = " & typTemplate.PackageTypeID _
                    & " AND PurchaseCostID = " & typPurchaseOrderCostDetail.PurchaseCostID _
                    , typConnection)
            ' Only a result with a positive ID counts as a match.
            If typTemplate.ID > 0 Then
                With typTemplate
                    If .Rate1 <> 0 Then
                        typPurchaseOrderCostDetail.Rate1 = .Rate1
                        typPurchaseOrderCostDetail.Rate1IsPercent = .Rate1IsPercent
                    End If
                    If .Rate2Multiply <> 0 Then
                        typPurchaseOrderCostDetail.Rate2Multiply = .Rate2Multiply
                    End If
                    If .Rate3Divide <> 0 Then
                        typPurchaseOrderCostDetail.Rate3Divide = .Rate3Divide
                    End If
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Turns one view row into a new detail and appends it to the order's list, but only when
    ''' PurchaseCostID is positive. A Nothing row clears the list instead and returns True.
    ''' </summary>
    Public Shared Function Populate_PurchaseOrderCostDetail_inPurchaseOrderClass(ByRef typPurchaseOrder As cls_PurchaseOrder _
    , ByVal rowCosts As DataRow _
    , ByVal typConnection As clsConnectionVars _
    )
        Try
            Dim typdetail As New cls_PurchaseOrderCostDetail

            If IsNothing(rowCosts) Then
                typPurchaseOrder.PurchaseOrderCostDetails.Clear()
                Return True
            End If

            With typdetail
                ' Val of ToString treats a DBNull cell as 0, because DBNull gives an empty string.
                ' The same pattern is used for the numeric fields below.
                If Val(rowCosts.Item("PurchaseCostID").ToString()) > 0 Then

                    .ID = CLng(Val(rowCosts.Item("ID").ToString()))
                    .PurchaseOrderID = CLng(Val(rowCosts.Item("PurchaseOrderID").ToString()))
                    .PurchaseOrderLineID = CLng(Val(rowCosts.Item("PurchaseOrderLineID").ToString()))
                    .PurchaseCostID = CLng(Val(rowCosts.Item("PurchaseCostID").ToString()))
                    ._CostCode = rowCosts.Item("_CostCode").ToString()
                    ._CostDescription = rowCosts.Item("_CostDescription").ToString()

                    .PurchaseCostMethodID = CLng(Val(rowCosts.Item("PurchaseCostMethodID").ToString()))
                    ._CostMethodCode = rowCosts.Item("_CostMethodCode").ToString()
                    ._CostMethodDescription = rowCosts.Item("_CostMethodDescription").ToString()
                    .CostMethodENum = CType(Val(rowCosts.Item("CostMethodENum").ToString()), Integer)

                    .CostLevel = CInt(Val(rowCosts.Item("CostLevel").ToString()))
                    ' This field alone skips Val, so a DBNull or empty cell makes CInt throw; the
                    ' Catch reports it, and the row is not added.
                    ._DisplaySequence = CInt(rowCosts.Item("_DisplaySequence").ToString())
                    .CostBasis = CDbl(Val(rowCosts.Item("CostBasis").ToString()))

                    ._CostRate1Des = rowCosts.Item("_CostRate1Des").ToString()
                    .Rate1 = CDbl(Val(rowCosts.Item("Rate1").ToString()))
                    .Rate1IsPercent = CType(Val(rowCosts.Item("Rate1IsPercent").ToString()), DBConnector.YesNoType)

                    ._CostRate2Des = rowCosts.Item("_CostRate2Des").ToString()
                    .Rate2Multiply = CDbl(Val(rowCosts.Item("Rate2Multiply").ToString()))

                    ._CostRate3Des = rowCosts.Item("_CostRate3Des").ToString()
                    .Rate3Divide = CDbl(Val(rowCosts.Item("Rate3Divide").ToString()))

                    .CostResult = CDbl(Val(rowCosts.Item("CostResult").ToString()))
                    ' A new object is created on every call, so each list entry is a separate
                    ' instance.
                    typPurchaseOrder.PurchaseOrderCostDetails.Add(typdetail)

                End If
            End With

        Catch ex As Exception
            ' A conversion failure is reported, and nothing is added to the list for that row.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
