' Loads, saves and deletes rows of the PurchaseOrderCostDetailTemplate table as
' cls_PurchaseOrderCostDetailTemplate objects, building every SQL statement by concatenating field
' values into text. Reads flow from GetPurchaseOrderCostDetailTemplate through
' GetSQL_PurchaseOrderCostDetailTemplate and dbcConnector.GetDataSet into
' Populate_PurchaseOrderCostDetailTemplate. Inserts and updates build their text with the matching
' GetSQL_ function and run it inside a begin, execute, commit or rollback sequence. A template
' group is the set of rows that share ProductID, SupplierID, IncotermID, OrderTypeID and
' PackageTypeID, and InsertPurchaseOrderCostDetail_List rewrites one whole group from a purchase
' order's cost details. Each method catches its own exceptions and reports them through
' chlHandler.Err_Handler, so callers get a default object, False or a LogCriticalError statement
' instead of an exception.
Option Explicit On

Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsPurchaseOrderCostDetailTemplate
    ''' <summary>
    ''' Copies row iRow (the first row by default) of the first table into a new object. Only the
    ''' Error and False results of DatasetIsEmpty have a branch, so an empty dataset falls through
    ''' and the freshly constructed object is returned unchanged.
    ''' </summary>
    Public Shared Function Populate_PurchaseOrderCostDetailTemplate(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_PurchaseOrderCostDetailTemplate
        Dim typPurchaseOrderCostDetailTemplate As New cls_PurchaseOrderCostDetailTemplate

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' Every column except LastUpdated is converted without a DBNull check, so
                        ' a null in any of them throws, is reported by the Catch, and leaves the
                        ' object filled only up to that column.
                        typPurchaseOrderCostDetailTemplate.ID = CLng(.Item("ID"))
                        typPurchaseOrderCostDetailTemplate.ProductID = CLng(.Item("ProductID"))
                        typPurchaseOrderCostDetailTemplate.SupplierID = CLng(.Item("SupplierID"))
                        typPurchaseOrderCostDetailTemplate.IncotermID = CLng(.Item("IncotermID"))
                        typPurchaseOrderCostDetailTemplate.OrderTypeID = CLng(.Item("OrderTypeID"))
                        typPurchaseOrderCostDetailTemplate.PackageTypeID = CLng(.Item("PackageTypeID"))
                        typPurchaseOrderCostDetailTemplate.PurchaseCostID = CLng(.Item("PurchaseCostID"))
                        typPurchaseOrderCostDetailTemplate.Rate1 = CDbl(.Item("Rate1"))
                        typPurchaseOrderCostDetailTemplate.Rate1IsPercent = CType(.Item("Rate1IsPercent"), YesNoType)
                        typPurchaseOrderCostDetailTemplate.Rate2Multiply = CDbl(.Item("Rate2Multiply"))
                        typPurchaseOrderCostDetailTemplate.Rate3Divide = CDbl(.Item("Rate3Divide"))
                        ' When LastUpdated is null the property keeps whatever default the class
                        ' gives it.
                        If Not IsDBNull(.Item("LastUpdated")) Then typPurchaseOrderCostDetailTemplate.LastUpdated = CDate(.Item("LastUpdated"))
                        typPurchaseOrderCostDetailTemplate.UpdatedByID = CLng(.Item("UpdatedByID"))
                        typPurchaseOrderCostDetailTemplate.Active = CType(.Item("Active"), YesNoType)
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseOrderCostDetailTemplate
    End Function

    ''' <summary>
    ''' Runs one UPDATE inside its own transaction and returns True only when both the statement and
    ''' the commit succeed. On any other outcome it rolls back and reports the exception the
    ''' connector last stored.
    ''' </summary>
    Public Shared Function UpdatePurchaseOrderCostDetailTemplate(ByVal typPurchaseOrderCostDetailTemplate As cls_PurchaseOrderCostDetailTemplate, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String
        Dim bReturn As Boolean = False

        Try
            sSQL = ""
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_PurchaseOrderCostDetailTemplate(typPurchaseOrderCostDetailTemplate, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The commit is attempted only after the statement succeeded, and a failed commit also
            ' falls into the rollback below.
            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()

            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Follows the same transaction pattern as UpdatePurchaseOrderCostDetailTemplate. After
    ''' reporting a failure it also calls ClearErrorException, so a later GetErrorException call
    ''' does not report the same error again.
    ''' </summary>
    Public Shared Function InsertPurchaseOrderCostDetailTemplate(ByVal typPurchaseOrderCostDetailTemplate As cls_PurchaseOrderCostDetailTemplate, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String
        Dim bReturn As Boolean = False

        Try
            sSQL = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_PurchaseOrderCostDetailTemplate(typPurchaseOrderCostDetailTemplate, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()

            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds an INSERT that lists thirteen columns. ID is not among them, so the object's ID is
    ''' never written. Numeric fields are appended unquoted, and the VALUES list must stay in the
    ''' same order as the column list above it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseOrderCostDetailTemplate(ByVal typPurchaseOrderCostDetailTemplate As cls_PurchaseOrderCostDetailTemplate, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typPurchaseOrderCostDetailTemplate
                sSQL = " INSERT INTO [PurchaseOrderCostDetailTemplate] "
                sSQL += " ( "
                sSQL += "  [ProductID] "
                sSQL += ", [SupplierID] "
                sSQL += ", [IncotermID] "
                sSQL += ", [PurchaseCostID] "
                sSQL += ", [Rate1] "
                sSQL += ", [Rate1IsPercent] "
                sSQL += ", [Rate2Multiply] "
                sSQL += ", [Rate3Divide] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [UpdatedByID] "
                sSQL += ", [Active] "
                sSQL += ", [OrderTypeID] "
                sSQL += ", [PackageTypeID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .ProductID
                sSQL += ", " & .SupplierID
                sSQL += ", " & .IncotermID
                sSQL += ", " & .PurchaseCostID
                sSQL += ", " & .Rate1
                sSQL += ", " & .Rate1IsPercent
                sSQL += ", " & .Rate2Multiply
                sSQL += ", " & .Rate3Divide
                ' The stored date passes through Date2SQL for formatting, whereas the UPDATE text
                ' ignores the object's date and uses the server's getdate().
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL += ", " & .UpdatedByID
                sSQL += ", " & .Active
                sSQL += ", " & .OrderTypeID
                sSQL += ", " & .PackageTypeID
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text is a LogCriticalError call, so whatever executes this
            ' text runs that logging statement instead of a half-built INSERT.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE keyed on ID that rewrites every other column. For example, ID 42 ends the
    ''' text with " WHERE [ID] = 42". LastUpdated is always set to the server's getdate().
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseOrderCostDetailTemplate(ByVal typPurchaseOrderCostDetailTemplate As cls_PurchaseOrderCostDetailTemplate, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typPurchaseOrderCostDetailTemplate
                sSQL = " UPDATE [PurchaseOrderCostDetailTemplate] "
                sSQL += " SET "
                sSQL += "  [ProductID] = " & .ProductID
                sSQL += ", [SupplierID] = " & .SupplierID
                sSQL += ", [IncotermID] = " & .IncotermID
                sSQL += ", [PurchaseCostID] = " & .PurchaseCostID
                sSQL += ", [Rate1] = " & .Rate1
                sSQL += ", [Rate1IsPercent] = " & .Rate1IsPercent
                sSQL += ", [Rate2Multiply] = " & .Rate2Multiply
                sSQL += ", [Rate3Divide] = " & .Rate3Divide
                sSQL += ", [LastUpdated] = getdate() "
                sSQL += ", [UpdatedByID] = " & .UpdatedByID
                sSQL += ", [Active] = " & .Active
                sSQL += ", [OrderTypeID] = " & .OrderTypeID
                sSQL += ", [PackageTypeID] = " & .PackageTypeID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the DELETE text for one ID and does not execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseOrderCostDetailTemplate(ByVal typPurchaseOrderCostDetailTemplate As cls_PurchaseOrderCostDetailTemplate, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [PurchaseOrderCostDetailTemplate] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typPurchaseOrderCostDetailTemplate.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes every row in the template group named by the five key fields, whatever their
    ''' PurchaseCostID. It runs through ExecSQL with no transaction and returns ExecSQL's result, or
    ''' False if an exception occurs first.
    ''' </summary>
    Public Shared Function Delete_PurchaseOrderCostDetailTemplate_Group(ByVal typPurchaseOrderCostDetailTemplate As cls_PurchaseOrderCostDetailTemplate, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String = ""
        Dim bReturn As Boolean

        Try
            sSQL = " DELETE [PurchaseOrderCostDetailTemplate] "
            sSQL += " WHERE "
            sSQL += " ProductID = " & typPurchaseOrderCostDetailTemplate.ProductID
            sSQL += " AND SupplierID = " & typPurchaseOrderCostDetailTemplate.SupplierID
            sSQL += " AND IncotermID = " & typPurchaseOrderCostDetailTemplate.IncotermID
            sSQL += " AND OrderTypeID = " & typPurchaseOrderCostDetailTemplate.OrderTypeID
            sSQL += " AND PackageTypeID = " & typPurchaseOrderCostDetailTemplate.PackageTypeID

            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn

    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must begin with a space and its
    ''' own keyword, for example " WHERE [ID] = 5". An empty condition selects the whole table.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseOrderCostDetailTemplate(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [ProductID] "
            sSQL += ", [SupplierID] "
            sSQL += ", [IncotermID] "
            sSQL += ", [PurchaseCostID] "
            sSQL += ", [Rate1] "
            sSQL += ", [Rate1IsPercent] "
            sSQL += ", [Rate2Multiply] "
            sSQL += ", [Rate3Divide] "
            sSQL += ", [LastUpdated] "
            sSQL += ", [UpdatedByID] "
            sSQL += ", [Active] "
            sSQL += ", [OrderTypeID] "
            sSQL += ", [PackageTypeID] "
            sSQL += " FROM [PurchaseOrderCostDetailTemplate] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Turns the ID into a search clause and delegates to the string overload. For example, 7
    ''' becomes " WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetPurchaseOrderCostDetailTemplate(ByVal lPurchaseOrderCostDetailTemplateID As Long, ByVal typConnection As clsConnectionVars) As cls_PurchaseOrderCostDetailTemplate
        Dim typPurchaseOrderCostDetailTemplate As New cls_PurchaseOrderCostDetailTemplate

        Try
            typPurchaseOrderCostDetailTemplate = GetPurchaseOrderCostDetailTemplate(" WHERE [ID] = " & lPurchaseOrderCostDetailTemplateID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseOrderCostDetailTemplate
    End Function

    ''' <summary>
    ''' Populate is called with its default row index, so when the clause matches several rows only
    ''' the first row returned is used.
    ''' </summary>
    Public Shared Function GetPurchaseOrderCostDetailTemplate(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PurchaseOrderCostDetailTemplate
        Dim typPurchaseOrderCostDetailTemplate As New cls_PurchaseOrderCostDetailTemplate

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_PurchaseOrderCostDetailTemplate(typConnection, sSearchClause)
            typPurchaseOrderCostDetailTemplate = Populate_PurchaseOrderCostDetailTemplate(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseOrderCostDetailTemplate
    End Function
    ''' <summary>
    ''' Replaces a template group with the qualifying cost lines of a purchase order. It deactivates
    ''' the group, then saves each qualifying line into a reused inactive row or a new row, and
    ''' finally deletes whatever is still inactive. There is no As clause, so the result is an
    ''' Object holding the Boolean from the last ExecSQL call. The results of the individual inserts
    ''' and updates are not checked.
    ''' </summary>
    Public Shared Function InsertPurchaseOrderCostDetail_List(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typTemplateGroup As cls_PurchaseOrderCostDetailTemplate, ByVal typConnection As clsConnectionVars)
        Dim bReturn As Boolean
        Try
            Dim sSQL As String
            Dim dtsData As DataSet
            sSQL = ""
            Dim typTemp As cls_PurchaseOrderCostDetailTemplate
            ' Captured once so that every row inserted in this call carries the same LastUpdated
            ' value. Updated rows get getdate() instead.
            Dim dtmNow As Date = Date.Now

            ' Marking the whole group inactive first is what lets the final DELETE remove cost
            ' lines that no longer appear on the order. Only rows reactivated in the loop survive.
            sSQL = "UPDATE PurchaseOrderCostDetailTemplate Set Active = 0 WHERE "
            sSQL += " ProductID = " & typTemplateGroup.ProductID
            sSQL += " AND SupplierID = " & typTemplateGroup.SupplierID
            sSQL += " AND IncotermID = " & typTemplateGroup.IncotermID
            sSQL += " AND OrderTypeID = " & typTemplateGroup.OrderTypeID
            sSQL += " AND PackageTypeID = " & typTemplateGroup.PackageTypeID
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            For Each typPOCDetail As cls_PurchaseOrderCostDetail In typPurchaseOrder.PurchaseOrderCostDetails
                ' Only lines with a positive PurchaseCostID, a nonzero Rate1 and a CostMethodENum
                ' of zero or more are saved. A line with Rate1 = 0, for example, is skipped, so
                ' its old template row stays inactive and is deleted at the end.
                If typPOCDetail.PurchaseCostID > 0 AndAlso typPOCDetail.Rate1 <> 0 AndAlso typPOCDetail.CostMethodENum >= 0 Then
                    typTemp = New cls_PurchaseOrderCostDetailTemplate
                    sSQL = "SELECT ID from PurchaseOrderCostDetailTemplate WHERE "
                    sSQL += " ProductID = " & typTemplateGroup.ProductID
                    sSQL += " AND SupplierID = " & typTemplateGroup.SupplierID
                    sSQL += " AND IncotermID = " & typTemplateGroup.IncotermID
                    sSQL += " AND OrderTypeID = " & typTemplateGroup.OrderTypeID
                    sSQL += " AND PackageTypeID = " & typTemplateGroup.PackageTypeID
                    sSQL += " AND PurchaseCostID = " & typPOCDetail.PurchaseCostID
                    ' Matching only inactive rows means that if two lines share a PurchaseCostID,
                    ' the first reactivates the existing row and the second no longer finds it, so
                    ' the second is inserted as a new row.
                    sSQL += " AND Active = 0 "
                    dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
                    ' Only the first returned ID is reused, and it is taken only when it is
                    ' greater than zero.
                    If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.False AndAlso dtsData.Tables(0).Rows(0)(0) > 0 Then
                        typTemp.ID = CLng(dtsData.Tables(0).Rows(0)(0))
                    End If
                    typTemp.ProductID = typTemplateGroup.ProductID
                    typTemp.SupplierID = typTemplateGroup.SupplierID
                    typTemp.IncotermID = typTemplateGroup.IncotermID
                    typTemp.OrderTypeID = typTemplateGroup.OrderTypeID
                    typTemp.PackageTypeID = typTemplateGroup.PackageTypeID
                    typTemp.PurchaseCostID = typPOCDetail.PurchaseCostID
                    typTemp.Rate1 = typPOCDetail.Rate1
                    typTemp.Rate1IsPercent = typPOCDetail.Rate1IsPercent
                    typTemp.Rate2Multiply = typPOCDetail.Rate2Multiply
                    typTemp.Rate3Divide = typPOCDetail.Rate3Divide
                    typTemp.LastUpdated = dtmNow
                    typTemp.UpdatedByID = typConnection.chlHandler.UserID
                    typTemp.Active = YesNoType.Yes
                    ' typTemp is created fresh for each line, so an ID found for one line is never
                    ' carried over to the next. A positive ID reuses that row through an update;
                    ' otherwise a new row is inserted.
                    If typTemp.ID > 0 Then
                        UpdatePurchaseOrderCostDetailTemplate(typTemp, typConnection)
                    Else
                        InsertPurchaseOrderCostDetailTemplate(typTemp, typConnection)
                    End If
                End If
            Next

            ' Removes the group rows that the loop did not reactivate, which are the cost lines
            ' absent from, or filtered out of, this purchase order.
            sSQL = "DELETE from PurchaseOrderCostDetailTemplate WHERE Active = 0 AND "
            sSQL += " ProductID = " & typTemplateGroup.ProductID
            sSQL += " AND SupplierID = " & typTemplateGroup.SupplierID
            sSQL += " AND IncotermID = " & typTemplateGroup.IncotermID
            sSQL += " AND OrderTypeID = " & typTemplateGroup.OrderTypeID
            sSQL += " AND PackageTypeID = " & typTemplateGroup.PackageTypeID
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' After an exception this holds the result of the last ExecSQL call that finished, or the
        ' default False if none did.
        Return bReturn
    End Function
End Class
