Option Strict On
Option Explicit On

Imports DBConnector
Imports CommonLibrary
Imports System.Reflection

''' <summary>
''' Reads, writes and validates minimum sales order rules. Active rules with the same customer and
''' product keys are kept in non-overlapping effective date ranges.
''' </summary>
Public Class clsMinSalesOrder
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Populate a cls_WMS_MinSalesOrder object from a Minimum Sales Order data set === 2021-04-29 ===
    ''' </summary>
    ''' <param name="dtsDataset">Data set holding Minimum Sales Order rows</param>
    ''' <param name="typConnection">Database connection Class</param>
    ''' <param name="lRow">Index of the row to read</param>
    Public Shared Function Populate_WMS_MinSalesOrder(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_MinSalesOrder
        Dim typWMS_MinSalesOrder As New cls_WMS_MinSalesOrder
        Dim dtrDataRow As DataRow
        Dim tfeReturn As TrueFalseErrorType

        Try
            tfeReturn = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' An empty data set falls through, so the caller gets the new object with unset
            ' fields. Callers test ID > 0 to tell whether a row was found.
            Select Case tfeReturn
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    dtrDataRow = dtsDataset.Tables(0).Rows(CInt(lRow))
                    With dtrDataRow
                        typWMS_MinSalesOrder.ID = CLng(.Item("ID"))
                        typWMS_MinSalesOrder.CustomerGroupID = CLng(.Item("CustomerGroupID"))
                        typWMS_MinSalesOrder.CustomerID = CLng(.Item("CustomerID"))
                        typWMS_MinSalesOrder.ProductGroupID = CLng(.Item("ProductGroupID"))
                        typWMS_MinSalesOrder.ProductID = CLng(.Item("ProductID"))
                        typWMS_MinSalesOrder.Quantity = CDbl(.Item("Quantity"))
                        typWMS_MinSalesOrder.Multiple = CDbl(.Item("Multiple"))
                        typWMS_MinSalesOrder.Value = CDbl(.Item("Value"))
                        typWMS_MinSalesOrder.Weight = CDbl(.Item("Weight"))
                        ' A NULL date leaves the property at its default value.
                        If IsDBNull(.Item("EffectiveFrom")) = False Then
                            typWMS_MinSalesOrder.EffectiveFrom = CDate(.Item("EffectiveFrom"))
                        End If
                        If IsDBNull(.Item("EffectiveTo")) = False Then
                            typWMS_MinSalesOrder.EffectiveTo = CDate(.Item("EffectiveTo"))
                        End If
                        typWMS_MinSalesOrder.Active = CInt(.Item("Active"))
                        ' Snapshot of Active as read, so UpdateWMS_MinSalesOrder can tell whether
                        ' Active changed.
                        typWMS_MinSalesOrder._OrigActive = CInt(.Item("Active"))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_MinSalesOrder
    End Function

    ''' <summary>
    ''' Update Minimum Sales Order Table record === 2021-04-29 ===
    ''' </summary>
    ''' <param name="typWMS_MinSalesOrder">The Minimum Sales Order bject to update </param>
    ''' <param name="typConnection">Database connection Class</param>
    ''' <returns>Boolean T/F</returns>
    Public Shared Function UpdateWMS_MinSalesOrder(ByVal typWMS_MinSalesOrder As cls_WMS_MinSalesOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String
        Dim bReturn As Boolean = False

        Try
            sSQL = ""
            ' The neighbouring records are adjusted only when Active changes. Editing other fields
            ' leaves the surrounding date ranges as they are.
            If typWMS_MinSalesOrder._OrigActive <> typWMS_MinSalesOrder.Active Then
                ' This must run before EffectiveTo is recalculated. On deactivation the previous
                ' record takes this record's current EffectiveTo. On reactivation it is cut back
                ' to end the day before this record's EffectiveFrom.
                UpdatePreviousRecord(typWMS_MinSalesOrder, False, typConnection)
                If typWMS_MinSalesOrder.Active <> 0 Then
                    typWMS_MinSalesOrder.EffectiveTo = GetEffectiveToDate(typWMS_MinSalesOrder, typConnection)
                End If
            End If
            sSQL = GetSQL_Update_WMS_MinSalesOrder(typWMS_MinSalesOrder, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bReturn = False Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Insert Minimum Sales Order Table record === 2021-04-29 ===
    ''' </summary>
    ''' <param name="typWMS_MinSalesOrder">The Minimum Sales Order bject to insert </param>
    ''' <param name="typConnection">Database connection Class</param>
    ''' <returns>Boolean T/F</returns>
    Public Shared Function InsertWMS_MinSalesOrder(ByVal typWMS_MinSalesOrder As cls_WMS_MinSalesOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String
        Dim bReturn As Boolean = False

        Try
            sSQL = ""
            ' The previous record is truncated first, then this record is given an EffectiveTo
            ' that ends before the next later active record. A record inserted between two others
            ' therefore fits into the gap.
            UpdatePreviousRecord(typWMS_MinSalesOrder, True, typConnection)
            typWMS_MinSalesOrder.EffectiveTo = GetEffectiveToDate(typWMS_MinSalesOrder, typConnection)
            sSQL = GetSQL_Insert_WMS_MinSalesOrder(typWMS_MinSalesOrder, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bReturn = False Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Update Minimum Sales Order Table Previous Record === 2021-04-29 ===
    ''' </summary>
    ''' <param name="typWMS_MinSalesOrder">The cls_WMS_MinSalesOrder object</param>
    ''' <param name="bInsert">Boolean value if we are inserting record</param>
    ''' <param name="typConnection">Database connection Class</param>
    Public Shared Sub UpdatePreviousRecord(ByVal typWMS_MinSalesOrder As cls_WMS_MinSalesOrder, ByVal bInsert As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            Dim typOldMinSaleOrder As cls_WMS_MinSalesOrder

            typOldMinSaleOrder = GetWMS_MinSalesOrder(typWMS_MinSalesOrder, True, typConnection)

            If typOldMinSaleOrder.ID > 0 Then
                'If we are newly inserting a record or this record is active then set the previous
                'EffectiveTo date to the end of the day before this ones EffectiveFrom date
                If (CInt(bInsert) Or typWMS_MinSalesOrder.Active) <> 0 Then
                    ' Example: if this record starts on day 10, the previous active record with
                    ' the same key is closed at the end of day 9, so the two ranges do not
                    ' overlap.
                    typOldMinSaleOrder.EffectiveTo = clsCommonFunctions.DateEndofDay(typWMS_MinSalesOrder.EffectiveFrom.AddDays(-1), typConnection)
                Else 'If this record has been made inactive, set the EffectiveTo date to the EffectiveTo date of this record
                    ' When this record is deactivated, the previous active record stretches to
                    ' cover its range. Example: the previous record ran to day 9 and this one ran
                    ' from day 10 to day 20, so the previous now runs to day 20.
                    typOldMinSaleOrder.EffectiveTo = typWMS_MinSalesOrder.EffectiveTo
                End If

                ' The previous record was read straight from the database, so its _OrigActive
                ' equals Active. The nested update therefore skips the Active-change branch and
                ' does not recurse further.
                UpdateWMS_MinSalesOrder(typOldMinSaleOrder, typConnection)

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Calculate new record Effectivetodate - re-calculating new EffectiveTo date === 2021-04-29 ===
    ''' </summary>
    ''' <param name="typWMS_MinSalesOrder">The Minimum Sales Order object</param>
    ''' <param name="typConnection">Database connection Class </param>
    ''' <returns>Date</returns>
    Friend Shared Function GetEffectiveToDate(ByVal typWMS_MinSalesOrder As cls_WMS_MinSalesOrder, ByVal typConnection As clsConnectionVars) As Date
        Try
            Dim typCurrentMinSaleOrder As cls_WMS_MinSalesOrder
            Dim dteMaxDate As Date = New Date(9998, 12, 31, 23, 59, 59)

            typCurrentMinSaleOrder = GetWMS_MinSalesOrder(typWMS_MinSalesOrder, False, typConnection)

            ' A later active record with the same key exists, so this one ends the day before that
            ' record starts.
            If typCurrentMinSaleOrder.ID > 0 Then
                Return clsCommonFunctions.DateEndofDay(typCurrentMinSaleOrder.EffectiveFrom.AddDays(-1), typConnection)
            Else
                ' No later active record exists, so the far-future date stands for an open-ended
                ' range.
                Return dteMaxDate
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Generate SQL insert statement === 2021-04-29 ===
    ''' </summary>
    ''' <param name="typWMS_MinSalesOrder">The Minimum Sales Order object</param>
    ''' <param name="typConnection">Database connection class</param>
    ''' <returns>String containing SQL</returns>
    Public Shared Function GetSQL_Insert_WMS_MinSalesOrder(ByVal typWMS_MinSalesOrder As cls_WMS_MinSalesOrder, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWMS_MinSalesOrder
                ' Fully populate Insert SQL for table 'WMS_MinSalesOrder'
                ' NOTE: List of columns exclude primary key (ID)
                sSQL = " INSERT INTO [WMS_MinSalesOrder] "
                sSQL += " ( "
                sSQL += "  [CustomerGroupID] "
                sSQL += ", [CustomerID] "
                sSQL += ", [ProductGroupID] "
                sSQL += ", [ProductID] "
                sSQL += ", [Quantity] "
                sSQL += ", [Multiple] "
                sSQL += ", [Value] "
                sSQL += ", [Weight] "
                sSQL += ", [EffectiveFrom] "
                sSQL += ", [EffectiveTo] "
                sSQL += ", [Active] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & CStr(.CustomerGroupID)
                sSQL += ", " & CStr(.CustomerID)
                sSQL += ", " & CStr(.ProductGroupID)
                sSQL += ", " & CStr(.ProductID)
                sSQL += ", " & CStr(.Quantity)
                sSQL += ", " & CStr(.Multiple)
                sSQL += ", " & CStr(.Value)
                sSQL += ", " & CStr(.Weight)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.EffectiveFrom)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.EffectiveTo)
                sSQL += ", " & CStr(.Active)
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the returned SQL is a LogCriticalError call, so ExecSQL runs that instead
            ' of a partly built statement.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Generate SQL update statement === 2021-04-29 ===
    ''' </summary>
    ''' <param name="typWMS_MinSalesOrder">The Minimum Sales Order object</param>
    ''' <param name="typConnection">Database connection class</param>
    ''' <returns>String containing SQL</returns>
    Public Shared Function GetSQL_Update_WMS_MinSalesOrder(ByVal typWMS_MinSalesOrder As cls_WMS_MinSalesOrder, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWMS_MinSalesOrder
                ' Fully populate Update SQL for table 'WMS_MinSalesOrder'
                ' NOTE: Updates all fields except the primary key (ID)
                sSQL = " UPDATE [WMS_MinSalesOrder] "
                sSQL += " SET "
                sSQL += "  [CustomerGroupID] = " & CStr(.CustomerGroupID)
                sSQL += ", [CustomerID] = " & CStr(.CustomerID)
                sSQL += ", [ProductGroupID] = " & CStr(.ProductGroupID)
                sSQL += ", [ProductID] = " & CStr(.ProductID)
                sSQL += ", [Quantity] = " & CStr(.Quantity)
                sSQL += ", [Multiple] = " & CStr(.Multiple)
                sSQL += ", [Value] = " & CStr(.Value)
                sSQL += ", [Weight] = " & CStr(.Weight)
                sSQL += ", [EffectiveFrom] = " & typConnection.dbcConnector.Date2SQL(.EffectiveFrom)
                sSQL += ", [EffectiveTo] = " & typConnection.dbcConnector.Date2SQL(.EffectiveTo)
                sSQL += ", [Active] = " & CStr(.Active)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With
        Catch ex As Exception
            ' Same failure handling as the insert: the LogCriticalError call is returned instead.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Generate SQL delete statement === 2021-04-29 ===
    ''' </summary>
    ''' <param name="typWMS_MinSalesOrder">The Minimum Sales Order object</param>
    ''' <param name="typConnection">Database connection class</param>
    ''' <returns>String containing SQL</returns>
    Public Shared Function GetSQL_Delete_WMS_MinSalesOrder(ByVal typWMS_MinSalesOrder As cls_WMS_MinSalesOrder, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' NOTE: Delete using primary key only
            sSQL = " DELETE [WMS_MinSalesOrder] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & CStr(typWMS_MinSalesOrder.ID)
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Generate SQL select statement - list of all fields === 2021-04-29 ===
    ''' (no filtering e.g. by primary key)
    ''' </summary>
    ''' <param name="typConnection">Database connection class</param>
    ''' <param name="sCondition">Optional condition to add to the SQL </param>
    ''' <returns>String containing SQL</returns>
    Public Shared Function GetSQL_WMS_MinSalesOrder(ByVal typConnection As clsConnectionVars, _
                                                    Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [CustomerGroupID] "
            sSQL += ", [CustomerID] "
            sSQL += ", [ProductGroupID] "
            sSQL += ", [ProductID] "
            sSQL += ", [Quantity] "
            sSQL += ", [Multiple] "
            sSQL += ", [Value] "
            sSQL += ", [Weight] "
            sSQL += ", [EffectiveFrom] "
            sSQL += ", [EffectiveTo] "
            sSQL += ", [Active] "
            sSQL += " FROM [WMS_MinSalesOrder] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetSQL_MinSalesOrder_Effective(ByVal lCustomerID As Long, ByVal lCustomerGroupID As Long, ByVal dteOrderDate As Date, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL += " SELECT "
            sSQL += "  MSO.ProductGroupID "
            sSQL += ", MSO.ProductID "
            sSQL += ", MSO.CustomerGroupID "
            sSQL += ", MSO.CustomerID "
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "PPG", "PPG_ML", "ProductGroupCode")
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "PR", "PR_ML", "ProductCode")
            sSQL += ", MSO.Quantity "
            sSQL += ", MSO.Multiple "
            sSQL += ", MSO.Value "
            sSQL += ", MSO.Weight "
            sSQL += " FROM WMS_MinSalesOrder AS MSO "
            sSQL += " LEFT JOIN Param AS PPG ON PPG.ID = MSO.ProductGroupID "
            sSQL += " LEFT JOIN Param_ML AS PPG_ML ON PPG_ML.ParamID = PPG.ID "
            sSQL += " LEFT JOIN Product AS PR ON PR.ID = MSO.ProductID "
            sSQL += " LEFT JOIN Product_ML AS PR_ML ON PR_ML.ProductID = PR.ID "
            ' Both bounds are inclusive, so a rule whose EffectiveFrom or EffectiveTo equals the
            ' order date exactly is picked up.
            sSQL += " WHERE MSO.EffectiveFrom <= " & typConnection.dbcConnector.Date2SQL(dteOrderDate)
            sSQL += " AND   MSO.EffectiveTo >= " & typConnection.dbcConnector.Date2SQL(dteOrderDate)
            sSQL += " AND   MSO.Active = " & CStr(1)
            ' Selects rules for all customers (both customer keys 0), for the debtor's customer
            ' group, or for the debtor itself.
            sSQL += " AND ( (MSO.CustomerID = 0 AND MSO.CustomerGroupID = 0) "
            sSQL += "      OR (MSO.CustomerID = 0 AND MSO.CustomerGroupID = " & CStr(lCustomerGroupID) & ") "
            sSQL += "      OR MSO.CustomerID = " & CStr(lCustomerID)
            sSQL += "     ) "
            ' This order drives the validation loop. CustomerID DESC puts customer rules first.
            ' Among CustomerID = 0, CustomerGroupID DESC puts group rules before general ones.
            ' ProductID ascending puts order-level rules (both product keys 0) and product-group
            ' rules (ProductID 0) ahead of product rules.
            sSQL += " ORDER BY "
            sSQL += "  MSO.ProductID "
            sSQL += ", MSO.ProductGroupID "
            sSQL += ", MSO.CustomerID DESC "
            sSQL += ", MSO.CustomerGroupID DESC "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Gets Previous/Next Record === 2021-04-29 ===
    ''' </summary>
    ''' <param name="typWMS_MinSalesOrder">The cls_WMS_MinSalesOrder object</param>
    ''' <param name="bPrevious">Boolean If True Gets previous record, False gets next record</param>
    ''' <param name="typConnection">Database connection class</param>
    ''' <returns>cls_WMS_MinSalesOrder object </returns>
    Public Shared Function GetWMS_MinSalesOrder(ByVal typWMS_MinSalesOrder As cls_WMS_MinSalesOrder, ByVal bPrevious As Boolean, ByVal typConnection As clsConnectionVars) As cls_WMS_MinSalesOrder
        Dim typTempMinSalesOrder As New cls_WMS_MinSalesOrder
        Dim sSearchClause As String = ""
        Try
            Dim typWMS_MinSalesOrderTemp As cls_WMS_MinSalesOrder

            'Get Latest effective Minimum Sales Order with the same Key as the current object
            typWMS_MinSalesOrderTemp = typWMS_MinSalesOrder
            With typWMS_MinSalesOrderTemp
                sSearchClause = ""
                sSearchClause += " WHERE CustomerGroupID = " & CStr(.CustomerGroupID)
                sSearchClause += " AND   CustomerID = " & CStr(.CustomerID)
                sSearchClause += " AND   ProductGroupID = " & CStr(.ProductGroupID)
                sSearchClause += " AND   ProductID = " & CStr(.ProductID)
                sSearchClause += " AND   Active = " & CStr(1)

                'I want the last record with an EffectiveFrom less than OR the first one greater than this record
                sSearchClause += " AND   EffectiveFrom = "
                ' Picks the active record with the same key whose EffectiveFrom is the latest
                ' before this one, or the earliest after it. When none exists, Max or Min yields
                ' NULL, the equality matches no row, and callers see ID not greater than 0.
                If bPrevious Then
                    sSearchClause += " ( SELECT Max(EffectiveFrom) "
                Else
                    sSearchClause += " ( SELECT Min(EffectiveFrom) "
                End If

                sSearchClause += "   FROM WMS_MinSalesOrder "
                sSearchClause += "   WHERE CustomerGroupID = " & CStr(.CustomerGroupID)
                sSearchClause += "   AND   CustomerID = " & CStr(.CustomerID)
                sSearchClause += "   AND   ProductGroupID = " & CStr(.ProductGroupID)
                sSearchClause += "   AND   ProductID = " & CStr(.ProductID)
                sSearchClause += "   AND   Active = " & CStr(1)

                If bPrevious Then
                    sSearchClause += " AND   EffectiveFrom < " & typConnection.dbcConnector.Date2SQL(.EffectiveFrom)
                Else
                    sSearchClause += " AND   EffectiveFrom > " & typConnection.dbcConnector.Date2SQL(.EffectiveFrom)
                End If
                sSearchClause += " ) "

            End With

            ' If several rows share the chosen EffectiveFrom, only the first returned row is read.
            typTempMinSalesOrder = GetWMS_MinSalesOrder(sSearchClause, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTempMinSalesOrder
    End Function

    ''' <summary>
    ''' Get The Minimum Sales Order Object from given ID === 2021-04-29 ===
    ''' </summary>
    ''' <param name="lWMS_MinSalesOrderID">Long value of the unique ID</param>
    ''' <param name="typConnection">Database connection class</param>
    ''' <returns>cls_WMS_MinSalesOrder object</returns>
    Public Shared Function GetWMS_MinSalesOrder(ByVal lWMS_MinSalesOrderID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_MinSalesOrder
        Dim typWMS_MinSalesOrder As New cls_WMS_MinSalesOrder
        Try
            typWMS_MinSalesOrder = GetWMS_MinSalesOrder(" WHERE [ID] = " & CStr(lWMS_MinSalesOrderID), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_MinSalesOrder
    End Function

    ''' <summary>
    ''' Data access method to get list of WMS_MinSalesOrder by any search condition
    ''' </summary>
    ''' <param name="sSearchClause">A valid SQL Where clause filtering the data to be returned</param>
    ''' <param name="typConnection">Database connection class</param>
    ''' <returns>cls_WMS_MinSalesOrder object
    ''' </returns>
    Public Shared Function GetWMS_MinSalesOrder(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_MinSalesOrder
        Dim sSQL As String
        Dim typWMS_MinSalesOrder As New cls_WMS_MinSalesOrder

        Try
            sSQL = ""
            sSQL = GetSQL_WMS_MinSalesOrder(typConnection, sSearchClause)
            typWMS_MinSalesOrder = Populate_WMS_MinSalesOrder(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_MinSalesOrder
    End Function

#Region " Check if record Minimum Sales Order record with the same key already exists "

    ''' <summary>
    ''' Used to check that the key fields of a Minimum Sales Order record are not the same as an 
    ''' existing record.
    ''' </summary>
    ''' <param name="typMinSalesOrder">cls_WMS_MinSalesOrder Object</param>
    ''' <param name="typConnection">Database connection class</param>
    ''' <returns>Boolean [True] = Records Exists [False] = No Records Exists</returns>
    Public Shared Function IsExists(ByVal typMinSalesOrder As cls_WMS_MinSalesOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSearchClause As String = ""
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            With typMinSalesOrder
                sSearchClause = ""
                sSearchClause += " WHERE CustomerGroupID = " & CStr(.CustomerGroupID)
                sSearchClause += " AND   CustomerID = " & CStr(.CustomerID)
                sSearchClause += " AND   ProductGroupID = " & CStr(.ProductGroupID)
                sSearchClause += " AND   ProductID = " & CStr(.ProductID)
                ' Key fields plus EffectiveFrom identify a duplicate. Active is not filtered, so
                ' an inactive row with the same key still counts.
                sSearchClause += " AND   EffectiveFrom = " & typConnection.dbcConnector.Date2SQL(.EffectiveFrom)

                ' If we are checking for a different record with the same key,
                ' add a filter so that we dont find the current saved version of the object!
                If .ID > 0 Then
                    sSearchClause += " AND   ID <> " & CStr(.ID)
                End If
            End With

            sSQL = GetSQL_WMS_MinSalesOrder(typConnection, sSearchClause)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A query error reports no duplicate.
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

#End Region

#Region " AdvancedTextBox "

    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""
            ' TOP 2 is enough to tell a single match from an ambiguous one.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then sSQL += " SELECT TOP 2 * FROM ("

            sSQL += " SELECT "
            sSQL += "  [WMS_MinSalesOrder].[ID] "
            sSQL += ", '' AS Code "
            sSQL += ", '' AS Description "
            sSQL += " FROM [WMS_MinSalesOrder] "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL += " WHERE [WMS_MinSalesOrder].[ID] = " & CStr(lID)
            Else
                sSQL += " ) As [WMS_MinSalesOrder] "
                sSQL += " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL += " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL += " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            ' Grab the recordset =================================================================
            Dim dts As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    '### If there is more than 1 match then return false ===============================================
                    If dts.Tables(0).Rows.Count > 1 Then Return False

                    '### Get First occurance in table object ===========================================================
                    sCode = CStr(dts.Tables(0).Rows(0)("Code"))
                    sDescription = CStr(dts.Tables(0).Rows(0)("Description"))
                    lID = CLng(dts.Tables(0).Rows(0)("ID"))
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

#End Region

    ''' <summary>
    ''' Checks order value, quantity and multiple against the minimum sales order rules and returns True if none fail or if user decides to continue.
    ''' Shows warnings or errors depending on Operational Status. 
    ''' Warning prompts are asking for confirmation.
    ''' Error prompts will not allow for order saving.
    ''' </summary>
    ''' <param name="typSalesOrder">cls_SalesOrder object to calculate the values from</param>
    ''' <param name="bWarningOnly">Boolean - if False then check Operational Status to decide to show warning or error, 
    ''' if True always show warning</param>
    ''' <param name="typConnection">clsConnectionVars object for database connection</param>
    ''' <param name="bMessage">Flag to show the message. If False, warnings allow the order to be saved and errors do not</param>
    ''' <returns>Boolean - True if the order may be saved</returns>
    Public Shared Function ValidateMinSalesOrder(ByVal typSalesOrder As cls_SalesOrder, _
                                                 ByVal bWarningOnly As Boolean, _
                                                 ByVal typConnection As clsConnectionVars, _
                                                 Optional ByVal bMessage As Boolean = True) As Boolean
        Dim lProductID As Long
        Dim lProductGroupID As Long
        ' -1 never equals a stored key (0 or above), so the first rule row always starts a new
        ' run.
        Dim lProductID_Used As Long = -1
        Dim lProductGroupID_Used As Long = -1
        Dim decQty_Overall As Decimal
        Dim decValue_Overall As Decimal = 0
        Dim decWeight_Overall As Decimal = 0
        Dim decWeightTemp As Decimal
        Dim typMultiple As clsMinSales_Amounts
        Dim typMessage As clsMinSales_Message
        Dim typDebtor As cls_Debtor

        Try
            ' --- [030] code block start ---
            Dim iStatus As Integer              ' Operational Status Status
            Dim iLoop As Integer                ' Loop index
            ' --- [030] code block end ---

            typMessage = New clsMinSales_Message
            Dim sKeyProd As String = ""
            Dim sKeyPrGr As String
            ' Running totals per product and per product group, keyed by the ID as a string.
            Dim htbProducts As Hashtable = New Hashtable
            Dim htbProductGroups As Hashtable = New Hashtable
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            Dim dtrDatarows As DataRow
            Dim sError1 As String
            Dim sError2 As String
            Dim iRow As Integer
            Dim lCustGroupID As Long
            Dim lCustomerID As Long

            With typSalesOrder

                ' Calculate lines in the new order
                For iLoop = 0 To .SalesOrderLines.Count - 1

                    With .SalesOrderLines(iLoop)
                        ' Line weight is the alternative unit weight times the quantity ordered.
                        ' Example: 2.5 per unit times 4 gives 10.
                        decWeightTemp = CDec(clsProdAltUOM.GetProdAltUOM(.ProductUOMID, typConnection).Weight * .QtyOrdered)
                        sKeyProd = CStr(.ProductID)
                        typMultiple = CType(htbProducts(sKeyProd), clsMinSales_Amounts)

                        If typMultiple Is Nothing Then
                            typMultiple = New clsMinSales_Amounts
                            ' The product group is looked up only the first time a product
                            ' appears. Later lines for the same product reuse it from the
                            ' hashtable.
                            typMultiple.ProductGroupID = clsProduct.GetProduct(typConnection, .ProductID, False, True).ProductGroupID
                            typMultiple.Quantity = CDec(.QtyOrdered)
                            typMultiple.Value = CDec(.LineExtension)
                            typMultiple.Weight = decWeightTemp
                        Else
                            typMultiple.Quantity = CDec(typMultiple.Quantity + .QtyOrdered)
                            typMultiple.Value = CDec(typMultiple.Value + .LineExtension)
                            typMultiple.Weight += decWeightTemp
                        End If
                        lProductGroupID = typMultiple.ProductGroupID

                        htbProducts.Item(sKeyProd) = typMultiple

                        ' Every line is added to both its product total and its product-group
                        ' total, plus the overall totals, so rules at any level can be checked.
                        sKeyPrGr = CStr(lProductGroupID)
                        typMultiple = CType(htbProductGroups(sKeyPrGr), clsMinSales_Amounts)

                        If typMultiple Is Nothing Then
                            typMultiple = New clsMinSales_Amounts
                            typMultiple.ProductGroupID = lProductGroupID
                            typMultiple.Quantity = CDec(.QtyOrdered)
                            typMultiple.Value = CDec(.LineExtension)
                            typMultiple.Weight = decWeightTemp
                        Else
                            typMultiple.Quantity = CDec(typMultiple.Quantity + .QtyOrdered)
                            typMultiple.Value = CDec(typMultiple.Value + .LineExtension)
                            typMultiple.Weight += decWeightTemp
                        End If

                        htbProductGroups.Item(sKeyPrGr) = typMultiple

                        decQty_Overall = CDec(decQty_Overall + .QtyOrdered)
                        decValue_Overall = CDec(decValue_Overall + .LineExtension)
                        decWeight_Overall += decWeightTemp

                    End With

                Next

                ' --- [030] code block start ---
                If bWarningOnly Then
                    ' Forces warning mode whatever the Operational Status is.
                    typMessage.Warning = True
                Else
                    ' Check the Operational Status to decide if order can be saved
                    iStatus = CInt(typConnection.prmParameters.GetParamClass("SALES_ORDER_PHYSICAL_STATUS", .OperationalStatusID).NumField1)
                    ' A status parameter value of 1 makes failures warnings that the user may
                    ' override. Any other value makes them errors that block the save.
                    typMessage.Warning = (iStatus = 1)
                End If
                ' --- [030] code block end ---
                typMessage.ShowMessage = bMessage


                ' Read the effective list of Minimum Sales Orders for this SalesOrder
                typDebtor = clsDebtor.GetDebtor(.CustomerID, typConnection, False, False)
                ' Rules are selected with the debtor's ID and customer group, read from the
                ' order's customer.
                sSQL = GetSQL_MinSalesOrder_Effective(typDebtor.ID, typDebtor.CustomGroupID, .OrderDate, typConnection)

            End With

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                ' With no rules in force nothing is checked, and the order may be saved.
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False
                    ' Loop through the Minimum Order Multiple rows
                    For iRow = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        dtrDatarows = dtsDataset.Tables(0).Rows(iRow)
                        lCustGroupID = CLng(dtrDatarows("CustomerGroupID"))
                        lCustomerID = CLng(dtrDatarows("CustomerID"))
                        lProductGroupID = CLng(dtrDatarows("ProductGroupID"))
                        lProductID = CLng(dtrDatarows("ProductID"))

                        typMessage.Code = ""
                        ' Translated Product Group or Product code - to be used in the warning message
                        If IsDBNull(dtrDatarows("ProductGroupCode")) = False Then
                            typMessage.Code = CStr(dtrDatarows("ProductGroupCode"))
                        ElseIf IsDBNull(dtrDatarows("ProductCode")) = False Then
                            typMessage.Code = CStr(dtrDatarows("ProductCode"))
                        End If

                        typMessage.Quantity = CDec(dtrDatarows("Quantity"))
                        typMessage.Multiple = CDec(dtrDatarows("Multiple"))
                        typMessage.Value = CDec(dtrDatarows("Value"))
                        typMessage.Weight = CDec(dtrDatarows("Weight"))

                        ' Rows arrive sorted by ProductID, then ProductGroupID, with
                        ' customer-specific rows before group rows before general rows. Only the
                        ' first row of each product or product-group run is checked, so the most
                        ' specific rule wins and later rows for the same key are skipped. Example:
                        ' a customer rule and a general rule for product 7 both match, and only
                        ' the customer rule is applied.
                        If (lProductGroupID <> lProductGroupID_Used) Or (lProductID <> lProductID_Used) Then
                            ' A new Product Group or Product has started
                            ' Reset Qty and Multiple variables and check for next product
                            If lProductGroupID > 0 Then
                                ' Reset data for the New ProductGroup
                                sKeyPrGr = CStr(lProductGroupID)
                                typMultiple = CType(htbProductGroups(sKeyPrGr), clsMinSales_Amounts)
                                sError1 = "clsMinSalesOrder_1"
                                sError2 = "clsMinSalesOrder_2"

                            ElseIf lProductID > 0 Then
                                ' Reset data for the New Product
                                sKeyProd = CStr(lProductID)
                                typMultiple = CType(htbProducts(sKeyProd), clsMinSales_Amounts)
                                sError1 = "clsMinSalesOrder_3"
                                sError2 = "clsMinSalesOrder_4"
                            Else
                                ' Order level data
                                typMultiple = New clsMinSales_Amounts
                                typMultiple.Quantity = decQty_Overall
                                typMultiple.Value = decValue_Overall
                                typMultiple.Weight = decWeight_Overall
                                sError1 = "clsMinSalesOrder_5"
                                sError2 = "clsMinSalesOrder_6"
                            End If

                            ' Nothing here means no order line uses this product or product group,
                            ' so the rule does not apply.
                            If (typMultiple IsNot Nothing) Then
                                With typMessage
                                    ' Any one of quantity, value or weight below its minimum fails
                                    ' the rule. A zero minimum fails only if the order total for
                                    ' that field is negative.
                                    If .Quantity > typMultiple.Quantity Or .Value > typMultiple.Value Or .Weight > typMultiple.Weight Then
                                        .Message = sError1
                                        ' If the user continues past the minimum check, the
                                        ' multiple check for the same rule still runs and may
                                        ' prompt again.
                                        If Not MinSalesOrderContinue(typMessage, False, typConnection) Then
                                            Return False
                                        End If
                                    End If

                                    If .Multiple > 0 Then
                                        ' Decimal Mod checks the ordered quantity against the
                                        ' multiple. Example: quantity 25 with multiple 10 leaves 5
                                        ' and fails, while quantity 30 passes. The check is
                                        ' skipped when Multiple is 0, which avoids a division by
                                        ' zero.
                                        If (typMultiple.Quantity Mod .Multiple) <> 0 Then
                                            .Message = sError2
                                            If Not MinSalesOrderContinue(typMessage, True, typConnection) Then
                                                Return False
                                            End If
                                        End If
                                    End If
                                End With
                            End If

                        End If

                        lProductGroupID_Used = lProductGroupID
                        lProductID_Used = lProductID

                    Next

            End Select

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Show and returns result of a warning or an error message, whether to continue or not. 
    ''' </summary>
    ''' <param name="typMessage">clsMinSales_Message object holding data to display in the message</param>
    ''' <param name="bMultiple">Boolean to display the multiple</param>
    ''' <param name="typConnection">clsConnectionVars object for database connection</param>
    ''' <returns>Boolean - True if user decides to continue</returns>
    Public Shared Function MinSalesOrderContinue(ByVal typMessage As clsMinSales_Message, _
                                                 ByVal bMultiple As Boolean, _
                                                 ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Dim eReturn As MsgBoxResult

        Try

            With typMessage

                If .ShowMessage Then
                    If .Warning Then
                        ' This appends to the message key. The validation loop assigns a fresh key
                        ' before every call, so the suffix does not build up across calls.
                        .Message &= "_Cont"
                        If bMultiple Then
                            eReturn = typConnection.chlHandler.MLMsg_Handler(.Message, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, CStr(.Multiple), .Code)
                        Else
                            eReturn = typConnection.chlHandler.MLMsg_Handler(.Message, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, CStr(.Quantity), CStr(.Value), CStr(.Weight), .Code)
                        End If

                        If eReturn = MsgBoxResult.Yes Then bReturn = True
                    Else
                        ' Errors are only reported, and bReturn stays False, so the save is
                        ' blocked.
                        If bMultiple Then
                            typConnection.chlHandler.MLMsg_Handler(.Message, MsgBoxStyle.Exclamation, CStr(.Multiple), .Code)
                        Else
                            typConnection.chlHandler.MLMsg_Handler(.Message, MsgBoxStyle.Exclamation, CStr(.Quantity), CStr(.Value), CStr(.Weight), .Code)
                        End If
                    End If
                Else
                    ' --- [030] code block start ---
                    ' If no message displayed and it is warning set to Yes to continue and save the order
                    If .Warning Then bReturn = True
                    ' --- [030] code block end ---
                End If

            End With

            Return bReturn
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
