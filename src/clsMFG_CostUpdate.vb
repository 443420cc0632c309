''' <summary>
''' Builds SQL Server text for product cost updates, runs it through typConnection.dbcConnector, and
''' either fills a DataView for review or saves an MFG_CostUpdate header with its lines.
''' GetProductCosts counts the matching products and loads one row per product with zeroed
''' theoretical, average and variance columns. It then fills those columns product by product from
''' bill-of-material or formula queries, driving a three-phase progress bar. The shared _bAbortCosts
''' flag is polled between steps and is set by the loops when a query fails, so any stage can stop
''' the run early. UpdateProductCosts skips the review grid, computes recommended costs straight
''' from stored defaults, then inserts a committed update.
''' </summary>
Public Class clsMFG_CostUpdate
    ''' <summary>
    ''' Shared by every call in the process, so one flag governs whatever run is in progress. The
    ''' cost loops set it to True when a query reports an error, and GetProductCosts and the loops
    ''' test it after each DoEvents. Nothing in this class sets it back to False, so a caller must
    ''' clear it before starting a new run; otherwise GetProductCosts returns at its first check.
    ''' </summary>
    Public Shared _bAbortCosts As Boolean

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets product costs
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetProductCosts(ByVal typCostCriteria As cls_MFG_CostUpdateCriteria, ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As clsConnectionVars) As DataView

        ' Returned as it stands when an abort or exception leaves the Try early, so callers may
        ' get an empty view or one whose theoretical and average columns are only partly filled.
        ' Only a view with no Table makes the function return Nothing.
        Dim dtvViewVar As New DataView

        Try
            Dim sSQL As String = ""

            prgProgress.Value = 0
            lblProgress.Text = typConnection.chlHandler.GetMLMessage("clsMFG_CostUpdate_1")
            prgProgress.Visible = True
            lblProgress.Visible = True
            ' DoEvents lets pending UI messages run, such as a click that sets _bAbortCosts,
            ' before the flag is tested just below.
            Application.DoEvents()
            ' An abort at this point returns the empty DataView created above, before any query
            ' has run.
            If _bAbortCosts Then
                Exit Try
            End If

            Dim iTotalProds As Integer
            ' The count sets the progress range and is stored in typCostCriteria.ProductCount,
            ' which the theoretical loops show as the total in their per-product messages.
            iTotalProds = GetCountProducts(typCostCriteria, typConnection)
            typCostCriteria.ProductCount = iTotalProds
            prgProgress.Minimum = 0
            ' The bar has three equal phases: loading rows, theoretical costs, then average costs.
            ' With 40 products the maximum is 120. The value is set to 40 after the load, 80 after
            ' the theoretical pass and 120 at the end, and each loop adds 1 per row in between.
            ' With 0 products the maximum and every assigned value are 0, so no assignment goes
            ' out of range.
            prgProgress.Maximum = iTotalProds * 3
            lblProgress.Text = typConnection.chlHandler.GetMLMessage("clsMFG_CostUpdate_2", iTotalProds)
            Application.DoEvents()

            sSQL = GetSQL_ProductCosts(typCostCriteria, typConnection)
            dtvViewVar = typConnection.dbcConnector.GetDataView(sSQL)
            prgProgress.Value = iTotalProds
            Application.DoEvents()

            ' If Abort then terminate
            If _bAbortCosts Then
                Exit Try
            End If
            ' A view without a Table is treated as a database failure. The connector's stored
            ' exception is reported, and this is the only path that returns Nothing.
            If dtvViewVar.Table Is Nothing Then
                'Error accessing Database
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            End If
            'If costing by theory is selected
            If dtvViewVar.Count > 0 And typCostCriteria.FormulaMode = False Then
                'Create the theory costs column 
                PopulateTheorecticalCosts(dtvViewVar, typCostCriteria, prgProgress, lblProgress, typConnection)
                ''' If Abort then terminate
                If _bAbortCosts Then
                    Exit Try
                End If
                ' Snaps the bar to the end of the theoretical phase (2 × count), so the average
                ' phase starts at the right place even if the view has a different number of rows
                ' than were counted.
                prgProgress.Value = iTotalProds * 2
                ' If the user selected to update average costs
                GetAverageCosts(dtvViewVar, iTotalProds, prgProgress, lblProgress, typCostCriteria.NumDigitsRounding, typConnection)
                'If Abort then terminate
                If _bAbortCosts Then
                    Exit Try
                End If
            End If
            ' Only one of the two branches runs, because FormulaMode is either False or True. The
            ' branch above uses BOM costs and manufacturing-job averages. This one uses formula
            ' costs and, for non-customer costing only, batch-card averages.
            If dtvViewVar.Count > 0 And typCostCriteria.FormulaMode = True Then
                'Create the theory costs column 
                PopulateFMLTheorecticalCosts(dtvViewVar, typCostCriteria, prgProgress, lblProgress, typConnection)
                ''' If Abort then terminate
                If _bAbortCosts Then
                    Exit Try
                End If
                prgProgress.Value = iTotalProds * 2
                ' If the user selected to update average costs
                If Not typCostCriteria.IsCustomerCost Then
                    ' Customer costing gets no average pass, so its Avg columns keep the zeros
                    ' from the load query, and the bar jumps from 2 × count to 3 × count at the
                    ' end.
                    GetFMLAverageCosts(dtvViewVar, iTotalProds, prgProgress, lblProgress, typCostCriteria.NumDigitsRounding, typConnection)
                    'If Abort then terminate
                    If _bAbortCosts Then
                        Exit Try
                    End If
                End If
            End If

            prgProgress.Value = iTotalProds * 3
            lblProgress.Text = typConnection.chlHandler.GetMLMessage("clsMFG_CostUpdate_5", iTotalProds)

        Catch ex As Exception
            ' Exceptions are reported, and the view is still returned in whatever state it had
            ' reached.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return dtvViewVar
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets count of the products in the criteria
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Shared Function GetCountProducts(ByVal typCostCriteria As cls_MFG_CostUpdateCriteria, ByVal typConnection As clsConnectionVars) As Integer
        ' Mirrors the product filters of GetSQL_ProductCosts inside a derived table and counts its
        ' rows. The result is 0 when the query returns nothing, fails or throws, because the
        ' function value is assigned only in the False case.
        Try
            Dim sSQL As String = ""
            Dim typDataView As DataSet

            ' The count runs over the derived table Products, so the optional WHERE after it can
            ' refer to the inner column names LastUpdated and LastProductionDate.
            sSQL &= " SELECT COUNT(ProductID) AS NumProducts " & vbCrLf
            sSQL &= "  FROM (" & vbCrLf
            sSQL &= "   SELECT " & vbCrLf
            sSQL &= "         Product.ID AS ProductID "
            ' If update since or last manufactured is selected then pull the "Updated On" date from the ProductCost table
            If typCostCriteria.UpToDate.Year > 1 Or typCostCriteria.SinceManufactured Then
                ' These two columns are projected only when a date filter is active, because only
                ' then does the outer WHERE refer to them.
                sSQL &= "   , ProductCost.LastUpdated "
                ' If Last Manufactured then get the Last Production date for the product for the filter
                sSQL &= "   , Product.LastProductionDate "
            End If
            sSQL &= "   FROM " & vbCrLf
            sSQL &= "       Product "
            ' If update since or last manufactured is selected then pull the "Updated On" date from the ProductCost table
            If typCostCriteria.UpToDate.Year > 1 Or typCostCriteria.SinceManufactured Then
                ' The correlated subquery joins at most one cost row per product: the one with the
                ' latest EffectiveDate on or before CostDate. A product with no such row gets
                ' NULLs, which the outer filter keeps through LastUpdated IS NULL.
                sSQL &= "LEFT JOIN ProductCost ON ProductCost.ID = (SELECT TOP 1 ID FROM"
                sSQL &= "  ProductCost AS ProdCost WHERE ProductID = Product.ID AND "
                sSQL &= "  ProdCost.EffectiveDate <= " & typConnection.dbcConnector.Date2SQL(typCostCriteria.CostDate)
                sSQL &= "  ORDER BY EffectiveDate DESC) " & vbCrLf
            End If
            If typCostCriteria.ReportingGroupID > 0 Then ' reporting group is specified
                ' An inner join, unlike the LEFT JOINs, drops every product that is not in the
                ' chosen reporting group.
                sSQL &= " INNER JOIN ProdReportGroup ON ProdReportGroup.ProductID = Product.ID "
                sSQL &= " AND ProdReportGroup.GroupID = " & typCostCriteria.ReportingGroupID & vbCrLf
            End If
            sSQL &= " WHERE Product.MakeItem = " & DBConnector.YesNoType.Yes & vbCrLf
            sSQL &= " AND Product.PrincipalID = " & -1
            ' Each ID filter applies only when the ID is greater than 0, so 0 or a negative value
            ' means no restriction on that field.
            If typCostCriteria.ProductID > 0 Then
                sSQL &= " AND Product.ID = " & typCostCriteria.ProductID & vbCrLf
            End If
            If typCostCriteria.ProductGroupID > 0 Then
                sSQL &= " AND ProductGroupID = " & typCostCriteria.ProductGroupID & vbCrLf
            End If
            If typCostCriteria.CustomerID > 0 Then 'Customer
                ' Example: CustomerID 17 with CustomerOnly False gives "(Product.CustomerID = 17
                ' OR Product.CustomerID = 0 )", which also takes products with CustomerID 0. With
                ' CustomerOnly True, only customer 17's products match.
                sSQL &= " AND (Product.CustomerID = " & typCostCriteria.CustomerID
                If Not typCostCriteria.CustomerOnly Then
                    sSQL &= " OR Product.CustomerID = 0 "
                End If
                sSQL &= ") "
            End If
            sSQL &= " AND Product.Active = " & DBConnector.YesNoType.Yes
            ' Closes the derived table. The alias Products is required by SQL Server for a
            ' subquery in FROM.
            sSQL &= " ) AS Products "

            ' If update since the last updates then add to the SQL where clause
            If typCostCriteria.UpToDate.Year > 1 Then
                ' UpToDate.Year > 1 tests whether the date was set, because an unassigned Date
                ' falls in year 1. When it is set, the count keeps products whose chosen cost row
                ' was last updated on or before UpToDate, plus products with no cost row at all.
                sSQL &= " WHERE (LastUpdated <= " & typConnection.dbcConnector.Date2SQL(typCostCriteria.UpToDate)
                sSQL &= " OR LastUpdated IS NULL) " & vbCrLf
                ' If manufactured since last updates then check update date against last manufacture date
            ElseIf typCostCriteria.SinceManufactured Then
                ' Used only when UpToDate is unset. It keeps products made since their cost was
                ' last updated. A NULL LastProductionDate makes the comparison unknown, so such a
                ' product is kept only if it has no cost row.
                sSQL &= " WHERE (LastUpdated <= LastProductionDate OR LastUpdated IS NULL) " & vbCrLf
            End If

            typDataView = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Error reports the connector's exception. True (no rows) leaves the function result
            ' at its default of 0.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(typDataView)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                    'Do Nothing
                Case DBConnector.TrueFalseErrorType.False
                    ' Val on the text turns an empty or non-numeric value into 0 instead of
                    ' throwing.
                    GetCountProducts = Val(typDataView.Tables(0).Rows(0)("NumProducts").ToString)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Creates the sql for getting the product costs 
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Shared Function GetSQL_ProductCosts(ByVal typCostCriteria As cls_MFG_CostUpdateCriteria, ByVal typConnection As clsConnectionVars) As String
        ' The column aliases are the contract with the loops below. Theor*, Avg* and Var* columns,
        ' and Recomm* for a new update, are placeholders that later code overwrites or leaves at
        ' zero. LastUpdated feeds the per-product average queries.
        Dim sSQL As String = ""
        Try
            ' The outer SELECT * over the derived table Products lets the optional WHERE after it
            ' test LastUpdated and LastProductionDate, and lets the ORDER BY use the ProductCode
            ' alias.
            sSQL &= " SELECT * FROM ("
            sSQL &= "SELECT"
            sSQL &= "   Product.ID AS ProductID"
            ' The last argument of each GetSQL_MLField call is the column alias; ProductCode is
            ' the one the final ORDER BY sorts on.
            sSQL &= "   , " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            sSQL &= "   , " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "ProductDesc")
            sSQL &= "   , " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "P_UOM", "P_UOM_ML", "UOMCode")
            ' Current cost columns go through GetSQL_SuppressNull, so a product with no cost row
            ' shows 0 rather than NULL. With IsCustomerCost, the joined customer table is aliased
            ' ProductCost, so these same expressions serve both cases.
            sSQL &= "   , " & GetSQL_SuppressNull(typConnection, "ProductCost", "MaterialCost", "CurrMaterialCost")
            sSQL &= "   , " & GetSQL_SuppressNull(typConnection, "ProductCost", "LabourCost", "CurrLabourCost")
            sSQL &= "   , " & GetSQL_SuppressNull(typConnection, "ProductCost", "OverheadCost", "CurrOverheadCost")
            sSQL &= "   , " & GetSQL_SuppressNull(typConnection, "ProductCost", "ExternalProcCost", "CurrExternalCost")
            sSQL &= "   , " & GetSQL_SuppressNull(typConnection, "ProductCost", "PackagingCost", "CurrPackagingCost")
            sSQL &= "   , " & GetSQL_SuppressNull(typConnection, "ProductCost", "CostPrice", "CurrTotalCost")
            ' LastUpdated is left nullable on purpose. The average passes read NULL as "no date
            ' cut-off", and the outer WHERE keeps NULL rows.
            sSQL &= "   , ProductCost.LastUpdated " & vbCrLf
            sSQL &= "   , Product.LastProductionDate " & vbCrLf
            sSQL &= "   , Product.FormulaID " & vbCrLf
            sSQL &= "   , Product.CustomerID AS CustomerID "
            'Select product last price values
            sSQL &= "   , Product.LastMaterialCost " & vbCrLf
            sSQL &= "   , Product.LastLabourCost " & vbCrLf
            sSQL &= "   , Product.LastOverheadCost " & vbCrLf
            sSQL &= "   , Product.LastExternalProcCost AS LastExternalCost " & vbCrLf
            sSQL &= "   , Product.LastPackagingCost " & vbCrLf
            ' LastTotalCost is summed in SQL, so if any of the five Last* columns is NULL, the
            ' whole sum is NULL.
            sSQL &= "   , Product.LastMaterialCost + Product.LastLabourCost + Product.LastOverheadCost "
            sSQL &= "+ Product.LastExternalProcCost + Product.LastPackagingCost AS LastTotalCost " & vbCrLf
            'Select average costs values
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS AvgMaterialCost " & vbCrLf
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS AvgLabourCost " & vbCrLf
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS AvgOverheadCost " & vbCrLf
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS AvgExternalCost " & vbCrLf
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS AvgPackagingCost " & vbCrLf
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS AvgTotalCost " & vbCrLf
            'Select theorectical cost values
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS TheorMaterialCost " & vbCrLf
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS TheorLabourCost " & vbCrLf
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS TheorOverheadCost " & vbCrLf
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS TheorExternalCost " & vbCrLf
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS TheorPackagingCost " & vbCrLf
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS TheorTotalCost " & vbCrLf

            ' For a saved update (UpdateID > 0), the recommended costs and the flags come from its
            ' MFG_CostUpdateLine rows through the LEFT JOIN below. Products without a line get 0,
            ' and with no alias given, each column is named after its field.
            If typCostCriteria.UpdateID > 0 Then
                'selects costs of frmMFGCostRecommendation screen
                sSQL &= "   , " & GetSQL_SuppressNull(typConnection, "MFG_CostUpdateLine", "RecommMaterialCost")
                sSQL &= "   , " & GetSQL_SuppressNull(typConnection, "MFG_CostUpdateLine", "RecommLabourCost")
                sSQL &= "   , " & GetSQL_SuppressNull(typConnection, "MFG_CostUpdateLine", "RecommOverheadCost")
                sSQL &= "   , " & GetSQL_SuppressNull(typConnection, "MFG_CostUpdateLine", "RecommExternalCost")
                sSQL &= "   , " & GetSQL_SuppressNull(typConnection, "MFG_CostUpdateLine", "RecommPackagingCost")
                sSQL &= "   , " & GetSQL_SuppressNull(typConnection, "MFG_CostUpdateLine", "RecommTotalCost")
            Else
                'selects zero cost if new cost update
                sSQL &= "   , CAST(0 AS Decimal(18,6)) AS RecommMaterialCost "
                sSQL &= "   , CAST(0 AS Decimal(18,6)) AS RecommLabourCost "
                sSQL &= "   , CAST(0 AS Decimal(18,6)) AS RecommOverheadCost "
                sSQL &= "   , CAST(0 AS Decimal(18,6)) AS RecommExternalCost "
                sSQL &= "   , CAST(0 AS Decimal(18,6)) AS RecommPackagingCost "
                sSQL &= "   , CAST(0 AS Decimal(18,6)) AS RecommTotalCost "
            End If
            'Select variance euro value
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS VarMaterialCost "
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS VarLabourCost "
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS VarOverheadCost "
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS VarExternalCost "
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS VarPackagingCost "
            sSQL &= "   , CAST(0 AS Decimal(18,6)) AS VarTotalCost "

            If typCostCriteria.UpdateID > 0 Then
                'selects values from frmMFGCostRecommendation screen
                sSQL &= "   , " & GetSQL_SuppressNull(typConnection, "MFG_CostUpdateLine", "UpdateFlag")
                sSQL &= "   , " & GetSQL_SuppressNull(typConnection, "MFG_CostUpdateLine", "ManualFlag")
            Else
                'Flag the entries as updatable because default selected
                sSQL &= "   , CAST (1 AS Int) AS UpdateFlag "
                'Flag the entries as just manually created by user
                sSQL &= "   , CAST (0 AS Int) AS ManualFlag "
            End If

            sSQL &= "FROM"
            sSQL &= "   Product "

            ' Pick up the multilanguage name and description
            sSQL &= "LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID " & vbCrLf
            ' sysInfo.CurrentLanguageID picks the one translation row per product. Putting it in
            ' the ON clause rather than the WHERE keeps products that have no translation.
            sSQL &= " AND Product_ML.LanguageID = " & sysInfo.CurrentLanguageID & " ) " & vbCrLf
            sSQL &= "LEFT JOIN Param AS P_UOM ON P_UOM.ID = Product.SOH_UOMID " & vbCrLf
            sSQL &= "LEFT JOIN Param_ML AS P_UOM_ML ON (P_UOM_ML.ParamID = P_UOM.ID AND P_UOM_ML.LanguageID = " & sysInfo.CurrentLanguageID & ")" & vbCrLf
            ' If a customer based product cost update
            If typCostCriteria.IsCustomerCost Then
                ' get the customer product cost
                sSQL &= "LEFT JOIN CustomerProductCost AS ProductCost ON ProductCost.ID = (SELECT TOP 1 ID FROM"
                sSQL &= "  CustomerProductCost AS CustProdCost WHERE ProductID = Product.ID AND "
                sSQL &= "  CustProdCost.EffectiveDate <= " & typConnection.dbcConnector.Date2SQL(typCostCriteria.CostDate)
                sSQL &= "  AND CustProdCost.CustomerID = Product.CustomerID "
                sSQL &= "  ORDER BY EffectiveDate DESC) " & vbCrLf
            Else
                ' else product costs
                sSQL &= "LEFT JOIN ProductCost ON ProductCost.ID = (SELECT TOP 1 ID FROM"
                sSQL &= "  ProductCost AS ProdCost WHERE ProductID = Product.ID AND "
                sSQL &= "  ProdCost.EffectiveDate <= " & typConnection.dbcConnector.Date2SQL(typCostCriteria.CostDate)
                sSQL &= "  ORDER BY EffectiveDate DESC) " & vbCrLf
            End If

            If typCostCriteria.UpdateID > 0 Then
                ' If viewing existing costs for an update select the values from MFG_CostUpdateLine
                sSQL &= " LEFT JOIN MFG_CostUpdateLine ON MFG_CostUpdateLine.ProductID = Product.ID "
                sSQL &= " AND MFG_CostUpdateLine.CostUpdateID = " & typCostCriteria.UpdateID & vbCrLf
            End If

            If typCostCriteria.ReportingGroupID > 0 Then ' reporting group is specified
                sSQL &= " INNER JOIN ProdReportGroup ON ProdReportGroup.ProductID = Product.ID "
                sSQL &= " AND ProdReportGroup.GroupID = " & typCostCriteria.ReportingGroupID & vbCrLf
            End If
            ' These WHERE filters repeat those in GetCountProducts; a filter changed here must be
            ' changed there too, or the progress count will not match the rows.
            sSQL &= " WHERE Product.MakeItem = " & DBConnector.YesNoType.Yes & vbCrLf
            sSQL &= " AND Product.PrincipalID = " & -1

            If typCostCriteria.ProductID > 0 Then 'Single Product
                sSQL &= " AND Product.ID = " & typCostCriteria.ProductID & vbCrLf
            End If
            If typCostCriteria.ProductGroupID > 0 Then 'Product Group
                sSQL &= " AND ProductGroupID = " & typCostCriteria.ProductGroupID & vbCrLf
            End If
            If typCostCriteria.CustomerID > 0 Then 'Customer
                sSQL &= " AND (Product.CustomerID = " & typCostCriteria.CustomerID
                If Not typCostCriteria.CustomerOnly Then
                    sSQL &= " OR Product.CustomerID = 0 "
                End If
                sSQL &= ") "
            End If
            sSQL &= " AND Product.Active = " & DBConnector.YesNoType.Yes

            sSQL &= " ) AS Products "

            ' If update since the last updates then add to the SQL where clause
            If typCostCriteria.UpToDate.Year > 1 Then
                ' The same date filter as in the count, applied to whichever cost table was joined
                ' above.
                sSQL &= " WHERE (LastUpdated <= " & typConnection.dbcConnector.Date2SQL(typCostCriteria.UpToDate)
                sSQL &= " OR LastUpdated IS NULL) " & vbCrLf
                ' If manufactured since last updates then check update date against last manufacture date
            ElseIf typCostCriteria.SinceManufactured Then
                sSQL &= " WHERE (LastUpdated <= LastProductionDate OR LastUpdated IS NULL) " & vbCrLf
            End If
            sSQL &= " ORDER BY ProductCode "

        Catch ex As Exception
            ' On an exception, the returned text becomes a call to the LogCriticalError procedure
            ' with the method name. The caller then executes that call instead of a partial
            ' SELECT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns a sql statement to select data inserting 0 instead of null if no rows are returned
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Shared Function GetSQL_SuppressNull(ByVal typConnection As clsConnectionVars, ByVal sTableName As String, ByVal sFieldName As String, Optional ByVal sAlias As String = "") As String
        ' Tests the joined table's ID, not the field, so 0 is substituted only when the LEFT JOIN
        ' found no row; a NULL field in an existing row stays NULL. Example: ("ProductCost",
        ' "MaterialCost", "CurrMaterialCost") yields CASE WHEN ProductCost.ID IS NULL THEN 0 ELSE
        ' ProductCost.MaterialCost END AS CurrMaterialCost.
        Dim sSQL As String = ""
        Try
            ' With no alias, the column keeps the field name, for example RecommTotalCost or
            ' UpdateFlag.
            If sAlias = "" Then
                sAlias = sFieldName
            End If
            sSQL &= "   CASE WHEN " & sTableName & ".ID IS NULL THEN " & vbCrLf
            sSQL &= "       0 " & vbCrLf
            sSQL &= "   ELSE " & vbCrLf
            sSQL &= "       " & sTableName & "." & sFieldName & vbCrLf
            sSQL &= "   END AS " & sAlias & vbCrLf
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the cost's from the BOM for mfg theoretical costing
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Shared Sub PopulateTheorecticalCosts(ByVal dtvView As DataView, ByVal typCostCriteria As cls_MFG_CostUpdateCriteria, ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As clsConnectionVars)
        ' Runs one BOM query per view row and writes the four element costs and their total into
        ' that row's Theor* columns. TheorPackagingCost keeps the 0 from the load query. Each
        ' processed row advances the bar by 1, and a query error stops the loop and raises the
        ' abort flag.
        Try

            Dim sSQL As String = ""
            Dim i As Integer
            Dim dblMaterialCost As Decimal
            Dim dblLabourCost As Decimal
            Dim dblOverheadCost As Decimal
            Dim dblExternalCost As Decimal
            Dim dtsSource As DataSet
            Dim dblTotalCosts As Decimal

            ' For each product
            For i = 0 To dtvView.Count - 1
                ' Display progress information
                lblProgress.Text = typConnection.chlHandler.GetMLMessage("clsMFG_CostUpdate_3", i + 1, typCostCriteria.ProductCount)
                Application.DoEvents()
                ' Terminate if Abort button has been selected
                If _bAbortCosts Then
                    Exit Sub
                End If

                ' Get SQL to get costs from BOM
                sSQL = GetSQL_MfgTheoreticalCost(dtvView(i)("ProductID"), typCostCriteria.CostDate, typConnection)
                dtsSource = typConnection.dbcConnector.GetDataSet(sSQL)
                ' Abort if abort button pressed
                If _bAbortCosts Then
                    Exit Sub
                End If
                ' Reset on every pass, so a product whose BOM query returns no rows gets zeros
                ' instead of the previous product's costs.
                dblLabourCost = 0
                dblMaterialCost = 0
                dblOverheadCost = 0
                dblExternalCost = 0
                'If no bill of material costs not found
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSource)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        ' Setting the flag makes GetProductCosts skip the remaining phases after
                        ' this Sub returns. Rows already processed keep their values.
                        _bAbortCosts = True
                        Exit Sub
                    Case DBConnector.TrueFalseErrorType.True
                        'Do Nothing
                    Case DBConnector.TrueFalseErrorType.False
                        With dtsSource.Tables(0).Rows(0)
                            ' Each column is read as text and passed to gcmlFunction.GetValue with
                            ' NumDigitsRounding. The total below adds these returned values, so it
                            ' agrees with the four stored columns.
                            dblMaterialCost = gcmlFunction.GetValue(.Item("MaterialCost").ToString, typCostCriteria.NumDigitsRounding)
                            dblLabourCost = gcmlFunction.GetValue(.Item("LabourCost").ToString, typCostCriteria.NumDigitsRounding)
                            dblOverheadCost = gcmlFunction.GetValue(.Item("OverheadCost").ToString, typCostCriteria.NumDigitsRounding)
                            dblExternalCost = gcmlFunction.GetValue(.Item("ExternalCost").ToString, typCostCriteria.NumDigitsRounding)
                        End With
                End Select


                ' The total leaves out packaging, since this BOM result supplies no packaging
                ' column. Example: 2.50 + 1.00 + 0.75 + 0 = 4.25.
                dblTotalCosts = dblMaterialCost + dblLabourCost + dblOverheadCost + dblExternalCost
                'Replace the product theoretical totals
                dtvView(i)("TheorMaterialCost") = dblMaterialCost
                dtvView(i)("TheorLabourCost") = dblLabourCost
                dtvView(i)("TheorOverheadCost") = dblOverheadCost
                dtvView(i)("TheorExternalCost") = dblExternalCost
                dtvView(i)("TheorTotalCost") = dblTotalCosts
                'If Abort then terminate
                If _bAbortCosts Then
                    ' An abort here leaves the current row written but the bar not advanced.
                    Exit Sub
                End If
                ' One step per product inside the second third of the bar.
                prgProgress.Increment(1)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' sql to select theorectical costs from the bill of materials
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_MfgTheoreticalCost(ByVal lProductID As Long, ByVal dteCostDate As Date, ByVal typConnection As clsConnectionVars) As String
        ' Returns a three-statement batch. It picks the product's active default BOM, uses 0 when
        ' there is none, then selects from dbo.GetBOMProducts for that BOM at the cost date.
        ' Callers read MaterialCost, LabourCost, OverheadCost and ExternalCost from the first row.
        Dim sSQL As String = ""
        Try
            sSQL = "DECLARE @BOMID AS Bigint " & vbCrLf
            sSQL &= " SET @BomID = (SELECT TOP 1 ID FROM MFG_BOM WHERE ProductID = " & lProductID & " AND Active = 1 AND DefaultEntry = 1)" & vbCrLf
            ' With no default BOM, the function is called with 0. The callers treat an empty
            ' result as zero costs.
            sSQL &= "IF @BOMID IS NULL SET @BOMID = 0 " & vbCrLf
            sSQL &= "SELECT * from dbo.GetBOMProducts(@BOMID," & typConnection.dbcConnector.Date2SQL(dteCostDate) & ",1,1)" & vbCrLf
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Populates the average costs for all of the products in the view
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Shared Sub GetAverageCosts(ByVal dtvView As DataView, ByVal iProductCount As Integer, ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal iNumDigits As Integer, ByVal typConnection As clsConnectionVars)

        ' Fills the Avg* columns with quantity-weighted averages from completed manufacturing
        ' jobs. For each row, only jobs completed on or after that product's LastUpdated date
        ' count. Rows whose query returns nothing keep the zeros from the load query.
        ' AvgPackagingCost is written as 0 whenever a result exists.
        Try
            Dim sSQL As String = ""
            Dim i As Integer
            Dim dteOldDate As Date
            Dim dtsSource As DataSet
            Dim dblMaterialCost As Decimal
            Dim dblLabourCost As Decimal
            Dim dblOverheadCost As Decimal
            Dim dblExternalCost As Decimal
            Dim dblTotalCosts As Decimal

            For i = 0 To dtvView.Count - 1
                ' Display progress bar
                lblProgress.Text = typConnection.chlHandler.GetMLMessage("clsMFG_CostUpdate_4", i + 1, iProductCount)
                Application.DoEvents()
                ' Terminate if Abort button has been selected
                If _bAbortCosts Then
                    Exit Sub
                End If

                ' Nothing resets the variable to the default Date (year 1), which
                ' GetSQL_MfgAverageCosts reads as "no date cut-off". A product with no cost row is
                ' therefore averaged over all its qualifying jobs.
                dteOldDate = Nothing 'empty date
                'If rows updated date is not null assign dates
                If Not IsDBNull(dtvView(i)("LastUpdated")) Then
                    dteOldDate = dtvView(i)("LastUpdated")
                End If

                sSQL = GetSQL_MfgAverageCosts(dtvView(i)("ProductID"), dteOldDate, typConnection)
                dtsSource = typConnection.dbcConnector.GetDataSet(sSQL)
                'If no manufacturing costs found
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSource)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        ' A failed query stops the pass and raises the shared flag, so
                        ' GetProductCosts ends the run after this Sub returns.
                        _bAbortCosts = True
                        Exit Sub
                    Case DBConnector.TrueFalseErrorType.True
                        'Do Nothing
                    Case DBConnector.TrueFalseErrorType.False
                        With dtsSource.Tables(0).Rows(0)
                            dblMaterialCost = gcmlFunction.GetValue(.Item("MaterialCost").ToString, iNumDigits)
                            dblLabourCost = gcmlFunction.GetValue(.Item("LabourCost").ToString, iNumDigits)
                            dblOverheadCost = gcmlFunction.GetValue(.Item("OverheadCost").ToString, iNumDigits)
                            dblExternalCost = gcmlFunction.GetValue(.Item("ExternalCost").ToString, iNumDigits)

                            ' The total of the four element averages becomes AvgTotalCost;
                            ' packaging is not part of it.
                            dblTotalCosts = dblMaterialCost + dblLabourCost + dblOverheadCost + dblExternalCost
                            'Replace the product average totals 
                            dtvView(i)("AvgMaterialCost") = dblMaterialCost
                            dtvView(i)("AvgLabourCost") = dblLabourCost
                            dtvView(i)("AvgOverheadCost") = dblOverheadCost
                            dtvView(i)("AvgExternalCost") = dblExternalCost
                            dtvView(i)("AvgPackagingCost") = 0
                            dtvView(i)("AvgTotalCost") = dblTotalCosts

                        End With
                End Select

                ' Advances even for rows with no job history, keeping the bar in step with the row
                ' index.
                prgProgress.Increment(1)
            Next
            ' Clears any row filter so the caller sees every row of the underlying table
            ' afterwards.
            dtvView.RowFilter = ""
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns the sql to select the average manufacturing costs of a product
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_MfgAverageCosts(ByVal lProductID As Long, ByVal dteOldDate As Date, ByVal typConnection As clsConnectionVars) As String
        ' Builds a grouped query over MFG_Job that weights each job's unit costs by its completed
        ' quantity. Example: jobs of 10 at material 2.00 and 30 at 3.00 give (20 + 90) / 40 =
        ' 2.75. Filtering on ProductID and grouping by it returns at most one row, and a product
        ' with no qualifying jobs returns none.
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT "
            sSQL &= "	MFG_JOB.ProductID"
            '	/*If the sum of manufactured quantities completed is zero set the 
            '	averages to zero because otherwise there will be a divide by zero error */
            sSQL &= "	, CASE WHEN SUM(CompletedQuantity) = 0 THEN " & vbCrLf
            sSQL &= "       0 " & vbCrLf
            sSQL &= "   ELSE " & vbCrLf
            sSQL &= "       SUM(TotalMaterialCost * CompletedQuantity) / SUM(CompletedQuantity) "
            sSQL &= "   END AS MaterialCost "
            sSQL &= "	, CASE WHEN SUM(CompletedQuantity) = 0 THEN " & vbCrLf
            sSQL &= "       0 " & vbCrLf
            sSQL &= "   ELSE " & vbCrLf
            sSQL &= "	   SUM(TotalLabourCost * CompletedQuantity) / SUM(CompletedQuantity)"
            sSQL &= "   END AS LabourCost "
            sSQL &= "	, CASE WHEN SUM(CompletedQuantity) = 0 THEN " & vbCrLf
            sSQL &= "       0 " & vbCrLf
            sSQL &= "   ELSE " & vbCrLf
            sSQL &= "       SUM(TotalOverheadCost * CompletedQuantity) / SUM(CompletedQuantity) "
            sSQL &= "   END AS OverheadCost "
            sSQL &= "	, CASE WHEN SUM(CompletedQuantity) = 0 THEN " & vbCrLf
            sSQL &= "       0 " & vbCrLf
            sSQL &= "   ELSE " & vbCrLf
            sSQL &= "	    SUM(TotalExternalProcCost * CompletedQuantity) / SUM(CompletedQuantity) "
            sSQL &= "   END AS ExternalCost "
            sSQL &= " FROM "
            sSQL &= "	MFG_Job "
            sSQL &= " WHERE CompletedQuantity > 0 "
            ' Only jobs whose StatusID equals the parameter ID resolved for MFG_JOB_STATUS UPDATED
            ' are averaged.
            sSQL &= " AND StatusID = " & clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.UPDATED, CType(4, ManageParameters.ReturnTypes), False)
            ' Year > 1 means a real date was passed. Taking .Date drops the time part, so every
            ' job completed on that day counts, even ones finished before the time stored in
            ' LastUpdated.
            If dteOldDate.Year > 1 Then
                sSQL &= " AND DateCompleted >= " & typConnection.dbcConnector.Date2SQL(dteOldDate.Date)
            End If
            ' Together with the GROUP BY below, this limits the result to the one product.
            sSQL &= " AND ProductID = " & lProductID
            sSQL &= " GROUP BY MFG_Job.ProductID "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the cost's from the BOM for formula theoretical costing
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Shared Sub PopulateFMLTheorecticalCosts(ByVal dtvResults As DataView, ByVal typCostCriteria As cls_MFG_CostUpdateCriteria, ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As clsConnectionVars)
        ' The formula counterpart of PopulateTheorecticalCosts. It runs one dbo.GetFormulaCosts
        ' query per row and writes five element costs, packaging included, and their total into
        ' the Theor* columns.
        Dim dblExternalCost As Decimal
        Try

            Dim sSQL As String = ""
            Dim i As Integer
            Dim dblMaterialCost As Decimal
            Dim dblLabourCost As Decimal
            Dim dblOverheadCost As Decimal
            Dim dblPckgCost As Decimal
            Dim dtsSource As DataSet
            Dim dblTotalCosts As Decimal
            Dim iPricingMethod As Integer

            ' set the matching pricing method
            If typCostCriteria.IsCustomerCost Then
                ' The pricing method is fixed for the whole run from IsCustomerCost. It is passed,
                ' with the criteria's CustomerID, to the SQL function for every product.
                iPricingMethod = Formula.FML_PricingMethod.FML_CUSTOMER_PRICE
            Else
                iPricingMethod = Formula.FML_PricingMethod.FML_PRODUCT_COST
            End If

            ' For each product
            For i = 0 To dtvResults.Count - 1
                ' Display progress information
                lblProgress.Text = typConnection.chlHandler.GetMLMessage("clsMFG_CostUpdate_3", i + 1, typCostCriteria.ProductCount)
                Application.DoEvents()
                ' Terminate if Abort button has been selected
                If _bAbortCosts Then
                    Exit Sub
                End If

                ' Get SQL to get costs from BOM
                sSQL = GetSQL_FMLTheoreticalCost(dtvResults(i)("ProductID"), typCostCriteria.CostDate, typCostCriteria.DrillDownFormulas, iPricingMethod, typCostCriteria.CustomerID, typConnection)
                ' Zeroed before each query, so an empty formula result writes zeros to this row
                ' instead of the previous product's values.
                dblMaterialCost = 0
                dblLabourCost = 0
                dblOverheadCost = 0
                dblPckgCost = 0
                dblExternalCost = 0
                dtsSource = typConnection.dbcConnector.GetDataSet(sSQL)
                'If no bill of material costs not found
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSource)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        ' A query error ends the pass and sets the shared abort flag, so no
                        ' average phase follows.
                        _bAbortCosts = True
                        Exit Sub
                    Case DBConnector.TrueFalseErrorType.True
                        'Do Nothing
                    Case DBConnector.TrueFalseErrorType.False
                        With dtsSource.Tables(0).Rows(0)
                            dblMaterialCost = gcmlFunction.GetValue(.Item("MaterialCost").ToString, typCostCriteria.NumDigitsRounding)
                            dblLabourCost = gcmlFunction.GetValue(.Item("LabourCost").ToString, typCostCriteria.NumDigitsRounding)
                            dblOverheadCost = gcmlFunction.GetValue(.Item("OverheadCost").ToString, typCostCriteria.NumDigitsRounding)
                            ' Packaging is read here, unlike in the BOM pass, and is part of the
                            ' total. Example: 3.00 + 1.00 + 0.50 + 0.25 + 0.20 = 4.95.
                            dblPckgCost = gcmlFunction.GetValue(.Item("PackagingCost").ToString, typCostCriteria.NumDigitsRounding)
                            dblExternalCost = gcmlFunction.GetValue(.Item("ExternalCost").ToString, typCostCriteria.NumDigitsRounding)
                        End With
                End Select
                'Prepare totals
                dblTotalCosts = dblMaterialCost + dblLabourCost + dblOverheadCost + dblPckgCost + dblExternalCost
                'Add values to the dataset
                dtvResults(i)("TheorMaterialCost") = dblMaterialCost
                dtvResults(i)("TheorLabourCost") = dblLabourCost
                dtvResults(i)("TheorOverheadCost") = dblOverheadCost
                dtvResults(i)("TheorExternalCost") = dblExternalCost
                dtvResults(i)("TheorPackagingCost") = dblPckgCost
                dtvResults(i)("TheorTotalCost") = dblTotalCosts
                'If Abort then terminate
                If _bAbortCosts Then
                    Exit Sub
                End If
                ' One bar step per processed row; an abort just above skips it.
                prgProgress.Increment(1)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' sql to select theorectical unit costs of a formula
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_FMLTheoreticalCost(ByVal lProductID As Long, ByVal dteCostDate As Date, ByVal iDrillDownFormulas As Integer, ByVal iPricingMethod As Integer, ByVal lCustomerID As Long, ByVal typConnection As clsConnectionVars) As String
        ' Produces a single call to the table function dbo.GetFormulaCosts with seven positional
        ' arguments: product ID, formatted cost date, drill-down flag, two fixed flags, pricing
        ' method and customer ID. Because nothing names them, the argument order must match the
        ' function's parameter list.
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT * from dbo.GetFormulaCosts("
            sSQL &= lProductID
            sSQL &= ", " & typConnection.dbcConnector.Date2SQL(dteCostDate)
            ' GetProductCosts passes the criteria's DrillDownFormulas, and UpdateProductCosts
            ' passes BooleanToYesNo of its drill-down setting.
            sSQL &= ", " & iDrillDownFormulas
            sSQL &= ", 0 " ' 0 = Show as possible only in Best List Price level
            sSQL &= ", 1 " ' 1 = Show zero costs = Include products without cost in product cost list
            sSQL &= ", " & iPricingMethod
            ' The customer ID is passed even when the pricing method is product cost.
            sSQL &= ", " & lCustomerID
            sSQL &= ")"

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Populates the average costs for all of the products in the view
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Shared Sub GetFMLAverageCosts(ByVal dtvView As DataView, ByVal iProductCount As Integer, ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal iNumDigits As Integer, ByVal typConnection As clsConnectionVars)

        ' The formula counterpart of GetAverageCosts over FML_BatchCard. It uses the same per-row
        ' LastUpdated cut-off, with packaging in place of external processing cost.
        ' GetProductCosts calls it only when not costing per customer.
        Try
            Dim sSQL As String = ""
            Dim i As Integer
            Dim dteOldDate As Date
            Dim dtsSource As DataSet
            Dim dblMaterialCost As Decimal
            Dim dblLabourCost As Decimal
            Dim dblOverheadCost As Decimal
            Dim dblPackagingCost As Decimal
            Dim dblTotalCosts As Decimal

            For i = 0 To dtvView.Count - 1
                ' Display progress bar
                lblProgress.Text = typConnection.chlHandler.GetMLMessage("clsMFG_CostUpdate_4", i + 1, iProductCount)
                Application.DoEvents()
                ' Terminate if Abort button has been selected
                If _bAbortCosts Then
                    Exit Sub
                End If

                ' As in GetAverageCosts, the year-1 default means the query takes every qualifying
                ' batch card.
                dteOldDate = Nothing 'empty date
                'If rows updated date is not null assign dates
                If Not IsDBNull(dtvView(i)("LastUpdated")) Then
                    dteOldDate = dtvView(i)("LastUpdated")
                End If

                sSQL = GetSQL_FMLAverageCosts(dtvView(i)("ProductID"), dteOldDate, typConnection)
                dtsSource = typConnection.dbcConnector.GetDataSet(sSQL)
                'If no formula batch costs not found
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSource)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        ' A query error ends the pass and raises the shared abort flag.
                        _bAbortCosts = True
                        Exit Sub
                    Case DBConnector.TrueFalseErrorType.True
                        'Do Nothing
                    Case DBConnector.TrueFalseErrorType.False
                        With dtsSource.Tables(0).Rows(0)
                            dblMaterialCost = gcmlFunction.GetValue(.Item("MaterialCost").ToString, iNumDigits)
                            dblLabourCost = gcmlFunction.GetValue(.Item("LabourCost").ToString, iNumDigits)
                            dblOverheadCost = gcmlFunction.GetValue(.Item("OverheadCost").ToString, iNumDigits)
                            dblPackagingCost = gcmlFunction.GetValue(.Item("PackagingCost").ToString, iNumDigits)

                            ' Material + labour + overhead + packaging, for example 2.00 + 0.40 +
                            ' 0.30 + 0.10 = 2.80. AvgExternalCost is written as 0.
                            dblTotalCosts = dblMaterialCost + dblLabourCost + dblOverheadCost + dblPackagingCost
                            'Replace the product average totals 
                            dtvView(i)("AvgMaterialCost") = dblMaterialCost
                            dtvView(i)("AvgLabourCost") = dblLabourCost
                            dtvView(i)("AvgOverheadCost") = dblOverheadCost
                            dtvView(i)("AvgExternalCost") = 0
                            dtvView(i)("AvgPackagingCost") = dblPackagingCost
                            dtvView(i)("AvgTotalCost") = dblTotalCosts

                        End With
                End Select

                prgProgress.Increment(1)
            Next
            ' Clears any row filter so the caller sees all rows again.
            dtvView.RowFilter = ""
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns the sql to select the average formula batch costs of a product
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_FMLAverageCosts(ByVal lProductID As Long, ByVal dteOldDate As Date, ByVal typConnection As clsConnectionVars) As String
        ' Each element is the batch cost weighted by QtyCompleted, divided by the completed
        ' quantity converted to the product's UOM, so the result is per product unit. Example: if
        ' dbo.ConvertToProductUOM turns each batch quantity into twice as many product units,
        ' batches of 10 at 4.00 and 20 at 5.00 give 140 / 60 ≈ 2.33.
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT "
            ' This query has no CASE guard like the one in GetSQL_MfgAverageCosts and no
            ' QtyCompleted > 0 filter. A converted total of zero is a division by zero in SQL,
            ' which the callers see as the Error case.
            sSQL &= "     SUM(TotalMaterialCost * QtyCompleted) / "
            sSQL &= " SUM(dbo.ConvertToProductUOM(FML_BatchCard.ProductID, FML_BatchCard.UOMID, QtyCompleted)) AS MaterialCost "
            sSQL &= "   , SUM(TotalLabourCost * QtyCompleted) / "
            sSQL &= " SUM(dbo.ConvertToProductUOM(FML_BatchCard.ProductID, FML_BatchCard.UOMID, QtyCompleted)) AS LabourCost "
            sSQL &= "   , SUM(TotalOverheadCost * QtyCompleted) / "
            sSQL &= " SUM(dbo.ConvertToProductUOM(FML_BatchCard.ProductID, FML_BatchCard.UOMID, QtyCompleted)) AS OverheadCost "
            sSQL &= "   , SUM(TotalPackagingCost * QtyCompleted) / "
            sSQL &= " SUM(dbo.ConvertToProductUOM(FML_BatchCard.ProductID, FML_BatchCard.UOMID, QtyCompleted)) AS PackagingCost "
            sSQL &= " FROM FML_BatchCard "
            sSQL &= " WHERE FML_BatchCard.ProductID = " & lProductID
            ' Only batch cards whose StatusID matches the value resolved for
            ' eBatchCardStatus.Updated are averaged.
            sSQL &= " AND FML_BatchCard.StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Updated, typConnection, CType(6, ManageParameters.ReturnTypes))
            ' Same cut-off rule as the manufacturing query: a real date limits the rows to cards
            ' completed on or after that day.
            If dteOldDate.Year > 1 Then
                sSQL &= " AND FML_BatchCard.CompletionDate >= " & typConnection.dbcConnector.Date2SQL(dteOldDate.Date)
            End If
            sSQL &= " GROUP BY FML_BatchCard.ProductID "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Populates the cls_MFG_CostUpdate from the dataset
    ''' </summary>
    ''' <param name="dtsDataset">DataSet returned from the SQL statement</param>
    ''' <param name="lRow">Optional Row (Zero as Default)</param>
    ''' <returns>cls_MFG_CostUpdate containing the values for the requested row</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Populate_MFG_CostUpdate(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_MFG_CostUpdate
        ' Maps one row of an MFG_CostUpdate result onto a new cls_MFG_CostUpdate. An empty or
        ' failed dataset returns the new object with its default values. An exception part-way
        ' through, such as a DBNull in a column read with CLng or CType, returns the object filled
        ' up to that column.
        Dim cMFG_CostUpdate As New cls_MFG_CostUpdate

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                    'Do Nothing

                Case DBConnector.TrueFalseErrorType.False

                    ' lRow is a Long but is narrowed with CInt to index the rows.
                    ' GetMFG_CostUpdate always asks for row 0.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        cMFG_CostUpdate.ID = CLng(.Item("ID"))
                        cMFG_CostUpdate.FolioNo = .Item("FolioNo").ToString
                        cMFG_CostUpdate.UpdateNo = .Item("UpdateNo").ToString
                        ' Only the three date columns are checked for DBNull; when one is null,
                        ' the property keeps its default.
                        If Not IsDBNull(.Item("CostDate")) Then cMFG_CostUpdate.CostDate = CDate(.Item("CostDate"))
                        cMFG_CostUpdate.ReportGroupID = CLng(.Item("ReportGroupID"))
                        cMFG_CostUpdate.ProductGroupID = CLng(.Item("ProductGroupID"))
                        cMFG_CostUpdate.ProductID = CLng(.Item("ProductID"))
                        If Not IsDBNull(.Item("UpdatedSinceDate")) Then cMFG_CostUpdate.UpdatedSinceDate = CDate(.Item("UpdatedSinceDate"))
                        cMFG_CostUpdate.ManufactSinceFlag = CInt(.Item("ManufactSinceFlag"))
                        If Not IsDBNull(.Item("LastUpdated")) Then cMFG_CostUpdate.LastUpdated = CDate(.Item("LastUpdated"))
                        cMFG_CostUpdate.LastUserID = CLng(.Item("LastUserID"))
                        cMFG_CostUpdate.DefaultMethod = CInt(.Item("DefaultMethod"))
                        ' Yes/No columns are cast straight to DBConnector.YesNoType, so the stored
                        ' numbers must be values of that enum.
                        cMFG_CostUpdate.ShowTheoryCols = CType(.Item("ShowTheoryCols"), DBConnector.YesNoType)
                        cMFG_CostUpdate.ShowLastActualCols = CType(.Item("ShowLastActualCols"), DBConnector.YesNoType)
                        cMFG_CostUpdate.ShowAverageCols = CType(.Item("ShowAverageCols"), DBConnector.YesNoType)
                        cMFG_CostUpdate.ShowVarianceCols = CType(.Item("ShowVarianceCols"), DBConnector.YesNoType)
                        cMFG_CostUpdate.ShowMaterial = CType(.Item("ShowMaterial"), DBConnector.YesNoType)
                        cMFG_CostUpdate.ShowLabour = CType(.Item("ShowLabour"), DBConnector.YesNoType)
                        cMFG_CostUpdate.ShowOverhead = CType(.Item("ShowOverhead"), DBConnector.YesNoType)
                        cMFG_CostUpdate.ShowExternal = CType(.Item("ShowExternal"), DBConnector.YesNoType)
                        cMFG_CostUpdate.ShowPackaging = CType(.Item("ShowPackaging"), DBConnector.YesNoType)
                        cMFG_CostUpdate.ShowTotal = CType(.Item("ShowTotal"), DBConnector.YesNoType)
                        cMFG_CostUpdate.FormulaFlag = CType(.Item("FormulaFlag"), DBConnector.YesNoType)
                        cMFG_CostUpdate.CustomerCostFlag = CType(.Item("CustomerCostFlag"), DBConnector.YesNoType)
                        cMFG_CostUpdate.CustomerID = CLng(.Item("CustomerID"))
                        cMFG_CostUpdate.CustomerStockOnly = CType(.Item("CustomerStockOnly"), DBConnector.YesNoType)
                        ' Val on the text turns a DBNull into 0 and keeps any decimal part.
                        cMFG_CostUpdate.AddPercToMaterialCost = Val(.Item("AddPercToMaterialCost").ToString)

                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return cMFG_CostUpdate

    End Function

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Updates entry in the cls_MFG_CostUpdate table
    ''' </summary>
    ''' <param name="typMFG_CostUpdate">cls_MFG_CostUpdate containing the values of the cost update
    ''' to be inserted</param>
    ''' <param name="bIsCommit">True if the cost update is to be committed</param>
    ''' <returns>True if update is successful</returns>
    ''' <remarks>The calling routine is responsible for connecting to the database and handling Abort
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function UpdateMFG_CostUpdate(ByVal typMFG_CostUpdate As cls_MFG_CostUpdate, ByVal bIsCommit As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        ' Rewrites an existing header, found by ID, and its lines in one transaction. Committing
        ' replaces FolioNo with '' and fills UpdateNo from the MFG_COST_UPDATE number generator
        ' inside the batch. Saving a draft keeps FolioNo and writes UpdateNo as ''. Returns False
        ' with no message if the transaction cannot begin.
        Dim bSuccess As Boolean = False
        Dim dtsSource As DataSet

        Try
            Dim sSQL As String = ""
            Dim sFolioNoSQL As String = ""
            Dim sUpdateNoSQL As String = ""

            ' Both variables are declared in the batch. The commit path sets @UpdateNo, while the
            ' draft path uses literals instead.
            sSQL = "DECLARE @FolioNo AS NVarchar(20) " & vbCrLf
            sSQL &= " DECLARE @UpdateNo AS NVarchar(20) " & vbCrLf

            If bIsCommit Then
                sFolioNoSQL = "'' "
                ' GenerateNumber returns SQL text that is embedded in the SET, so the number is
                ' produced when the batch runs inside the transaction, and it is read back
                ' afterwards.
                sSQL &= " SET @UpdateNo = ( " & clsCommonFunctions.GenerateNumber("MFG_COST_UPDATE", typConnection, "", "", False, "", 0, False) & " )"
                sUpdateNoSQL = " @UpdateNo "
            Else
                sUpdateNoSQL = "'' "
                sFolioNoSQL = typConnection.dbcConnector.Str2SQL(typMFG_CostUpdate.FolioNo)
            End If

            sSQL &= GetSQL_Update_MFG_CostUpdate(typMFG_CostUpdate, sFolioNoSQL, sUpdateNoSQL, typConnection)

            If Not typConnection.dbcConnector.BeginTransaction() Then
                Exit Function
            End If

            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bSuccess And bIsCommit Then

                ' The generated number exists only in the database. It is read back and copied
                ' onto typMFG_CostUpdate before the lines are saved and before the object returns
                ' to the caller.
                sSQL = "SELECT UpdateNo FROM MFG_CostUpdate WHERE ID = " & typMFG_CostUpdate.ID

                dtsSource = typConnection.dbcConnector.GetDataSet(sSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSource)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        ' An empty result (True) leaves bSuccess True and UpdateNo unchanged.
                        bSuccess = False
                    Case DBConnector.TrueFalseErrorType.True
                        'Do Nothing
                    Case DBConnector.TrueFalseErrorType.False

                        ' set the form's form no from the column value
                        typMFG_CostUpdate.UpdateNo = dtsSource.Tables(0).Rows(0).Item("UpdateNo").ToString

                End Select
            End If
            ' Lines are saved in the same transaction after the header, so a failure in either one
            ' rolls both back.
            If bSuccess Then
                ' Save the cost update lines
                bSuccess = clsMFG_CostUpdateLine.SaveMFGCostUpdateLines(typMFG_CostUpdate, bIsCommit, typConnection)
            End If
            ' The commit runs only when every earlier step succeeded, and a failed commit also
            ' counts as failure.
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()

            ' if no success, rollback transaction
            If Not bSuccess Then
                ' The rollback covers a failure at any step after BeginTransaction. The error
                ' shown is the connector's last stored exception.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Inserts a new entry in the cls_MFG_CostUpdate table
    ''' </summary>
    ''' <param name="typMFG_CostUpdate">cls_MFG_CostUpdate containing the values of the cost update
    ''' to be inserted</param>
    ''' <param name="bIsCommit">True if the cost update is to be committed</param>
    ''' <param name="bWithinTxn">True if update within transaction</param>
    ''' <returns>True if update is successful</returns>
    ''' <remarks>The calling routine is responsible for connecting to the database and handling Abort
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function InsertMFG_CostUpdate(ByVal typMFG_CostUpdate As cls_MFG_CostUpdate, ByVal bIsCommit As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        ' Inserts a new header and its lines. A committed insert gets UpdateNo from the
        ' MFG_COST_UPDATE generator and FolioNo ''. A draft gets FolioNo from PRE_MFGCOST_UPDATE
        ' and UpdateNo ''. With bWithinTxn True, the caller owns the transaction: this function
        ' neither begins, commits nor rolls back, and the caller must act on the returned flag.
        Dim bSuccess As Boolean = False
        Dim dtsSource As DataSet

        Try
            Dim sSQL As String = ""
            Dim sFolioNoSQL As String = ""
            Dim sUpdateNoSQL As String = ""
            sSQL = "DECLARE @FolioNo AS NVarchar(20) " & vbCrLf
            sSQL &= " DECLARE @UpdateNo AS NVarchar(20) " & vbCrLf
            If bIsCommit Then
                sFolioNoSQL = "'' "
                sSQL &= "SET @UpdateNo = (" & clsCommonFunctions.GenerateNumber("MFG_COST_UPDATE", typConnection, "", "", False, "", 0, False) & ")" & vbCrLf
                sUpdateNoSQL = " @UpdateNo "
            Else
                sUpdateNoSQL = "'' "
                ' A draft draws its number from a separate generator, so drafts and committed
                ' updates are numbered independently.
                sSQL &= "SET @FolioNo = (" & clsCommonFunctions.GenerateNumber("PRE_MFGCOST_UPDATE", typConnection, "", "", False, "", 0, False) & ")" & vbCrLf
                sFolioNoSQL = " @FolioNo "
            End If

            sSQL &= GetSQL_Insert_MFG_CostUpdate(typMFG_CostUpdate, sFolioNoSQL, sUpdateNoSQL, typConnection)

            If Not bWithinTxn Then
                If Not typConnection.dbcConnector.BeginTransaction() Then
                    Exit Function
                End If
            End If

            ' Header insert only; the lines follow through SaveMFGCostUpdateLines once the new ID
            ' is known.
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bSuccess Then

                ' The connector's Identity is read straight after the insert and stored on the
                ' object, which the read-back and the line save then use.
                typMFG_CostUpdate.ID = typConnection.dbcConnector.Identity

            End If
            If bSuccess Then

                ' Both numbers are read back, because one was generated in SQL and the other was
                ' set to ''. This keeps the object in step with the stored row.
                sSQL = "SELECT UpdateNo, FolioNo FROM MFG_CostUpdate WHERE ID = " & typMFG_CostUpdate.ID

                dtsSource = typConnection.dbcConnector.GetDataSet(sSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSource)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        bSuccess = False
                    Case DBConnector.TrueFalseErrorType.True
                        'Do Nothing
                    Case DBConnector.TrueFalseErrorType.False

                        ' set the form's form no from the column value
                        typMFG_CostUpdate.FolioNo = dtsSource.Tables(0).Rows(0).Item("FolioNo").ToString
                        typMFG_CostUpdate.UpdateNo = dtsSource.Tables(0).Rows(0).Item("UpdateNo").ToString


                End Select
            End If
            If bSuccess Then
                ' Save the cost update lines
                bSuccess = clsMFG_CostUpdateLine.SaveMFGCostUpdateLines(typMFG_CostUpdate, bIsCommit, typConnection)
            End If
            ' Inside a caller's transaction, a failure is only returned, with no rollback and no
            ' message, leaving both to the caller.
            If Not bWithinTxn Then
                If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()

                ' if no success, rollback transaction
                If Not bSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Updates the cost update with the selected products
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function UpdateProductCosts(lstProducts As List(Of Long), ByVal dteEffectiveDate As Date, ByVal bIsFormulaCost As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bIsCustomerCost As Boolean = False, Optional ByVal lCustomerID As Long = 0) As Boolean

        ' Creates and commits a cost update for the listed products without the review grid. The
        ' costing method, drill-down and precision come from default-value settings. Each
        ' product's recommended costs come from one query, and the update is inserted only after
        ' every line has its costs, so a failed product query returns False before anything is
        ' written.
        Try
            Dim typMFGCostUpdate As New cls_MFG_CostUpdate
            ' Two default-value sets are read: MFG_COST_UPDATE for method, drill-down and column
            ' visibility, and PRODUCT_COST for cost precision.
            Dim clsMFGCostDV As New clsDefaultValueVar(typConnection, "MFG_COST_UPDATE")
            Dim clsProductCostDV As New clsDefaultValueVar(typConnection, "PRODUCT_COST")
            Dim typCostLine As cls_MFG_CostUpdateLine
            Dim sSQL As String = ""
            Dim iPricingMethod As Integer
            Dim bDrillDown As Boolean
            Dim eCostMethod As eMFGCostUpdateGroup
            Dim iNumDigits As Integer
            Dim lDefault As Long
            Dim eYesNo As DBConnector.YesNoType


            ' get the default value for the selected cost update method
            lDefault = CLng(Val(clsMFGCostDV.GetValue("DEFAULT_METHOD", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
            ' A missing default finds no row (-9999) or an empty value (0); both fall back to theoretical costing below.
            eCostMethod = clsParamVar.GetEnum(typConnection, "MFG_COST_UPDATE_GROUPS", lDefault, CType(4, ManageParameters.ReturnTypes), False)
            ' if default is not set then use theoretical method
            If eCostMethod <= 0 Then eCostMethod = eMFGCostUpdateGroup.Theoretical
            ' determine if we need to drill down formulas
            bDrillDown = (Val(clsMFGCostDV.GetValue("DRILL_DOWN", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsParamVar.GetID(typConnection, "YESNO", DBConnector.YesNoType.Yes, CType(4, ManageParameters.ReturnTypes), False))

            ' Drill-down is on only when the stored DRILL_DOWN value equals the ID of the YESNO
            ' parameter for Yes. For precision, a COST_PRECISION_RESULT of "4" gives 4 digits,
            ' while an unset or non-numeric value gives Val 0, which is replaced by 3 below.
            iNumDigits = CInt(Val(clsProductCostDV.GetValue("COST_PRECISION_RESULT", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
            ' if not set then set to 3 digits
            If iNumDigits = 0 Then iNumDigits = 3


            ' Only the fields set from here on are filled. Report group, product group, product,
            ' the since-date fields and AddPercToMaterialCost go into the insert as they stand on
            ' a new cls_MFG_CostUpdate. All four column groups are set to be shown.
            typMFGCostUpdate.CostDate = dteEffectiveDate
            typMFGCostUpdate.FormulaFlag = clsCommonFunctions.BooleanToYesNo(bIsFormulaCost, typConnection)
            typMFGCostUpdate.DefaultMethod = eCostMethod
            typMFGCostUpdate.LastUserID = typConnection.chlHandler.UserID
            typMFGCostUpdate.ShowTheoryCols = DBConnector.YesNoType.Yes
            typMFGCostUpdate.ShowLastActualCols = DBConnector.YesNoType.Yes
            typMFGCostUpdate.ShowAverageCols = DBConnector.YesNoType.Yes
            typMFGCostUpdate.ShowVarianceCols = DBConnector.YesNoType.Yes
            ' set customer info if updating customer product costs 
            typMFGCostUpdate.CustomerID = lCustomerID
            ' The customer ID is stored even when bIsCustomerCost is False.
            typMFGCostUpdate.CustomerCostFlag = clsCommonFunctions.BooleanToYesNo(bIsCustomerCost, typConnection)
            ' show material cost 
            eYesNo = Val(clsMFGCostDV.GetValue("SHOW_MATERIAL", clsDefaultValueVar.EnumReturnValue.Hide))
            ' Each SHOW_* setting is read as its Hide value and inverted. When the value equals
            ' YesNoType.Yes the column is hidden (No); any other value shows it (Yes). The same
            ' rule repeats for the five settings below.
            typMFGCostUpdate.ShowMaterial = clsCommonFunctions.BooleanToYesNo(Not eYesNo = DBConnector.YesNoType.Yes, typConnection)
            ' show Labour cost 
            eYesNo = Val(clsMFGCostDV.GetValue("SHOW_LABOUR", clsDefaultValueVar.EnumReturnValue.Hide))
            typMFGCostUpdate.ShowLabour = clsCommonFunctions.BooleanToYesNo(Not eYesNo = DBConnector.YesNoType.Yes, typConnection)
            ' show Overhead cost 
            eYesNo = Val(clsMFGCostDV.GetValue("SHOW_OVERHEAD", clsDefaultValueVar.EnumReturnValue.Hide))
            typMFGCostUpdate.ShowOverhead = clsCommonFunctions.BooleanToYesNo(Not eYesNo = DBConnector.YesNoType.Yes, typConnection)
            ' show External cost 
            eYesNo = Val(clsMFGCostDV.GetValue("SHOW_EXTERNAL", clsDefaultValueVar.EnumReturnValue.Hide))
            typMFGCostUpdate.ShowExternal = clsCommonFunctions.BooleanToYesNo(Not eYesNo = DBConnector.YesNoType.Yes, typConnection)
            ' show packaging cost 
            eYesNo = Val(clsMFGCostDV.GetValue("SHOW_PACKAGING", clsDefaultValueVar.EnumReturnValue.Hide))
            typMFGCostUpdate.ShowPackaging = clsCommonFunctions.BooleanToYesNo(Not eYesNo = DBConnector.YesNoType.Yes, typConnection)
            ' show total cost
            eYesNo = Val(clsMFGCostDV.GetValue("SHOW_TOTAL", clsDefaultValueVar.EnumReturnValue.Hide))
            typMFGCostUpdate.ShowTotal = clsCommonFunctions.BooleanToYesNo(Not eYesNo = DBConnector.YesNoType.Yes, typConnection)
            ' The array is sized from the list. An empty list gives New cls_MFG_CostUpdateLine(-1)
            ' {}, a zero-length array, so a header with no lines is inserted.
            typMFGCostUpdate.MFGCostUpdateLines = New cls_MFG_CostUpdateLine(lstProducts.Count - 1) {}
            For i As Integer = 0 To lstProducts.Count - 1
                ' A fresh line per product, so any cost the query does not return keeps the new
                ' line's default value.
                typCostLine = New cls_MFG_CostUpdateLine
                ' assign the product id
                typCostLine.ProductID = lstProducts.Item(i)
                ' assign the update flag
                typCostLine.UpdateFlag = 1
                ' Get the SQL to get the element costs
                Select Case eCostMethod

                    Case eMFGCostUpdateGroup.Actual
                        ' Actual costing uses the Last* cost fields stored on Product.
                        sSQL = GetSQL_GetActualProdCosts(lstProducts.Item(i), typConnection)

                    Case eMFGCostUpdateGroup.Average

                        ' A new cls_ProductCost is created for each product, and its LastUpdated
                        ' is passed as the cut-off. The Year > 1 test in the SQL builders decides
                        ' whether that date limits the rows.
                        Dim clsProdCost As New Pricing.cls_ProductCost
                        If bIsFormulaCost Then
                            sSQL = GetSQL_FMLAverageCosts(lstProducts.Item(i), clsProdCost.LastUpdated, typConnection)
                        Else
                            sSQL = GetSQL_MfgAverageCosts(lstProducts.Item(i), clsProdCost.LastUpdated, typConnection)
                        End If
                    Case eMFGCostUpdateGroup.Theoretical

                        If bIsFormulaCost Then
                            ' set the matching pricing method
                            If bIsCustomerCost Then
                                iPricingMethod = Formula.FML_PricingMethod.FML_CUSTOMER_PRICE
                            Else
                                iPricingMethod = Formula.FML_PricingMethod.FML_PRODUCT_COST
                            End If

                            ' BooleanToYesNo turns the drill-down setting into the Integer flag
                            ' that GetSQL_FMLTheoreticalCost passes to dbo.GetFormulaCosts.
                            sSQL = clsMFG_CostUpdate.GetSQL_FMLTheoreticalCost(lstProducts.Item(i), dteEffectiveDate, clsCommonFunctions.BooleanToYesNo(bDrillDown, typConnection), iPricingMethod, lCustomerID, typConnection)
                        Else
                            ' Get SQL to get costs from BOM
                            sSQL = clsMFG_CostUpdate.GetSQL_MfgTheoreticalCost(lstProducts.Item(i), dteEffectiveDate, typConnection)
                        End If
                End Select

                ' On a failed query, the function returns False at once. No header has been
                ' inserted yet, and within a caller's transaction nothing is rolled back here.
                If Not clsMFG_CostUpdate.GetUpdateCostLineCosts(sSQL, typCostLine, bWithinTxn, iNumDigits, typConnection) Then
                    Return False
                End If

                typMFGCostUpdate.MFGCostUpdateLines(i) = typCostLine
            Next
            ' Inserted as committed (bIsCommit True), so it gets an UpdateNo straight away.
            ' bWithinTxn is passed on, so the insert joins the caller's transaction when there is
            ' one.
            Return clsMFG_CostUpdate.InsertMFG_CostUpdate(typMFGCostUpdate, True, typConnection, bWithinTxn)
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return False
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the cost updates cost lines
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Shared Function GetUpdateCostLineCosts(ByVal sSQL As String, ByVal typCostLine As cls_MFG_CostUpdateLine, ByVal bWithinTxn As Boolean, ByVal iNumDigits As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        ' Runs one cost query and copies its first row into the line's Recomm* fields. It serves
        ' every query shape UpdateProductCosts builds, all of which alias their columns to
        ' MaterialCost, LabourCost, OverheadCost and, where present, PackagingCost and
        ' ExternalCost. An empty result counts as success and leaves the line's costs unchanged.
        Try
            Dim typDS As DataSet
            typDS = typConnection.dbcConnector.GetDataSet(sSQL)
            ' get the costs
            Select Case typConnection.dbcConnector.DatasetIsEmpty(typDS)
                Case DBConnector.TrueFalseErrorType.Error
                    ' Within a caller's transaction, the error is returned without a message,
                    ' leaving the report to the caller.
                    If bWithinTxn Then
                        Return False
                    End If
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    'Do Nothing
                Case DBConnector.TrueFalseErrorType.False
                    With typDS.Tables(0).Rows(0)
                        typCostLine.RecommMaterialCost = gcmlFunction.GetValue(.Item("MaterialCost").ToString, iNumDigits)
                        typCostLine.RecommLabourCost = gcmlFunction.GetValue(.Item("LabourCost").ToString, iNumDigits)
                        typCostLine.RecommOverheadCost = gcmlFunction.GetValue(.Item("OverheadCost").ToString, iNumDigits)
                        ' PackagingCost and ExternalCost are optional because the manufacturing
                        ' average query has no packaging column and the formula average query has
                        ' no external column. A missing column leaves the line's existing value.
                        If typDS.Tables(0).Columns.Contains("PackagingCost") Then
                            typCostLine.RecommPackagingCost = gcmlFunction.GetValue(.Item("PackagingCost").ToString, iNumDigits)
                        End If
                        If typDS.Tables(0).Columns.Contains("ExternalCost") Then
                            typCostLine.RecommExternalCost = gcmlFunction.GetValue(.Item("ExternalCost").ToString, iNumDigits)
                        End If

                        Dim dblTotal As Decimal
                        ' The total adds all five fields on the line. Example: material 2.00,
                        ' labour 0.50, overhead 0.25, packaging 0.10 and external 0 give 2.85.
                        dblTotal = typCostLine.RecommMaterialCost _
                                   + typCostLine.RecommLabourCost _
                                   + typCostLine.RecommOverheadCost
                        dblTotal = dblTotal _
                                   + (typCostLine.RecommPackagingCost + typCostLine.RecommExternalCost)


                        typCostLine.RecommTotalCost = dblTotal
                    End With
            End Select
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns the sql to return actual cost columns
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Shared Function GetSQL_GetActualProdCosts(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As String
        ' Selects one product's Last* cost fields under the generic column names
        ' GetUpdateCostLineCosts reads, including both optional ones.
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT "
            sSQL &= "     Product.LastMaterialCost AS MaterialCost " & vbCrLf
            sSQL &= "   , Product.LastLabourCost AS LabourCost " & vbCrLf
            sSQL &= "   , Product.LastOverheadCost AS OverheadCost " & vbCrLf
            sSQL &= "   , Product.LastExternalProcCost AS ExternalCost " & vbCrLf
            sSQL &= "   , Product.LastPackagingCost AS PackagingCost" & vbCrLf
            sSQL &= "FROM Product WHERE ID = " & lProductID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns generated sql of the cost update to be inserted
    ''' </summary>
    ''' <param name="typMFG_CostUpdate">cls_MFG_CostUpdate containing the values of the cost update
    ''' to be inserted</param>
    ''' <param name="sFolioNoSQL">SQL representing the folio number</param>
    ''' <param name="sUpdateNoSQL">SQL representing the update number</param>
    ''' <returns>SQL</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_MFG_CostUpdate(ByVal typMFG_CostUpdate As cls_MFG_CostUpdate, ByVal sFolioNoSQL As String, ByVal sUpdateNoSQL As String, ByVal typConnection As clsConnectionVars) As String
        ' The column list and the VALUES list follow the same order, so a column added to one must
        ' go into the other at the same position. sFolioNoSQL and sUpdateNoSQL are pasted in as
        ' SQL expressions, either a variable such as @UpdateNo or a quoted literal. Enum-typed
        ' flags are concatenated as their numeric values.
        Dim sSQL As String = ""
        Try
            With typMFG_CostUpdate
                sSQL = " INSERT INTO [MFG_CostUpdate] "
                sSQL &= " ( "
                sSQL &= "  [FolioNo] "
                sSQL &= ", [UpdateNo] "
                sSQL &= ", [CostDate] "
                sSQL &= ", [ReportGroupID] "
                sSQL &= ", [ProductGroupID] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [UpdatedSinceDate] "
                sSQL &= ", [ManufactSinceFlag] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [DefaultMethod] "
                sSQL &= ", [ShowTheoryCols] "
                sSQL &= ", [ShowLastActualCols] "
                sSQL &= ", [ShowAverageCols] "
                sSQL &= ", [ShowVarianceCols] "
                sSQL &= ", [ShowMaterial] "
                sSQL &= ", [ShowLabour] "
                sSQL &= ", [ShowOverhead] "
                sSQL &= ", [ShowExternal] "
                sSQL &= ", [ShowPackaging] "
                sSQL &= ", [ShowTotal] "
                sSQL &= ", [FormulaFlag] "
                sSQL &= ", [CustomerCostFlag] "
                sSQL &= ", [CustomerID] "
                sSQL &= ", [CustomerStockOnly] "
                sSQL &= ", [AddPercToMaterialCost] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & sFolioNoSQL
                sSQL &= ", " & sUpdateNoSQL
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CostDate)
                sSQL &= ", " & .ReportGroupID
                sSQL &= ", " & .ProductGroupID
                sSQL &= ", " & .ProductID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UpdatedSinceDate)
                sSQL &= ", " & .ManufactSinceFlag
                ' LastUpdated takes the server's getdate(), not the LastUpdated held on the
                ' object.
                sSQL &= ", getdate() "
                sSQL &= ", " & .LastUserID
                sSQL &= ", " & .DefaultMethod
                sSQL &= ", " & .ShowTheoryCols
                sSQL &= ", " & .ShowLastActualCols
                sSQL &= ", " & .ShowAverageCols
                sSQL &= ", " & .ShowVarianceCols
                sSQL &= ", " & .ShowMaterial
                sSQL &= ", " & .ShowLabour
                sSQL &= ", " & .ShowOverhead
                sSQL &= ", " & .ShowExternal
                sSQL &= ", " & .ShowPackaging
                sSQL &= ", " & .ShowTotal
                sSQL &= ", " & .FormulaFlag
                sSQL &= ", " & .CustomerCostFlag
                sSQL &= ", " & .CustomerID
                sSQL &= ", " & .CustomerStockOnly
                sSQL &= ", " & .AddPercToMaterialCost
                sSQL &= " ) "
            End With ' typMFG_CostUpdate

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns generated sql of the cost update to be updated
    ''' </summary>
    ''' <param name="typMFG_CostUpdate">cls_MFG_CostUpdate containing the updated values of the cost </param>
    ''' <param name="sFolioNoSQL">SQL representing the folio number</param>
    ''' <param name="sUpdateNoSQL">SQL representing the update number</param>
    ''' <returns>SQL</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_MFG_CostUpdate(ByVal typMFG_CostUpdate As cls_MFG_CostUpdate, ByVal sFolioNoSQL As String, ByVal sUpdateNoSQL As String, ByVal typConnection As clsConnectionVars) As String
        ' Sets every column of the row with the given ID, in the same order as the insert. FolioNo
        ' and UpdateNo are SQL expressions supplied by UpdateMFG_CostUpdate, and LastUpdated is
        ' again set by getdate().
        Dim sSQL As String = ""
        Try
            With typMFG_CostUpdate
                sSQL = " UPDATE [MFG_CostUpdate] "
                sSQL &= " SET "
                sSQL &= "  [FolioNo] = " & sFolioNoSQL
                sSQL &= ", [UpdateNo] = " & sUpdateNoSQL
                sSQL &= ", [CostDate] = " & typConnection.dbcConnector.Date2SQL(.CostDate)
                sSQL &= ", [ReportGroupID] = " & .ReportGroupID
                sSQL &= ", [ProductGroupID] = " & .ProductGroupID
                sSQL &= ", [ProductID] = " & .ProductID
                sSQL &= ", [UpdatedSinceDate] = " & typConnection.dbcConnector.Date2SQL(.UpdatedSinceDate)
                sSQL &= ", [ManufactSinceFlag] = " & .ManufactSinceFlag
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUserID] = " & .LastUserID
                sSQL &= ", [DefaultMethod] = " & .DefaultMethod
                sSQL &= ", [ShowTheoryCols] = " & .ShowTheoryCols
                sSQL &= ", [ShowLastActualCols] = " & .ShowLastActualCols
                sSQL &= ", [ShowAverageCols] = " & .ShowAverageCols
                sSQL &= ", [ShowVarianceCols] = " & .ShowVarianceCols
                sSQL &= ", [ShowMaterial] = " & .ShowMaterial
                sSQL &= ", [ShowLabour] = " & .ShowLabour
                sSQL &= ", [ShowOverhead] = " & .ShowOverhead
                sSQL &= ", [ShowExternal] = " & .ShowExternal
                sSQL &= ", [ShowPackaging] = " & .ShowPackaging
                sSQL &= ", [ShowTotal] = " & .ShowTotal
                sSQL &= ", [FormulaFlag] = " & .FormulaFlag
                sSQL &= ", [CustomerCostFlag] = " & .CustomerCostFlag
                sSQL &= ", [CustomerID] = " & .CustomerID
                sSQL &= ", [CustomerStockOnly] = " & .CustomerStockOnly
                sSQL &= ", [AddPercToMaterialCost] = " & .AddPercToMaterialCost
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' An ID that matches no row makes the UPDATE affect nothing without raising an
                ' error.
                sSQL &= .ID
            End With ' typMFG_CostUpdate

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the SQL to Delete an record in the Table MFG_CostUpdate
    ''' </summary>
    ''' <param name="lCostUpdateID">UpdateID of the record to delete</param>
    ''' <returns>String containing the SQL to delete the record</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Delete_MFG_CostUpdate(ByVal lCostUpdateID As Long, ByVal typConnection As clsConnectionVars) As String
        ' Deletes only the header row. CancelMFG_CostUpdate puts the line delete before it in the
        ' same batch.
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [MFG_CostUpdate] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & lCostUpdateID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the SQL to select a record in the Table MFG_CostUpdate
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_MFG_CostUpdate(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        ' sCondition is appended as given, so it must bring its own leading space and keyword, for
        ' example " WHERE [ID] = 5". An empty condition selects every cost update. The column list
        ' matches the names Populate_MFG_CostUpdate reads.
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [FolioNo] "
            sSQL &= ", [UpdateNo] "
            sSQL &= ", [CostDate] "
            sSQL &= ", [ReportGroupID] "
            sSQL &= ", [ProductGroupID] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [UpdatedSinceDate] "
            sSQL &= ", [ManufactSinceFlag] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [LastUserID] "
            sSQL &= ", [DefaultMethod] "
            sSQL &= ", [ShowTheoryCols] "
            sSQL &= ", [ShowLastActualCols] "
            sSQL &= ", [ShowAverageCols] "
            sSQL &= ", [ShowVarianceCols] "
            sSQL &= ", [ShowMaterial] "
            sSQL &= ", [ShowLabour] "
            sSQL &= ", [ShowOverhead] "
            sSQL &= ", [ShowExternal] "
            sSQL &= ", [ShowPackaging] "
            sSQL &= ", [ShowTotal] "
            sSQL &= ", [FormulaFlag] "
            sSQL &= ", [CustomerCostFlag] "
            sSQL &= ", [CustomerID] "
            sSQL &= ", [CustomerStockOnly] "
            sSQL &= ", [AddPercToMaterialCost] "
            sSQL &= " FROM [MFG_CostUpdate] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sSQL

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get cls_MFG_CostUpdate from passed UpdateID
    ''' </summary>
    ''' <param name="lMFG_CostUpdateID">Search Criteria</param>
    ''' <returns>cls_MFG_CostUpdate populated with functions class</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetMFG_CostUpdate(ByVal lMFG_CostUpdateID As Long, ByVal typConnection As clsConnectionVars) As cls_MFG_CostUpdate
        ' Builds the ID clause and delegates to the String overload, which VB picks here by the
        ' argument's type.
        Dim typMFG_CostUpdate As New cls_MFG_CostUpdate

        Try
            typMFG_CostUpdate = GetMFG_CostUpdate(" WHERE [ID] = " & lMFG_CostUpdateID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_CostUpdate

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get cost update from passed search clause
    ''' </summary>
    ''' <param name="sSearchClause">Search Criteria</param>
    ''' <returns>cls_MFG_CostUpdate populated with functions class</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetMFG_CostUpdate(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_MFG_CostUpdate
        ' Only row 0 of the result is mapped, so a clause matching several updates yields
        ' whichever the database returns first, since there is no ORDER BY. No match yields a new
        ' object with default values.
        Dim typMFG_CostUpdate As New cls_MFG_CostUpdate
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_MFG_CostUpdate(typConnection, sSearchClause)
            typMFG_CostUpdate = Populate_MFG_CostUpdate(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_CostUpdate

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Delete cost update with passed ID
    ''' </summary>
    ''' <param name="lCostUpdateID">ID of the cost update to be deleted</param>
    ''' <returns>True if the deletion works properly</returns>
    ''' -----------------------------------------------------------------------------

    Public Shared Function CancelMFG_CostUpdate(ByVal lCostUpdateID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        ' Deletes a draft update and its lines in one batch through CompleteTransaction. A
        ' committed update, recognised by a non-empty UpdateNo, is refused with a message and
        ' False. bOK stays False if an exception is thrown.
        Dim bOK As Boolean

        Try
            Dim sSQL As String = ""

            'if cost update is committed don't delete
            If GetMFG_CostUpdate(lCostUpdateID, typConnection).UpdateNo <> "" Then
                ' UpdateNo is filled only by the commit paths, so a non-empty value marks an
                ' update that must not be deleted.
                typConnection.chlHandler.MLMsg_Handler("frmMFGCostUpdate_7", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' Lines first, then the header, joined into one SQL string so both deletes run in the
            ' same transaction.
            sSQL = clsMFG_CostUpdateLine.GetSQL_Delete_MFG_CostUpdateLine(lCostUpdateID, typConnection)
            sSQL &= GetSQL_Delete_MFG_CostUpdate(lCostUpdateID, typConnection)

            bOK = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK

    End Function


End Class
