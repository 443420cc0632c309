' Builds a per-product stock forecast for one warehouse: products are selected, optionally with
' their BOM or FML components, each product's timeline comes from the database function
' dbo.GetProductForecast, and its rows are copied into a fixed-schema DataView with translated
' descriptions, supplier details, shortage dates and running balances. GetForecastData drives
' this, raising NumRecordsAffected once and RecordProcessed per product, and stops between
' products once AbortProcess sets the flag. GetProductForecastLowStockDate reuses it to find and
' store the first date stock reaches the minimum. Filter fields set by GetForecastData are read by
' GetSQLProductList, and shared fields keep translations and grades across instances.
Imports ICSAdvancedSearch
Imports VB = Microsoft.VisualBasic
Public Class clsStockForecast

    ''' <summary>
    ''' Shared default-value reader for the STOCK_FORECAST group, created on first use in
    ''' GetForecastData and then reused by every later call and every instance.
    ''' </summary>
    Private Shared _typForecastDefaults As clsDefaultValueVar
    ''' <summary>
    ''' Translated labels for each document type, loaded together once while _sSalesOrder is still
    ''' empty. PopulateResults writes them into DocumentTypeDesc, and MonthlySalesActualVsForecast
    ''' compares DocumentTypeDesc against them to decide how a row is treated, so two labels with
    ''' the same text would make that method take the first matching branch.
    ''' </summary>
    Private Shared _sSalesOrder, _sSalesForecast, _sPurchaseOrder, _sPurchaseForecast, _sMFGJobComp, _sMFGJobIssue, _sBatchComp, _sBatchForecastComp, _sBatchIssue, _sBatchForecastIssue, _sInitial, _sClosing As String
    ''' <summary>
    ''' Comma-separated grade IDs from the GRADES_FOR_REPORTING parameter. Nothing means not yet
    ''' loaded, which GetSQL_GetForecast tests; an empty string means no grades, which makes
    ''' GetSQLProductList leave out the GradeSOHQty column.
    ''' </summary>
    Private Shared _sReportingGrades As String
    ''' <summary>
    ''' Shared copy of bIncludeForecasts from the most recent GetForecastData call; together with
    ''' the forecasting-method flag it decides whether PopulateResults runs the
    ''' actual-versus-forecast split.
    ''' </summary>
    Private Shared _bShowForecastOrders As Boolean
    ''' <summary>
    ''' Parameter row for the forecasting method chosen by the FORECASTING_METHOD default;
    ''' PopulateResults reads its FlagField1, and a value of 1 enables the monthly
    ''' actual-versus-forecast comparison.
    ''' </summary>
    Private _typParamForecastingMethod As New ManageParameters.cls_Param
    ''' <summary>
    ''' Set by AbortProcess and checked by GetForecastData between and during products and by
    ''' DeleteForecasts between order lines; GetForecastData clears it at the start of every run.
    ''' </summary>
    Private _bAbortProcessing As Boolean
    Private _sCompanyName As String


#Region "Events to pass to Calling Class"


#Region "Properties for Events"

    ''' <summary>
    ''' Event payload carrying how many products a run will process, so a caller can size a progress
    ''' display before RecordProcessed starts firing.
    ''' </summary>
    Public Class StockForecastRecordArgs
        Inherits EventArgs

        Private _iNumRecords As Integer

        Public ReadOnly Property NumRecords() As Integer
            Get
                Return _iNumRecords
            End Get
        End Property

        Public Sub New(ByVal iNumRecords As Integer)
            _iNumRecords = iNumRecords
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Raised once per GetForecastData run, after the product list query returns rows, with that
    ''' row count; sender is Nothing.
    ''' </summary>
    Public Event NumRecordsAffected(ByVal sender As Object, ByVal e As StockForecastRecordArgs)
    ''' <summary>
    ''' Raised after each product is handled, including products whose forecast returned no rows; it
    ''' is not raised for the product on which an abort or a forecast query error ends the loop, so
    ''' the count received can be lower than NumRecords.
    ''' </summary>
    Public Event RecordProcessed(ByVal sender As Object, ByVal e As EventArgs)

#End Region

    ''' <summary>
    ''' Only sets the flag; work already under way continues to the next check, so a forecast query
    ''' already sent still completes before the loop stops. typConnection is used only to report an
    ''' error.
    ''' </summary>
    Public Sub AbortProcess(ByVal typConnection As clsConnectionVars)
        Try
            _bAbortProcessing = True

        Catch typExcept As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typExcept, VB.MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Shared ID of the product whose rows PopulateResults is currently building; passed on to
    ''' GetOutOfStockDate and MonthlySalesActualVsForecast.
    ''' </summary>
    Private Shared _lProductIDNow As Long
    ''' <summary>
    ''' Date after which MFG daily averages are subtracted; set by GetDteMFGStartForecast and
    ''' compared against each daily row in CalcDtvAverageColumns.
    ''' </summary>
    Private _dteMFGStartForecast As Date
    ''' <summary>
    ''' Operating days after the MFG start date up to the forecast horizon, cleared and rebuilt by
    ''' each GetDteMFGStartForecast call.
    ''' </summary>
    Private _lstWorkDatesForMFGAvg As List(Of Date) = New List(Of Date)
    ''' <summary>
    ''' Operating days from today through the forecast horizon, rebuilt by GetDatesForSalesAVG;
    ''' CalcDtvAverageColumns steps through it to place one daily-forecast row per day.
    ''' </summary>
    Private _lstWorkDatesForSALESAvg As List(Of Date) = New List(Of Date)
    ''' <summary>
    ''' Last creditor loaded in PopulateResults, kept so consecutive rows with the same SupplierID
    ''' skip the lookup.
    ''' </summary>
    Private _typSupplier As New cls_Creditor
    ''' <summary>
    ''' Last supplier-product record loaded in PopulateResults, reused while both the supplier and
    ''' product IDs match the current row.
    ''' </summary>
    Private _typSupplierProduct As New cls_WMS_SupplierProduct
    ''' <summary>
    ''' Filter settings copied from the GetForecastData arguments; GetSQLProductList and
    ''' GetOutOfStockDate read these fields instead of taking parameters, so they always hold the
    ''' values of the most recent GetForecastData call.
    ''' </summary>
    Private _bBuyOnly As Boolean
    Private _bExcludeConsumables As Boolean
    Private _bExcludeZeroCost As Boolean
    Private _bFinishedOnly As Boolean
    Private _bPackagingOnly As Boolean
    Private _bRawOnly As Boolean
    Private _lCustomerID As Long
    Private _lProductID As Long
    Private _lProductTypeID As Long
    Private _lReportingGroupID As Long
    Private _lSupplierID As Long
    Private _lWarehouseID As Long
    Private _lProductGroupID As Long
    Private _bBelowMinOnly As Boolean
    ''' <summary>
    ''' Balances of the previous row added to the result, reset to zero at the start of every
    ''' product in PopulateResults; MonthlySalesActualVsForecast adds each new row's movements to
    ''' them. Being shared, they are common to all instances.
    ''' </summary>
    Private Shared _decPreviousNetStockQty As Decimal = 0
    Private Shared _decPreviousNetTotalQty As Decimal = 0
    Private Shared _decPreviousWorstCaseQty As Decimal = 0
    Private Shared _decPreviousActSOH As Decimal = 0
    Private Shared _decPreviousFcsSOH As Decimal = 0
    ''' <summary>
    ''' Returns a DataView with one row per forecast line for each matching product, products in
    ''' ProductCode order and each product's lines in the ORDER BY chosen below. After an error or
    ''' abort the rows built so far are returned; if the result table cannot be built, Nothing. The
    ''' Boolean options become DBConnector.YesNoType because GetSQL_GetForecast writes them straight
    ''' into the function call's argument list.
    ''' </summary>
    Public Function GetForecastData(ByVal lProductID As Long, ByVal lProductTypeID As Long, ByVal lProductGroupID As Long, ByVal lWarehouseID As Long, ByVal lReportingGroupID As Long,
                                   ByVal dteUpToDate As Date, ByVal dteForecastFromDate As Date, ByVal dteUpToDateMFG As Date,
                                   ByVal bBelowMinOnly As Boolean, ByVal bShowWorstCase As Boolean, ByVal bIncludeForecasts As Boolean, ByVal bIncludeComponents As Boolean,
                                   ByVal bBuyOnly As Boolean, ByVal bRawOnly As Boolean, ByVal bPackagingOnly As Boolean, ByVal bFinishedOnly As Boolean, ByVal bIncNonZero As Boolean, ByVal lCustomerID As Long,
                                   ByVal lSupplierID As Long, ByVal bExcludeConsumables As Boolean, ByVal bExcludeZeroCost As Boolean, ByVal lstProducts As List(Of Long), ByVal bDeleteForecasts As Boolean, ByVal bSuppressErrors As Boolean, ByVal sSummariseBy As String, ByVal typConnection As clsConnectionVars) As DataView
        Dim dtsProducts, dtsProiductForecast As DataSet
        Dim i, j As Integer
        Dim dtvResult As New DataView
        Dim sSQL As String = ""
        Dim ynShowBelowMinOnly As DBConnector.YesNoType
        Dim ynShowWorstCase As DBConnector.YesNoType
        Dim ynIncludeForecast As DBConnector.YesNoType
        Dim ynIncludeNonZero As DBConnector.YesNoType
        Dim snyByRunRef As DBConnector.YesNoType
        Dim lstComponents As New List(Of Long)


        ' The filters must be stored before GetSQLProductList runs, because it reads these fields
        ' and not the arguments.
        _bBuyOnly = bBuyOnly
        _bExcludeConsumables = bExcludeConsumables
        _bExcludeZeroCost = bExcludeZeroCost
        _bFinishedOnly = bFinishedOnly
        _bPackagingOnly = bPackagingOnly
        _bRawOnly = bRawOnly
        _lCustomerID = lCustomerID
        _lProductGroupID = lProductGroupID
        _lProductID = lProductID
        _lProductTypeID = lProductTypeID
        _lReportingGroupID = lReportingGroupID
        _lSupplierID = lSupplierID
        _lWarehouseID = lWarehouseID
        _bBelowMinOnly = bBelowMinOnly

        _bShowForecastOrders = bIncludeForecasts
        ' Created only on the first call; every later call and instance reuses the shared reader.
        If _typForecastDefaults Is Nothing Then _typForecastDefaults = New clsDefaultValueVar(typConnection, "STOCK_FORECAST")
        ' Val turns a missing or non-numeric default into 0, and that number is then used as the
        ' ID for GetParamClass.
        Dim lForecastMethod As Long = Val(_typForecastDefaults.GetValue("FORECASTING_METHOD", clsDefaultValueVar.EnumReturnValue.DefaultValue))

        _typParamForecastingMethod = typConnection.prmParameters.GetParamClass("FORECASTING_METHOD", lForecastMethod)
        ' A Nothing list is replaced with an empty one so the Count checks here and in
        ' GetSQLProductList need no null test.
        If lstProducts Is Nothing Then
            lstProducts = New List(Of Long)
        End If

        Try
            ' Cleared here so an abort left over from an earlier run does not stop this one.
            _bAbortProcessing = False

            ' Each Select Case maps a Boolean option to Yes or No; GetSQL_GetForecast concatenates
            ' these enum values into the SQL, where they appear as their numbers.
            Select Case bBelowMinOnly
                Case True : ynShowBelowMinOnly = DBConnector.YesNoType.Yes
                Case False : ynShowBelowMinOnly = DBConnector.YesNoType.No
            End Select
            Select Case bShowWorstCase
                Case True : ynShowWorstCase = DBConnector.YesNoType.Yes
                Case False : ynShowWorstCase = DBConnector.YesNoType.No
            End Select
            Select Case bIncludeForecasts
                Case True : ynIncludeForecast = DBConnector.YesNoType.Yes
                Case False : ynIncludeForecast = DBConnector.YesNoType.No
            End Select
            Select Case bIncNonZero
                Case True : ynIncludeNonZero = DBConnector.YesNoType.Yes
                Case False : ynIncludeNonZero = DBConnector.YesNoType.No
            End Select
            ' The twelve translations are looked up only while _sSalesOrder is empty; since the
            ' fields are shared, later runs and instances reuse them. If the Sales Order lookup
            ' itself yields an empty string, all twelve lookups repeat on the next call.
            If _sSalesOrder = "" Then
                _sSalesOrder = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Sales Order", ManageParameters.SearchParam_SortByTypes.Description)
                _sSalesForecast = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Sales Forecast", ManageParameters.SearchParam_SortByTypes.Description)
                _sPurchaseOrder = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Purchase Order", ManageParameters.SearchParam_SortByTypes.Description)
                _sPurchaseForecast = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Purchase Forecast", ManageParameters.SearchParam_SortByTypes.Description)
                _sMFGJobComp = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Job Complete", ManageParameters.SearchParam_SortByTypes.Description)
                _sMFGJobIssue = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Job Issue", ManageParameters.SearchParam_SortByTypes.Description)
                _sBatchComp = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Batch Complete", ManageParameters.SearchParam_SortByTypes.Description)
                _sBatchForecastComp = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Batch Forecast Complete", ManageParameters.SearchParam_SortByTypes.Description)
                _sBatchIssue = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Batch Issue", ManageParameters.SearchParam_SortByTypes.Description)
                _sBatchForecastIssue = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Batch Forecast Issue", ManageParameters.SearchParam_SortByTypes.Description)
                _sInitial = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Initial Stock", ManageParameters.SearchParam_SortByTypes.Description)
                _sClosing = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Closing Stock", ManageParameters.SearchParam_SortByTypes.Description)
            End If

            ' The empty result table is built before any query, so every later Exit Try still
            ' returns a view with the full column set.
            dtvResult = InitialiseDataView(typConnection)
            If dtvResult Is Nothing Then Exit Try
            ' Reloaded on every run because GetSQLProductList reads _sReportingGrades to decide
            ' whether to add the GradeSOHQty column.
            InitialiseReportingGrades(typConnection)
            ' Components are collected for each listed product, or for lProductID when the list is
            ' empty; the list only grows, so a component shared by two products appears twice in
            ' the IN list, which SQL accepts.
            If bIncludeComponents Then
                If lstProducts.Count > 0 Then
                    For i = 0 To lstProducts.Count - 1
                        Dim lstCompTemp As List(Of Long)

                        lstCompTemp = GetComponents(lstProducts(i), lWarehouseID, typConnection, True)
                        If lstComponents Is Nothing Then
                            lstComponents = lstCompTemp
                        Else
                            lstComponents.AddRange(lstCompTemp)
                        End If

                    Next
                Else
                    lstComponents = GetComponents(lProductID, lWarehouseID, typConnection, True)
                End If

                ' Nothing here comes from the single-product GetComponents call when its BOM query
                ' fails, and the run ends with an empty view.
                If lstComponents Is Nothing Then
                    Exit Try
                End If
            End If
            ' Components join the selection with OR, so they are listed even if they are not in
            ' the explicit product list, but only when a product ID or list was given.
            sSQL = GetSQLProductList(typConnection, lstProducts, lstComponents)
            dtsProducts = typConnection.dbcConnector.GetDataSet(sSQL)
            ' An empty product set shows message clsStockForecast_1 unless bSuppressErrors is set;
            ' a query error is always reported. Both end the run before any event is raised.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsProducts)
                Case DBConnector.TrueFalseErrorType.True
                    If Not bSuppressErrors Then typConnection.chlHandler.MLMsg_Handler("clsStockForecast_1", VB.MsgBoxStyle.Exclamation)
                    Exit Try
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, VB.MsgBoxStyle.Critical)
                    Exit Try
            End Select

            'Now we must raise an event to advise the calling class of the number of records for the progess bar
            RaiseEvent NumRecordsAffected(Nothing, New StockForecastRecordArgs(dtsProducts.Tables(0).Rows.Count))
            'Delete Forecast Orders if required. This will wipe out all forecast purchase and sales orders that have a date earlier than start for forecast purpose (start of the year)
            If bDeleteForecasts Then
                ' A failed or aborted delete stops the run, after DeleteForecasts has rolled its
                ' transaction back, so no forecast is built over a partial delete.
                If Not DeleteForecasts(dtsProducts, typConnection) Then Exit Try
            End If
            For i = 0 To dtsProducts.Tables(0).Rows.Count - 1
                ' Abort is checked before the forecast query, after it and after populating, so an
                ' abort ends the loop within one product.
                If _bAbortProcessing Then
                    Exit For
                End If
                Dim rowProductList As DataRow
                rowProductList = dtsProducts.Tables(0).Rows(i)

                Dim ynSummaryIsVisible As DBConnector.YesNoType = DBConnector.YesNoType.No
                ' The test is case-sensitive: only a lowercase run in sSummariseBy passes Yes as
                ' the function's last argument and adds RunReference to the sort.
                If sSummariseBy.Contains("run") Then
                    ynSummaryIsVisible = DBConnector.YesNoType.Yes
                End If
                sSQL = GetSQL_GetForecast(rowProductList("ProductID"), lWarehouseID, dteUpToDate, dteUpToDateMFG, ynShowBelowMinOnly, ynShowWorstCase, ynIncludeForecast, ynIncludeNonZero, typConnection, ynSummaryIsVisible)
                ' VB compares an empty string as equal to Nothing, so both become a single space
                ' here.
                If sSummariseBy = Nothing Then
                    sSummariseBy = " "
                End If
                If sSummariseBy.Contains("run") Then
                    ' IsPurchOrder DESC puts rows with IsPurchOrder 1 ahead of others with the
                    ' same LineType and ETADate, and PopulateResults and the running balances
                    ' follow exactly this order.
                    sSQL &= " ORDER BY LineType, ETADate, IsPurchOrder DESC, RunReference, ChassisNumber, OrderDate, OrderNo"
                Else
                    sSQL &= " ORDER BY LineType, ETADate, IsPurchOrder DESC, ChassisNumber, OrderDate, OrderNo"
                End If

                dtsProiductForecast = typConnection.dbcConnector.GetDataSet(sSQL)
                If _bAbortProcessing Then
                    Exit For
                End If
                ' An empty forecast for a product is not an error: no rows are added and
                ' RecordProcessed still fires. A query error ends the whole run.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsProiductForecast)
                    Case DBConnector.TrueFalseErrorType.False
                        PopulateResults(dtvResult, dtsProducts.Tables(0).Rows(i), dtsProiductForecast, lWarehouseID, dteForecastFromDate, typConnection)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, VB.MsgBoxStyle.Critical)
                        Exit For
                End Select

                If _bAbortProcessing Then
                    Exit For
                End If
                RaiseEvent RecordProcessed(Nothing, New EventArgs())
            Next
        Catch typExcept As Exception
            ' The error is reported and whatever rows were built before it are still returned.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typExcept, VB.MsgBoxStyle.Critical)
        End Try

        Return dtvResult
    End Function

    ''' <summary>
    ''' Builds the SELECT listing the products to forecast, wrapped in a derived table named
    ''' Products so the computed ProductCost and SupplierID columns can be filtered in the outer
    ''' WHERE. It reads the filter fields set by GetForecastData, so called on its own it uses
    ''' whatever the previous run left there. After an error the partly built string is returned.
    ''' </summary>
    Public Function GetSQLProductList(typConnection As clsConnectionVars, lstProducts As List(Of Long), lstComponents As List(Of Long))
        Dim sSQL As String = ""
        Dim i As Integer

        Try
            sSQL = "SELECT * FROM ("
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  WMS_ProdWH.ProductID"
            sSQL = sSQL & ", Product.MakeItem"
            sSQL = sSQL & ", WMS_ProdWH.MinStockLevel"
            sSQL = sSQL & ", WMS_ProdWH.MaxStockLevel"
            sSQL = sSQL & ", WMS_ProdWH.FcstAvgDailyUseMFG"
            sSQL = sSQL & ", WMS_ProdWH.FcstAvgDailyUseSales"
            ' GetSQL_MLField is given Product and Product_ML as sources and aliases the results
            ' ProductCode and ProductDesc; the Product_ML join below is limited to the current
            ' language.
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", "ProductDesc")
            ' ProductCost is selected only when zero-cost products are excluded, because the outer
            ' WHERE below is the only place that reads it.
            If _bExcludeZeroCost = True Then
                sSQL &= ", dbo.GetProductCost(Product.ID, GetDate()) AS ProductCost "
            End If
            ' Stock is summed only over bins whose grade is in the reporting list; ISNULL makes
            ' the column 0 when no bin matches.
            If _sReportingGrades <> "" Then
                sSQL = sSQL & ", ISNULL((SELECT SUM(SOHQty) FROM WMS_ProdWHBatchBin "
                sSQL = sSQL & " WHERE ProductID = WMS_ProdWH.ProductID AND WarehouseID = WMS_ProdWH.WarehouseID AND GradeID IN( " & _sReportingGrades & ")),0) AS GradeSOHQty "
            End If

            ' The supplier is the active supplier-product row with the lowest Ranking, or 0 when
            ' the product has none; the outer supplier filter and PopulateResults both use this
            ' value.
            sSQL = sSQL & ", isnull ( "
            sSQL = sSQL & "   (SELECT TOP(1) CRD.ID FROM WMS_SupplierProduct SPR "
            sSQL = sSQL & "   LEFT JOIN Creditor CRD ON CRD.ID = SPR.SupplierID "
            sSQL = sSQL & "   WHERE(SPR.ProductID = Product.ID)  "
            sSQL = sSQL & " 	AND SPR.Active = 1  "
            sSQL = sSQL & "   ORDER BY SPR.Ranking "
            sSQL = sSQL & "   ), 0) AS SupplierID "

            ' Warehouse minimum order quantity and lead time are named as defaults because
            ' PopulateResults replaces them with the supplier's own values when those are
            ' positive.
            sSQL = sSQL & ", WMS_ProdWH.MinOrderQty as MinOrdQtyDft"
            sSQL = sSQL & ", WMS_ProdWH.LeadTime as LeadTimeDft"

            sSQL = sSQL & " FROM WMS_ProdWH"
            sSQL = sSQL & "	INNER JOIN Product ON Product.ID = WMS_ProdWH.ProductID"
            sSQL = sSQL & "	LEFT JOIN Product_ML ON Product_ML.ID = Product.ID AND Product_ML.LanguageID = " & sysInfo.CurrentLanguageID

            ' The product-group Param row is joined only when a flag filter needs it; every filter
            ' below that uses P_ProdGroup must be covered by this condition, or the SQL refers to
            ' a missing alias.
            If _bFinishedOnly Or _bPackagingOnly Or _bRawOnly Or _bExcludeConsumables Then
                sSQL = sSQL & " LEFT JOIN Param AS P_ProdGroup ON P_ProdGroup.ID = Product.ProductGroupID "
            End If

            ' The inner join keeps only products that belong to the chosen reporting group.
            If _lReportingGroupID > 0 Then
                sSQL = sSQL & " INNER JOIN ProdReportGroup ON ProdReportGroup.ProductID = Product.ID "
                sSQL = sSQL & " AND ProdReportGroup.GroupID = " & _lReportingGroupID
            End If
            sSQL = sSQL & "	WHERE WMS_ProdWH.Active = 1"
            sSQL = sSQL & "	AND Product.Active = 1"
            sSQL = sSQL & "	AND Product.NonInventoryItem = 0"
            sSQL = sSQL & "	AND WarehouseID = " & _lWarehouseID
            ' A single product ID takes precedence over the list. The parenthesis opened here is
            ' closed after the components, so the OR stays inside the other AND filters; for
            ' product 5 with components 7 and 9 the clause reads AND (WMS_ProdWH.ProductID = 5 OR
            ' Product.ID IN ( 7, 9 ) ).
            If _lProductID > 0 Or lstProducts.Count > 0 Then
                If _lProductID > 0 Then
                    sSQL = sSQL & "	AND (WMS_ProdWH.ProductID = " & _lProductID
                Else
                    sSQL = sSQL & "	AND (WMS_ProdWH.ProductID IN ("
                    For i = 0 To lstProducts.Count - 1
                        If i > 0 Then
                            sSQL = sSQL & ", "
                        End If
                        sSQL = sSQL & lstProducts(i)
                    Next
                    sSQL = sSQL & ")"
                End If

                If Not lstComponents Is Nothing Then
                    If lstComponents.Count > 0 Then
                        sSQL = sSQL & " OR Product.ID IN ( "
                        For i = 0 To lstComponents.Count - 1
                            If i > 0 Then
                                sSQL = sSQL & ", "
                            End If
                            sSQL = sSQL & lstComponents(i)
                        Next
                        sSQL = sSQL & " ) "
                    End If
                End If

                sSQL = sSQL & " ) "

            End If
            If _lProductTypeID > 0 Then
                sSQL = sSQL & "	AND Product.ProductTypeID = " & _lProductTypeID
            End If
            If _lProductGroupID > 0 Then
                sSQL = sSQL & "	AND Product.ProductGroupID = " & _lProductGroupID
            End If
            ' Each selected type adds its own condition on FlagField1, FlagField2 or FlagField3 of
            ' the product group, so choosing several types requires a group with all of those
            ' flags set to 1.
            If _bRawOnly Then
                sSQL = sSQL & " AND P_ProdGroup.FlagField1 = " & 1
            End If
            If _bFinishedOnly Then
                sSQL = sSQL & " AND P_ProdGroup.FlagField2 = " & 1
            End If
            If _bPackagingOnly Then
                sSQL = sSQL & " AND P_ProdGroup.FlagField3 = " & 1
            End If
            If _bBuyOnly Then
                sSQL = sSQL & " AND Product.BuyItem = " & 1
            End If
            ' Products with CustomerID 0 are kept alongside the chosen customer's products.
            If _lCustomerID > 0 Then
                sSQL = sSQL & " AND (Product.CustomerID = " & _lCustomerID & " OR Product.CustomerID = 0) "
            End If

            ' Groups whose FlagField5 is not 0 are dropped when consumables are excluded.
            If _bExcludeConsumables Then
                sSQL = sSQL & " AND P_ProdGroup.FlagField5 = " & 0
            End If

            sSQL = sSQL & " ) AS Products "

            ' Whichever outer condition comes first opens the WHERE; the test sSupplerWhereClause
            ' <= " " holds while the string is still empty. With zero-cost exclusion and supplier
            ' 12 the result is " WHERE ProductCost <> 0  AND  Products.SupplierID = 12".
            Dim sSupplerWhereClause As String = ""
            If _bExcludeZeroCost = True Then
                sSupplerWhereClause = " WHERE ProductCost <> 0 "
            End If
            If _lSupplierID > 0 Then
                If sSupplerWhereClause <= " " Then
                    sSupplerWhereClause = " WHERE "
                Else
                    sSupplerWhereClause &= " AND "
                End If
                sSupplerWhereClause &= " Products.SupplierID = " & _lSupplierID
            End If

            sSQL = sSQL & sSupplerWhereClause

            ' Products are processed, and progress events counted, in this ProductCode order.
            sSQL = sSQL & " ORDER BY ProductCode "
        Catch typExcept As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typExcept, VB.MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Finds the first forecast date on which the product's balance falls to or below its warehouse
    ''' minimum, and optionally stores it in WMS_ProdWH. It runs GetForecastData for this one
    ''' product without forecasts, components or below-minimum filtering, then scans the rows in
    ''' order. With bPlusAverages the averaged balance is tested instead. Returns dteUpToDate plus
    ''' one day when nothing qualifies, and today's date after an error.
    ''' </summary>
    Public Function GetProductForecastLowStockDate(ByVal typConnection As clsConnectionVars, ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal dteUpToDate As Date, ByVal bPlusAverages As Boolean, ByVal bUpdateProdWH As Boolean) As Date
        Dim dtvProductForecast As DataView
        Dim dteDate As Date
        Try


            Dim bPackagingOnly, bBuyOnly, bFinishedOnly, bRawOnly As Boolean ' Variables to be used for both function calls below
            Dim bExcludeConsumables, bExcludeZeroCost As Boolean
            Dim lCustomerID, lSupplierID As Long
            Dim lstProducts As New List(Of Long)
            Dim bDeleteForecasts As Boolean
            Dim sSummariseBy As String = ""
            Dim dteForecastUptoDate As Date
            Dim dteUpToDateMFG As Date
            Dim lProductGroupID As Long
            Dim lProductTypeID As Long
            Dim lReportingGroupID As Long
            Dim decInitSOH As Decimal
            Dim sSQL As String = ""
            Dim dteCutOff As Date

            'we don't want to check for components at this stage
            bPackagingOnly = False
            bBuyOnly = False
            bFinishedOnly = False
            bRawOnly = False
            bExcludeConsumables = False

            'Fields that do not matter since the forecast must be calculated based on all sales & purch orders
            lCustomerID = 0
            lSupplierID = 0
            lProductGroupID = 0
            lProductTypeID = 0
            lReportingGroupID = 0
            bDeleteForecasts = False
            sSummariseBy = ""
            ' The day after the horizon serves as the not-found result, since no forecast row can
            ' carry that date.
            dteCutOff = dteUpToDate.AddDays(1)


            'already calculated dates for purding/sales avg
            Dim decNoDaysForSalesAvg, decNoDaysForMFGAvg, decPurchQtyAvg, decSalesQtyAvg As Decimal

            decNoDaysForSalesAvg = 0
            decNoDaysForMFGAvg = 0
            Dim iQtyDecPlaces As Integer

            Dim prodWH As New cls_WMS_ProdWH
            Dim whereClause As String = ""
            Dim dteTop As DateTime = DateTime.Today
            Dim decSOH As Decimal = 0


            'Get the min stockLevel
            whereClause = " WHERE WarehouseID = " & lWarehouseID
            whereClause &= " AND ProductID = " & lProductID
            ' The minimum compared below comes from this warehouse record, not from the
            ' MinStockLevel column of the forecast rows.
            prodWH = clsProductWarehouse.GetWMS_ProdWH(typConnection, whereClause, True)
            Dim decMinStockLevel As Decimal = prodWH.MinStockLevel

            'For that Get the actual stock on hand
            Dim dteEndDate As Date = DateTime.Today

            'Call the function to get the sales and purch orders forecast data
            'then, for every record, check the closing stock (Netstock+ avg???)
            'Then check if it is below minimum
            'If it is then set the date and exit

            dtvProductForecast = Me.GetForecastData(lProductID, lProductTypeID, lProductGroupID, lWarehouseID, lReportingGroupID,
                                                            dteUpToDate, dteEndDate, dteUpToDate, False, False, False, False, bBuyOnly,
                                                            bRawOnly, bPackagingOnly, bFinishedOnly, True, lCustomerID, lSupplierID,
                                                            bExcludeConsumables, bExcludeZeroCost, lstProducts, bDeleteForecasts,
                                                            False, sSummariseBy, typConnection)

            Dim decMinStockLevelCalc As Decimal = 0
            If decMinStockLevel > 0 Then decMinStockLevelCalc = decMinStockLevel + 1

            ' With no forecast rows nothing can fall below the minimum, so the stored low-stock
            ' date is cleared and the not-found date returned.
            If dtvProductForecast.Count = 0 Then
                'not transactions
                If bUpdateProdWH Then Me.UpdateProdWHLowStockDate(typConnection, lProductID, lWarehouseID, dteCutOff, 0, False)
                Return dteCutOff
            End If


            'Calculate the columns for average daily use and prepare the dtv for the use on monthly forecast too
            If bPlusAverages = True Then
                ' Daily-average rows are inserted into the underlying table just ahead of the row
                ' they precede; the view has no sort, so the loop below meets them in table order.
                dtvProductForecast = CalcDtvAverageColumns(typConnection, dtvProductForecast, dteUpToDate, lWarehouseID)
            End If

            decMinStockLevelCalc = 0
            If decMinStockLevel > 0 Then decMinStockLevelCalc = decMinStockLevel + 1
            For Each rowView As DataRowView In dtvProductForecast
                ' Reassigned from each row; the final clear after the loop uses the last row's
                ' product.
                lProductID = rowView("ProductID")
                ' A row without a date keeps the date taken from the row before it.
                If IsDate(rowView("ETADate")) Then dteDate = rowView("ETADate")

                ' DocumentType 7 rows, labelled Initial Stock by PopulateResults, are dated
                ' yesterday; their balance is reloaded from GetProductSOH only when dteEndDate is
                ' before today, replacing both NetStockAmt and WorstCaseStock.
                If rowView("DocumentType") = 7 Then
                    dteDate = Date.Today.AddDays(-1)
                    If dteEndDate < Date.Today Then
                        decSOH = Me.GetProductSOH(lProductID, lWarehouseID, dteEndDate.AddDays(-1), typConnection)
                        rowView("NetStockAmt") = decSOH
                        rowView("WorstCaseStock") = decSOH
                    End If
                End If
                ' DocumentType 8 rows, labelled Closing Stock by PopulateResults, take the horizon
                ' date.
                If rowView("DocumentType") = 8 Then
                    dteDate = dteUpToDate
                End If


                If bPlusAverages = True Then
                    ' With averages the balance already includes the daily sales and MFG
                    ' consumption inserted before this row.
                    decMinStockLevelCalc = rowView("NetStockAmtAvg")
                Else
                    decMinStockLevelCalc = rowView("NetStockAmt")
                End If


                ' The first qualifying row decides. Example: minimum 10 and balances 25, 14, 9
                ' return the date of the third row. A minimum of 0 triggers on the first row with
                ' a zero or negative balance.
                If decMinStockLevelCalc <= decMinStockLevel Then
                    If bUpdateProdWH Then Me.UpdateProdWHLowStockDate(typConnection, lProductID, lWarehouseID, dteDate, decMinStockLevelCalc, True)
                    'If we found the date, job has done.
                    Return dteDate
                End If

            Next
            'No row fell below the minimum stock level, so clear the estimated low stock date
            If bUpdateProdWH Then Me.UpdateProdWHLowStockDate(typConnection, lProductID, lWarehouseID, dteCutOff, 0, False)

            Return dteCutOff
        Catch typError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typError, VB.MsgBoxStyle.Critical)
        End Try
        Return Date.Today

    End Function


    ''' <summary>
    ''' Returns the first column of the first row of dbo.GetProductForecast called with only
    ''' product, warehouse and a cutoff, or 0 when nothing comes back or the query fails. The cutoff
    ''' is set to 23:59:59 so the whole given day lies inside it.
    ''' </summary>
    Private Function GetProductSOH(lProductID As Long, lWarehouseID As Long, dteDateEndOfDay As Date, typConnection As clsConnectionVars) As Decimal
        Dim sSQL As String = ""
        Dim decSOH As Decimal = 0

        Try

            Dim dteDateTime As New Date(dteDateEndOfDay.Year, dteDateEndOfDay.Month, dteDateEndOfDay.Day, 23, 59, 59)
            sSQL = ""
            sSQL = "SELECT * FROM dbo.GetProductForecast(" & lProductID & ", " & lWarehouseID & "," & typConnection.dbcConnector.Date2SQL(dteDateTime) & ") "

            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = DBConnector.TrueFalseErrorType.False Then
                decSOH = dtsData.Tables(0).Rows(0).Item(0)
            End If

        Catch typExcept As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typExcept, MsgBoxStyle.Critical)
        End Try

        Return decSOH

    End Function

    ''' <summary>
    ''' Writes or clears the estimated low-stock date and quantity on one product-warehouse row.
    ''' With bLowStock False, dteDate and decQuantity are ignored: the date becomes NULL and the
    ''' quantity 0. Returns the result of ExecSQL, or False after an exception.
    ''' </summary>
    Public Function UpdateProdWHLowStockDate(ByVal typConnection As clsConnectionVars, ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal dteDate As Date, ByVal decQuantity As Decimal, ByVal bLowStock As Boolean) As Boolean
        Dim bolresult As Boolean
        Try
            Dim strSQL As String = ""
            strSQL = "UPDATE WMS_ProdWH SET "
            If bLowStock Then
                strSQL &= " EstimatedLowStockDate = " & typConnection.dbcConnector.Date2SQL(dteDate)
                strSQL &= ", EstimatedLowStockQty = " & decQuantity
            Else
                strSQL &= " EstimatedLowStockDate = NULL "
                strSQL &= " , EstimatedLowStockQty = 0 "
            End If
            strSQL &= " WHERE ProductID = " & lProductID
            strSQL &= " AND WarehouseID = " & lWarehouseID
            bolresult = typConnection.dbcConnector.ExecSQL(strSQL)

        Catch typError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typError, VB.MsgBoxStyle.Critical)
            bolresult = False
        End Try
        Return bolresult
    End Function

    ''' <summary>
    ''' Adds averaged balances (NetStockAmtAvg, NetTotalQtyAvg) that subtract daily sales and MFG
    ''' averages, inserting a Daily Forecast row (DocumentType 13, LineType 50) for each operating
    ''' day ahead of the transactions. rowAverage carries the balances of the last row handled,
    ''' inserted or original, and is reseeded at each new product. Actual balance columns are left
    ''' as the function produced them. Returns the view passed in, or Nothing after an exception.
    ''' </summary>
    Private Function CalcDtvAverageColumns(ByVal typConnection As clsConnectionVars, ByRef DtvDetails As DataView, ByVal dteUpToDate As Date, ByVal lWarehouseID As Long) As DataView
        Try

            Dim decMFGAvg, decSalesAvg As Decimal
            decMFGAvg = 0
            decSalesAvg = 0
            Dim strLineDescr As String = ""
            Dim decLineTotal As Decimal = 0
            Dim x As Decimal = 0
            Dim rowResult As DataRow
            ' A detached row with the table's columns; it is never added and only holds the
            ' previous running balances.
            Dim rowAverage As DataRow = DtvDetails.Table.NewRow()
            Dim i As Integer
            Dim lProductID, lProductIDProcessed As Long
            lProductID = 0
            lProductIDProcessed = 0
            Dim dteLineDate As Date
            Dim dteAvgDate As Date
            Dim iNumDays As Integer

            Dim bAddMFGAvg As Boolean = True
            Dim bAddSaleAvg As Boolean = True

            If bAddMFGAvg = False And bAddSaleAvg = False Then
                'No avg calc needed.
                Exit Function
            End If

            ' Both must be ready before the loop: the sales list decides which days get a row, and
            ' the MFG start date decides from when MFG averages apply.
            GetDatesForSalesAVG(typConnection, dteUpToDate, lWarehouseID)
            _dteMFGStartForecast = GetDteMFGStartForecast(typConnection, dteUpToDate, lWarehouseID)

            For Each row As DataRowView In DtvDetails
                lProductID = row("ProductID")

                ' A row without a date counts as yesterday, before the first operating day in the
                ' list (today), so no daily rows are inserted ahead of it; Closing Stock rows get
                ' the horizon so all remaining days land before them.
                dteLineDate = Date.Today.AddDays(-1)
                If IsDate(row("ETADate")) Then dteLineDate = row("ETADate")
                If row("DocumentType") = 8 Then
                    dteLineDate = dteUpToDate
                End If

                ' Null WIP values become 0 because the balance sums below cannot add DBNull.
                If IsDBNull(row("WIPQty")) Then row("WIPQty") = 0
                If IsDBNull(row("NetWIPQty")) Then row("NetWIPQty") = 0

                ' At a new product the averages and the day pointer are reset, and rowAverage is
                ' seeded from this row's balances so the product starts from its own opening
                ' stock.
                If lProductID <> lProductIDProcessed Then
                    'code executed when switch to a new product
                    decSalesAvg = row("FcstAvgDailyUseSales")
                    decMFGAvg = row("FcstAvgDailyUseMFG")
                    'at this point the avg are already present on the rowView (for the product)
                    'The idea is to put these avg back again when the df datarowview iterate through all the transactions for every product.
                    iNumDays = 0
                    ' With no operating days the pointer starts past the horizon and the product
                    ' gets no daily rows.
                    If iNumDays < _lstWorkDatesForSALESAvg.Count Then
                        dteAvgDate = _lstWorkDatesForSALESAvg(iNumDays)
                    Else
                        dteAvgDate = dteUpToDate.AddDays(1)
                    End If
                    row("NetStockAmtAvg") = row("NetStockAmt")
                    row("NetTotalQtyAvg") = row("NetTotalQty")
                    rowAverage("NetWIPQty") = 0
                    rowAverage("NetStockAmt") = 0
                    rowAverage("NetStockAmtAvg") = 0
                    rowAverage("NetTotalQty") = 0
                    rowAverage("NetTotalQtyAvg") = 0

                    rowAverage("NetStockAmtAvg") = row("NetStockAmtAvg")
                    rowAverage("NetTotalQtyAvg") = row("NetTotalQtyAvg")
                End If
                ' One daily row per operating day up to and including this row's date; the loop
                ' ends once the list runs out or the day passes dteUpToDate.
                Do While dteAvgDate <= dteLineDate
                    If dteAvgDate <= dteUpToDate Then
                        rowResult = DtvDetails.Table.NewRow()
                        'If the product is the same, then simply copied from the last daily juste inserted in the DTV
                        If lProductIDProcessed = lProductID Then
                            'increment the stock qty
                            Call CopyRowDetails(typConnection, rowAverage, rowResult)
                        Else
                            ' For a product's first daily row the current transaction is the
                            ' template, and rowAverage is reset to its actual balances.
                            Call CopyRowDetails(typConnection, row.Row, rowResult)
                            rowAverage("NetWIPQty") = 0
                            rowAverage("NetTotalQty") = row("NetTotalQty")
                            rowAverage("NetStockAmt") = row("NetStockAmt")

                            rowAverage("NetStockAmtAvg") = row("NetStockAmt")
                            rowAverage("NetTotalQtyAvg") = row("NetTotalQty")

                        End If
                        lProductIDProcessed = lProductID

                        ' Every order detail inherited from the template is blanked so it does not
                        ' show on the synthetic row; optional columns are touched only when the
                        ' table has them.
                        rowResult("ProductID") = lProductID
                        rowResult("LineType") = 50
                        rowResult("DocumentType") = 13
                        rowResult("DocumentTypeDesc") = "Daily Forecast"
                        rowResult("ETADate") = dteAvgDate
                        rowResult("OrderNo") = ""
                        rowResult("OrderDate") = dteAvgDate
                        rowResult("DocumentID") = 0
                        rowResult("Reference") = ""
                        rowResult("CustomerID") = 0
                        rowResult("CustomerDesc") = ""
                        rowResult("CustomerCode") = ""
                        rowResult("StatusDesc") = ""
                        rowResult("StockIn") = 0
                        rowResult("StockOut") = 0
                        rowResult("StockOutAvg") = 0
                        rowResult("WIPQty") = 0
                        If rowResult.Table.Columns.Contains("WorkCentreDesc") Then rowResult("WorkCentreDesc") = ""
                        If rowResult.Table.Columns.Contains("RunReference") Then rowResult("RunReference") = ""
                        If rowResult.Table.Columns.Contains("StatusDesc") Then rowResult("StatusDesc") = ""
                        If rowResult.Table.Columns.Contains("TopScheduledStartDate") Then rowResult("TopScheduledStartDate") = System.DBNull.Value
                        If rowResult.Table.Columns.Contains("TopScheduledFinishDate") Then rowResult("TopScheduledFinishDate") = System.DBNull.Value
                        If rowResult.Table.Columns.Contains("ChassisNumber") Then rowResult("ChassisNumber") = ""
                        If rowResult.Table.Columns.Contains("OffsetFromDesc") Then rowResult("OffsetFromDesc") = ""
                        If rowResult.Table.Columns.Contains("OffsetDays") Then rowResult("OffsetDays") = 0
                        ' Actual balances are carried over unchanged; only the Avg columns move on
                        ' daily rows.
                        rowResult("NetWIPQty") = rowAverage("NetWIPQty")
                        rowResult("NetStockAmt") = rowAverage("NetStockAmt")
                        rowResult("NetStockAmtAvg") = rowAverage("NetStockAmtAvg")
                        rowResult("NetTotalQty") = rowAverage("NetTotalQty")
                        rowResult("NetTotalQtyAvg") = rowAverage("NetTotalQtyAvg")

                        strLineDescr = ""
                        x = 0

                        ' Sales averages apply from today on, MFG averages only after the MFG
                        ' start date, and both are subtracted. Example: sales 4 and MFG 2 per day
                        ' with previous NetStockAmtAvg 100 give StockOutAvg -6 and 94, described
                        ' MFG & Sales Daily Forecast; sales alone gives 96.
                        If bAddSaleAvg = True And dteAvgDate >= Date.Today Then

                            x = decSalesAvg * -1
                            strLineDescr = "Sales Daily Forecast"

                        End If

                        If bAddMFGAvg = True And dteAvgDate > _dteMFGStartForecast Then
                            x = x + decMFGAvg * -1
                            If strLineDescr = "" Then
                                strLineDescr = "MFG Daily Forecast"
                            Else
                                strLineDescr = "MFG & Sales Daily Forecast"
                            End If
                        End If

                        ' A day with no applicable average is not inserted, and rowAverage stays
                        ' as it was.
                        If x <> 0 Then

                            rowResult("DocumentTypeDesc") = strLineDescr
                            rowResult("StockOutAvg") = x
                            rowResult("NetStockAmtAvg") = rowAverage("NetStockAmtAvg") + rowResult("StockIn") + rowResult("WIPQty") + rowResult("StockOutAvg")
                            rowResult("NetTotalQtyAvg") = rowResult("NetStockAmtAvg") + rowResult("NetWIPQty")
                            ' Inserting at the current row's index puts the daily row directly
                            ' before the transaction it precedes.
                            DtvDetails.Table.Rows.InsertAt(rowResult, DtvDetails.Table.Rows.IndexOf(row.Row) - 0)
                            'we must put the new avg rowAverage as the avg of this "newly inserted rowResult"
                            Call CopyRowDetails(typConnection, rowResult, rowAverage)
                        End If

                        iNumDays = iNumDays + 1
                        If iNumDays < _lstWorkDatesForSALESAvg.Count Then
                            dteAvgDate = _lstWorkDatesForSALESAvg(iNumDays)
                        Else
                            dteAvgDate = dteUpToDate.AddDays(1)
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Loop

                'Now, once we compared it with the last avg, set a new avg in the cumulative rowAverage  (which contains the previous avg iniotialised at the begining)
                If row("DocumentType") = 3 Then
                    ' DocumentType 3 rows, labelled Job Issue by PopulateResults, dated after the
                    ' MFG start and within the horizon get StockOutAvg 0, so that usage is not
                    ' counted both as the issue and as the MFG daily average; all other rows keep
                    ' their StockOut.
                    row("StockOutAvg") = row("StockOut")
                    If dteLineDate > _dteMFGStartForecast And dteLineDate <= dteUpToDate Then
                        row("StockOutAvg") = 0
                    End If
                Else
                    row("StockOutAvg") = row("StockOut")
                End If
                ' The averaged balance builds on rowAverage and so includes every daily row
                ' inserted before it. Example: rowAverage 94, StockIn 0, WIPQty 0 and StockOutAvg
                ' -10 give 84.
                row("NetStockAmtAvg") = rowAverage("NetStockAmtAvg") + row("StockIn") + row("WIPQty") + row("StockOutAvg")
                row("NetTotalQtyAvg") = row("NetStockAmtAvg") + row("NetWIPQty")

                ' Marks the product as started, so later daily rows are copied from rowAverage
                ' instead of from a transaction.
                lProductIDProcessed = lProductID

                'now we assign the previous avg to the new cumulative
                Call CopyRowDetails(typConnection, row.Row, rowAverage)
            Next


            Return DtvDetails
        Catch typError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typError, VB.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Copies values by column position using the source table's column count, so both rows must
    ''' share the same column layout; every caller here passes rows of the result table or
    ''' rowAverage built from it.
    ''' </summary>
    Private Sub CopyRowDetails(ByVal typConnection As clsConnectionVars, ByVal rowSource As DataRow, ByVal rowDest As DataRow)
        Dim iCount As Integer
        Try
            'copy column
            For iCount = 0 To rowSource.Table.Columns.Count - 1
                rowDest(iCount) = rowSource(iCount)
            Next
        Catch typError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typError, VB.MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>This function gets the full range of forecast dates and sets the list of dates for the Avg calculation.
    ''' </summary>
    ''' <param name="typConnection">The connection variable that contains the object variables and connection to the database.</param>
    ''' <param name="dteUpToDate">get the range of dates from the nowadays to dteUpToDate.</param>
    ''' <param name="lWarehouseID">warehouse id</param>
    ''' <remarks></remarks>
    Private Sub GetDatesForSalesAVG(ByVal typConnection As clsConnectionVars, ByVal dteUpToDate As Date, ByVal lWarehouseID As Long)
        Try
            Dim dteDateTo As Date = dteUpToDate
            Dim dteDateFrom As Date = Date.Today
            Dim decNoDaysForAvg As Decimal = 0
            Dim oMFGJob As New clsMFGJob(typConnection)

            ' Rebuilt on every call with days from today through dteUpToDate inclusive, keeping
            ' only those clsMFGJob.fncIsOperatingDay accepts for the warehouse; with dteUpToDate
            ' before today the list stays empty.
            _lstWorkDatesForSALESAvg.Clear()
            dteDateFrom = Date.Today.AddDays(-1)
            Do While dteDateFrom < dteDateTo
                dteDateFrom = dteDateFrom.AddDays(1)
                If oMFGJob.fncIsOperatingDay(lWarehouseID, 0, dteDateFrom, 0) Then
                    decNoDaysForAvg = decNoDaysForAvg + 1
                    If Not _lstWorkDatesForSALESAvg.Contains(dteDateFrom) Then _lstWorkDatesForSALESAvg.Add(dteDateFrom)
                End If
            Loop
        Catch typError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typError, VB.MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>This function gets the full range of forecast dates and sets the list of dates for the MFG Avg calculation.
    ''' </summary>
    ''' <param name="typConnection">The connection variable that contains the object variables and connection to the database.</param>
    ''' <param name="dteUpToDate">get the range of dates from the date defined on the PARAM table (or the later if smaller) to dteUpToDate.</param>
    ''' <param name="lWarehouseID">warehouse id</param>
    ''' <remarks></remarks>
    Private Function GetDteMFGStartForecast(ByVal typConnection As clsConnectionVars, ByVal dteUpToDate As Date, ByVal lWarehouseID As Long) As Date
        ' Reads the MIN_JOB_RELEASE_DATE of the FORECASTING_MFG parameter and returns it only when
        ' it lies from today up to before dteUpToDate; otherwise returns dteUpToDate, which keeps
        ' MFG averages off since no daily row is dated after the horizon. The MFG day list is
        ' rebuilt only when the date is accepted. After an exception it returns Nothing, the
        ' minimum Date, which would place every day after the MFG start.
        Try
            Dim sSQL As String = ""
            Dim dtsMFGJobValue As DataSet
            Dim dteUpToDateMFG As Date = dteUpToDate
            Dim dteDateFrom As Date = dteUpToDate
            Dim decNoDaysForAvg As Decimal = 0
            Dim dteWork As Date = Date.Today

            _lstWorkDatesForMFGAvg.Clear()
            _dteMFGStartForecast = dteUpToDate

            sSQL = "SELECT * FROM PARAM "
            sSQL &= " WHERE PARAM.PARAM = 'FORECASTING_MFG' AND PARAM.CODE = 'MIN_JOB_RELEASE_DATE' "

            dtsMFGJobValue = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsMFGJobValue) = DBConnector.TrueFalseErrorType.False Then
                ' DateField1 of the first matching parameter row holds the release date.
                dteUpToDateMFG = CDate(dtsMFGJobValue.Tables(0).Rows(0)("DateField1"))
            Else
                Return dteUpToDate
            End If
            'In some cases, some dates could be in the past in the PARAM tables.
            If dteUpToDateMFG < Date.Today Then
                Return dteUpToDate
            End If
            'If the date is HIGHER than the current date in the Forecast  dateTimePicker  then we want this date to be the min date to calculate the AVG
            If dteUpToDateMFG >= dteUpToDate Then
                Return dteUpToDate
            End If

            _dteMFGStartForecast = dteUpToDateMFG
            Dim oMFGJob As New clsMFGJob(typConnection)

            dteWork = _dteMFGStartForecast
            ' Operating days strictly after the MFG start date up to dteUpToDate.
            Do While dteWork < dteDateFrom
                dteWork = dteWork.AddDays(1)
                If oMFGJob.fncIsOperatingDay(lWarehouseID, 0, dteWork, 0) Then
                    decNoDaysForAvg = decNoDaysForAvg + 1
                    If Not _lstWorkDatesForMFGAvg.Contains(dteWork) Then _lstWorkDatesForMFGAvg.Add(dteWork)
                End If
            Loop

            Return _dteMFGStartForecast
        Catch typError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typError, VB.MsgBoxStyle.Critical)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the shared _sReportingGrades by joining NumField1 of each GRADES_FOR_REPORTING row
    ''' with commas, so grades 3 and 8 give "3,8". No rows or a query error give an empty string; an
    ''' exception before the join leaves the previous value in place. Being shared, every instance
    ''' sees the latest load.
    ''' </summary>
    Private Shared Sub InitialiseReportingGrades(ByVal typConnection As clsConnectionVars)
        Try
            Dim dtsGrades As DataSet
            Dim i As Integer
            Dim lstGrades As New List(Of Long)


            dtsGrades = typConnection.prmParameters.GetParamDataset("GRADES_FOR_REPORTING", True, False)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsGrades)

                Case DBConnector.TrueFalseErrorType.False
                    For Each rowGrades As DataRow In dtsGrades.Tables(0).Rows
                        lstGrades.Add(rowGrades("NumField1"))
                    Next
            End Select

            _sReportingGrades = String.Join(",", lstGrades.Select(Function(lGradeID) lGradeID.ToString).ToArray())

        Catch typExcept As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typExcept, VB.MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes purchase order lines of one purchase status for all listed products inside a single
    ''' transaction. The product set must have at least one row; GetForecastData checks this before
    ''' calling. Returns True when no line matches, and otherwise True only when every delete and
    ''' the commit succeed; any failure or abort rolls back and is reported.
    ''' </summary>
    Private Function DeleteForecasts(ByVal dtsProducts As DataSet, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean
        Try
            Dim sSQL As String = ""
            Dim rowPurchOrder As DataRow
            Dim dtsPurchOrder As DataSet
            Dim rowProductList As DataRow
            Dim lProductID As Long

            Dim typPurchOrderLine As New cls_PurchaseOrderLine


            'get all locked orders
            sSQL = " SELECT PurchaseOrderLine.ID, PurchaseOrderLine.PurchaseOrderID, PurchaseOrder.StatusID "
            sSQL &= " FROM PurchaseOrder "
            sSQL &= " INNER JOIN PurchaseOrderLine ON PurchaseOrderLine.PurchaseOrderID = PurchaseOrder.ID "
            sSQL &= " WHERE PurchaseOrder.StatusID = " & clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", 5, ManageParameters.ReturnTypes.NumField1, False)
            'get all products (sku's) that are queued for the forecasting. use them to identify the orders that need to be deleted.
            sSQL &= " AND PurchaseOrderLine.ProductID IN("
            ' The first product's ID is written without a leading comma; every row whose ID
            ' differs from it is preceded by one.
            lProductID = dtsProducts.Tables(0).Rows(0).Item("ProductID")
            For Each rowProductList In dtsProducts.Tables(0).Rows
                If rowProductList.Item("ProductID") <> lProductID Then
                    sSQL &= ", "
                End If
                sSQL &= rowProductList.Item("ProductID")
            Next
            sSQL &= ")"

            dtsPurchOrder = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPurchOrder)
                Case DBConnector.TrueFalseErrorType.True
                    Return True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, VB.MsgBoxStyle.Critical)
                    Return False
            End Select

            ' The transaction starts only after the lines to delete are known, so an empty match
            ' leaves no transaction open.
            bResult = typConnection.dbcConnector.BeginTransaction()

            If bResult Then
                For Each rowPurchOrder In dtsPurchOrder.Tables(0).Rows
                    ' An abort counts as failure, so the deletes already done are rolled back.
                    If _bAbortProcessing Then
                        bResult = False
                        Exit For
                    End If
                    typPurchOrderLine.ID = rowPurchOrder.Item("ID")
                    typPurchOrderLine.PurchaseOrderID = rowPurchOrder.Item("PurchaseOrderID")
                    typPurchOrderLine._UOMID = rowPurchOrder.Item("StatusID")
                    ' Each line goes through clsPurchaseOrderBulk.DeleteOrderLine; the first
                    ' failure stops the loop.
                    bResult = clsPurchaseOrderBulk.DeleteOrderLine(typPurchOrderLine, typConnection)
                    If Not bResult Then Exit For
                Next
            End If

            If bResult Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If
            ' The rollback also runs when BeginTransaction or CommitTransaction returned False.
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, VB.MsgBoxStyle.Critical)
            End If
        Catch typExcept As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typExcept, VB.MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Builds the dbo.GetProductForecast call with positional arguments: product, warehouse,
    ''' horizon, MFG horizon, language, the four Yes/No flags, the quoted grade list and the
    ''' run-reference flag, so this order must match the function's parameters. Being shared, it
    ''' loads the grades itself if no run has done so. After an exception it returns an EXEC
    ''' LogCriticalError statement instead of the SELECT.
    ''' </summary>
    Public Shared Function GetSQL_GetForecast(ByVal lProductID As Long, ByVal lWarehouseID As Long,
                                             ByVal dteUpToDate As Date, ByVal dteUpToDateMFG As Date, ByVal ynBelowMinOnly As DBConnector.YesNoType, ByVal ynShowWorstCase As DBConnector.YesNoType,
                                             ByVal ynIncludeForecast As DBConnector.YesNoType, ByVal ynShowNonZero As DBConnector.YesNoType, ByVal typConnection As clsConnectionVars, ByVal ynByRunReference As DBConnector.YesNoType) As String
        Dim sSQL As String = ""

        Try
            ' Loaded only when Nothing; an empty list from an earlier load is kept as it is.
            If _sReportingGrades Is Nothing Then
                Call InitialiseReportingGrades(typConnection)
            End If

            sSQL = "SELECT * FROM dbo.GetProductForecast(" & lProductID & ", " & lWarehouseID & "," & typConnection.dbcConnector.Date2SQL(dteUpToDate)
            sSQL &= ", " & typConnection.dbcConnector.Date2SQL(dteUpToDateMFG)
            sSQL &= ", " & sysInfo.CurrentLanguageID & "," & ynBelowMinOnly & "," & ynShowWorstCase & "," & ynIncludeForecast & "," & ynShowNonZero
            sSQL &= "," & typConnection.dbcConnector.Str2SQL(_sReportingGrades)
            sSQL &= "," & ynByRunReference
            sSQL &= ") "
        Catch typExcept As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typExcept, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the product IDs needed to make lProductID. Without the MFG module they come from
    ''' clsFMLStockRequired.GetProductRequiredStock; with it, from the processes of the active
    ''' default MFG_BOM whose TopLevel is 0. An empty list means no components or no default BOM
    ''' (message clsStockForecast_2 unless suppressed); Nothing means the BOM query failed; after an
    ''' exception the IDs gathered so far are returned.
    ''' </summary>
    Public Shared Function GetComponents(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bSupressErrors As Boolean = False) As List(Of Long)
        Dim lstResult As New List(Of Long)
        Dim sSQL As String

        Try
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.MFG, typConnection, False) = False Then
                'use FML structure (or shall we use production FML)
                Dim clsFML As New clsFMLStockRequired
                Dim dtvView As DataView


                dtvView = clsFML.GetProductRequiredStock(lWarehouseID, lProductID, typConnection, bSupressErrors)
                For i As Integer = 0 To dtvView.Count - 1
                    lstResult.Add(dtvView(i)("ProductID"))
                Next
            Else
                Dim tcMFGHeader As cls_MFG_BOM
                Dim lngBOMHeaderID As Long
                sSQL = ""

                sSQL = "SELECT TOP 1 ID FROM MFG_BOM WHERE ProductID = " & lProductID & " AND DefaultEntry = " & 1
                sSQL &= " AND Active = " & 1 'Ensure inactive BOMs are not returned
                Dim dtsHeader As DataSet
                dtsHeader = typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsHeader)
                    Case DBConnector.TrueFalseErrorType.False
                        lngBOMHeaderID = dtsHeader.Tables(0).Rows(0)("ID")

                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return Nothing

                    Case DBConnector.TrueFalseErrorType.True
                        If Not bSupressErrors Then typConnection.chlHandler.MLMsg_Handler("clsStockForecast_2", VB.MsgBoxStyle.Exclamation)
                        Exit Try
                End Select

                ' The full BOM is loaded by its ID to reach the Processes collection.
                tcMFGHeader = clsBOM.GetMFG_BOM("WHERE ID = " & lngBOMHeaderID, False, typConnection, False, " ", False)

                For iCount As Integer = 0 To tcMFGHeader.Processes.Count - 1
                    With tcMFGHeader.Processes(iCount)
                        If .TopLevel = 0 Then lstResult.Add(.ProductID)
                    End With
                Next iCount


            End If


        Catch typExcept As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typExcept, VB.MsgBoxStyle.Critical)
        End Try

        Return lstResult
    End Function

    ''' <summary>
    ''' Appends one result row per forecast row of one product, merging the product-list columns
    ''' with the forecast columns and adding the translated DocumentTypeDesc, supplier name and
    ''' code, supplier lead time and minimum order, ShortageDate and OriginalQty. Sales and purchase
    ''' forecast rows (types 9 and 10) dated before the first of the current month are not added.
    ''' The shared previous balances are reset first and updated after each added row.
    ''' </summary>
    Private Sub PopulateResults(ByVal dtvResult As DataView, ByVal rowProductRow As DataRow, ByVal dtsProductForecast As DataSet, ByVal lWarehouseID As Long, ByVal dteForecastFromDate As Date, ByVal typConnection As clsConnectionVars)
        Try
            Dim rowProductForecast As DataRow
            Dim i, j As Integer
            Dim bBelowForecastFromDate As Boolean = False
            ' With bStartOfMonth True this holds midnight on the first of the current month, the
            ' cutoff for the forecast rows dropped below.
            Dim dteLastDayEndOfMonth As Date = CalcStartOrEndOfMonth(Date.Today, True, typConnection).Date
            Dim dteOutofStock As Date
            Dim sSQL As String = ""

            _lProductIDNow = rowProductRow.Item("ProductID")
            _decPreviousNetStockQty = 0
            _decPreviousNetTotalQty = 0
            _decPreviousWorstCaseQty = 0
            _decPreviousActSOH = 0
            _decPreviousFcsSOH = 0

            For i = 0 To dtsProductForecast.Tables(0).Rows.Count - 1
                rowProductForecast = dtvResult.Table.NewRow
                ' Product columns are copied only when the result table has them, but every
                ' forecast column is written unchecked, so each column the function returns must
                ' exist in InitialiseDataView's table; forecast values overwrite product values of
                ' the same name.
                For j = 0 To rowProductRow.Table.Columns.Count - 1
                    Dim dcCol As DataColumn
                    dcCol = rowProductRow.Table.Columns(j)
                    If dtvResult.Table.Columns.Contains(dcCol.ColumnName) Then
                        rowProductForecast.Item(dcCol.ColumnName) = rowProductRow.Item(dcCol.ColumnName)
                    End If
                Next

                For j = 0 To dtsProductForecast.Tables(0).Columns.Count - 1
                    Dim dcCol As DataColumn
                    dcCol = dtsProductForecast.Tables(0).Columns(j)
                    rowProductForecast.Item(dcCol.ColumnName) = dtsProductForecast.Tables(0).Rows(i).Item(dcCol.ColumnName)
                Next


                ' Val on the text turns a missing or non-numeric type into 0, which matches no
                ' case and keeps the description the function supplied.
                Select Case Val(dtsProductForecast.Tables(0).Rows(i).Item("DocumentType").ToString)

                Case 7
                    rowProductForecast.Item("DocumentTypeDesc") = _sInitial
                Case 1
                    rowProductForecast.Item("DocumentTypeDesc") = _sSalesOrder
                Case 9
                    rowProductForecast.Item("DocumentTypeDesc") = _sSalesForecast
                Case 2
                    rowProductForecast.Item("DocumentTypeDesc") = _sPurchaseOrder
                Case 10
                    rowProductForecast.Item("DocumentTypeDesc") = _sPurchaseForecast
                Case 3
                    rowProductForecast.Item("DocumentTypeDesc") = _sMFGJobIssue
                Case 4
                    rowProductForecast.Item("DocumentTypeDesc") = _sMFGJobComp
                Case 5
                    rowProductForecast.Item("DocumentTypeDesc") = _sBatchIssue
                Case 11
                    rowProductForecast.Item("DocumentTypeDesc") = _sBatchForecastIssue
                Case 6
                    rowProductForecast.Item("DocumentTypeDesc") = _sBatchComp
                Case 12
                    rowProductForecast.Item("DocumentTypeDesc") = _sBatchForecastComp
                Case 8
                    rowProductForecast.Item("DocumentTypeDesc") = _sClosing
                End Select


                bBelowForecastFromDate = False
                Dim dteLastETADate As Date
                ' Example: a type 9 row dated the 3rd of this month is kept, while one dated the
                ' last day of the previous month is dropped and never added.
                If (CDbl(dtsProductForecast.Tables(0).Rows(i).Item("DocumentType").ToString) = 9 _
                    Or CDbl(dtsProductForecast.Tables(0).Rows(i).Item("DocumentType").ToString) = 10) _
                    AndAlso IsDate(rowProductForecast("ETADate")) _
                    AndAlso rowProductForecast("ETADate") < dteLastDayEndOfMonth.Date Then

                    bBelowForecastFromDate = True
                Else
                    ' Supplier details are filled only for a positive SupplierID; the cached
                    ' creditor and supplier-product records are reloaded only when the IDs change,
                    ' saving lookups across a product's rows.
                    If Not IsDBNull(rowProductForecast("SupplierID")) AndAlso rowProductForecast("SupplierID") > 0 Then
                        If _typSupplier.ID <> rowProductForecast("SupplierID") Then _typSupplier = clsCreditor.GetCreditor(rowProductForecast("SupplierID"), typConnection)
                        rowProductForecast("SupplierName") = _typSupplier.Name
                        rowProductForecast("SupplierCode") = _typSupplier.Code

                        If _typSupplierProduct.SupplierID <> rowProductForecast("SupplierID") _
                                        Or _typSupplierProduct.ProductID <> rowProductForecast("ProductID") Then
                            sSQL = "WHERE ProductID = " & rowProductForecast("ProductID")
                            sSQL = sSQL & " AND SupplierID =  " & rowProductForecast("SupplierID")
                            _typSupplierProduct = clsSupplierProduct.GetWMS_SupplierProduct(sSQL, typConnection, False)
                        End If

                        ' Supplier-specific values replace the warehouse defaults only when they
                        ' are positive.
                        If _typSupplierProduct.LeadTime > 0 Then
                            rowProductForecast("LeadTimeDft") = _typSupplierProduct.LeadTime
                        End If
                        If _typSupplierProduct.MinOrderQty > 0 Then
                            rowProductForecast("MinOrdQtyDft") = _typSupplierProduct.MinOrderQty
                        End If
                    End If

                    ' Computed from the product's whole forecast set, so every row of the product
                    ' carries the same ShortageDate; the 1901-01-01 result means none was found
                    ' and leaves the column null.
                    dteOutofStock = GetOutOfStockDate(dtsProductForecast, _lProductIDNow, typConnection)
                    If dteOutofStock > CDate("1901/01/01") Then rowProductForecast("ShortageDate") = dteOutofStock

                    ' OriginalQty keeps the movement before MonthlySalesActualVsForecast may zero
                    ' StockIn or StockOut; outgoing quantities are negative in the balance sums,
                    ' so an outflow of 20 gives -20.
                    rowProductForecast("OriginalQty") = Val(rowProductForecast("StockIn")) + Val(rowProductForecast("StockOut"))

                    If bBelowForecastFromDate Then
                        rowProductForecast("StockIn") = 0
                        rowProductForecast("StockOut") = 0
                    End If
                    ' With FlagField1 = 1 and forecasts included, balances are recomputed from the
                    ' previous row with actual and forecast columns split; otherwise all four In
                    ' and Out columns mirror StockIn and StockOut and both SOH columns take the
                    ' function's NetStockAmt.
                    If _typParamForecastingMethod.FlagField1 = 1 And _bShowForecastOrders = True Then
                        MonthlySalesActualVsForecast(rowProductForecast, _lProductIDNow, lWarehouseID, dteForecastFromDate, typConnection)
                    Else
                        rowProductForecast("FcsIn") = rowProductForecast("StockIn")
                        rowProductForecast("FcsOut") = rowProductForecast("StockOut")
                        rowProductForecast("ActIn") = rowProductForecast("StockIn")
                        rowProductForecast("ActOut") = rowProductForecast("StockOut")
                        rowProductForecast("ActSOH") = rowProductForecast("NetStockAmt")
                        rowProductForecast("FcsSOH") = rowProductForecast("NetStockAmt")
                    End If

                    dtvResult.Table.Rows.Add(rowProductForecast)

                    ' Saved after the row is added so the next row's recomputation continues from
                    ' it.
                    _decPreviousNetStockQty = rowProductForecast.Item("NetStockAmt")
                    _decPreviousNetTotalQty = rowProductForecast.Item("NetTotalQty")
                    _decPreviousWorstCaseQty = rowProductForecast.Item("WorstCaseStock")
                    _decPreviousActSOH = rowProductForecast.Item("ActSOH")
                    _decPreviousFcsSOH = rowProductForecast.Item("FcsSOH")
                End If


            Next

        Catch typExcept As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typExcept, VB.MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the earliest ETADate among rows whose NetStockAmt is below the rows' own
    ''' MinStockLevel column (below-minimum mode) or below zero, or 1901-01-01 when none qualifies
    ''' or after an error. Example, below-zero mode: balances 5, -3 and -8 on the 1st, 4th and 6th
    ''' return the 4th.
    ''' </summary>
    Private Function GetOutOfStockDate(ByVal dtsProductForecast As DataSet, ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As Date
        Dim dteMinDate As Date = CDate("1901/01/01")
        Dim strSelect As String
        Dim dtvProductForecast As DataView
        Dim rowView As DataRowView
        Try
            strSelect = ""
            If _bBelowMinOnly Then
                strSelect = strSelect & "NetStockAmt < MinStockLevel "
            Else
                strSelect = strSelect & "NetStockAmt < 0 "
            End If
            strSelect = strSelect & " AND ETADate IS NOT NULL "
            dtvProductForecast = New DataView(dtsProductForecast.Tables(0))
            dtvProductForecast.RowFilter = strSelect
            ' With an ascending sort, the first row is the earliest date below the limit.
            dtvProductForecast.Sort = "ETADate ASC"

            If dtvProductForecast.Count = 0 Then Return dteMinDate
            For Each rowView In dtvProductForecast
                dteMinDate = rowView("ETADate")
                Return dteMinDate
            Next


        Catch typExcept As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typExcept, VB.MsgBoxStyle.Critical)
        End Try
        Return dteMinDate
    End Function
    ''' <summary>
    ''' Function to set datetime to either midnight start of month or end of month
    ''' </summary>
    ''' <param name="dteDate"></param>
    ''' <param name="bStartOfMonth"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CalcStartOrEndOfMonth(ByVal dteDate As Date, ByVal bStartOfMonth As Boolean, ByVal typConnection As clsConnectionVars) As Date
        Try
            Dim daysInMonth As Integer

            ' Truncate to midnight on the 1st; for the end, step one month forward and one day
            ' back, then set 23:59:59. Example: the 14th of a 30-day month gives the 1st at
            ' 00:00:00, or the 30th at 23:59:59.
            dteDate = New Date(dteDate.Year, dteDate.Month, 1, 0, 0, 0)
            If bStartOfMonth = False Then
                dteDate = dteDate.AddMonths(1)
                dteDate = dteDate.AddDays(-1)
                dteDate = New Date(dteDate.Year, dteDate.Month, dteDate.Day, 23, 59, 59)
            End If

        Catch typExcept As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typExcept, VB.MsgBoxStyle.Critical)
        End Try
        Return dteDate
    End Function


    ''' <summary>
    ''' Splits one result row into actual (ActIn, ActOut, ActSOH) and forecast (FcsIn, FcsOut,
    ''' FcsSOH) columns, and rebuilds NetStockAmt, NetTotalQty and WorstCaseStock from the shared
    ''' previous balances. A sales or purchase line in the forecast period is compared with that
    ''' month's forecast and actual totals, and the losing side is zeroed with its Reference tagged.
    ''' Rows dated before dteForecastFrom are not compared and take NetStockAmt for both SOH
    ''' columns.
    ''' </summary>
    Private Function MonthlySalesActualVsForecast(ByVal rowProductForecast As DataRow, ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal dteForecastFrom As Date, ByVal typConnection As clsConnectionVars)
        Dim sSQL As String = ""
        Dim dteQry As Date
        Dim dteEndOfMonth As Date
        Dim bOverrideSales As Boolean = False
        Dim decForecastSales As Decimal = 0
        Dim decActualSales As Decimal = 0
        Dim dtsSales As New DataSet
        Dim sTranslation As String = ""
        Dim lCustomerID As Long = 0
        Dim bForecast As Boolean = True
        Dim dtePreviousStart As Date
        Dim dteLastDayEndOfMonth As Date

        Try
            dteLastDayEndOfMonth = CalcStartOrEndOfMonth(Date.Today, True, typConnection).Date

            ' Nulls become 0 so the Val sums at the end work on every row.
            If IsDBNull(rowProductForecast("ActIn")) Then rowProductForecast("ActIn") = 0
            If IsDBNull(rowProductForecast("ActOut")) Then rowProductForecast("ActOut") = 0
            If IsDBNull(rowProductForecast("FcsIn")) Then rowProductForecast("FcsIn") = 0
            If IsDBNull(rowProductForecast("FcsOut")) Then rowProductForecast("FcsOut") = 0

            ' A row without an ETA date stays in the forecast period; an unreadable date is
            ' ignored by the inner Try and leaves dteQry at its minimum value.
            Try
                If Not IsDBNull(rowProductForecast("ETADate")) Then
                    dteQry = rowProductForecast("ETADate")
                    If dteQry < dteForecastFrom Then
                        bForecast = False
                    End If
                End If
            Catch ex As Exception

            End Try

            ' Forecast lines never count as actual and feed the forecast columns only from
            ' dteForecastFrom on; order lines feed only the actual columns; every other type feeds
            ' both.
            If rowProductForecast("DocumentTypeDesc") = _sSalesForecast Or rowProductForecast("DocumentTypeDesc") = _sPurchaseForecast Then
                rowProductForecast("ActIn") = 0
                rowProductForecast("ActOut") = 0
                If dteQry >= dteForecastFrom Then
                    rowProductForecast("FcsIn") = rowProductForecast("StockIn")
                    rowProductForecast("FcsOut") = rowProductForecast("StockOut")
                    bForecast = True
                End If
            ElseIf rowProductForecast("DocumentTypeDesc") = _sSalesOrder Or rowProductForecast("DocumentTypeDesc") = _sPurchaseOrder Then
                rowProductForecast("ActIn") = rowProductForecast("StockIn")
                rowProductForecast("ActOut") = rowProductForecast("StockOut")
                rowProductForecast("FcsIn") = 0
                rowProductForecast("FcsOut") = 0
            Else
                rowProductForecast("FcsIn") = rowProductForecast("StockIn")
                rowProductForecast("FcsOut") = rowProductForecast("StockOut")
                rowProductForecast("ActIn") = rowProductForecast("StockIn")
                rowProductForecast("ActOut") = rowProductForecast("StockOut")
            End If

            ' Initial stock keeps the function's opening balance in all columns, and none of the
            ' recalculation below runs for it.
            If rowProductForecast("DocumentTypeDesc") = _sInitial Then
                rowProductForecast("ActSOH") = rowProductForecast("NetStockAmt")
                rowProductForecast("FcsSOH") = rowProductForecast("NetStockAmt")
                Exit Try
            End If

            If rowProductForecast("DocumentTypeDesc") = _sSalesOrder Or rowProductForecast("DocumentTypeDesc") = _sSalesForecast Then
                '*****Checking if actual sales is greater than forecast
                If bForecast = True Then
                    ' Totals are taken for the calendar month of the ETA date and this row's
                    ' customer; CustomerID 0 makes GetSales_Qty total all customers. The forecast
                    ' total is counted only for months ending today or later, so past months
                    ' compare as forecast 0.
                    lCustomerID = rowProductForecast("CustomerID")
                    dteQry = rowProductForecast("ETADate")
                    dteQry = CalcStartOrEndOfMonth(dteQry, True, typConnection).Date
                    dteEndOfMonth = CalcStartOrEndOfMonth(dteQry, False, typConnection)
                    decForecastSales = 0
                    If dteEndOfMonth >= Date.Today Then
                        decForecastSales = GetSales_Qty(lProductID, lWarehouseID, lCustomerID, True, dteQry, dteEndOfMonth, typConnection)
                    End If
                    decActualSales = GetSales_Qty(lProductID, lWarehouseID, lCustomerID, False, dteQry, dteEndOfMonth, typConnection)
                End If

                ' Example: forecast 100 and actual 60 in a month zero sales order lines and tag
                ' them (Use Forecast); forecast 60 and actual 100, or equal totals, zero forecast
                ' lines and tag them (Use Actual). A forecast line outside the forecast period has
                ' both totals 0 and so is always zeroed.
                If decForecastSales > decActualSales And rowProductForecast("DocumentTypeDesc") = _sSalesOrder And bForecast = True Then
                    bOverrideSales = True
                    sTranslation = "(Use Forecast)"
                End If
                If decForecastSales <= decActualSales And rowProductForecast("DocumentTypeDesc") = _sSalesForecast Then
                    bOverrideSales = True
                    sTranslation = "(Use Actual)"
                End If

                '***** End check actual vs forecast
            End If


            ' Purchase months come from OrderDate rather than ETADate, and the totals are split by
            ' status NumField1: 5 for the forecast sum, 1 or 4 for the actual sum. There is no
            ' month-ending-today condition here, unlike the sales branch.
            If rowProductForecast("DocumentTypeDesc") = _sPurchaseOrder Or rowProductForecast("DocumentTypeDesc") = _sPurchaseForecast Then
                '***** Checking if actual PO is greater than forecast
                If bForecast = True Then
                    dteQry = rowProductForecast("OrderDate")
                    dteQry = New Date(dteQry.Year, dteQry.Month, 1)
                    dteEndOfMonth = dteQry.AddMonths(1)
                    dteEndOfMonth = dteEndOfMonth.AddDays(-1)
                    dteEndOfMonth = clsCommonFunctions.DateEndofDay(dteEndOfMonth, typConnection)
                    sSQL = " SELECT SUM(POL.SOHQTYOrdered) as Qty From PurchaseOrderLine POL "
                    sSQL = sSQL & " JOIN PurchaseOrder POH on POH.ID = POL.PurchaseOrderID "
                    sSQL = sSQL & " LEFT JOIN Param as P_OpStatus ON P_OpStatus.ID = POH.StatusID "
                    sSQL = sSQL & " WHERE POL.ProductID = " & lProductID

                    sSQL = sSQL & " AND POH.WarehouseID = " & lWarehouseID
                    sSQL = sSQL & " AND P_OpStatus.NumField1 = 5 "
                    ' A line belongs to the month by ETADate, or by OriginalDate when ETADate is
                    ' null.
                    sSQL = sSQL & " AND (( POL.ETADate IS NULL AND (POL.OriginalDate >= " & typConnection.dbcConnector.Date2SQL(dteQry) & " and POL.OriginalDate <= " & typConnection.dbcConnector.Date2SQL(dteEndOfMonth) & ")) "
                    sSQL = sSQL & " OR (POL.ETADate >= " & typConnection.dbcConnector.Date2SQL(dteQry) & " and POL.ETADate <= " & typConnection.dbcConnector.Date2SQL(dteEndOfMonth) & ") ) "

                    dtsSales = typConnection.dbcConnector.GetDataSet(sSQL)
                    ' A null SUM, meaning no matching lines, leaves the total at 0.
                    If typConnection.dbcConnector.DatasetIsEmpty(dtsSales) = DBConnector.TrueFalseErrorType.False Then
                        If Not IsDBNull(dtsSales.Tables(0).Rows(0).Item("Qty")) Then
                            decForecastSales = Val(dtsSales.Tables(0).Rows(0).Item("Qty"))
                        End If
                    End If
                    sSQL = " SELECT SUM(POL.SOHQTYOrdered) as Qty From PurchaseOrderLine POL "
                    sSQL = sSQL & " JOIN PurchaseOrder POH on POH.ID = POL.PurchaseOrderID "
                    sSQL = sSQL & " LEFT JOIN Param as P_OpStatus ON P_OpStatus.ID = POH.StatusID "
                    sSQL = sSQL & " WHERE POL.ProductID = " & lProductID

                    sSQL = sSQL & " AND POH.WarehouseID = " & lWarehouseID
                    sSQL = sSQL & " AND P_OpStatus.NumField1 in (1, 4) "
                    sSQL = sSQL & " AND (( POL.ETADate IS NULL AND (POL.OriginalDate >= " & typConnection.dbcConnector.Date2SQL(dteQry) & " and POL.OriginalDate <= " & typConnection.dbcConnector.Date2SQL(dteEndOfMonth) & ")) "
                    sSQL = sSQL & " OR (POL.ETADate >= " & typConnection.dbcConnector.Date2SQL(dteQry) & " and POL.ETADate <= " & typConnection.dbcConnector.Date2SQL(dteEndOfMonth) & ") ) "

                    dtsSales = typConnection.dbcConnector.GetDataSet(sSQL)
                    If typConnection.dbcConnector.DatasetIsEmpty(dtsSales) = DBConnector.TrueFalseErrorType.False Then
                        If Not IsDBNull(dtsSales.Tables(0).Rows(0).Item("Qty")) Then
                            decActualSales = Val(dtsSales.Tables(0).Rows(0).Item("Qty"))
                        End If
                    End If
                End If

                If decForecastSales > decActualSales And rowProductForecast("DocumentTypeDesc") = _sPurchaseOrder And bForecast = True Then
                    bOverrideSales = True
                    sTranslation = "(Use Forecast)"
                End If
                If decForecastSales <= decActualSales And rowProductForecast("DocumentTypeDesc") = _sPurchaseForecast Then
                    bOverrideSales = True
                    sTranslation = "(Use Actual)"
                End If
                '***** End checking if actual PO is greater than forecast
            End If
            ' The tag is appended to Reference and the movement zeroed, so the balances below
            ' leave out this quantity while OriginalQty still shows it.
            If bOverrideSales = True Then
                rowProductForecast("Reference") &= sTranslation
                rowProductForecast("StockIn") = 0
                rowProductForecast("StockOut") = 0
            End If
            ' Balances are rebuilt from the previous added row instead of taken from the function,
            ' so a zeroed movement drops out of every later balance. Example: previous 50 with
            ' StockIn 0, WIPQty 0 and StockOut -20 gives 30.
            rowProductForecast("NetStockAmt") = Convert.ToDouble(_decPreviousNetStockQty) + Val(rowProductForecast("StockIn")) + Val(rowProductForecast("WIPQty")) + Val(rowProductForecast("StockOut"))
            rowProductForecast("NetTotalQty") = Convert.ToDouble(_decPreviousNetTotalQty) + Val(rowProductForecast("StockIn")) + Val(rowProductForecast("WIPQty")) + Val(rowProductForecast("StockOut"))
            rowProductForecast("WorstCaseStock") = Convert.ToDouble(_decPreviousWorstCaseQty) + Val(rowProductForecast("StockIn")) + Val(rowProductForecast("WIPQty")) + Val(rowProductForecast("StockOut"))

            ' Outside the forecast period both SOH columns equal NetStockAmt; inside, each builds
            ' on its own previous value with only its own In and Out. Example: previous ActSOH and
            ' FcsSOH 40, ActOut -10 and FcsOut 0 give ActSOH 30 and FcsSOH 40.
            If Not bForecast Then
                rowProductForecast("ActSOH") = rowProductForecast("NetStockAmt")
                rowProductForecast("FcsSOH") = rowProductForecast("NetStockAmt")
            Else
                rowProductForecast("ActSOH") = Convert.ToDouble(_decPreviousActSOH) + Val(rowProductForecast("ActIn")) + Val(rowProductForecast("WIPQty")) + Val(rowProductForecast("ActOut"))
                rowProductForecast("FcsSOH") = Convert.ToDouble(_decPreviousFcsSOH) + Val(rowProductForecast("FcsIn")) + Val(rowProductForecast("WIPQty")) + Val(rowProductForecast("FcsOut"))
            End If
        Catch typExcept As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typExcept, VB.MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sums SOHQTYOrdered of sales order lines for a product and warehouse in a date range, for one
    ''' customer when lCustomerID is positive. bIsForecast selects orders whose operational status
    ''' NumField1 is 9, or all others; a missing status counts as 0 and so as actual. Returns 0 when
    ''' nothing matches or after an error.
    ''' </summary>
    Public Shared Function GetSales_Qty(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal lCustomerID As Long, ByVal bIsForecast As Boolean, ByVal dteDateFrom As Date, ByVal dteDateTo As Date, ByVal typConnection As clsConnectionVars) As Decimal
        Dim sSQL As String = ""
        Dim dtsPurchase As DataSet
        Dim decSales As Decimal = 0

        Try
            sSQL = " SELECT SUM(SOL.SOHQTYOrdered) as Qty From SalesOrderLine SOL "
            sSQL = sSQL & " JOIN SalesOrder SOH on SOH.ID = SOL.SalesOrderID "
            sSQL = sSQL & " LEFT JOIN Param as P_OpStatus ON P_OpStatus.ID  = SOH.OperationalStatusID "
            sSQL = sSQL & " WHERE SOL.ProductID = " & lProductID

            ' The warehouse is taken from the order line, while the purchase queries above use the
            ' order header.
            sSQL = sSQL & " AND SOL.WarehouseID = " & lWarehouseID
            If lCustomerID > 0 Then
                sSQL = sSQL & " AND SOH.CustomerID = " & lCustomerID
            End If

            If bIsForecast Then
                sSQL = sSQL & " AND isnull(P_OpStatus.NumField1, 0) = 9 "
            Else
                sSQL = sSQL & " AND isnull(P_OpStatus.NumField1, 0) <> 9 "
            End If

            ' An order is in range by DespatchDate, or by DeliveryDate while it has not been
            ' despatched.
            sSQL = sSQL & " AND (( SOH.DespatchDate IS NULL AND (SOH.DeliveryDate >= " & typConnection.dbcConnector.Date2SQL(dteDateFrom) & " and SOH.DeliveryDate <= " & typConnection.dbcConnector.Date2SQL(dteDateTo) & ")) "
            sSQL = sSQL & " OR (SOH.DespatchDate >= " & typConnection.dbcConnector.Date2SQL(dteDateFrom) & " and SOH.DespatchDate <= " & typConnection.dbcConnector.Date2SQL(dteDateTo) & ") ) "

            dtsPurchase = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsPurchase) = DBConnector.TrueFalseErrorType.False Then
                If Not IsDBNull(dtsPurchase.Tables(0).Rows(0).Item("Qty")) Then
                    decSales = Val(dtsPurchase.Tables(0).Rows(0).Item("Qty"))
                End If
            End If
        Catch typExcept As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typExcept, VB.MsgBoxStyle.Critical)
        End Try

        Return decSales
    End Function

    ''' <summary>
    ''' Totals sales quantity for a product over a date range, using per customer either the
    ''' forecast lines or the actual lines, whichever GetSales_Qty reports larger. Every line is
    ''' fetched once and GetSales_Qty is called twice per line with that line's customer; an order
    ''' with CustomerID 0 is therefore compared against totals for all customers. Returns the
    ''' Decimal total, or 0 after an error.
    ''' </summary>
    Public Shared Function GetTotalActualOrForecast_Qty(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal dteDateFrom As Date, ByVal dteDateTo As Date, ByVal typConnection As clsConnectionVars)
        Dim sSQL As String = ""

        Dim decSales As Decimal = 0
        Dim decForecast As Decimal = 0
        Dim decActual As Decimal = 0

        Dim dtsSales As New DataSet
        Dim lCustomerID As Long = 0
        Dim dtSale As DataTable

        Try
            ' Pushed to the end of the day so lines dated on the last day count, both here and in
            ' the GetSales_Qty calls.
            dteDateTo = clsCommonFunctions.DateEndofDay(dteDateTo, typConnection)
            sSQL = " SELECT SOL.SOHQTYOrdered as SOHQtyOrdered "
            sSQL = sSQL & ", SOH.CustomerID "
            ' IsForecast is 1 only when status NumField1 is 9; a missing status gives 0.
            sSQL = sSQL & ", CASE WHEN P_OpStatus.NumField1 = 9 THEN  1 ELSE 0 END AS IsForecast "
            sSQL = sSQL & " From SalesOrderLine SOL "
            sSQL = sSQL & " JOIN SalesOrder SOH on SOH.ID = SOL.SalesOrderID "
            sSQL = sSQL & " LEFT JOIN Param as P_OpStatus ON P_OpStatus.ID  = SOH.OperationalStatusID "

            sSQL = sSQL & " WHERE SOL.ProductID = " & lProductID

            sSQL = sSQL & " AND SOL.WarehouseID = " & lWarehouseID

            sSQL = sSQL & " AND (( SOH.DespatchDate IS NULL AND (SOH.DeliveryDate >= " & typConnection.dbcConnector.Date2SQL(dteDateFrom) & " and SOH.DeliveryDate <= " & typConnection.dbcConnector.Date2SQL(dteDateTo) & ")) "
            sSQL = sSQL & " OR (SOH.DespatchDate >= " & typConnection.dbcConnector.Date2SQL(dteDateFrom) & " and SOH.DespatchDate <= " & typConnection.dbcConnector.Date2SQL(dteDateTo) & ") ) "

            dtSale = typConnection.dbcConnector.GetDataTable(sSQL)

            For Each rowSale As DataRow In dtSale.Rows
                lCustomerID = rowSale("CustomerID")
                decForecast = GetSales_Qty(lProductID, lWarehouseID, lCustomerID, True, dteDateFrom, dteDateTo, typConnection)
                decActual = GetSales_Qty(lProductID, lWarehouseID, lCustomerID, False, dteDateFrom, dteDateTo, typConnection)

                ' Worked example for one customer: forecast 100 and actual 60 count only forecast
                ' lines, giving 100. Forecast 60 and actual 100 count only actual lines, giving
                ' 100. When the two are equal, only actual lines are counted.
                If Not (decForecast > decActual And rowSale("IsForecast") = 0) _
                 And Not (decForecast <= decActual And rowSale("IsForecast") = 1) Then
                    decSales += rowSale("SOHQtyOrdered")
                End If
            Next

        Catch typExcept As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typExcept, VB.MsgBoxStyle.Critical)
        End Try

        Return decSales

    End Function

    ''' <summary>
    ''' Builds the empty result table that every caller fills. PopulateResults writes forecast
    ''' columns by name without checking, so each column dbo.GetProductForecast returns must be
    ''' listed here, while product-list columns are copied only when they appear here. Returns
    ''' Nothing after an error, which makes GetForecastData return Nothing.
    ''' </summary>
    Private Function InitialiseDataView(ByVal typConnection As clsConnectionVars) As DataView
        Try
            Dim dtbResult As New DataTable("Table")
            With dtbResult
                .Columns.Add(New DataColumn("ID", GetType(Long)))
                .Columns.Add(New DataColumn("DocumentID", GetType(Long)))
                .Columns.Add(New DataColumn("DocumentType", GetType(Integer)))
                .Columns.Add(New DataColumn("DocumentTypeDesc", GetType(String)))
                .Columns.Add(New DataColumn("OrderNo", GetType(String)))
                .Columns.Add(New DataColumn("OrderDate", GetType(Date)))
                .Columns.Add(New DataColumn("ETADate", GetType(Date)))
                .Columns.Add(New DataColumn("CustomerID", GetType(Long)))
                .Columns.Add(New DataColumn("CustomerCode", GetType(String)))
                .Columns.Add(New DataColumn("CustomerDesc", GetType(String)))
                .Columns.Add(New DataColumn("Reference", GetType(String)))
                .Columns.Add(New DataColumn("StatusDesc", GetType(String)))
                .Columns.Add(New DataColumn("StockIn", GetType(Decimal)))
                .Columns.Add(New DataColumn("StockOut", GetType(Decimal)))
                .Columns.Add(New DataColumn("StockOutAvg", GetType(Decimal)))
                .Columns.Add(New DataColumn("WIPQty", GetType(Decimal)))
                .Columns.Add(New DataColumn("NetWIPQty", GetType(Decimal)))
                .Columns.Add(New DataColumn("NetStockAmt", GetType(Decimal)))
                .Columns.Add(New DataColumn("NetStockAmtAvg", GetType(Decimal)))
                .Columns.Add(New DataColumn("NetTotalQty", GetType(Decimal)))
                .Columns.Add(New DataColumn("NetTotalQtyAvg", GetType(Decimal)))
                .Columns.Add(New DataColumn("WorstCaseStock", GetType(Decimal)))
                .Columns.Add(New DataColumn("ProductID", GetType(Long)))
                .Columns.Add(New DataColumn("ProductCode", GetType(String)))
                .Columns.Add(New DataColumn("ProductDesc", GetType(String)))
                .Columns.Add(New DataColumn("MakeItem", GetType(Integer)))
                .Columns.Add(New DataColumn("LineType", GetType(Integer)))
                .Columns.Add(New DataColumn("MinStockLevel", GetType(Decimal)))
                .Columns.Add(New DataColumn("MaxStockLevel", GetType(Decimal)))
                .Columns.Add(New DataColumn("MinOrderQty", GetType(Decimal)))
                .Columns.Add(New DataColumn("OrderMultiple", GetType(Decimal)))
                .Columns.Add(New DataColumn("FcstAvgDailyUseMFG", GetType(Decimal)))
                .Columns.Add(New DataColumn("FcstAvgDailyUseSales", GetType(Decimal)))
                .Columns.Add(New DataColumn("ProjectedSOHQty", GetType(Decimal)))
                .Columns.Add(New DataColumn("IsNewForecast", GetType(Integer)))
                .Columns.Add(New DataColumn("SummaryID", GetType(Long)))
                .Columns.Add(New DataColumn("IsSummarised", GetType(Integer)))
                .Columns.Add(New DataColumn("IsPurchOrder", GetType(Integer)))
                .Columns.Add(New DataColumn("GradeSOHQty", GetType(Decimal)))
                .Columns.Add(New DataColumn("TopScheduledStartDate", GetType(Date)))
                .Columns.Add(New DataColumn("TopScheduledFinishDate", GetType(Date)))
                .Columns.Add(New DataColumn("ChassisNumber", GetType(String)))
                .Columns.Add(New DataColumn("RunReference", GetType(String)))
                .Columns.Add(New DataColumn("WorkCentreDesc", GetType(String)))
                .Columns.Add(New DataColumn("OffsetDays", GetType(Integer)))
                .Columns.Add(New DataColumn("OffsetFromDesc", GetType(String)))
                .Columns.Add(New DataColumn("RunScheduledStartDate", GetType(String)))
                .Columns.Add(New DataColumn("OriginalQty", GetType(Decimal)))
                .Columns.Add(New DataColumn("FcsIn", GetType(Decimal)))
                .Columns.Add(New DataColumn("FcsOut", GetType(Decimal)))
                .Columns.Add(New DataColumn("FcsSOH", GetType(Decimal)))
                .Columns.Add(New DataColumn("ActIn", GetType(Decimal)))
                .Columns.Add(New DataColumn("ActOut", GetType(Decimal)))
                .Columns.Add(New DataColumn("ActSOH", GetType(Decimal)))
                .Columns.Add(New DataColumn("LeadTime", GetType(Integer)))
                .Columns.Add(New DataColumn("SupplierID", GetType(Long)))
                .Columns.Add(New DataColumn("SupplierName", GetType(String)))
                .Columns.Add(New DataColumn("SupplierCode", GetType(String)))
                .Columns.Add(New DataColumn("ShortageDate", GetType(Date)))
                .Columns.Add(New DataColumn("MinOrdQtyDft", GetType(Decimal)))
                .Columns.Add(New DataColumn("LeadTimeDft", GetType(Integer)))
            End With

            ' IsSummarised defaults to 0 so rows that never set it still read 0 instead of null.
            dtbResult.Columns("IsSummarised").DefaultValue = 0

            Return New DataView(dtbResult)
        Catch typExcept As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typExcept, VB.MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

End Class
