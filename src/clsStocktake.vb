' Builds and runs the SQL that takes a warehouse stocktake through its life: generating stock
' lines from dbo.GetStocktakeStock, saving counts, changing status, posting differences as
' STOCKADJUST transactions, cancelling, and releasing held stock. Most members are Shared builders
' that only return SQL text. The public entry points (InsertStocktake, UpdateStocktake,
' SaveStocktakeEntry, UpdateStocktakeVariance, CancelStocktake,
' UpdateStocktakeStatusWithStatusEnum) join those fragments and run them through
' typConnection.dbcConnector, inside a transaction where several statements must succeed together.
' Line generation marks WMS_ProdWHBatchBin, WMS_ProdWH, WMS_Package and WMS_Warehouse rows as in
' stocktake, and GetSQL_ReleaseStock reverses those marks. A separate region reshapes a loaded
' DataView so each package appears as one pallet row, with its contents in a child table.
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports DBConnector
Imports iDatabaseInterface = DBConnector.iDatabaseInterface
Imports ManageParameters
''' <summary>
''' Implements iGetDetails through the single instance method GetDetails. Every other member is
''' Shared, takes a clsConnectionVars and keeps no state between calls, so all shared state lives in
''' the database tables that the generated SQL reads and writes.
''' </summary>
Public Class clsStocktake
    Implements iGetDetails

#Region "Stocktake Method"
    ''' <summary>
    ''' Builds an empty DataSet holding one table named "Table" with the stocktake line columns, so
    ''' a caller has the right shape before any line is loaded. Several of these column names match
    ''' columns of the display form of GetSQL_StocktakeLines and columns that ProcessPackagedStock
    ''' reads. If an error occurs, it goes to the connection's handler and the dataset is still
    ''' returned, possibly with only some of its columns, rather than Nothing.
    ''' </summary>
    Public Shared Function GetDefaultDataset(ByVal typConnection As clsConnectionVars) As System.Data.DataSet
        Dim dtsDefault As New System.Data.DataSet
        Try
            With dtsDefault
                .Tables.Add(New System.Data.DataTable("Table"))
                With .Tables(0).Columns
                    .Add("WHBatchBinID", GetType(System.Int64))
                    .Add("PageNo", GetType(System.Int64))
                    .Add("LineNo", GetType(System.Int64))
                    .Add("Warehouse", GetType(System.String))
                    .Add("ProdGroup", GetType(System.String))
                    .Add("Area", GetType(System.String))
                    .Add("BinCode", GetType(System.String))
                    .Add("Principal", GetType(System.String))
                    .Add("ProdCode", GetType(System.String))
                    .Add("ProdDesc", GetType(System.String))
                    .Add("Serial_Batch", GetType(System.String))
                    .Add("JobNumber", GetType(System.String))
                    .Add("UseByDate", GetType(System.DateTime))
                    .Add("MfgDate", GetType(System.DateTime))
                    .Add("UOM", GetType(System.String))
                    .Add("SOHQty", GetType(System.String))
                    .Add("ConflictFlag", GetType(System.Int64))
                    .Add("ConflictStocktakeID", GetType(System.Int64))
                    .Add("CustomerCode", GetType(System.String))
                    .Add("CustomerDesc", GetType(System.String))
                    .Add("PackageID", GetType(System.Int64))
                    .Add("PalletNo", GetType(System.String))
                End With
                gcmlFunction.SetDefault(dtsDefault)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return dtsDefault
    End Function
    ''' <summary>
    ''' Returns the SELECT that lists the stock lines a stocktake covers, in one of two forms. With
    ''' bForGenerateSnapshot False it is the display query: name, customer, UOM, job and batch
    ''' columns are joined in, LineNo and PageNo are constant 0, and an ORDER BY is appended. With
    ''' it True it is the generation query used by GetSQL_Insert_StocktakeLine_SQL: only the joins
    ''' needed to sort and insert are kept, LineNo is a ROW_NUMBER in the same order, and PreCounted
    ''' is computed for end-of-month counts.
    ''' </summary>
    Private Shared Function GetSQL_StocktakeLines(ByVal typStocktake As cls_Stocktake, ByVal bSortByProductGroup As Boolean _
                 , ByVal bSortByProductDesc As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal bForGenerateSnapshot As Boolean = False _
                 , Optional ByVal sCond As String = "") As String
        Dim sSQLString As String = ""
        Try
            'Added the version of generate stock line because the ID of inner query would 
            ' the same for all product size
            Dim typDefaults As New clsDefaultValueVar(typConnection, "STOCKTAKE")
            ' The stocktake defaults are read once here and consulted twice, for the ROW_NUMBER
            ' window and for the final ORDER BY, so both forms sort by the same setting.
            With typStocktake
                ' TOP 999999999 lets this statement carry an ORDER BY and still be nested as a
                ' derived table, which SQL Server only accepts when TOP is present.
                ' GetSQL_Insert_StocktakeLine_SQL nests the generation form this way.
                sSQLString &= "SELECT TOP 999999999 * "
                If bForGenerateSnapshot Then
                    ' add row number
                    sSQLString &= ", ROW_NUMBER() OVER ("
                    ' When the SORT_STOCKTAKE_BY_AISLE_BAY_HEIGHT default equals the Yes value
                    ' returned by clsYesNoVar, bins are ordered by their Aisle, Bay and Height
                    ' columns; otherwise they are ordered by BinCode. In both cases WIPStock and
                    ' Area come first.
                    If Val(typDefaults.GetValue(clsDefaultValueVar.DefaultVar.SORT_STOCKTAKE_BY_AISLE_BAY_HEIGHT, clsDefaultValueVar.EnumReturnValue.DefaultValue)) _
                    = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, CType(6, ReturnTypes))) Then
                        sSQLString &= " ORDER BY [WIPStock], [Area], Aisle, Bay, Height "
                    Else
                        sSQLString &= " ORDER BY [WIPStock], [Area], [BinCode] "
                    End If

                    ' The optional sort keys are appended in a fixed order: product group, then
                    ' pallet number descending when packages are used, then description or code.
                    ' Example: with both flags True and packages on, the window orders by
                    ' WIPStock, Area, BinCode, ProdGroup, PalletNo DESC, ProdDesc, ProdCode,
                    ' Serial_Batch, GradeCode.
                    If bSortByProductGroup Then
                        sSQLString &= ", [ProdGroup]"
                    End If
                    If typStocktake._UsePackages Then
                        sSQLString &= ", PalletNo DESC"
                    End If
                    If bSortByProductDesc Then
                        sSQLString &= ", [ProdDesc], [ProdCode] "
                    Else
                        sSQLString &= ", [ProdCode], [ProdDesc] "
                    End If
                    ' the row number 'll be order by 
                    '          1 - bin which don not have any items in WIP
                    '          2 - Bin which have items in WIP
                    '          3 - By batch and grade
                    ' The row number will be sorted back using different column before 
                    ' display or insert to StocktakeLine
                    sSQLString &= " , [Serial_Batch] , [GradeCode]"

                    ' The ROW_NUMBER becomes the LineNo stored on each generated line, numbered 1,
                    ' 2, 3 in the same order the display query lists the rows.
                    ' GetSQL_Insert_StocktakeLine_SQL later adds an offset to it.
                    sSQLString &= " ) AS [LineNo] " & vbNewLine

                End If
                ' Everything from here to the closing alias is a derived table. Every column used
                ' as a sort key (Area, BinCode, ProdGroup, ProdCode, ProdDesc, GradeCode,
                ' WIPStock, PalletNo, Aisle, Bay, Height) must be selected inside it, in both
                ' forms.
                sSQLString &= " FROM ( " & vbNewLine
                sSQLString &= vbTab & "SELECT  " & vbNewLine
                ' Each GetSQL_MLField call names a base table, its _ML table and an output alias.
                ' The table aliases it refers to here (WMS_WHArea, WMS_BinLocation, P_Group,
                ' Product and their _ML partners) are joined further down for the current language
                ' in both forms, so a field and its joins must be added or removed together.
                sSQLString &= "    " & clsCommonFunctions.GetSQL_MLField(typConnection, "AreaCode", "WMS_WHArea", "WMS_WHArea_ML", "Area")
                sSQLString &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinCode")
                sSQLString &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Group", "P_Group_ML", "ProdGroup")

                sSQLString &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProdCode")

                sSQLString &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", "ProdDesc")

                ' SOH_UOMID is selected in both forms. The UOM code, which needs the SOH_UOM join,
                ' is only added in the display form.
                sSQLString &= "  , [Product].[SOH_UOMID] " & vbNewLine

                ' These columns come straight from the dbo.GetStocktakeStock result aliased
                ' StockLines. The insert in GetSQL_Insert_StocktakeLine_SQL copies WHBatchBinID,
                ' SOHQty, ReservedQty, JobID, PackageID, LooseStockQty, BatchCardID and WIPQty
                ' from here into StocktakeLine.
                sSQLString &= "  , StockLines.WHBatchBinID " & vbNewLine
                sSQLString &= "  , StockLines.[SOHQty] " & vbNewLine
                sSQLString &= "  , StockLines.Serial_Batch " & vbNewLine
                sSQLString &= "  , StockLines.[ConflictFlag] " & vbNewLine
                sSQLString &= "  , StockLines.ReservedQty " & vbNewLine
                sSQLString &= "  , StockLines.PrincipalID " & vbNewLine
                sSQLString &= "  , StockLines.ProductID " & vbNewLine
                sSQLString &= "  , StockLines.BinLocationID " & vbNewLine
                sSQLString &= "  , StockLines.WarehouseID " & vbNewLine
                sSQLString &= "  , StockLines.GradeID " & vbNewLine
                sSQLString &= "  , StockLines.UseByDate " & vbNewLine
                sSQLString &= "  , StockLines.MfgDate " & vbNewLine
                sSQLString &= "  , StockLines.JobID " & vbNewLine
                sSQLString &= "  , StockLines.BatchCardID " & vbNewLine
                sSQLString &= "  , StockLines.WIPStock " & vbNewLine
                sSQLString &= "  , StockLines.PackageID " & vbNewLine
                sSQLString &= "  , StockLines.LooseStockQty " & vbNewLine
                sSQLString &= "  , StockLines.WIPQty " & vbNewLine
                sSQLString &= "  , WMS_Package.PalletNo " & vbNewLine
                sSQLString &= "  , [WMS_Department].[Description] AS [Department] " & vbNewLine
                'Address end of month stock before precount
                If .EndOfMonthFlag = DBConnector.YesNoType.Yes And bForGenerateSnapshot Then
                    ' Finds the end-of-month stocktake created most recently apart from this one:
                    ' the clause excludes this ID and orders by ID descending, and GetStocktake
                    ' reads only the first row. When none exists, the returned object carries
                    ' whatever DateCreated cls_Stocktake starts with, and the Year > 1 test
                    ' decides whether a lower date bound is added.
                    Dim datPrevEOM As DateTime = GetStocktake(" WHERE EndOfMonthFlag = " & DBConnector.YesNoType.Yes & " AND ID <> " & .ID & " ORDER BY ID DESC", typConnection).DateCreated
                    ' PreCounted is 1 when the product was on a stocktake in this warehouse
                    ' (LastStocktake), that stocktake is on or after the previous end-of-month
                    ' count, and no qualifying transaction is newer than it. Example: previous
                    ' end-of-month on day 1, product last counted on day 10, last non-adjust
                    ' transaction on day 8 gives 1. A pick on day 12 gives 0, and so does a
                    ' product that was never counted.
                    sSQLString &= "       , CASE WHEN LastStocktake.MaxDate IS NOT NULL "
                    If datPrevEOM.Year > 1 Then
                        sSQLString &= " AND LastStocktake.MaxDate >= " & typConnection.dbcConnector.Date2SQL(datPrevEOM)
                    End If
                    ' With _DoNotPrecountFromEOMCount set, the last stocktake must not itself be
                    ' an end-of-month count. LastStocktakeHeader is only joined under the same
                    ' flag further down, so the two conditions have to stay paired.
                    If ._DoNotPrecountFromEOMCount Then
                        sSQLString &= " AND LastStocktakeHeader.EndOfMonthFlag = 0 "
                    End If
                    sSQLString &= " AND (LastTrans.MaxDate IS NULL OR (LastStocktake.MaxDate IS NOT NULL AND LastTrans.MaxDate < LastStocktake.MaxDate)"
                    sSQLString &= ") THEN "
                    sSQLString &= "           1 " & vbNewLine
                    sSQLString &= "       ELSE " & vbNewLine
                    sSQLString &= "           0 " & vbNewLine
                    sSQLString &= "       END AS PreCounted " & vbNewLine
                Else
                    ' Outside an end-of-month generation every line gets PreCounted 0.
                    ' IsStocktakeInComplete and the CountQty fill in
                    ' GetSQL_UpdateStocktakeStatusWithStatusEnum then treat such a line as needing
                    ' a count.
                    sSQLString &= "       , 0 AS PreCounted " & vbNewLine
                End If
                ' These are display-only columns. Their joins (MFG_Job, FML_BatchCard,
                ' WMS_Principal, Debtor, Customer, SOH_UOM and the real WMS_ProdWHBatchBin) are
                ' added under the same condition below, which keeps the generation query lighter.
                If bForGenerateSnapshot = False Then
                    sSQLString &= "  , MFG_Job.JobNumber " & vbNewLine
                    sSQLString &= "  , FML_BatchCard.BatchNumber " & vbNewLine

                    sSQLString &= "  , StockLines.[ConflictStocktakeID] " & vbNewLine
                    sSQLString &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorNo", "Debtor", "Debtor_ML", "Principal")
                    sSQLString &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorName", "Debtor", "Debtor_ML", "PrincipalName")
                    sSQLString &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorNo", "Customer", "Customer_ML", "CustomerCode")
                    sSQLString &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorName", "Customer", "Customer_ML", "CustomerDesc")
                    sSQLString &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "SOH_UOM", "SOH_UOM_ML", "UOM")

                    ' Display rows carry LineNo and PageNo as 0, so they have the same column
                    ' names as GetDefaultDataset. Real numbers exist only on saved StocktakeLine
                    ' rows.
                    sSQLString &= "  ,0 AS [LineNo] " & vbNewLine
                    sSQLString &= "  ,0 AS [PageNo] " & vbNewLine

                    ' These three columns come from the real WMS_ProdWHBatchBin table joined
                    ' below, not from the derived table of the same name that wraps this query.
                    sSQLString &= "  , [WMS_ProdWHBatchBin].LastMovement " & vbNewLine
                    sSQLString &= "  , [WMS_ProdWHBatchBin].LastStocktake " & vbNewLine
                    sSQLString &= "  , [Product].Active " & vbNewLine
                End If
                ' GradeCode is needed in both forms because both the ROW_NUMBER window and the
                ' final ORDER BY end with it, and its P_Grade joins are likewise outside the
                ' display-only block.
                sSQLString &= "  ,	" & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Grade", "P_Grade_ML", "GradeCode")
                sSQLString &= ", WMS_BinLocation.Aisle, WMS_BinLocation.Bay, WMS_BinLocation.Height "
                sSQLString &= "FROM  " & vbNewLine
                ' The stock source is the table-valued call built by GetSQL_GetStocktakeStock.
                ' Every selection field it passes is therefore applied before any join here.
                sSQLString &= GetSQL_GetStocktakeStock(typStocktake, typConnection) & " AS StockLines " & vbNewLine
                sSQLString &= "LEFT JOIN [Product] ON Product.ID = StockLines.ProductID " & vbNewLine
                sSQLString &= "LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID]"
                sSQLString &= "AND [Product_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
                If bForGenerateSnapshot = False Then
                    ' Because this is an INNER JOIN, only stock lines whose WHBatchBinID has a
                    ' WMS_ProdWHBatchBin row survive in the display form. The generation form has
                    ' no such join and would still select those lines.
                    sSQLString &= "INNER JOIN [WMS_ProdWHBatchBin] ON [WMS_ProdWHBatchBin].[ID] = StockLines.WHBatchBinID " & vbNewLine
                    sSQLString &= "LEFT JOIN [WMS_Principal] ON [WMS_Principal].[ID] = [StockLines].[PrincipalID] " & vbNewLine
                    sSQLString &= "LEFT JOIN Debtor ON WMS_Principal.CustomerID = Debtor.ID " & vbNewLine
                    sSQLString &= "LEFT JOIN Debtor_ML ON Debtor_ML.DebtorID = Debtor.ID AND Debtor_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
                    sSQLString &= "LEFT JOIN Debtor AS Customer ON Customer.ID = Product.CustomerID " & vbNewLine
                    sSQLString &= "LEFT JOIN Debtor_ML AS Customer_ML ON Customer_ML.DebtorID = Customer.ID "
                    sSQLString &= "AND Customer_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
                    sSQLString &= "LEFT JOIN Param as SOH_UOM on SOH_UOM.[ID]=[Product].[SOH_UOMID] " & vbNewLine
                    sSQLString &= "LEFT JOIN Param_ML as SOH_UOM_ML ON SOH_UOM_ML.ParamID = SOH_UOM.[ID] "
                    sSQLString &= "AND [SOH_UOM_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
                    sSQLString &= "LEFT JOIN MFG_Job ON MFG_Job.ID = StockLines.JobID " & vbNewLine
                    sSQLString &= "LEFT JOIN FML_BatchCard ON FML_BatchCard.ID = StockLines.BatchCardID " & vbNewLine
                End If
                sSQLString &= "LEFT JOIN Param AS P_Grade ON P_Grade.ID = StockLines.GradeID "
                sSQLString &= "LEFT JOIN Param_ML AS P_Grade_ML ON (P_Grade_ML.ParamID = P_Grade.ID "
                sSQLString &= " AND P_Grade_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")" & vbNewLine
                ' The bin, product-group and area joins are INNER. In both forms a stock line is
                ' left out when its bin, its product's group Param row, or the bin's area row is
                ' missing.
                sSQLString &= "INNER JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [StockLines].[BinLocationID] " & vbNewLine
                sSQLString &= "LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID]"
                sSQLString &= "AND [WMS_BinLocation_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine

                sSQLString &= "INNER JOIN Param AS P_Group ON P_Group.ID = Product.ProductGroupID " & vbNewLine
                sSQLString &= "LEFT JOIN Param_ML AS P_Group_ML ON (P_Group_ML.ParamID = P_Group.ID "
                sSQLString &= "AND P_Group_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbNewLine

                sSQLString &= "INNER JOIN [WMS_WHArea] ON [WMS_BinLocation].[WHAreaID] = [WMS_WHArea].[ID] " & vbNewLine
                sSQLString &= "LEFT JOIN [WMS_WHArea_ML] ON [WMS_WHArea_ML].[WMS_WHAreaID] = [WMS_WHArea].[ID]"
                sSQLString &= "AND [WMS_WHArea_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
                ' The package is matched only while it is not despatched. For a despatched package
                ' PalletNo comes back null, while PackageID from StockLines is kept.
                sSQLString &= "LEFT JOIN WMS_Package ON (WMS_Package.ID = StockLines.PackageID AND WMS_Package.IsDespatched =0)" & vbNewLine
                sSQLString &= "LEFT JOIN [WMS_Department] ON [Product].[DepartmentID] = [WMS_Department].[ID] " & vbNewLine
                ' LastStocktake gives, per product, the latest stocktake creation date in this
                ' warehouse and the highest stocktake ID. LastTrans gives the latest transaction
                ' date per product but leaves out STOCKADJUST, the type UpdateStocktakeVariance
                ' posts, so applying a count does not look like movement. _IgnoreReceipts also
                ' leaves out STOCKRECEIPT.
                If .EndOfMonthFlag = DBConnector.YesNoType.Yes And bForGenerateSnapshot Then
                    sSQLString &= " LEFT JOIN ( "
                    sSQLString &= "   SELECT MAX(Stocktake.DateCreated) AS MaxDate, StocktakeLine.ProductID, MAX(Stocktake.ID) AS ID FROM Stocktake " & vbNewLine
                    sSQLString &= "   INNER JOIN StocktakeLine ON StocktakeLine.StocktakeID  = Stocktake.ID " & vbNewLine
                    sSQLString &= "   WHERE Stocktake.WarehouseID = " & .WarehouseID
                    sSQLString &= "   GROUP BY StocktakeLine.ProductID " & vbNewLine
                    sSQLString &= " ) AS LastStocktake ON LastStocktake.ProductID = StockLines.ProductID " & vbNewLine
                    If ._DoNotPrecountFromEOMCount Then
                        sSQLString &= " LEFT JOIN Stocktake AS LastStocktakeHeader ON LastStocktakeHeader.ID = LastStocktake.ID"
                    End If
                    sSQLString &= " LEFT JOIN ( "
                    sSQLString &= "   SELECT MAX(WMS_StockTransaction.TransactionDate) AS MaxDate, WMS_StockTransaction.ProductID "
                    sSQLString &= " FROM WMS_StockTransaction" & vbNewLine
                    sSQLString &= " WHERE WMS_StockTransaction.WarehouseID = " & .WarehouseID
                    sSQLString &= " AND TransactionType <> " & DBStructure.StockTransType.STOCKADJUST & vbNewLine
                    If ._IgnoreReceipts Then
                        sSQLString &= " AND TransactionType <> " & DBStructure.StockTransType.STOCKRECEIPT & vbNewLine
                    End If
                    sSQLString &= "   GROUP BY WMS_StockTransaction.ProductID " & vbNewLine
                    sSQLString &= " ) AS LastTrans ON LastTrans.ProductID = StockLines.ProductID " & vbNewLine
                End If
                ' ExcludeAlreadyCounted works as an anti-join. The products listed by
                ' GetSQL_ProductsUnchangedSinceLastStocktake are left-joined as PidInTrans, and
                ' the WHERE below keeps only rows with no match, so a product counted after its
                ' last movement is skipped.
                If .ExcludeAlreadyCounted = DBConnector.YesNoType.Yes Then
                    sSQLString &= " left join ( " & vbNewLine
                    sSQLString &= GetSQL_ProductsUnchangedSinceLastStocktake(typStocktake.WarehouseID, ._IgnoreReceipts, typConnection)
                    sSQLString &= " ) PidInTrans on StockLines.ProductID = PidInTrans.ProductID " & vbNewLine
                End If
                sSQLString &= vbTab & "WHERE 1 = 1 " & vbNewLine
                If .ExcludeAlreadyCounted = DBConnector.YesNoType.Yes Then
                    sSQLString &= " and PidInTrans.ProductID is null "
                End If
                ' NoTransUntilDate counts as set only when its year is after 1. When it is set,
                ' products returned by dbo.GetProductsNeededUntilDate for this warehouse and date
                ' are left out.
                If .NoTransUntilDate.Year > 1 Then
                    sSQLString &= " AND StockLines.ProductID NOT IN(SELECT DISTINCT ProductID FROM dbo.GetProductsNeededUntilDate(" & .WarehouseID & ", " & typConnection.dbcConnector.Date2SQL(.NoTransUntilDate) & "))" & vbNewLine
                End If
                ' Grade filter: GradedOnly keeps GradeID above 0, UnGradedOnly keeps GradeID 0,
                ' and SpecifiedGrade keeps the stocktake's own GradeID. AllGrades and any other
                ' value add no condition.
                If .GradedStockCountEnum = eStocktakeGradeType.GradedOnly Then
                    sSQLString &= " AND StockLines.GradeID > 0 "
                ElseIf .GradedStockCountEnum = eStocktakeGradeType.UnGradedOnly Then
                    sSQLString &= " AND StockLines.GradeID = 0 "
                ElseIf .GradedStockCountEnum = eStocktakeGradeType.SpecifiedGrade Then
                    sSQLString &= " AND StockLines.GradeID = " & .GradeID
                End If
                ' Product selections become a literal IN list; for example, IDs 12 and 40 give IN
                ' (12,40). The Count check keeps an empty list from producing IN (), which SQL
                ' Server rejects.
                If .ProductSelections IsNot Nothing AndAlso .ProductSelections.Count > 0 Then
                    sSQLString &= " AND StockLines.ProductID IN (" & String.Join(",", .ProductSelections) & ") "
                End If
                ' DepartmentIDs is read without a Nothing check, so cls_Stocktake must always
                ' supply a list, empty when no department filter applies.
                If .DepartmentIDs.Count > 0 Then
                    sSQLString &= " AND Product.DepartmentID IN (" & String.Join(", ", .DepartmentIDs) & ") "
                End If
                ' The derived table is aliased WMS_ProdWHBatchBin, so sCond and the ORDER BY below
                ' see its output columns, such as Area, BinCode and ProdCode, rather than
                ' base-table columns.
                sSQLString &= ") AS [WMS_ProdWHBatchBin] " & vbNewLine
                ' sCond is appended verbatim after WHERE, so callers pass a bare condition. None
                ' of the callers shown here pass one.
                If sCond <> "" Then
                    sSQLString &= " WHERE " & sCond
                End If

                ' This ORDER BY repeats the ROW_NUMBER window built for generation, key for key.
                ' If one is changed without the other, the display order and the LineNo values
                ' stored at generation drift apart.
                If bForGenerateSnapshot = False Then
                    If Val(typDefaults.GetValue(clsDefaultValueVar.DefaultVar.SORT_STOCKTAKE_BY_AISLE_BAY_HEIGHT, clsDefaultValueVar.EnumReturnValue.DefaultValue)) _
                    = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, CType(6, ReturnTypes))) Then
                        sSQLString &= " ORDER BY [WIPStock], [Area], Aisle, Bay, Height "
                    Else
                        sSQLString &= " ORDER BY [WIPStock], [Area], [BinCode] "
                    End If

                    If bSortByProductGroup Then
                        sSQLString &= ", [ProdGroup]"
                    End If

                    If typStocktake._UsePackages Then
                        sSQLString &= ", PalletNo DESC"
                    End If

                    If bSortByProductDesc Then
                        sSQLString &= ", [ProdDesc], [ProdCode] "
                    Else
                        sSQLString &= ", [ProdCode], [ProdDesc] "
                    End If

                    'sort by batch and grade
                    sSQLString &= " , [Serial_Batch] , [GradeCode] "

                End If 'bForGenerateSnapshot = False then

            End With 'typStocktake
        Catch ex As Exception
            ' On failure the method returns a call to LogCriticalError named after this method.
            ' The caller therefore still executes valid SQL that records the failure, instead of
            ' running a half-built statement; the other SQL builders here follow the same
            ' convention.
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString

    End Function
    ''' <summary>
    ''' Returns the call dbo.GetStocktakeStock(...) for use as a table source, passing the
    ''' stocktake's selection fields as literal arguments. The arguments are positional, so their
    ''' order here must match the function's parameter order. GetSQL_StocktakeLines and
    ''' StocktakeConflictExist both use this call, which keeps generation and the conflict check on
    ''' the same stock set.
    ''' </summary>
    Public Shared Function GetSQL_GetStocktakeStock(ByVal typStocktake As cls_Stocktake, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            'Added the version of generate stock line because the ID of inner query would 
            ' the same for all product size
            With typStocktake
                'Changed to use function to reduce the time for getting stock line

                sSQLString &= "   dbo.GetStocktakeStock(" & .WarehouseID & ", " & .PrincipalID & ", " & .ProductID & ", " & .ProductGroupID
                sSQLString &= ", " & .ReportGroupID & ", " & .CustomerID & ", " & .OnlyOwnStock & ", " & .BinLocationID_From & ", " & .BinLocationID_To
                ' _DoNotCountWIP is a Boolean, so it goes through BooleanToYesNo to arrive in the
                ' same Yes/No form as the numeric flag fields next to it.
                sSQLString &= ", " & .AreaID & ", " & clsCommonFunctions.BooleanToYesNo(typStocktake._DoNotCountWIP, typConnection) & ", " & typStocktake.AisleFrom & ", "
                sSQLString &= typStocktake.AisleTo & ", "
                ' The finished-stock argument is chosen by precedence: 2 when
                ' _AddFinStockToStocktake is set, whatever ExcludeFinishedStock holds; otherwise 1
                ' when ExcludeFinishedStock is 1; otherwise 0. The 2 case applies when lines are
                ' added through AddFinProductsToStocktake with that flag set.
                If ._AddFinStockToStocktake Then
                    sSQLString &= "2 "
                ElseIf .ExcludeFinishedStock = 1 Then
                    sSQLString &= "1 "
                Else
                    sSQLString &= "0 "
                End If

                ' ZeroStockSinceDate goes through Date2SQL even when ZeroStockFlag is off, so a
                ' date argument is always passed.
                sSQLString &= ", " & .ZeroStockFlag & ", " & typConnection.dbcConnector.Date2SQL(.ZeroStockSinceDate)
                sSQLString &= ")"

            End With 'typStocktake
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString

    End Function
    ''' <summary>
    ''' Clears every in-stocktake mark for a warehouse, but only when no stocktake there is in a
    ''' status that still holds stock. The holding statuses are CreatedTransCancelled and Generated,
    ''' plus CountCompleted and EntryCompleted when the RELEASE_ON_UPDATE client preference is Yes;
    ''' in that mode stock is released at Updated rather than on reaching those two. The check and
    ''' the reset form one IF NOT EXISTS batch.
    ''' </summary>
    Public Shared Function ResetIncorrectStocktakeFlags(ByVal typConnection As clsConnectionVars, ByVal lWarehouseID As Int64) As Boolean
        Try
            Dim sSQLString As String = "IF NOT EXISTS(SELECT ID FROM Stocktake WHERE WarehouseID = " & lWarehouseID & " AND StocktakeStatusID IN("
            sSQLString &= clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStocktakeStatus.CreatedTransCancelled, ReturnTypes.NumField1)
            sSQLString &= "," & clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStocktakeStatus.Generated, ReturnTypes.NumField1)
            If clsClientPreferences.GetClientPrefDefaultID("RELEASE_ON_UPDATE", typConnection) = clsYesNoVar.Yes(typConnection) Then
                sSQLString &= "," & clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStocktakeStatus.CountCompleted, ReturnTypes.NumField1)
                sSQLString &= "," & clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStocktakeStatus.EntryCompleted, ReturnTypes.NumField1)
            End If
            sSQLString &= ")) " & vbNewLine
            sSQLString &= " BEGIN " & vbNewLine
            ' The reset touches bin rows, product StocktakeQty totals, the warehouse flag and
            ' packages, the same marks GetSQL_Insert_StocktakeLine_SQL sets. Unlike
            ' GetSQL_ReleaseStock, it zeroes the totals outright instead of subtracting one
            ' stocktake's sums.
            sSQLString &= " UPDATE WMS_ProdWHBatchBin SET InStockTake = " & DBConnector.YesNoType.No
            sSQLString &= " FROM WMS_ProdWHBatchbin "
            sSQLString &= " WHERE WarehouseID = " & lWarehouseID & vbNewLine
            sSQLString &= " UPDATE WMS_ProdWH SET StocktakeQty = 0 "
            sSQLString &= " FROM WMS_ProdWH "
            sSQLString &= " WHERE WMS_ProdWH.WarehouseID = " & lWarehouseID & vbNewLine
            sSQLString &= " UPDATE WMS_Warehouse SET InStocktake = 0 FROM WMS_Warehouse WHERE ID = " & lWarehouseID & vbNewLine
            sSQLString &= " UPDATE WMS_Package SET InStocktake =" & DBConnector.YesNoType.No & vbNewLine
            sSQLString &= " WHERE WMS_Package.WarehouseID = " & lWarehouseID & vbNewLine & vbNewLine
            sSQLString &= " END "
            ' The result of ExecSQL is not inspected, so True here means only that no exception
            ' was raised.
            typConnection.dbcConnector.ExecSQL(sSQLString)
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Lists active products of the warehouse that need no new count. A product qualifies if it has
    ''' no transaction other than STOCKADJUST (and STOCKRECEIPT when bIgnoreReceipts) in this
    ''' warehouse, or if its latest stocktake date is later than its latest such transaction.
    ''' LastStockDate has no warehouse filter, so a stocktake in any warehouse counts. Example:
    ''' counted on day 10 with the last pick on day 8 gives a row, and a product with no
    ''' transactions at all is listed even if it was never counted.
    ''' </summary>
    Private Shared Function GetSQL_ProductsUnchangedSinceLastStocktake(ByVal lWarehouseID As Int64, ByVal bIgnoreReceipts As Boolean,
                                                                       ByVal typConnection As clsConnectionVars) As String
        Dim sSqlString As String = ""
        Try
            sSqlString &= "SELECT ProductID FROM ("
            sSqlString &= "SELECT WMS_ProdWH.ProductID "
            sSqlString &= " , (SELECT MAX(Stocktake.DateCreated) AS LastStockDate FROM StocktakeLine "
            sSqlString &= "     INNER JOIN Stocktake ON Stocktake.ID = StocktakeLine.StocktakeID "
            sSqlString &= "     WHERE StocktakeLine.ProductID = WMS_ProdWH.ProductID) AS LastStockDate"
            sSqlString &= " , (SELECT MAX(WMS_StockTransaction.TransactionDate) AS LastTransDate FROM WMS_StockTransaction "
            sSqlString &= "    WHERE WMS_StockTransaction.WarehouseID = " & lWarehouseID & " AND WMS_StockTransaction.ProductID = WMS_ProdWH.ProductID"
            sSqlString &= "    AND WMS_StockTransaction.TransactionType <> " & DBStructure.StockTransType.STOCKADJUST & vbNewLine
            If bIgnoreReceipts Then
                sSqlString &= " AND WMS_StockTransaction.TransactionType <> " & DBStructure.StockTransType.STOCKRECEIPT & vbNewLine
            End If
            sSqlString &= " ) AS LastTransDate"
            sSqlString &= " FROM WMS_ProdWH "
            sSqlString &= " WHERE WMS_ProdWH.Active = " & DBConnector.YesNoType.Yes
            sSqlString &= " AND WMS_ProdWH.WarehouseID = " & lWarehouseID
            sSqlString &= " ) AS Products WHERE LastTransDate IS NULL "
            sSqlString &= " OR (LastStockDate IS NOT NULL AND LastStockDate > LastTransDate) "
        Catch ex As Exception
            sSqlString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSqlString
    End Function
    ''' <summary>
    ''' Runs the display form of GetSQL_StocktakeLines and returns its DataSet. On error the handler
    ''' is told and an empty DataSet is returned.
    ''' </summary>
    Public Shared Function GetStocktakeLines(ByVal typStocktake As cls_Stocktake, ByVal bSortByProductGroup As Boolean, ByVal bSortByProductDesc As Boolean, ByVal typConnection As clsConnectionVars) As System.Data.DataSet
        Dim dtsStocktakeLines As New System.Data.DataSet
        Try
            Dim sSQLString As String = ""
            sSQLString &= GetSQL_StocktakeLines(typStocktake, bSortByProductGroup, bSortByProductDesc, typConnection)
            dtsStocktakeLines = typConnection.dbcConnector.GetDataSet(sSQLString)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return dtsStocktakeLines
    End Function
    ''' <summary>
    ''' Cancels a stocktake and releases its held stock when it still holds any. A stocktake already
    ''' at Updated is refused with a message and False. The release SQL and the status change are
    ''' sent together in one CompleteTransaction call, whose result is returned.
    ''' </summary>
    Public Shared Function CancelStocktake(ByVal lStocktakeID As Int64, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQLString As String = ""
            Dim typDefaults As New clsDefaultValueVar(typConnection, "STOCKTAKE")
            ' The header is loaded without reference details because only StocktakeStatusID is
            ' used.
            Dim typStocktake As cls_Stocktake = GetStocktake(lStocktakeID, False, typConnection)
            Dim lStatus As Int64
            ' Example: a Generated stocktake takes the first branch and gets the full release. One
            ' at EntryCompleted reaches Case Else and is released only when RELEASE_ON_UPDATE is
            ' Yes, because with it off the release already ran when that status was reached
            ' through GetSQL_UpdateStocktakeStatusWithStatusEnum or SaveStocktakeEntry.
            Select Case clsParamVar.GetEnum(typConnection, clsParamName.StocktakeStatus, typStocktake.StocktakeStatusID, ReturnTypes.NumField1)
                Case eStocktakeStatus.CreatedTransCancelled, eStocktakeStatus.Generated
                    'Need release stock as Sales can Precount a stocktake without releasing the stock
                    sSQLString = GetSQL_ReleaseStock(lStocktakeID, typConnection)

                Case eStocktakeStatus.Updated
                    typConnection.chlHandler.MLMsg_Handler("clsStocktake_3", MsgBoxStyle.Exclamation)
                    Return False
                Case Else
                    If Val(typDefaults.GetValue(clsDefaultValueVar.DefaultVar.RELEASE_ON_UPDATE, clsDefaultValueVar.EnumReturnValue.DefaultValue)) _
                    = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, CType(6, ReturnTypes)) Then
                        sSQLString = GetSQL_ReleaseStock(lStocktakeID, typConnection)
                    End If

            End Select

            ' The Cancelled status is appended last, after any release SQL, so both go to the
            ' server in one string.
            lStatus = clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStocktakeStatus.Cancelled, ReturnTypes.NumField1)
            sSQLString &= "UPDATE [Stocktake] SET STOCKTAKESTATUSID=" & lStatus & " WHERE [ID] = " & lStocktakeID
            bOK = clsCommonFunctions.CompleteTransaction(typConnection, sSQLString)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Posts a completed count to stock and moves the stocktake to Updated, inside one transaction
    ''' begun here. For each ID in the list it builds one batch: STOCKADJUST transactions for
    ''' differences and bin moves, optional WIP-bin postings, application of those transactions, the
    ''' status change, job and batch-card picked quantities, package lines and package bins, and the
    ''' optional release. Cost capture and the cycle-count summary run as further statements before
    ''' the commit, and any failure rolls everything back.
    ''' </summary>
    Public Shared Function UpdateStocktakeVariance(ByVal lStocktakeID As Int64, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQLString As String = ""
            Dim typLineEntryList As New List(Of Int64)

            Dim typDefaults As New clsDefaultValueVar(typConnection, "STOCKTAKE")
            Dim bDoNotCountWIP As Boolean

            ' DO_NOT_COUNT_WIP is compared with the YesNo Param ID for Yes. The resulting flag
            ' adds the WIP-bin postings and the WIP sections of both parts-used builders.
            If Val(typDefaults.GetValue(clsDefaultValueVar.DefaultVar.DO_NOT_COUNT_WIP, clsDefaultValueVar.EnumReturnValue.DefaultValue)) = _
            clsParamVar.GetID(typConnection, clsParamName.YesNo, DBConnector.YesNoType.Yes) Then
                bDoNotCountWIP = True
            End If

            ' The list holds only this stocktake, so the loop below runs once.
            typLineEntryList.Add(lStocktakeID)

            ' Everything from here runs in this transaction until the commit or one of the
            ' rollbacks below. If BeginTransaction returns False, bOK stays False, the loop exits
            ' at once and the rollback path runs.
            bOK = typConnection.dbcConnector.BeginTransaction()

            For lIndex As Int32 = 0 To typLineEntryList.Count - 1
                If Not bOK Then Exit For

                ' Together, the two inserts handle a bin move: the initial one posts minus SOHQty
                ' at the original bin, and the second posts CountQty at the new bin. Example: 10
                ' on hand in bin A and 8 counted in bin B give -10 at A and +8 at B. Both select
                ' lines only while the stocktake is still at EntryCompleted.
                sSQLString = GetSQL_InsertStockTransactions(typLineEntryList(lIndex), True, typConnection) & vbNewLine & vbNewLine
                sSQLString &= GetSQL_InsertStockTransactions(typLineEntryList(lIndex), False, typConnection) & vbNewLine & vbNewLine

                ' GetSQL_InsertStockTransReduceWIP posts the part of a line's WIP that the count
                ' did not cover into the warehouse WIP bin, completing the smaller adjustment the
                ' initial insert makes for such lines.
                If bDoNotCountWIP Then
                    'No need to reduce the WIP qty for the precount only case
                    sSQLString &= GetSQL_InsertStockTransReduceWIP(lStocktakeID, typConnection)
                End If

                ' The cursor applies every STOCKADJUST transaction whose ReferenceID is this
                ' stocktake through dbo.ApplyStockTransaction, so it must follow the inserts in
                ' the batch. It has no ORDER BY.
                sSQLString &= " DECLARE @StockTransID AS Bigint " & vbNewLine
                sSQLString &= " DECLARE Csr Cursor LOCAL FOR " & vbNewLine
                sSQLString &= " SELECT ID FROM WMS_StockTransaction WHERE TransactionType = " & DBStructure.StockTransType.STOCKADJUST _
                        & " AND ReferenceID = " & typLineEntryList(lIndex) & vbNewLine
                sSQLString &= " OPEN Csr " & vbNewLine
                sSQLString &= " FETCH NEXT FROM Csr INTO @StockTransID " & vbNewLine
                sSQLString &= " WHILE @@FETCH_STATUS = 0 " & vbNewLine
                sSQLString &= " BEGIN " & vbNewLine
                sSQLString &= "   EXEC dbo.ApplyStockTransaction @StockTransID " & vbNewLine
                sSQLString &= "   FETCH NEXT FROM Csr INTO @StockTransID " & vbNewLine
                sSQLString &= " END " & vbNewLine
                sSQLString &= " CLOSE Csr " & vbNewLine & " DEALLOCATE Csr "

                ' The status moves to Updated in the same batch, after the transactions are
                ' applied. From then on, GetSQL_InsertStockTransactions selects nothing for this
                ' stocktake because it requires EntryCompleted.
                sSQLString &= " UPDATE [Stocktake] SET " & vbNewLine
                sSQLString &= "  [StocktakeStatusID] = " & clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStocktakeStatus.Updated, ReturnTypes.NumField1) & vbNewLine
                sSQLString &= " WHERE ID = " & typLineEntryList(lIndex) & vbNewLine & vbNewLine

                'Added for update job and batchcard parts used
                sSQLString &= " DECLARE @SOHQty AS Decimal(18,6), @ProductID AS Bigint, @SerialBatch AS NVarchar(250), @GradeID AS Bigint" & vbNewLine
                ' These variables are declared once here because a T-SQL batch cannot declare the
                ' same name twice, and both GetSQL_UpdateMfgJobPartsUsed and
                ' GetSQL_UpdateBatchCardPartsUsed use them. For the same reason each of those
                ' fragments can appear only once in the batch.
                sSQLString &= " DECLARE @UsebyDate AS DateTime, @MfgDate as DateTime, @CountQty AS Decimal(18,6), @WIPQty AS Decimal(18,6) " & vbNewLine
                sSQLString &= " DECLARE @StocktakeLineID AS Bigint, @PrincipalID as Bigint"
                sSQLString &= GetSQL_UpdateMfgJobPartsUsed(typLineEntryList(lIndex), bDoNotCountWIP, typConnection) & vbNewLine
                sSQLString &= GetSQL_UpdateBatchCardPartsUsed(typLineEntryList(lIndex), bDoNotCountWIP, typConnection) & vbNewLine

                'update package line quantity
                sSQLString &= " UPDATE WMS_PackageLine SET Quantity = Quantity + (ISNULL(SL.CountQty,0) - SL.SOHQty), OrigQuantity = Quantity " & vbNewLine
                ' In the package-line UPDATE, Quantity moves by CountQty minus SOHQty, and
                ' OrigQuantity = Quantity takes the value from before the update, because T-SQL
                ' reads right-hand columns from the old row. Example: Quantity 10, SOH 10 and
                ' count 7 give Quantity 7 and OrigQuantity 10. Only counted lines that differ, on
                ' packages not despatched, are touched.
                sSQLString &= " FROM StocktakeLine AS SL " & vbNewLine
                sSQLString &= " INNER JOIN WMS_Package ON WMS_Package.ID = SL.PackageID " & vbNewLine
                sSQLString &= " INNER JOIN WMS_PackageLine AS PackLine ON PackLine.PackageID = SL.PackageID " & vbNewLine
                sSQLString &= " AND PackLine.ProductID = SL.ProductID " & vbNewLine
                ' Package lines are matched on product, batch, grade and both dates, with two
                ' nulls treated as equal for the dates.
                sSQLString &= " AND PackLine.SerialBatch = SL.Serial_Batch " & vbNewLine
                sSQLString &= " AND (PackLine.UseByDate = SL.UseByDate " & vbNewLine
                sSQLString &= "     OR  (PackLine.UseByDate IS NULL AND SL.UseByDate IS NULL)"
                sSQLString &= " ) " & vbNewLine
                sSQLString &= " AND (PackLine.MfgDate = SL.MfgDate " & vbNewLine
                sSQLString &= "     OR  (PackLine.MfgDate IS NULL AND SL.MfgDate IS NULL)"
                sSQLString &= " ) " & vbNewLine

                sSQLString &= " AND PackLine.GradeID = SL.GradeID " & vbNewLine
                sSQLString &= " AND SL.CountQty IS NOT NULL AND SL.CountQty <> SL.SOHQty "
                sSQLString &= " WHERE SL.StocktakeID = " & lStocktakeID
                sSQLString &= " AND WMS_Package.IsDespatched = " & DBConnector.YesNoType.No & vbNewLine & vbNewLine

                ' When a line was counted in a different bin from the one it was generated in, the
                ' whole package is moved to the counted bin. OrigBinLocationID 0 means there is no
                ' original bin, and such lines are skipped.
                sSQLString &= " UPDATE WMS_Package SET BinLocationID = SL.BinLocationID "
                sSQLString &= " FROM StocktakeLine AS SL"
                sSQLString &= " INNER JOIN WMS_Package ON WMS_Package.ID = SL.PackageID "
                sSQLString &= " WHERE SL.OrigBinLocationID <> SL.BinLocationID AND SL.OrigBinLocationID > 0 "
                sSQLString &= " AND SL.StocktakeID = " & lStocktakeID & vbNewLine & vbNewLine


                ' With RELEASE_ON_UPDATE on, the stock held since generation is released here, as
                ' part of the same batch.
                If Val(typDefaults.GetValue(clsDefaultValueVar.DefaultVar.RELEASE_ON_UPDATE, clsDefaultValueVar.EnumReturnValue.DefaultValue)) = _
                    clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, CType(6, ReturnTypes)) Then
                    sSQLString &= GetSQL_ReleaseStock(typLineEntryList(lIndex), typConnection)
                End If

                ' The whole batch runs as one ExecTransaction call. Any error stops the loop with
                ' bOK False.
                bOK = typConnection.dbcConnector.ExecTransaction(sSQLString)
                If Not bOK Then Exit For

                'Added for store stock take value in GL 
                If clsClientPreferences.GetClientPrefDefaultID("STORE_STOCK_VALUE_IN_GL", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    ' With the STORE_STOCK_VALUE_IN_GL preference, each line whose count differs
                    ' from SOHQty (an uncounted line counts as 0) gets ProductCost from
                    ' dbo.GetProductCost at the current time, in the same transaction.
                    sSQLString = "UPDATE StocktakeLine SET ProductCost = dbo.GetProductCost(Stocktakeline.ProductID, GetDate()) "
                    sSQLString &= "FROM StocktakeLine "
                    sSQLString &= "WHERE ISNULL(CountQty, 0) <> StocktakeLine.SOHQty "
                    sSQLString &= "AND StocktakeLine.StocktakeID = " & lStocktakeID
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQLString)
                    If Not bOK Then Exit For
                End If

            Next
            ' The cycle-count summary is written only after all postings succeed and before the
            ' commit. GetSQL_PopulateCycleCountSummary decides itself whether this stocktake
            ' qualifies.
            If bOK Then
                'rebuild cycle count summary for this stocktake
                sSQLString = GetSQL_PopulateCycleCountSummary(lStocktakeID, typConnection)
                bOK = typConnection.dbcConnector.ExecTransaction(sSQLString)
            End If
            If bOK Then
                bOK = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Every failed step ends here: the transaction is rolled back and the connector's
            ' stored error is reported.
            If Not bOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception also rolls back, so no partial posting is committed.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Adjusts manufacturing job parts for a posted stocktake. It returns an empty string, adding
    ''' nothing to the batch, unless the MFGJOBBING module is installed. First, every job part
    ''' matching a line's job, product, batch, grade and dates has PickedQty moved by CountQty minus
    ''' SOHQty, with an uncounted line counting as 0. With bDoNotCountWIP it then cuts open job
    ''' quantities that the count does not cover.
    ''' </summary>
    Private Shared Function GetSQL_UpdateMfgJobPartsUsed(ByVal lStocktakeID As Int64, ByVal bDoNotCountWIP As Boolean, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            If Not clsModulesInstalled.IsModuleInst(ICS_Enums.enumLANTAVIAModules.MFGJOBBING, typConnection) Then Return ""

            sSQLString &= " UPDATE MFG_JobPartsUsed SET PickedQty = PickedQty + (ISNULL(SL.CountQty,0) - SL.SOHQty) " & vbNewLine
            sSQLString &= " FROM StocktakeLine AS SL " & vbNewLine
            sSQLString &= " INNER JOIN MFG_JobPartsUsed ON MFG_JobPartsUsed.JobID = SL.JobID AND MFG_JobPartsUsed.ProductID = SL.ProductID  " & vbNewLine
            sSQLString &= " AND MFG_JobPartsUsed.SerialBatch = SL.Serial_Batch " & vbNewLine
            sSQLString &= " AND MFG_JobPartsUsed.GradeID = SL.GradeID " & vbNewLine
            sSQLString &= " AND (MFG_JobPartsUsed.UseByDate = SL.UseByDate OR (MFG_JobPartsUsed.UseByDate IS NULL AND SL.UseByDate IS NULL)) " & vbNewLine
            sSQLString &= " AND (MFG_JobPartsUsed.MfgDate = SL.MfgDate OR (MFG_JobPartsUsed.MfgDate IS NULL AND SL.MfgDate IS NULL)) " & vbNewLine
            sSQLString &= " WHERE SL.StocktakeID = " & lStocktakeID & vbNewLine

            ' For each line whose count is below its WIP and differs from SOHQty, job parts of the
            ' same product, batch, grade and dates with PickedQty above UsedQty are walked, and
            ' the count is consumed against each job's open quantity. Example: count 5 with jobs
            ' open 3 then 4: the first keeps its 3 and the count drops to 2; the second is cut by
            ' 2, and the cut is logged in StocktakeWIPAffected. Csr2 has no ORDER BY, so the order
            ' in which jobs are walked follows the server's row order.
            If bDoNotCountWIP Then
                sSQLString &= " DECLARE @JobWIPQty AS Decimal(18,6), @JobPartID AS Bigint, @JobID AS Bigint " & vbNewLine
                sSQLString &= " DECLARE Csr Cursor LOCAL FOR" & vbNewLine
                sSQLString &= "       SELECT CountQty, WIPQty, PrincipalID, ProductID, Serial_Batch, MfgDate, UseByDate, GradeID, ID FROM StocktakeLine" & vbNewLine
                ' A null CountQty makes these comparisons unknown, so uncounted lines never enter
                ' this cursor.
                sSQLString &= "       WHERE WIPQty <> 0 AND WIPQty > CountQty AND CountQty <> SOHQty AND StocktakeID = " & lStocktakeID & vbNewLine & vbNewLine
                sSQLString &= " OPEN Csr" & vbNewLine
                sSQLString &= " FETCH NEXT FROM Csr " & vbNewLine
                sSQLString &= " INTO @CountQty, @WIPQty, @PrincipalID, @ProductID, @SerialBatch, @MfgDate, @UseByDate, @GradeID, @StocktakeLineID "
                sSQLString &= " WHILE @@FETCH_STATUS = 0" & vbNewLine
                sSQLString &= " BEGIN " & vbNewLine
                sSQLString &= "   DECLARE Csr2 CURSOR LOCAL FOR " & vbNewLine
                sSQLString &= "   SELECT MFG_JobPartsUsed.PickedQty - MFG_JobPartsUsed.UsedQty AS WIPQty, ID, JobID FROM MFG_JobPartsUsed " & vbNewLine
                sSQLString &= "   WHERE MFG_JobPartsUsed.PickedQty > MFG_JobPartsUsed.UsedQty "
                sSQLString &= "   AND MFG_JobPartsUsed.ProductID = @ProductID " & vbNewLine
                sSQLString &= "   AND SerialBatch = @SerialBatch " & vbNewLine
                sSQLString &= "   AND GradeID = @GradeID " & vbNewLine
                sSQLString &= "   AND ((UseByDate IS NULL AND @UseByDate IS NULL) OR UseByDate = @UseByDate) "
                sSQLString &= "   AND ((MfgDate IS NULL AND @MfgDate IS NULL) OR MfgDate = @MfgDate) " & vbNewLine
                sSQLString &= "   OPEN Csr2 " & vbNewLine
                sSQLString &= "   FETCH NEXT FROM Csr2 " & vbNewLine
                sSQLString &= "   INTO @JobWIPQty, @JobPartID, @JobID "
                sSQLString &= "   WHILE @@FETCH_STATUS = 0" & vbNewLine
                sSQLString &= "   BEGIN " & vbNewLine
                sSQLString &= "       IF @JobWIPQty > @CountQty " & vbNewLine
                sSQLString &= "       BEGIN " & vbNewLine
                sSQLString &= "           UPDATE MFG_JobPartsUsed SET PickedQty = PickedQty - (@JobWIPQty - @CountQty) " & vbNewLine
                sSQLString &= "           FROM MFG_JobPartsUsed WHERE ID = @JobPartID " & vbNewLine
                sSQLString &= "           INSERT INTO StocktakeWIPAffected(StocktakeID, StocktakeLineID, JobID, AlterQty) "
                sSQLString &= "           VALUES (" & lStocktakeID & ", @StocktakeLineID, @JobID, @JobWIPQty - @CountQty) " & vbNewLine
                sSQLString &= "       END " & vbNewLine
                sSQLString &= "       SET @CountQty = @CountQty - @JobWIPQty " & vbNewLine
                ' CountQty is floored at 0. Once the count is used up, every remaining job is cut
                ' by its whole open quantity.
                sSQLString &= "       IF @CountQty < 0 SET @CountQty = 0 " & vbNewLine
                sSQLString &= "       FETCH NEXT FROM Csr2 " & vbNewLine
                sSQLString &= "       INTO @JobWIPQty, @JobPartID, @JobID  "
                sSQLString &= "   END -- Parts Used Loop" & vbNewLine
                sSQLString &= "   CLOSE Csr2 " & vbNewLine
                sSQLString &= "   DEALLOCATE Csr2 " & vbNewLine
                sSQLString &= "   FETCH NEXT FROM Csr " & vbNewLine
                sSQLString &= "   INTO @CountQty, @WIPQty, @PrincipalID, @ProductID, @SerialBatch, @MfgDate, @UseByDate, @GradeID, @StocktakeLineID "
                sSQLString &= " END " & vbNewLine
                sSQLString &= " CLOSE Csr " & vbNewLine
                sSQLString &= " DEALLOCATE Csr " & vbNewLine
            End If
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString
    End Function
    ''' <summary>
    ''' Adjusts batch-card parts and load sequences for a posted stocktake; unlike the job version,
    ''' there is no module check. Each line with a batch card and a non-zero difference (CountQty
    ''' minus SOHQty, nulls as 0) is handled. A gain is added to the most recent issue and its last
    ''' load sequence, and a loss is taken back from issues, newest first. With bDoNotCountWIP a
    ''' second pass cuts batch-card WIP that the count did not cover.
    ''' </summary>
    Private Shared Function GetSQL_UpdateBatchCardPartsUsed(ByVal lStocktakeID As Int64, ByVal bDoNotCountWIP As Boolean, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            ' @BatchCardID, @PickQty and the @Seq variables are declared once here and reused by
            ' both passes. The per-line variables they fetch into are declared by
            ' UpdateStocktakeVariance.
            sSQLString &= " DECLARE @BatchCardID AS Bigint " & vbNewLine
            sSQLString &= " DECLARE @PartsID AS Bigint, @AvailQty AS Decimal(18,6), @PickQty AS Decimal(18,6) " & vbNewLine
            sSQLString &= " DECLARE @SeqQuantity AS Decimal(18,6), @SeqPickQty AS Decimal(18,6), @SeqPartID AS Bigint " & vbNewLine
            sSQLString &= " DECLARE Csr Cursor LOCAL FOR" & vbNewLine
            sSQLString &= " SELECT * FROM ( " & vbNewLine
            sSQLString &= "       SELECT ISNULL(SL.CountQty,0) - ISNULL(SL.SOHQty,0) AS SOHQty, SL.BatchCardID, SL.ProductID, SL.Serial_Batch"
            sSQLString &= " , SL.GradeID, SL.UseByDate, SL.MfgDate " & vbNewLine
            sSQLString &= " FROM StocktakeLine AS SL " & vbNewLine
            sSQLString &= " WHERE SL.StocktakeID = " & lStocktakeID & " AND BatchCardID > 0 " & vbNewLine
            sSQLString &= " ) AS Lines WHERE Lines.SOHQty <> 0 " & vbNewLine
            sSQLString &= " OPEN Csr" & vbNewLine
            sSQLString &= " FETCH NEXT FROM Csr " & vbNewLine
            sSQLString &= " INTO @SOHQty, @BatchCardID, @ProductID, @SerialBatch, @GradeID, @UseByDate, @MfgDate " & vbNewLine
            sSQLString &= " WHILE @@FETCH_STATUS = 0" & vbNewLine
            sSQLString &= " BEGIN " & vbNewLine
            ' Gain: the matching parts row with the highest IssueNo takes the whole difference.
            ' Its load sequence with the highest Sequence takes the same amount in both
            ' SeqPickedQty and Quantity.
            sSQLString &= "   IF @SOHQty > 0 " & vbNewLine
            sSQLString &= "   BEGIN " & vbNewLine
            sSQLString &= "       UPDATE FML_BatchCardPartsUsed SET PickedQty = PickedQty + @SOHQty " & vbNewLine
            sSQLString &= "       FROM FML_BatchCardPartsUsed AS PartsUsed" & vbNewLine
            sSQLString &= "       WHERE PartsUsed.ID = (SELECT TOP 1 ID FROM FML_BatchCardPartsUsed AS PartsUsed " & vbNewLine
            sSQLString &= "           WHERE PartsUsed.BatchCardID = @BatchCardID AND PartsUsed.ProductID = @ProductID  " & vbNewLine
            sSQLString &= "           AND PartsUsed.SerialBatch = @SerialBatch " & vbNewLine
            sSQLString &= "           AND PartsUsed.GradeID = @GradeID " & vbNewLine
            sSQLString &= "           AND (PartsUsed.UseByDate = @UseByDate OR (PartsUsed.UseByDate IS NULL AND @UseByDate IS NULL)) " & vbNewLine
            sSQLString &= "           AND (PartsUsed.MfgDate = @MfgDate OR (PartsUsed.MfgDate IS NULL AND @MfgDate IS NULL)) " & vbNewLine
            sSQLString &= "           ORDER BY IssueNo DESC " & vbNewLine
            sSQLString &= "       ) " & vbNewLine
            sSQLString &= "       UPDATE FML_BatchCardLoadSeq SET SeqPickedQty = SeqPickedQty + @SOHQty, Quantity = Quantity + @SOHQty FROM FML_BatchCardLoadSeq AS LoadSeq" & vbNewLine
            sSQLString &= "       WHERE LoadSeq.ID = (SELECT TOP 1 ID FROM FML_BatchCardLoadSeq AS LoadSeq"
            sSQLString &= "       WHERE LoadSeq.BatchCardPartsUsedID = (SELECT TOP 1 ID FROM FML_BatchCardPartsUsed AS PartsUsed " & vbNewLine
            sSQLString &= "           WHERE PartsUsed.BatchCardID = @BatchCardID AND PartsUsed.ProductID = @ProductID  " & vbNewLine
            sSQLString &= "           AND PartsUsed.SerialBatch = @SerialBatch " & vbNewLine
            sSQLString &= "           AND PartsUsed.GradeID = @GradeID " & vbNewLine
            sSQLString &= "           AND (PartsUsed.UseByDate = @UseByDate OR (PartsUsed.UseByDate IS NULL AND @UseByDate IS NULL)) " & vbNewLine
            sSQLString &= "           AND (PartsUsed.MfgDate = @MfgDate OR (PartsUsed.MfgDate IS NULL AND @MfgDate IS NULL)) " & vbNewLine
            sSQLString &= "           ORDER BY IssueNo DESC ) " & vbNewLine
            sSQLString &= "       ORDER BY Sequence DESC) " & vbNewLine
            sSQLString &= "   END " & vbNewLine
            ' Loss: parts rows are walked by IssueNo descending, and each gives back at most its
            ' open quantity, PickedQty minus UsedQty. Example: a difference of -6 with open
            ' quantities 4 then 5: the first row gives -4, leaving -2; the second gives -2,
            ' leaving 0 and ending the loop.
            sSQLString &= "   ELSE " & vbNewLine
            sSQLString &= "   BEGIN " & vbNewLine
            sSQLString &= "       DECLARE Csr2 Cursor LOCAL FOR "
            sSQLString &= "           SELECT ID, PickedQty - UsedQty AS AvailQty FROM FML_BatchCardPartsUsed AS PartsUsed " & vbNewLine
            sSQLString &= "           WHERE PartsUsed.BatchCardID = @BatchCardID AND PartsUsed.ProductID = @ProductID  " & vbNewLine
            sSQLString &= "           AND PartsUsed.SerialBatch = @SerialBatch " & vbNewLine
            sSQLString &= "           AND PartsUsed.GradeID = @GradeID " & vbNewLine
            sSQLString &= "           AND (PartsUsed.UseByDate = @UseByDate OR (PartsUsed.UseByDate IS NULL AND @UseByDate IS NULL)) " & vbNewLine
            sSQLString &= "           AND (PartsUsed.MfgDate = @MfgDate OR (PartsUsed.MfgDate IS NULL AND @MfgDate IS NULL)) " & vbNewLine
            sSQLString &= "           ORDER BY IssueNo DESC " & vbNewLine
            sSQLString &= "       OPEN Csr2" & vbNewLine
            sSQLString &= "       FETCH NEXT FROM Csr2 " & vbNewLine
            sSQLString &= "           INTO @PartsID, @AvailQty " & vbNewLine
            sSQLString &= "       WHILE @SOHQty <> 0 AND @@FETCH_STATUS = 0 " & vbNewLine
            sSQLString &= "       BEGIN " & vbNewLine
            sSQLString &= "           IF @AvailQty > ABS(@SOHQty) " & vbNewLine
            sSQLString &= "               SET @PickQty = @SOHQty " & vbNewLine
            sSQLString &= "           ELSE " & vbNewLine
            sSQLString &= "               SET @PickQty = @AvailQty * -1 " & vbNewLine
            sSQLString &= "           SET @SOHQty = @SOHQty - @PickQty " & vbNewLine
            sSQLString &= "           UPDATE FML_BatchCardPartsUsed SET PickedQty = PickedQty + @PickQty WHERE ID = @PartsID " & vbNewLine
            ' Each amount taken from a parts row is spread the same way over that row's load
            ' sequences. Each sequence gives at most SeqPickedQty minus SeqUsedQty, until nothing
            ' is left or the sequences run out.
            sSQLString &= "           DECLARE CsrLoadSeq Cursor LOCAL FOR " & vbNewLine
            sSQLString &= "               SELECT SeqPickedQty - SeqUsedQty AS Quantity, ID FROM FML_BatchCardLoadSeq AS LoadSeq "
            sSQLString &= "               WHERE LoadSeq.BatchCardPartsUsedID = @PartsID" & vbNewLine
            sSQLString &= "           OPEN CsrLoadSeq " & vbNewLine
            sSQLString &= "           FETCH NEXT FROM CsrLoadSeq INTO @SeqQuantity, @SeqPartID" & vbNewLine
            sSQLString &= "           WHILE @PickQty <> 0 AND @@FETCH_STATUS = 0 " & vbNewLine
            sSQLString &= "           BEGIN " & vbNewLine
            sSQLString &= "               IF @SeqQuantity > ABS(@PickQty) " & vbNewLine
            sSQLString &= "                   SET @SeqPickQty = @PickQty " & vbNewLine
            sSQLString &= "               ELSE " & vbNewLine
            sSQLString &= "                   SET @SeqPickQty = @SeqQuantity * -1"
            sSQLString &= "               SET @PickQty = @PickQty - @SeqPickQty " & vbNewLine
            sSQLString &= "               UPDATE FML_BatchCardLoadSeq SET SeqPickedQty = SeqPickedQty + @SeqPickQty"
            sSQLString &= "               , Quantity = Quantity + @SeqPickQty WHERE ID = @SeqPartID " & vbNewLine
            sSQLString &= "               FETCH NEXT FROM CsrLoadSeq INTO @SeqQuantity, @SeqPartID" & vbNewLine
            sSQLString &= "           END " & vbNewLine
            sSQLString &= "           CLOSE CsrLoadSeq " & vbNewLine
            sSQLString &= "           DEALLOCATE CsrLoadSeq " & vbNewLine
            sSQLString &= "           FETCH NEXT FROM Csr2 " & vbNewLine
            sSQLString &= "               INTO @PartsID, @AvailQty " & vbNewLine
            sSQLString &= "       END " & vbNewLine
            ' Any loss left after all parts rows are exhausted raises a severity 11 error carrying
            ' the batch number. The client library reports that as an error on the executing call.
            sSQLString &= "       IF @SOHQty <> 0 " & vbNewLine
            sSQLString &= "       BEGIN " & vbNewLine
            sSQLString &= "           DECLARE @BatchNumber AS NVarchar(40), @ErrMsg AS NVarchar(200) " & vbNewLine
            sSQLString &= "           SET @BatchNumber = (SELECT BatchNumber FROM FML_BatchCard WHERE ID = @BatchCardID)" & vbNewLine
            sSQLString &= "           SET @ErrMsg = 'Attempting to reduce stock picked for ' + @BatchNumber + ' to less than already used, please correct'" & vbNewLine
            sSQLString &= "           RAISERROR (@ErrMsg,11,1)" & vbNewLine
            sSQLString &= "       END " & vbNewLine
            sSQLString &= "       CLOSE Csr2 " & vbNewLine
            sSQLString &= "       DEALLOCATE Csr2 " & vbNewLine
            sSQLString &= "   END " & vbNewLine
            sSQLString &= "   FETCH NEXT FROM Csr " & vbNewLine
            sSQLString &= "   INTO @SOHQty, @BatchCardID, @ProductID, @SerialBatch, @GradeID, @UseByDate, @MfgDate " & vbNewLine
            sSQLString &= " END " & vbNewLine
            sSQLString &= " CLOSE Csr " & vbNewLine
            sSQLString &= " DEALLOCATE Csr " & vbNewLine

            ' The WIP pass mirrors the job version but walks batch-card parts by BatchCardID, then
            ' by IssueNo descending, and it does not require CountQty to differ from SOHQty. Each
            ' cut is also taken off the part's load sequences, with @PickQty set to minus the cut
            ' before that walk.
            If bDoNotCountWIP Then
                sSQLString &= " DECLARE @BatchWIPQty AS Decimal(18,6), @BatchPartID AS Bigint"
                sSQLString &= " DECLARE Csr Cursor LOCAL FOR" & vbNewLine
                sSQLString &= "       SELECT CountQty, WIPQty, PrincipalID, ProductID, Serial_Batch, MfgDate, UseByDate, GradeID, ID FROM StocktakeLine" & vbNewLine
                sSQLString &= "       WHERE WIPQty <> 0 AND WIPQty > CountQty AND StocktakeID = " & lStocktakeID & vbNewLine & vbNewLine
                sSQLString &= " OPEN Csr" & vbNewLine
                sSQLString &= " FETCH NEXT FROM Csr " & vbNewLine
                sSQLString &= " INTO @CountQty, @WIPQty, @PrincipalID, @ProductID, @SerialBatch, @MfgDate, @UseByDate, @GradeID, @StocktakeLineID "
                sSQLString &= " WHILE @@FETCH_STATUS = 0" & vbNewLine
                sSQLString &= " BEGIN " & vbNewLine
                sSQLString &= "   DECLARE Csr2 CURSOR LOCAL FOR " & vbNewLine
                sSQLString &= "   SELECT FML_BatchCardPartsUsed.PickedQty - FML_BatchCardPartsUsed.UsedQty AS WIPQty, ID, BatchCardID "
                sSQLString &= "  FROM FML_BatchCardPartsUsed " & vbNewLine
                sSQLString &= "   WHERE FML_BatchCardPartsUsed.PickedQty > FML_BatchCardPartsUsed.UsedQty "
                sSQLString &= "   AND FML_BatchCardPartsUsed.ProductID = @ProductID " & vbNewLine
                sSQLString &= "   AND SerialBatch = @SerialBatch " & vbNewLine
                sSQLString &= "   AND GradeID = @GradeID " & vbNewLine
                sSQLString &= "   AND ((UseByDate IS NULL AND @UseByDate IS NULL) OR UseByDate = @UseByDate) "
                sSQLString &= "   AND ((MfgDate IS NULL AND @MfgDate IS NULL) OR MfgDate = @MfgDate) "
                sSQLString &= "   ORDER BY BatchCardID, IssueNo DESC " & vbNewLine
                sSQLString &= "   OPEN Csr2 " & vbNewLine
                sSQLString &= "   FETCH NEXT FROM Csr2 " & vbNewLine
                sSQLString &= "   INTO @BatchWIPQty, @BatchPartID, @BatchCardID "
                sSQLString &= "   WHILE @@FETCH_STATUS = 0" & vbNewLine
                sSQLString &= "   BEGIN " & vbNewLine
                sSQLString &= "       IF @BatchWIPQty > @CountQty " & vbNewLine
                sSQLString &= "       BEGIN " & vbNewLine
                sSQLString &= "           SET @PickQty = (@BatchWIPQty - @CountQty) * -1"
                sSQLString &= "           UPDATE FML_BatchCardPartsUsed SET PickedQty = PickedQty - (@BatchWIPQty - @CountQty) " & vbNewLine
                sSQLString &= "           FROM FML_BatchCardPartsUsed WHERE ID = @BatchPartID " & vbNewLine
                sSQLString &= "           INSERT INTO StocktakeWIPAffected(StocktakeID, StocktakeLineID, BatchCardID, AlterQty) "
                sSQLString &= "           VALUES (" & lStocktakeID & ", @StocktakeLineID, @BatchCardID, @BatchWIPQty - @CountQty) " & vbNewLine
                sSQLString &= "           DECLARE CsrLoadSeq Cursor LOCAL FOR " & vbNewLine
                sSQLString &= "               SELECT SeqPickedQty - SeqUsedQty AS Quantity, ID FROM FML_BatchCardLoadSeq AS LoadSeq "
                sSQLString &= "               WHERE LoadSeq.BatchCardPartsUsedID = @BatchPartID" & vbNewLine
                sSQLString &= "           OPEN CsrLoadSeq " & vbNewLine
                sSQLString &= "           FETCH NEXT FROM CsrLoadSeq INTO @SeqQuantity, @SeqPartID" & vbNewLine
                sSQLString &= "           WHILE @PickQty <> 0 AND @@FETCH_STATUS = 0 " & vbNewLine
                sSQLString &= "           BEGIN " & vbNewLine
                sSQLString &= "               IF @SeqQuantity > ABS(@PickQty) " & vbNewLine
                sSQLString &= "                   SET @SeqPickQty = @PickQty " & vbNewLine
                sSQLString &= "               ELSE " & vbNewLine
                sSQLString &= "                   SET @SeqPickQty = @SeqQuantity * -1"
                sSQLString &= "               SET @PickQty = @PickQty - @SeqPickQty " & vbNewLine
                sSQLString &= "               UPDATE FML_BatchCardLoadSeq SET SeqPickedQty = SeqPickedQty + @SeqPickQty"
                sSQLString &= "               , Quantity = Quantity + @SeqPickQty WHERE ID = @SeqPartID " & vbNewLine
                sSQLString &= "               FETCH NEXT FROM CsrLoadSeq INTO @SeqQuantity, @SeqPartID" & vbNewLine
                sSQLString &= "           END " & vbNewLine
                sSQLString &= "           CLOSE CsrLoadSeq " & vbNewLine
                sSQLString &= "           DEALLOCATE CsrLoadSeq " & vbNewLine
                sSQLString &= "       END " & vbNewLine
                sSQLString &= "       SET @CountQty = @CountQty - @BatchWIPQty " & vbNewLine
                sSQLString &= "       IF @CountQty < 0 SET @CountQty = 0 " & vbNewLine
                sSQLString &= "       FETCH NEXT FROM Csr2 " & vbNewLine
                sSQLString &= "       INTO @BatchWIPQty, @BatchPartID, @BatchCardID "
                sSQLString &= "   END -- Parts Used Loop" & vbNewLine
                sSQLString &= "   CLOSE Csr2 " & vbNewLine
                sSQLString &= "   DEALLOCATE Csr2 " & vbNewLine
                sSQLString &= "   FETCH NEXT FROM Csr " & vbNewLine
                sSQLString &= "   INTO @CountQty, @WIPQty, @PrincipalID, @ProductID, @SerialBatch, @MfgDate, @UseByDate, @GradeID, @StocktakeLineID "
                sSQLString &= " END " & vbNewLine
                sSQLString &= " CLOSE Csr " & vbNewLine
                sSQLString &= " DEALLOCATE Csr " & vbNewLine
            End If
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString
    End Function
    ''' <summary>
    ''' Builds an INSERT ... SELECT of STOCKADJUST transactions from the lines of a stocktake,
    ''' selecting lines only while its status is EntryCompleted. The initial form posts count
    ''' differences and, for moved lines, removes the stock from the original bin. The second form
    ''' posts CountQty into the new bin for moved lines only. TransactionQty always equals Qty, and
    ''' the UOM is the product's SOH unit from ProdAltUOM; because that join is INNER, a product
    ''' without such a row gets no transaction.
    ''' </summary>
    Private Shared Function GetSQL_InsertStockTransactions(ByVal lStocktakeID As Int64, ByVal bIsInitialStatement As Boolean, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            sSQLString &= "INSERT INTO [WMS_StockTransaction] " & vbNewLine
            sSQLString &= " ( " & vbNewLine
            sSQLString &= "   [PrincipalID] " & vbNewLine
            sSQLString &= "  ,[ProductID] " & vbNewLine
            sSQLString &= "  ,[WarehouseID] " & vbNewLine
            sSQLString &= "  ,[BinLocationID] " & vbNewLine
            sSQLString &= "  ,[Serial_Batch] " & vbNewLine
            sSQLString &= "  ,[GradeID] " & vbNewLine
            sSQLString &= "  ,[UseByDate] " & vbNewLine
            sSQLString &= "  ,[MfgDate] " & vbNewLine
            sSQLString &= "  ,[Qty] " & vbNewLine
            sSQLString &= "  ,[TransactionDate] " & vbNewLine
            sSQLString &= "  ,[DocumentDate] " & vbNewLine
            sSQLString &= "  ,[TransactionType] " & vbNewLine
            sSQLString &= "  ,[ReferenceID] " & vbNewLine
            sSQLString &= "  ,[UserID] " & vbNewLine
            sSQLString &= "  ,[ReasonID] " & vbNewLine
            sSQLString &= "  ,[UOMID] " & vbNewLine
            sSQLString &= "  ,[TransactionQty] " & vbNewLine
            sSQLString &= "  ,[PackageID] " & vbNewLine
            sSQLString &= "  ,[ManualReason] " & vbNewLine
            sSQLString &= " ) " & vbNewLine
            sSQLString &= " SELECT " & vbNewLine
            sSQLString &= "   SL.[PrincipalID] " & vbNewLine
            sSQLString &= "  ,SL.[ProductID] " & vbNewLine
            sSQLString &= "  ,SL.[WarehouseID] " & vbNewLine

            ' In the initial form, moved lines are booked against their original bin.
            ' OrigBinLocationID 0 marks a line with no original bin, and such a line is treated as
            ' not moved.
            If bIsInitialStatement Then
                sSQLString &= "  ,CASE WHEN SL.OrigBinLocationID <> SL.BinLocationID AND SL.OrigBinLocationID > 0 THEN "
                sSQLString &= "       SL.[OrigBinLocationID] " & vbNewLine
                sSQLString &= "  ELSE " & vbNewLine
                sSQLString &= "       SL.[BinLocationID] " & vbNewLine
                sSQLString &= "  END AS BinLocationID " & vbNewLine
            Else
                sSQLString &= " ,  SL.[BinLocationID] " & vbNewLine
            End If

            sSQLString &= "  ,SL.[Serial_Batch] " & vbNewLine
            sSQLString &= "  ,SL.[GradeID] " & vbNewLine
            sSQLString &= "  ,SL.[UseByDate] " & vbNewLine
            sSQLString &= "  ,SL.[MfgDate] " & vbNewLine

            ' Quantity cases, first match wins. A moved line gives minus SOHQty. A line with WIP
            ' whose count is below the WIP gives minus (SOHQty minus WIPQty). Otherwise the
            ' quantity is CountQty minus SOHQty. Example: SOH 10, WIP 4 and count 2 give -6 here;
            ' with bDoNotCountWIP, GetSQL_InsertStockTransReduceWIP adds -2, for a total of -8,
            ' which is 2 minus 10.
            If bIsInitialStatement Then
                sSQLString &= "  , CASE WHEN SL.OrigBinLocationID <> SL.BinLocationID AND SL.OrigBinLocationID > 0 THEN "
                sSQLString &= "       SL.SOHQty * -1" & vbNewLine
                sSQLString &= "  WHEN SL.WIPQty <> 0 AND SL.CountQty < SL.WIPQty THEN " & vbNewLine
                sSQLString &= "       ISNULL(SL.SOHQty - SL.WIPQty, 0) * -1 " & vbNewLine
                sSQLString &= "  ELSE " & vbNewLine
                sSQLString &= "       ISNULL(SL.CountQty - SL.SOHQty,0) " & vbNewLine
                sSQLString &= "  END AS [Qty] " & vbNewLine
            Else
                sSQLString &= " , SL.CountQty AS Qty" & vbNewLine
            End If


            ' TransactionDate is the posting time. DocumentDate, below, is the stocktake's
            ' creation date with the time dropped.
            sSQLString &= "  ,getdate() " & vbNewLine
            'Adjust the date use by transaction in coming future so that they can be picked
            '   This workaround is used because After Import an entry cannot be inserted with a future transaction date
            '   and cannot be transfered or picked after that
            sSQLString &= "  , CAST(CAST(DATEPART(YEAR,S.DateCreated) AS NVarchar(4)) + '-' "
            sSQLString &= "    + CAST(DATEPART(Month,S.DateCreated) AS NVarchar(2)) + '-' "
            sSQLString &= "    + CAST(DATEPART(Day,S.DateCreated) AS NVarchar(2)) AS DateTime)" & vbNewLine

            sSQLString &= "  ," & DBStructure.StockTransType.STOCKADJUST & vbNewLine
            ' ReferenceID is the stocktake ID. UpdateStocktakeVariance finds the transactions to
            ' apply by this value together with STOCKADJUST.
            sSQLString &= "  ," & lStocktakeID & vbNewLine
            sSQLString &= "  ," & typConnection.chlHandler.UserID & vbNewLine
            sSQLString &= "  , SL.[ReasonID] " & vbNewLine
            sSQLString &= "  ,ProdAltUOM.[ID] " & vbNewLine
            If bIsInitialStatement Then
                sSQLString &= "  , CASE WHEN SL.OrigBinLocationID <> SL.BinLocationID AND SL.OrigBinLocationID > 0 THEN "
                sSQLString &= "       SL.SOHQty * -1" & vbNewLine
                sSQLString &= "  WHEN SL.WIPQty <> 0 AND SL.CountQty < SL.WIPQty THEN " & vbNewLine
                sSQLString &= "       ISNULL(SL.SOHQty - SL.WIPQty, 0) * -1 " & vbNewLine
                sSQLString &= "  ELSE " & vbNewLine
                sSQLString &= "       ISNULL(SL.CountQty - SL.SOHQty,0) " & vbNewLine
                sSQLString &= "  END AS [TransactionQty] " & vbNewLine

            Else
                sSQLString &= " , SL.CountQty AS [TransactionQty] " & vbNewLine
            End If

            sSQLString &= " , SL.PackageID " & vbNewLine
            sSQLString &= " , ISNULL(SL.ManualReason, '') AS ManualReason " & vbNewLine
            sSQLString &= " FROM [Stocktake] [S] " & vbNewLine
            sSQLString &= "      INNER JOIN [StocktakeLine] [SL] ON (S.ID = SL.StocktakeID "
            ' The status test sits in the join, so once the stocktake leaves EntryCompleted no row
            ' is selected and the insert adds nothing.
            sSQLString &= " AND S.StocktakeStatusID = " & clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStocktakeStatus.EntryCompleted, ReturnTypes.NumField1) & ")" & vbNewLine
            sSQLString &= "      INNER JOIN [Product] [Prod] ON SL.ProductID = Prod.ID " & vbNewLine
            sSQLString &= "      INNER JOIN [ProdAltUOM] ON (ProdAltUOM.ProductID = Prod.ID AND ProdAltUOM.UOMID = Prod.SOH_UOMID) " & vbNewLine
            sSQLString &= " WHERE S.ID = " & lStocktakeID & " AND "
            ' Initial-form row filter: a changed count not explained by WIP (no WIP, WIP below
            ' SOHQty, or count above SOHQty), or a count below a positive WIP, or a bin move. A
            ' null CountQty leaves the difference unknown, so uncounted lines are taken only when
            ' moved. The second form keeps just the bin-move test.
            If bIsInitialStatement Then
                'initially just insert the changed line
                sSQLString &= " (((SL.CountQty - SL.SOHQty) <> 0 AND (SL.WIPQty = 0 OR SL.WIPQty < SL.SOHQty OR SL.CountQty > SL.SOHQty)) OR "
                sSQLString &= " (SL.CountQty < SL.WIPQty AND SL.WIPQty > 0) OR " & vbNewLine
            End If
            sSQLString &= " (SL.BinLocationID <> SL.OrigBinLocationID AND SL.OrigBinLocationID > 0) " & vbNewLine
            If bIsInitialStatement Then sSQLString &= " )" & vbNewLine
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString
    End Function
    ''' <summary>
    ''' Posts the part of each line's WIP that the count did not cover into the warehouse's WIP bin.
    ''' For lines with positive WIPQty and CountQty below it, Qty is CountQty minus WIPQty, which is
    ''' always negative. ReasonID is 0 and no PackageID is written. The variable names declared here
    ''' must not be declared elsewhere in the same batch.
    ''' </summary>
    Private Shared Function GetSQL_InsertStockTransReduceWIP(ByVal lStocktakeID As Int64, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            sSQLString &= " DECLARE @WarehouseID AS Bigint, @DateCreated AS DateTime, @WIPBinID AS Bigint " & vbNewLine
            sSQLString &= " SELECT @WarehouseID = WarehouseID, @DateCreated = DateCreated FROM Stocktake WHERE ID = " & lStocktakeID & vbNewLine
            ' The WIP bin comes from WMS_Warehouse.WIPBinLocationID of the stocktake's warehouse,
            ' so every such transaction lands in that one bin, whatever bin the line was in.
            sSQLString &= " SET @WIPBinID = (SELECT WIPBinLocationID FROM WMS_Warehouse WHERE ID = @WarehouseID) " & vbNewLine
            sSQLString &= "   INSERT INTO WMS_StockTransaction( " & vbNewLine
            sSQLString &= "    [PrincipalID] " & vbNewLine
            sSQLString &= "   ,[ProductID] " & vbNewLine
            sSQLString &= "   ,[WarehouseID] " & vbNewLine
            sSQLString &= "   ,[BinLocationID] " & vbNewLine
            sSQLString &= "   ,[Serial_Batch] " & vbNewLine
            sSQLString &= "   ,[GradeID] " & vbNewLine
            sSQLString &= "   ,[UseByDate] " & vbNewLine
            sSQLString &= "   ,[MfgDate] " & vbNewLine
            sSQLString &= "   ,[Qty] " & vbNewLine
            sSQLString &= "   ,[TransactionDate] " & vbNewLine
            sSQLString &= "   ,[DocumentDate] " & vbNewLine
            sSQLString &= "   ,[TransactionType] " & vbNewLine
            sSQLString &= "   ,[ReferenceID] " & vbNewLine
            sSQLString &= "   ,[UserID] " & vbNewLine
            sSQLString &= "   ,[ReasonID] " & vbNewLine
            sSQLString &= "   ,[UOMID] " & vbNewLine
            sSQLString &= "   ,[TransactionQty] " & vbNewLine
            sSQLString &= "   ) " & vbNewLine
            sSQLString &= "   SELECT StocktakeLine.PrincipalID, StocktakeLine.ProductID, @WarehouseID, @WIPBinID, Serial_Batch, GradeID, UseByDate, MfgDate, CountQty - WIPQty AS Qty, GetDate()"
            sSQLString &= "   , CAST(CAST(DATEPART(YEAR,@DateCreated) AS NVarchar(4)) + '-' "
            sSQLString &= "    + CAST(DATEPART(Month,@DateCreated) AS NVarchar(2)) + '-' "
            sSQLString &= "    + CAST(DATEPART(Day,@DateCreated) AS NVarchar(2)) AS DateTime)" & vbNewLine
            sSQLString &= "   , " & DBStructure.StockTransType.STOCKADJUST & ", " & lStocktakeID & ", " & typConnection.chlHandler.UserID & ", 0, ProdAltUOM.ID, CountQty - WIPQty AS TransQty " & vbNewLine
            sSQLString &= "   FROM StocktakeLine"
            sSQLString &= "   INNER JOIN Product ON Product.ID = StocktakeLine.ProductID "
            sSQLString &= "   INNER JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID AND ProdAltUOM.UOMID = Product.SOH_UOMID "
            sSQLString &= "   WHERE StocktakeLine.WIPQty > 0 AND StocktakeLine.CountQty < StocktakeLine.WIPQty " & vbNewLine
            sSQLString &= "   AND StocktakeLine.StocktakeID = " & lStocktakeID
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString
    End Function
    ''' <summary>
    ''' Returns the IDs of every other stocktake at EntryCompleted. It returns Nothing when the
    ''' query fails or when any of those stocktakes is locked. The lock check uses the
    ''' RECORD_LOCK_TYPE parameter and, on a lock, shows a message with that stocktake's SnapshotNo
    ''' and the lock type. An empty list means there are none.
    ''' </summary>
    Private Shared Function GetOtherStocktakesForUpdate(ByVal lExistStocktakeID As Int64, ByVal typConnection As clsConnectionVars) As List(Of Int64)
        Dim lStockTakeList As New List(Of Int64)
        Try
            Dim sSQLString As String = ""
            sSQLString = "SELECT ID, SnapshotNo FROM Stocktake WHERE "
            sSQLString &= " StocktakeStatusID = " & clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStocktakeStatus.EntryCompleted, ReturnTypes.NumField1)
            sSQLString &= " AND ID <> " & lExistStocktakeID
            Dim dtsExistStocktakes As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQLString)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsExistStocktakes)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return Nothing
                Case DBConnector.TrueFalseErrorType.False
                    Dim lRecSetting As Int64 = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.ID, "164", SearchParam_SortByTypes.NumField1)
                    Dim slType As String = ""
                    For ii As Int32 = 0 To dtsExistStocktakes.Tables(0).Rows.Count - 1
                        Dim lOtherStocktakeID As Int64 = dtsExistStocktakes.Tables(0).Rows(ii)("ID")
                        If clsRecordLock.CheckLock(lRecSetting, lOtherStocktakeID, False, typConnection, slType) <> DBConnector.TrueFalseErrorType.False Then
                            typConnection.chlHandler.MLMsg_Handler("clsStocktake_2", MsgBoxStyle.Exclamation, dtsExistStocktakes.Tables(0).Rows(ii)("SnapshotNo").ToString, slType)
                            Return Nothing
                        End If
                        lStockTakeList.Add(lOtherStocktakeID)
                    Next
                Case Else

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return lStockTakeList
    End Function

    ''' <summary>
    ''' Returns a cursor batch that renumbers StocktakeLine.LineNo in ID order. Normally numbering
    ''' restarts at 1 across every line of the stocktake. With bAddFinProdsToStocktake only PageNo
    ''' 999 lines are renumbered, continuing after the highest LineNo taken over all lines, PageNo
    ''' 999 ones included. Example: a highest LineNo of 43 and three PageNo 999 lines give them 44,
    ''' 45 and 46.
    ''' </summary>
    Public Shared Function GetSQL_UpdateLineNo(ByVal lStocktakeID As Int64, ByVal bAddFinProdsToStocktake As Boolean,
                                               ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try

            sSQLString &= " DECLARE @StocktakeID AS BIGINT "
            sSQLString &= " DECLARE @LineID AS BIGINT" & vbTab
            sSQLString &= " DECLARE @LineNo AS BIGINT "
            sSQLString &= " SET @StocktakeID = " & lStocktakeID

            If bAddFinProdsToStocktake Then
                'Get the last line number
                sSQLString &= " SET @LineNo = (SELECT MAX([LineNo]) AS [LineNo] FROM StocktakeLine WHERE StocktakeID = " & lStocktakeID & ")" & vbNewLine
                sSQLString &= " IF @LineNo IS NULL " & vbNewLine
                sSQLString &= "       SET @LineNo = 0 " & vbNewLine
            Else
                sSQLString &= " SET @LineNo = 0 "
            End If
            sSQLString &= " DECLARE Csr CURSOR FOR"
            sSQLString &= " 	SELECT"
            sSQLString &= " 	    [ID]"
            sSQLString &= " 	FROM "
            sSQLString &= " 	    	[StocktakeLine]"
            sSQLString &= " 	WHERE "
            sSQLString &= " 		[StocktakeID] = @StocktakeID"
            If bAddFinProdsToStocktake Then
                sSQLString &= "   AND PageNo = 999 "
            End If

            sSQLString &= " 	ORDER BY [ID]"
            sSQLString &= " OPEN Csr"
            sSQLString &= " FETCH NEXT FROM Csr INTO @LineID"
            sSQLString &= " WHILE @@FETCH_STATUS = 0"
            sSQLString &= " BEGIN"
            sSQLString &= " 	SET @LineNo = @LineNo + 1"
            sSQLString &= " 	UPDATE [StocktakeLine] SET [LineNo] = @LineNo WHERE [ID] = @LineID"
            sSQLString &= " 	FETCH NEXT FROM Csr INTO @LineID"
            sSQLString &= " END"
            sSQLString &= " CLOSE Csr"
            sSQLString &= " DEALLOCATE Csr"

        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString
    End Function
    ''' <summary>
    ''' Returns a batch that inserts the generated lines of a stocktake and marks the stock they
    ''' cover as held. Lines come from the generation form of GetSQL_StocktakeLines. After the
    ''' insert it flags bins, adds per-product SOH to WMS_ProdWH.StocktakeQty, flags packages and,
    ''' for a full-warehouse stocktake, flags the warehouse. In add-finished-stock mode each
    ''' follow-up step is limited to PageNo 999 lines, so holds already on the stocktake are not
    ''' added twice.
    ''' </summary>
    Public Shared Function GetSQL_Insert_StocktakeLine_SQL(ByVal typStocktake As cls_Stocktake, ByVal bSortByProductGroup As Boolean _
                 , ByVal bSortByProductDesc As Boolean, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            sSQLString &= "DECLARE @LineNo AS BIGINT"
            ' In add-finished-stock mode, numbering continues after the highest existing LineNo;
            ' otherwise @LineNo stays null and the IF below sets it to 0. Example: existing lines
            ' up to 120 and five new rows give LineNo 121 to 125.
            If typStocktake._AddFinStockToStocktake Then
                'Get the last line number
                sSQLString &= " SET @LineNo = (SELECT MAX([LineNo]) AS [LineNo] FROM StocktakeLine WHERE StocktakeID = " & typStocktake.ID & ")" & vbNewLine
            End If
            sSQLString &= " IF @LineNo IS NULL " & vbNewLine
            sSQLString &= "       SET @LineNo = 0 " & vbNewLine
            sSQLString &= " INSERT INTO [StocktakeLine] "
            sSQLString &= " ( "
            sSQLString &= "  [StocktakeID] "
            sSQLString &= ", [WHBatchBinID] "
            sSQLString &= ", [WarehouseID] "
            sSQLString &= ", [PrincipalID] "
            sSQLString &= ", [BinLocationID] "
            sSQLString &= ", [OrigBinLocationID] "
            sSQLString &= ", [ProductID] "
            sSQLString &= ", [Serial_Batch] "
            sSQLString &= ", [GradeID] "
            sSQLString &= ", [UseByDate] "
            sSQLString &= ", [MfgDate] "
            sSQLString &= ", [SOHQty] "
            sSQLString &= ", [CountQty] "
            sSQLString &= ", [PageNo] "
            sSQLString &= ", [LineNo] "
            sSQLString &= ", [ReservedQty] "
            sSQLString &= ", [JobID] "
            sSQLString &= ", [PackageID] "
            sSQLString &= ", [LooseStockQty] "
            sSQLString &= ", [BatchCardID] "
            sSQLString &= ", [PreCounted] "
            sSQLString &= ", [WIPQty] "
            sSQLString &= " ) " & vbNewLine
            sSQLString &= " SELECT "
            sSQLString &= " " & typStocktake.ID & " AS ID " & vbNewLine
            sSQLString &= " , [WHBatchBinID] "
            sSQLString &= " , [WarehouseID] "
            sSQLString &= " , [PrincipalID] "
            sSQLString &= " , [BinLocationID] "
            ' OrigBinLocationID starts equal to BinLocationID. The variance SQL treats any later
            ' difference as a bin move.
            sSQLString &= " , [BinLocationID] AS OrigBinLocationID "
            sSQLString &= " , [ProductID] "
            sSQLString &= " , [Serial_Batch] "
            sSQLString &= " , [GradeID] "
            sSQLString &= " , [UseByDate] "
            sSQLString &= " , [MfgDate] "
            sSQLString &= " , [SOHQty] "
            ' CountQty starts null, meaning not counted; IsStocktakeInComplete and the variance
            ' SQL depend on that.
            sSQLString &= " , NULL "
            ' New lines go on page 1, or on page 999 when adding finished stock. PageNo 999 is the
            ' value the follow-up updates here and GetSQL_UpdateLineNo filter on.
            If typStocktake._AddFinStockToStocktake Then
                sSQLString &= ", 999 "
            Else
                sSQLString &= " , 1  "
            End If

            sSQLString &= " , [DataTable].[LineNo] + @LineNo AS [LineNo] "
            sSQLString &= " , [ReservedQty] "
            sSQLString &= ", [JobID] "
            ' Negative PackageIDs from the stock source are stored as 0, so those lines carry no
            ' package link.
            sSQLString &= ", CASE WHEN [PackageID] < 0 THEN " & vbNewLine
            sSQLString &= "       0 " & vbNewLine
            sSQLString &= "  ELSE " & vbNewLine
            sSQLString &= "       [PackageID] " & vbNewLine
            sSQLString &= "  END AS PackageID " & vbNewLine
            sSQLString &= ", [LooseStockQty] "
            sSQLString &= ", [BatchCardID] "
            sSQLString &= ", [PreCounted] "
            sSQLString &= ", [WIPQty] "
            sSQLString &= " FROM " & vbNewLine
            sSQLString &= " ( " & vbNewLine
            sSQLString &= GetSQL_StocktakeLines(typStocktake, bSortByProductGroup, bSortByProductDesc, typConnection, True)
            sSQLString &= " ) AS [DataTable]" & vbNewLine & vbNewLine
            ' From here on, the statements read back the lines just inserted, so they must stay
            ' after the INSERT in this batch. The ProductID filter limits them to one product when
            ' the stocktake is for a single product.
            sSQLString &= " UPDATE WMS_ProdWHBatchBin SET InStockTake = " & DBConnector.YesNoType.Yes
            sSQLString &= " FROM WMS_ProdWHBatchbin "
            sSQLString &= " INNER JOIN StocktakeLine ON StocktakeLine.WHBatchBinID = WMS_ProdWHBatchbin.ID "
            sSQLString &= " WHERE StocktakeID = " & typStocktake.ID
            If typStocktake.ProductID > 0 Then sSQLString &= " AND StocktakeLine.ProductID = " & typStocktake.ProductID
            If typStocktake._AddFinStockToStocktake Then sSQLString &= " AND StocktakeLine.PageNo = 999 "
            sSQLString &= Environment.NewLine

            ' StocktakeQty is increased by the summed SOHQty per warehouse and product, and
            ' GetSQL_ReleaseStock subtracts the same sums. Example: two lines of one product with
            ' 4 and 6 add 10.
            sSQLString &= " UPDATE WMS_ProdWH SET StocktakeQty = StocktakeQty + StocktakeLines.SOHQty " & vbNewLine
            sSQLString &= " FROM WMS_ProdWH " & vbNewLine
            sSQLString &= " INNER JOIN ( " & vbNewLine
            sSQLString &= "   SELECT SUM(StocktakeLine.SOHQty) AS SOHQty"
            sSQLString &= " , WMS_ProdWHBatchBin.WarehouseID "
            sSQLString &= " , WMS_ProdWHBatchBin.ProductID "
            sSQLString &= "   FROM StocktakeLine "
            sSQLString &= "   INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = StocktakeLine.WHBatchBinID "
            sSQLString &= "   WHERE StocktakeLine.StocktakeID = " & typStocktake.ID & vbNewLine
            If typStocktake.ProductID > 0 Then sSQLString &= " AND StocktakeLine.ProductID = " & typStocktake.ProductID & vbNewLine
            If typStocktake._AddFinStockToStocktake Then sSQLString &= " AND StocktakeLine.PageNo = 999 "
            sSQLString &= "   GROUP BY WMS_ProdWHBatchBin.WarehouseID, WMS_ProdWHBatchBin.ProductID "
            sSQLString &= " ) AS StocktakeLines ON StocktakeLines.WarehouseID = WMS_ProdWH.WarehouseID " & vbNewLine
            sSQLString &= " AND StocktakeLines.ProductID = WMS_ProdWH.ProductID " & vbNewLine & vbNewLine

            sSQLString &= " UPDATE WMS_Package SET InStocktake = " & DBConnector.YesNoType.Yes & vbNewLine
            sSQLString &= " FROM StocktakeLine " & vbNewLine
            sSQLString &= " INNER JOIN WMS_Package ON WMS_Package.ID = StocktakeLine.PackageID " & vbNewLine
            sSQLString &= " WHERE StocktakeLine.PackageID > 0 AND StocktakeLine.StocktakeID = " & typStocktake.ID
            If typStocktake.ProductID > 0 Then sSQLString &= " AND StocktakeLine.ProductID = " & typStocktake.ProductID
            If typStocktake._AddFinStockToStocktake Then sSQLString &= " AND StocktakeLine.PageNo = 999 "
            sSQLString &= Environment.NewLine & Environment.NewLine

            ' Only a full-warehouse stocktake marks the warehouse itself, and GetSQL_ReleaseStock
            ' clears that mark under the same condition.
            If typStocktake.IsFullWarehouseStocktake = DBConnector.YesNoType.Yes Then sSQLString &= " UPDATE WMS_Warehouse SET InStocktake = " & DBConnector.YesNoType.Yes & " " & _
                            " WHERE ID = " & typStocktake.WarehouseID & vbNewLine


        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString

    End Function
    Private Shared Function GetSQL_ReleaseStock(ByVal lStocktakeID As Int64, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            sSQLString &= " UPDATE WMS_ProdWHBatchBin SET InStockTake = " & DBConnector.YesNoType.No
            sSQLString &= " FROM WMS_ProdWHBatchbin "
            sSQLString &= " INNER JOIN StocktakeLine ON StocktakeLine.WHBatchBinID = WMS_ProdWHBatchbin.ID "
            sSQLString &= " WHERE StocktakeID = " & lStocktakeID
            sSQLString &= " UPDATE WMS_ProdWH SET StocktakeQty = StocktakeQty - StocktakeLines.SOHQty "
            sSQLString &= " FROM WMS_ProdWH "
            sSQLString &= " INNER JOIN ( "
            sSQLString &= "   SELECT SUM(StocktakeLine.SOHQty) AS SOHQty"
            sSQLString &= " , WMS_ProdWHBatchBin.WarehouseID "
            sSQLString &= " , WMS_ProdWHBatchBin.ProductID "
            sSQLString &= "   FROM StocktakeLine "
            sSQLString &= "   INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = StocktakeLine.WHBatchBinID "
            sSQLString &= "   WHERE StocktakeLine.StocktakeID = " & lStocktakeID
            sSQLString &= "   GROUP BY WMS_ProdWHBatchBin.WarehouseID, WMS_ProdWHBatchBin.ProductID "
            sSQLString &= " ) AS StocktakeLines ON StocktakeLines.WarehouseID = WMS_ProdWH.WarehouseID "
            sSQLString &= " AND StocktakeLines.ProductID = WMS_ProdWH.ProductID " & vbNewLine

            sSQLString &= " IF EXISTS(SELECT ID FROM Stocktake WHERE IsFullWarehouseStocktake = " & DBConnector.YesNoType.Yes _
                          & " AND ID = " & lStocktakeID & " ) " & vbNewLine
            sSQLString &= " BEGIN " & vbNewLine
            sSQLString &= "   UPDATE WMS_Warehouse SET InStocktake = " & DBConnector.YesNoType.No & " "
            sSQLString &= "   FROM WMS_Warehouse " & vbNewLine
            sSQLString &= "   INNER JOIN Stocktake ON Stocktake.WarehouseID = WMS_Warehouse.ID "
            sSQLString &= "   WHERE Stocktake.ID = " & lStocktakeID
            sSQLString &= " END " & vbNewLine

            sSQLString &= " UPDATE WMS_Package SET InStocktake =" & DBConnector.YesNoType.No & vbNewLine
            sSQLString &= " FROM StocktakeLine " & vbNewLine
            sSQLString &= " INNER JOIN WMS_Package ON WMS_Package.ID = StocktakeLine.PackageID " & vbNewLine
            sSQLString &= " WHERE StocktakeLine.PackageID > 0 AND StocktakeLine.StocktakeID = " & lStocktakeID & vbNewLine & vbNewLine

            'added to re allocate the order
            If clsClientPreferences.GetClientPrefDefaultID("RE_ALLOCATE_ORDERS_ON_STOCK_RELEASE", typConnection) = clsYesNoVar.Yes(typConnection) Then
                ' With RE_ALLOCATE_ORDERS_ON_STOCK_RELEASE on, customer orders are flagged for
                ' reallocation when they share the warehouse and principal, have a line for a
                ' released product, and are OnHold (or Confirmed, when ALLOCATE_CONFIRMED_ORDERS
                ' is on). The OUTPUT clause collects their IDs, so that one ServerQueue row with
                ' ReferenceID 0 is written only when at least one order was flagged.
                sSQLString &= "DECLARE @UpdatedRows AS TABLE(ID Bigint)" & vbNewLine
                sSQLString &= "UPDATE CustomerOrder " & vbNewLine
                sSQLString &= " SET NeedsReAllocationFlag = " & DBConnector.YesNoType.Yes & vbNewLine
                sSQLString &= " OUTPUT INSERTED.ID INTO @UpdatedRows " & vbNewLine
                sSQLString &= "FROM CustomerOrder "
                sSQLString &= "INNER JOIN CustomerOrderLine ON CustomerOrderLine.CustomerOrderID = CustomerOrder.ID " & vbNewLine
                sSQLString &= "INNER JOIN ( " & vbNewLine
                sSQLString &= "  SELECT StocktakeLine.ProductID, StocktakeLine.WarehouseID, StocktakeLine.PrincipalID " & vbNewLine
                sSQLString &= "  FROM StocktakeLine " & vbNewLine
                sSQLString &= "  WHERE StocktakeLine.StocktakeID = " & lStocktakeID
                sSQLString &= "  GROUP BY StocktakeLine.ProductID, StocktakeLine.WarehouseID, StocktakeLine.PrincipalID"
                sSQLString &= " ) AS StocktakeLines ON StocktakeLines.WarehouseID = CustomerOrder.WarehouseID AND StocktakeLines.PrincipalID = CustomerOrder.PrincipalID "
                sSQLString &= " AND StocktakeLines.ProductID = CustomerOrderLine.ProductID " & vbNewLine
                sSQLString &= " WHERE CustomerOrder.OperationalStatusID IN( " & clsParamVar.GetID(typConnection, clsParamName.CustomerOrderStatus, eCustOrdPhysicalStatus.OnHold, ReturnTypes.NumField1) & vbNewLine
                If clsClientPreferences.GetClientPrefDefaultID("ALLOCATE_CONFIRMED_ORDERS", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    sSQLString &= ", " & clsParamVar.GetID(typConnection, clsParamName.CustomerOrderStatus, eCustOrdPhysicalStatus.Confirmed, ReturnTypes.NumField1)
                End If
                sSQLString &= ") " & vbNewLine

                'Insert servercache event
                sSQLString &= " IF EXISTS(SELECT TOP 1 ID FROM @UpdatedRows) " & vbNewLine
                sSQLString &= "   INSERT INTO ServerQueue(ReferenceTypeEnum, ReferenceID, UserID, LogWhen, ActionEnum) "
                sSQLString &= "   VALUES(" & eServerQueueReferenceType.CustomerOrder & ", 0"
                sSQLString &= ", " & typConnection.chlHandler.UserID & ", GetDate(), " & clsServerCacheEvents.enumServerActionToTake.DoNothing & ") " & vbNewLine

            End If

        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)

        End Try
        Return sSQLString

    End Function
    ''' <summary>
    ''' Returns a batch that writes per-product, per-principal totals to StocktakeCycleCountSummary.
    ''' It applies only to a stocktake with a warehouse, no area, no bin range, and grade mode
    ''' AllGrades or UnGradedOnly. VariancePerc is (count minus system) divided by system, times
    ''' 100, with uncounted lines as 0; it is 999 when the system total is 0, so there is no
    ''' division by zero. Example: system 50 and count 45 give -10.
    ''' </summary>
    Private Shared Function GetSQL_PopulateCycleCountSummary(ByVal lStocktakeID As Int64, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            sSQLString &= " IF EXISTS(SELECT ID FROM Stocktake WHERE WarehouseID > 0 AND AreaID = 0 AND BinLocationID_From = 0 "
            sSQLString &= " AND BinLocationID_To = 0 AND AreaID = 0 AND GradedStockCountEnum IN(" & eStocktakeGradeType.AllGrades & ", " & eStocktakeGradeType.UnGradedOnly & ")"
            sSQLString &= " AND ID = " & lStocktakeID & " ) " & vbNewLine
            sSQLString &= "BEGIN " & vbNewLine
            sSQLString &= "   INSERT INTO StocktakeCycleCountSummary(ProductID, PrincipalID, StocktakeID, SystemQuantity, CountQty, VariancePerc) "
            sSQLString &= "   SELECT "
            sSQLString &= " StocktakeLine.ProductID "
            sSQLString &= ", StocktakeLine.PrincipalID "
            sSQLString &= ", StocktakeLine.StocktakeID "
            sSQLString &= ", SUM(StocktakeLine.SOHQty) AS SystemQuantity "
            sSQLString &= ", ISNULL(SUM(StocktakeLine.CountQty),0) AS CountQty "
            sSQLString &= " , CASE WHEN ISNULL(SUM(StocktakeLine.SOHQty),0) = 0 THEN "
            sSQLString &= "   999 "
            sSQLString &= "   ELSE  ((ISNULL(SUM(StocktakeLine.CountQty),0) - SUM(StocktakeLine.SOHQty)) / SUM(StocktakeLine.SOHQty)) * 100 "
            sSQLString &= "   END AS VariancePerc"
            sSQLString &= " FROM StocktakeLine "
            sSQLString &= " WHERE StocktakeID = " & lStocktakeID & vbNewLine
            sSQLString &= " GROUP BY StocktakeLine.ProductID, StocktakeLine.PrincipalID, StocktakeLine.StocktakeID "
            sSQLString &= "END " & vbNewLine
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString
    End Function
    ''' <summary>
    ''' Returns True when the stock a stocktake would cover has lines with a conflict flag:
    ''' ConflictFlag exactly 1 when bAllowPickJobs, any positive value otherwise. It starts True, so
    ''' a query error reports a conflict. On a hit it runs ResetIncorrectStocktakeFlags for the
    ''' warehouse and counts again, and the second count decides. Only the already-counted,
    ''' needed-until and product-selection filters apply here; the grade and department filters of
    ''' GetSQL_StocktakeLines do not.
    ''' </summary>
    Public Shared Function StocktakeConflictExist(ByVal typStocktake As cls_Stocktake, ByVal bAllowPickJobs As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim BRowExist As Boolean = True
        Try
            Dim sSQLString As String = ""
            sSQLString &= " SELECT COUNT(*) AS [TotalRecord]"
            sSQLString &= " FROM " & vbNewLine
            sSQLString &= " ( " & vbNewLine
            sSQLString &= " SELECT ConflictFlag FROM "
            sSQLString &= GetSQL_GetStocktakeStock(typStocktake, typConnection) & " AS StockLines "
            sSQLString &= " WHERE 1 = 1 " & vbNewLine
            ' The same product list as in GetSQL_StocktakeLines is applied here with NOT IN,
            ' instead of that method's left join.
            If typStocktake.ExcludeAlreadyCounted = DBConnector.YesNoType.Yes Then
                sSQLString &= " AND StockLines.ProductID NOT IN( " & vbNewLine
                sSQLString &= GetSQL_ProductsUnchangedSinceLastStocktake(typStocktake.WarehouseID, typStocktake._IgnoreReceipts, typConnection)
                sSQLString &= " ) " & vbNewLine
            End If
            If typStocktake.NoTransUntilDate.Year > 1 Then
                sSQLString &= " AND StockLines.ProductID NOT IN(SELECT DISTINCT ProductID FROM dbo.GetProductsNeededUntilDate(" & typStocktake.WarehouseID & ", " & typConnection.dbcConnector.Date2SQL(typStocktake.NoTransUntilDate) & "))" & vbNewLine
            End If
            If typStocktake.ProductSelections IsNot Nothing AndAlso typStocktake.ProductSelections.Count > 0 Then
                sSQLString &= " AND StockLines.ProductID IN( " & String.Join(",", typStocktake.ProductSelections) & ") "
            End If

            sSQLString &= " ) AS [DataTable]" & vbNewLine
            If bAllowPickJobs Then
                sSQLString &= " WHERE [ConflictFlag] = 1 " & vbNewLine & vbNewLine
            Else
                sSQLString &= " WHERE [ConflictFlag] > 0 " & vbNewLine & vbNewLine
            End If
            Dim dtsExistRecord As System.Data.DataSet
            With typConnection.dbcConnector
                dtsExistRecord = .GetDataSet(sSQLString)
                Select Case .DatasetIsEmpty(dtsExistRecord)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), .GetErrorException(), MsgBoxStyle.Critical)
                    Case DBConnector.TrueFalseErrorType.False
                        ' COUNT(*) always returns one row, so Rows(0) exists whenever the dataset
                        ' is not reported empty.
                        BRowExist = CBool(dtsExistRecord.Tables(0).Rows(0).Item("TotalRecord") > 0)
                        If BRowExist Then
                            If ResetIncorrectStocktakeFlags(typConnection, typStocktake.WarehouseID) Then
                                dtsExistRecord = typConnection.dbcConnector.GetDataSet(sSQLString)
                                If typConnection.dbcConnector.DatasetIsEmpty(dtsExistRecord) = DBConnector.TrueFalseErrorType.False Then
                                    BRowExist = CBool(dtsExistRecord.Tables(0).Rows(0).Item("TotalRecord") > 0)
                                End If
                            End If
                        End If
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return BRowExist
    End Function
    ''' <summary>
    ''' Copies row lRow (the first row by default) of a Stocktake result into a new cls_Stocktake.
    ''' LastUpdated, DateCreated, NoTransUntilDate and ZeroStockSinceDate are set only when not
    ''' null; otherwise they keep the object's starting values, and other code tests Year &gt; 1 to
    ''' see whether such a date is set. On an empty or failed dataset the new object is returned
    ''' unfilled. Column names must match GetSQL_Stocktake and GetSQL_StocktakeWithReferenceDetail.
    ''' </summary>
    Public Shared Function Populate_Stocktake(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Int64 = 0) As cls_Stocktake
        Dim typStocktake As New cls_Stocktake(typConnection)
        Try
            With typConnection.dbcConnector
                Select Case .DatasetIsEmpty(dtsDataset)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), .GetErrorException(), MsgBoxStyle.Critical)
                    Case DBConnector.TrueFalseErrorType.False
                        With dtsDataset.Tables(0).Rows(lRow)
                            typStocktake.ID = .Item("ID")
                            typStocktake.Description = .Item("Description").ToString
                            typStocktake.SnapshotNo = .Item("SnapshotNo").ToString
                            typStocktake.WarehouseID = .Item("WarehouseID")
                            typStocktake.ProductGroupID = .Item("ProductGroupID")
                            typStocktake.AreaID = .Item("AreaID")
                            typStocktake.BinLocationID_From = .Item("BinLocationID_From")
                            typStocktake.BinLocationID_To = .Item("BinLocationID_To")
                            typStocktake.ProductID = .Item("ProductID")
                            typStocktake.PrincipalID = .Item("PrincipalID")
                            typStocktake.ReportGroupID = .Item("ReportGroupID")
                            typStocktake.StocktakeStatusID = .Item("StocktakeStatusID")
                            typStocktake.Printed = .Item("Printed")
                            typStocktake.Notes = .Item("Notes").ToString
                            typStocktake.CreatedBy = .Item("CreatedBy")
                            If Not IsDBNull(.Item("LastUpdated")) Then
                                typStocktake.LastUpdated = .Item("LastUpdated")
                            End If
                            typStocktake.LastUserID = .Item("LastUserID")
                            If Not IsDBNull(.Item("DateCreated")) Then
                                typStocktake.DateCreated = .Item("DateCreated")
                            End If
                            typStocktake.CustomerID = .Item("CustomerID")
                            typStocktake.OnlyOwnStock = .Item("OnlyOwnStock")
                            If Not IsDBNull(.Item("NoTransUntilDate")) Then
                                typStocktake.NoTransUntilDate = .Item("NoTransUntilDate")
                            End If
                            typStocktake.EndOfMonthFlag = .Item("EndOfMonthFlag")
                            typStocktake.ExcludeAlreadyCounted = .Item("ExcludeAlreadyCounted")
                            typStocktake.AisleFrom = .Item("AisleFrom")
                            typStocktake.AisleTo = .Item("AisleTo")
                            typStocktake.ExcludeFinishedStock = .Item("ExcludeFinishedStock")
                            typStocktake.CycleCountID = .Item("CycleCountID")
                            typStocktake.GradedStockCountEnum = .Item("GradedStockCountEnum")
                            typStocktake.IsFullWarehouseStocktake = .Item("IsFullWarehouseStocktake")
                            typStocktake.IsFullWarehouseByPrincipal = .Item("IsFullWarehouseByPrincipal")
                            typStocktake.GradeID = .Item("GradeID")
                            typStocktake.ZeroStockFlag = .Item("ZeroStockFlag")
                            If Not IsDBNull(.Item("ZeroStockSinceDate")) Then
                                typStocktake.ZeroStockSinceDate = .Item("ZeroStockSinceDate")
                            End If
                            ' The loaded status is also kept as _PrevStocktakeStatusID, so
                            ' SaveStocktakeEntry can compare the status being saved with the one
                            ' read.
                            typStocktake._PrevStocktakeStatusID = .Item("StocktakeStatusID")
                        End With
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return typStocktake
    End Function
    ''' <summary>
    ''' sExtraCond is appended right after WHERE [ID] = n, so it must start with AND. The guards
    ''' passed in by GetSQL_UpdateStocktakeStatusWithStatusEnum make the UPDATE match no row when
    ''' the current status is not allowed.
    ''' </summary>
    Private Shared Function GetSQL_UpdateStocktakeStatusID(ByVal lStocktakeID As Int64, ByVal eStatus As eStocktakeStatus, ByVal typConnection As clsConnectionVars, Optional ByVal sExtraCond As String = "") As String
        Dim sSQLString As String = ""
        Try
            Dim lStatusID As Int64 = 0
            lStatusID = clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStatus, ReturnTypes.NumField1)

            sSQLString = "UPDATE [Stocktake] SET [StocktakeStatusID] = " & lStatusID & " WHERE [ID] = " & lStocktakeID & sExtraCond & vbNewLine
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString
    End Function
    ''' <summary>
    ''' Returns True while any line is uncounted (CountQty null) and not PreCounted. It starts True,
    ''' so a failed query also reports the stocktake as incomplete. Example: if the only line with a
    ''' null count is precounted, the result is False.
    ''' </summary>
    Public Shared Function IsStocktakeInComplete(ByVal lStocktakeID As Int64, ByVal typConnection As clsConnectionVars) As Boolean
        Dim BRowExist As Boolean = True
        Try
            Dim sSQLString As String = ""
            sSQLString = "SELECT COUNT(*) AS [Total] FROM [StocktakeLine] WHERE CountQty IS NULL AND [StocktakeID] = " & lStocktakeID
            sSQLString &= " AND PreCounted = 0 "

            With typConnection.dbcConnector
                Dim dtsExistRecord As System.Data.DataSet = .GetDataSet(sSQLString)
                Select Case .DatasetIsEmpty(dtsExistRecord)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), .GetErrorException(), MsgBoxStyle.Critical)
                    Case DBConnector.TrueFalseErrorType.False
                        If Val(dtsExistRecord.Tables(0).Rows(0).Item("Total").ToString) < 1 Then BRowExist = False
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return BRowExist
    End Function
    ''' <summary>
    ''' Returns True when at least one line of the stocktake has a CountQty. A failed query or an
    ''' exception also returns True, and after a query error the connector's stored error is
    ''' cleared.
    ''' </summary>
    Public Shared Function AreAnyStockLinesEntered(ByVal lStocktakeID As Int64, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQLString As String = ""
            sSQLString = "SELECT TOP 1 ID FROM StocktakeLine WHERE StocktakeID = " & lStocktakeID
            sSQLString &= " AND CountQty IS NOT NULL "

            Dim dtsExistRecord As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQLString)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsExistRecord)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                    Return True
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function
    Public Shared Function GetSQL_UpdateStocktakeStatusWithStatusEnum(ByVal lStocktakeID As Int64, ByVal eStatus As eStocktakeStatus, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            Dim sRestricCond As String = ""
            Dim typDefaults As New clsDefaultValueVar(typConnection, "STOCKTAKE")

            sSQLString &= "DECLARE @PrevStatusID AS Bigint"
            sSQLString &= " SET @PrevStatusID = (SELECT StocktakeStatusID FROM Stocktake WHERE ID = " & lStocktakeID & ")"

            Select Case eStatus
                ' Generated and CountSheetPrinted may be set from any status except
                ' CountCompleted, EntryCompleted and Updated. From those three, the guarded UPDATE
                ' matches no row.
                Case eStocktakeStatus.Generated, eStocktakeStatus.CountSheetPrinted
                    'need not to release stock as stock will not be entered, allowed to revert from Updated or Printed -> Generated
                    sRestricCond = " AND [StocktakeStatusID] NOT IN(" & clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStocktakeStatus.CountCompleted, ReturnTypes.NumField1)
                    sRestricCond &= "," & clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStocktakeStatus.EntryCompleted, ReturnTypes.NumField1)
                    sRestricCond &= "," & clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStocktakeStatus.Updated, ReturnTypes.NumField1)
                    sRestricCond &= ") "
                    sSQLString &= GetSQL_UpdateStocktakeStatusID(lStocktakeID, eStatus, typConnection, sRestricCond)

                Case eStocktakeStatus.CountCompleted, eStocktakeStatus.EntryCompleted

                    ' With RELEASE_ON_UPDATE off, stock is released on the first move from
                    ' Generated or CreatedTransCancelled into CountCompleted or EntryCompleted. A
                    ' later move between those two finds a different @PrevStatusID, so the release
                    ' does not run again. With RELEASE_ON_UPDATE on, the release waits for
                    ' Updated.
                    If Val(typDefaults.GetValue(clsDefaultValueVar.DefaultVar.RELEASE_ON_UPDATE, clsDefaultValueVar.EnumReturnValue.DefaultValue)) _
                        <> clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, CType(6, ReturnTypes)) Then
                        'No need to release stock
                        sSQLString &= " IF @PrevStatusID IN (" & clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStocktakeStatus.Generated, ReturnTypes.NumField1)
                        sSQLString &= ", " & clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStocktakeStatus.CreatedTransCancelled, ReturnTypes.NumField1) & ")" & vbNewLine
                        sSQLString &= " BEGIN " & vbNewLine
                        sSQLString &= GetSQL_ReleaseStock(lStocktakeID, typConnection) & vbNewLine
                        sSQLString &= " END " & vbNewLine
                    End If

                    ' Any status except Updated may move to CountCompleted or EntryCompleted.
                    sRestricCond = " AND [StocktakeStatusID] <> " & clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStocktakeStatus.Updated, ReturnTypes.NumField1)
                    sSQLString &= GetSQL_UpdateStocktakeStatusID(lStocktakeID, eStatus, typConnection, sRestricCond) & vbNewLine

                    ' PreCounted lines get CountQty = SOHQty, so they post as unchanged. This
                    ' statement runs even when the guarded status update matched no row.
                    sSQLString &= " UPDATE StocktakeLine SET CountQty = SOHQty WHERE StocktakeID = " & lStocktakeID & " AND PreCounted = " & DBConnector.YesNoType.Yes & vbNewLine

                ' Updated is allowed only from EntryCompleted. With RELEASE_ON_UPDATE on, the
                ' release is included here. UpdateStocktakeVariance sets Updated through its own
                ' SQL rather than through this path.
                Case eStocktakeStatus.Updated
                    If Val(typDefaults.GetValue(clsDefaultValueVar.DefaultVar.RELEASE_ON_UPDATE, clsDefaultValueVar.EnumReturnValue.DefaultValue)) _
                        = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, CType(6, ReturnTypes)) Then

                        sSQLString &= GetSQL_ReleaseStock(lStocktakeID, typConnection) & vbNewLine
                    End If
                    sRestricCond = " AND [StocktakeStatusID] = " & clsParamVar.GetID(typConnection, clsParamName.StocktakeStatus, eStocktakeStatus.EntryCompleted, ReturnTypes.NumField1)
                    sSQLString &= GetSQL_UpdateStocktakeStatusID(lStocktakeID, eStatus, typConnection, sRestricCond)

            End Select

        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString
    End Function
    ''' <summary>
    ''' Builds and runs the status batch with ExecSQL, outside any transaction opened here. On
    ''' failure the connector's error is reported and then cleared.
    ''' </summary>
    Public Shared Function UpdateStocktakeStatusWithStatusEnum(ByVal lStocktakeID As Int64, ByVal eStatus As eStocktakeStatus, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQLString As String = ""
            sSQLString = GetSQL_UpdateStocktakeStatusWithStatusEnum(lStocktakeID, eStatus, typConnection)

            bOK = typConnection.dbcConnector.ExecSQL(sSQLString)
            If Not bOK Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Takes a status Param ID, maps it to the enum through NumField1, and delegates to
    ''' UpdateStocktakeStatusWithStatusEnum.
    ''' </summary>
    Public Shared Function UpdateStocktakeStatus(ByVal lStocktakeID As Int64, ByVal lStatusID As Int64, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            bOK = UpdateStocktakeStatusWithStatusEnum(lStocktakeID, clsParamVar.GetEnum(typConnection, clsParamName.StocktakeStatus, lStatusID, ReturnTypes.NumField1), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Regenerates the lines of an existing stocktake: old holds are released, the header is
    ''' rewritten, old lines are deleted, and new lines are inserted and held, all in one
    ''' ExecTransaction call. The order matters, because the release reads the old lines and must
    ''' run before they are deleted. If any new line has a ReservedQty other than 0, a message is
    ''' shown and bOK becomes False. An ID below 1 returns False without doing anything.
    ''' </summary>
    Public Shared Function UpdateStocktake(ByVal typStocktake As cls_Stocktake, ByVal bSortByProductGroup As Boolean _
                                 , ByVal bSortByProductDesc As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        Dim bOK As Boolean = False
        Try
            If typStocktake.ID < 1 Then Exit Try
            Dim sSQLString As String = ""

            sSQLString &= GetSQL_ReleaseStock(typStocktake.ID, typConnection) & vbNewLine
            sSQLString &= GetSQL_Update_Stocktake(typStocktake, typConnection) & vbNewLine
            sSQLString &= clsStocktakeLine.GetSQL_Delete_StocktakeLine(typStocktake.ID, typConnection) & vbNewLine
            sSQLString &= GetSQL_Insert_StocktakeLine_SQL(typStocktake, bSortByProductGroup, bSortByProductDesc, typConnection) & vbNewLine

            Dim dtsExistRecord As System.Data.DataSet
            With typConnection.dbcConnector
                ' With bWithinTransaction the caller owns the transaction and must commit or roll
                ' back; this method then only reports bOK.
                If Not bWithinTransaction Then .BeginTransaction()
                bOK = typConnection.dbcConnector.ExecTransaction(sSQLString)
                If bOK Then
                    sSQLString = "SELECT TOP 1 * FROM StocktakeLine WHERE StocktakeID = " & typStocktake.ID
                    sSQLString &= " AND ReservedQty <> 0 "
                    dtsExistRecord = typConnection.dbcConnector.GetDataSet(sSQLString)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsExistRecord)
                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                            bOK = False
                        Case DBConnector.TrueFalseErrorType.True
                        Case DBConnector.TrueFalseErrorType.False
                            typConnection.chlHandler.MLMsg_Handler("clsStockTake_1", MsgBoxStyle.Exclamation)
                            bOK = False
                    End Select
                End If
                If Not bWithinTransaction Then
                    If bOK Then bOK = .CommitTransaction()
                    If Not bOK Then
                        .RollbackTransaction()
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), .GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End With
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Creates a stocktake header and its lines. After the header insert, the new Identity is
    ''' written back into typStocktake, which is passed ByRef, because the line SQL, product
    ''' selections and departments all use that ID. Selections and departments are saved only when
    ''' present. Unless bAllowReservations is set, a line with a ReservedQty other than 0 fails the
    ''' insert with a message, and in its own transaction everything is rolled back.
    ''' </summary>
    Public Shared Function InsertStocktake(ByRef typStocktake As cls_Stocktake, ByVal bSortByProductGroup As Boolean _
                                 , ByVal bSortByProductDesc As Boolean, ByVal bAllowReservations As Boolean, ByVal typConnection As clsConnectionVars _
                                 , Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQLString As String = ""
            sSQLString = GetSQL_Insert_Stocktake(typStocktake, typConnection)

            Dim dtsExistRecord As System.Data.DataSet
            With typConnection.dbcConnector
                If Not bWithinTransaction Then .BeginTransaction()
                If typConnection.dbcConnector.ExecTransaction(sSQLString) Then
                    typStocktake.ID = .Identity

                    If typStocktake.ID > 0 Then
                        sSQLString = GetSQL_Insert_StocktakeLine_SQL(typStocktake, bSortByProductGroup, bSortByProductDesc, typConnection)
                        bOK = .ExecTransaction(sSQLString)
                    End If
                End If
                If bOK And typStocktake.ProductSelections IsNot Nothing AndAlso typStocktake.ProductSelections.Count > 0 Then
                    bOK = clsStocktakeProduct.SaveStocktakeProducts(typStocktake, typConnection)
                End If

                If bOK And typStocktake.DepartmentIDs.Count > 0 Then
                    bOK = clsStocktakeDepartment.SaveStocktakeDepartments(typStocktake, typConnection)
                End If

                If Not bAllowReservations Then
                    If bOK Then
                        ' The reservation check reads the lines just inserted, inside the same
                        ' uncommitted transaction.
                        sSQLString = "SELECT TOP 1 * FROM StocktakeLine WHERE StocktakeID = " & typStocktake.ID
                        sSQLString &= " AND ReservedQty <> 0 "
                        dtsExistRecord = typConnection.dbcConnector.GetDataSet(sSQLString)
                        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsExistRecord)
                            Case DBConnector.TrueFalseErrorType.Error
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                                bOK = False
                            Case DBConnector.TrueFalseErrorType.True
                            Case DBConnector.TrueFalseErrorType.False
                                typConnection.chlHandler.MLMsg_Handler("clsStockTake_1", MsgBoxStyle.Exclamation)
                                bOK = False
                        End Select
                    End If
                End If


                If Not bWithinTransaction Then
                    If bOK Then bOK = .CommitTransaction()
                    If Not bOK Then
                        typConnection.dbcConnector.RollbackTransaction()
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Adds finished-stock lines to the end-of-month stocktake held in _ExistEOMStocktakeID, then
    ''' marks that stocktake as full-warehouse and no longer excluding finished stock. The
    ''' reservation check runs on the ID the caller passed, before ID is replaced. The caller must
    ''' set _AddFinStockToStocktake, because that flag gives the new lines PageNo 999 and continued
    ''' LineNo and passes mode 2 to GetStocktakeStock. No transaction is begun or committed here.
    ''' </summary>
    Public Shared Function AddFinProductsToStocktake(ByVal typStocktake As cls_Stocktake, ByVal bSortByProductGroup As Boolean _
                                 , ByVal bSortByProductDesc As Boolean, ByVal bAllowReservations As Boolean, ByVal typConnection As clsConnectionVars _
                                 , Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQLString As String = ""

            If Not bAllowReservations Then
                sSQLString = "SELECT TOP 1 * FROM StocktakeLine WHERE StocktakeID = " & typStocktake.ID
                sSQLString &= " AND ReservedQty <> 0 "
                Dim dtsExistRecord As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQLString)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsExistRecord)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                        Return False
                    Case DBConnector.TrueFalseErrorType.True
                    Case DBConnector.TrueFalseErrorType.False
                        typConnection.chlHandler.MLMsg_Handler("clsStockTake_1", MsgBoxStyle.Exclamation)
                        Return False
                End Select
            End If

            typStocktake.ID = typStocktake._ExistEOMStocktakeID
            sSQLString = GetSQL_Insert_StocktakeLine_SQL(typStocktake, bSortByProductGroup, bSortByProductDesc, typConnection)
            bOK = typConnection.dbcConnector.ExecTransaction(sSQLString)
            If bOK Then
                sSQLString = "UPDATE Stocktake SET ExcludeFinishedStock = 0, IsFullWarehouseStocktake = 1, LastUpdated = GetDate() WHERE ID = " & typStocktake.ID
                bOK = typConnection.dbcConnector.ExecTransaction(sSQLString)
            End If

        Catch ex As Exception
            If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Returns an UPDATE that sets the status, LastUserID and a LastUpdated of the current server
    ''' time. Unlike GetSQL_UpdateStocktakeStatusID, it has no status guard.
    ''' </summary>
    Friend Shared Function GetSQL_UpdateStocktakeStatus(ByVal lStocktakeID As Int64, ByVal lStatusID As Int64, ByVal lLastUserID As Int64, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            sSQLString = "UPDATE [Stocktake] SET [StocktakeStatusID] = " & lStatusID
            sSQLString &= ", LastUpdated = GetDate() "
            sSQLString &= ", LastUserID = " & lLastUserID
            sSQLString &= " WHERE [ID] = " & lStocktakeID
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString
    End Function
    ''' <summary>
    ''' Saves entered counts in one transaction begun here. The header's status, description and
    ''' notes are updated. Stock is released on a move from Generated or CreatedTransCancelled to
    ''' CountCompleted or EntryCompleted when RELEASE_ON_UPDATE is off, matching
    ''' GetSQL_UpdateStocktakeStatusWithStatusEnum. Each line and its count lines are saved, SQL is
    ''' sent in batches, summary records are rebuilt, and the transaction is committed or rolled
    ''' back.
    ''' </summary>
    Public Shared Function SaveStocktakeEntry(ByVal typStocktake As cls_Stocktake, ByVal typStocktakeLines() As cls_StocktakeLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim bSaveOK As Boolean = True
            Dim sSQLString As String = ""
            Dim sInsertLineString As String = ""

            With typConnection.dbcConnector

                ' Every ExecTransaction call below, the count-line saves and the summary rebuild
                ' run inside this transaction until the commit or a rollback.
                .BeginTransaction()

                sSQLString &= GetSQL_UpdateStocktakeStatus(typStocktake.ID, typStocktake.StocktakeStatusID, typStocktake.LastUserID, typConnection) & vbNewLine
                sSQLString &= " UPDATE Stocktake SET Description = " & .Str2SQL(typStocktake.Description)
                sSQLString &= ", Notes = " & .Str2SQL(typStocktake.Notes)
                sSQLString &= " WHERE ID = " & typStocktake.ID


                'Release Stock Reservations From Previous Status
                Select Case clsParamVar.GetEnum(typConnection, clsParamName.StocktakeStatus, typStocktake._PrevStocktakeStatusID, ReturnTypes.NumField1)
                    ' The release decision compares _PrevStocktakeStatusID, set when the stocktake
                    ' was read, with the status being saved.
                    Case eStocktakeStatus.Generated, eStocktakeStatus.CreatedTransCancelled
                        Select Case clsParamVar.GetEnum(typConnection, clsParamName.StocktakeStatus, typStocktake.StocktakeStatusID, ReturnTypes.NumField1)
                            Case eStocktakeStatus.CountCompleted, eStocktakeStatus.EntryCompleted
                                Dim typDefaults As New clsDefaultValueVar(typConnection, "STOCKTAKE")
                                If Val(typDefaults.GetValue(clsDefaultValueVar.DefaultVar.RELEASE_ON_UPDATE, clsDefaultValueVar.EnumReturnValue.DefaultValue)) _
                                <> clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, CType(6, ReturnTypes)) Then
                                    sSQLString &= GetSQL_ReleaseStock(typStocktake.ID, typConnection)
                                End If
                        End Select
                End Select
                For ii As Int32 = 0 To typStocktakeLines.Length - 1
                    With typStocktakeLines(ii)
                        ' Lines with a WHBatchBinID came from generation, so only count, reason
                        ' and notes are written. Other lines are fully updated, or inserted at
                        ' once when new, because their Identity must be on the object before
                        ' SaveCountLines runs for them. Such an insert can reach the server before
                        ' updates still waiting in sSQLString.
                        If typStocktakeLines(ii).WHBatchBinID > 0 Then
                            sSQLString &= " UPDATE StocktakeLine "
                            sSQLString &= "   SET [CountQty] = " & .CountQty
                            sSQLString &= "     , [ReasonID] = " & .ReasonID
                            sSQLString &= "     , [LineNotes] = " & typConnection.dbcConnector.Str2SQL(.LineNotes)
                            sSQLString &= "     , [ManualReason] = " & typConnection.dbcConnector.Str2SQL(.ManualReason)
                            sSQLString &= " WHERE [ID] = " & .ID & vbNewLine
                        Else
                            If .ID > 0 Then
                                sSQLString &= clsStocktakeLine.GetSQL_Update_StocktakeLine(typStocktakeLines(ii), typConnection)
                            Else
                                sInsertLineString = clsStocktakeLine.GetSQL_Insert_StocktakeLine(typStocktakeLines(ii), typConnection)
                                bSaveOK = typConnection.dbcConnector.ExecTransaction(sInsertLineString)
                                If Not bSaveOK Then Exit For
                                typStocktakeLines(ii).ID = typConnection.dbcConnector.Identity
                            End If
                        End If

                        bSaveOK = clsStocktakeLineCount.SaveCountLines(typStocktakeLines, ii, typConnection)
                        If Not bSaveOK Then Exit For
                    End With
                    If ii Mod 50 = 0 Then
                        bSaveOK = typConnection.dbcConnector.ExecTransaction(sSQLString)
                        sSQLString = ""
                    End If
                    If Not bSaveOK Then Exit For
                Next ii
                ' Sends whatever accumulated after the last flush inside the loop.
                If bSaveOK And sSQLString <> "" Then bSaveOK = typConnection.dbcConnector.ExecTransaction(sSQLString)

                If bSaveOK Then
                    'Update Stocktake Summary Records
                    bSaveOK = clsStocktakeLineCount.SummariseCountLines(typStocktake, typConnection)
                End If

                If bSaveOK Then bSaveOK = typConnection.dbcConnector.CommitTransaction()
                If Not bSaveOK Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End With
            bOK = bSaveOK
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function
#End Region
#Region "Read/Write Methods"
    Public Shared Function GetSQL_Insert_Stocktake(ByVal typStocktake As cls_Stocktake, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            Dim sWarehousePrefix As String = clsWarehouse.GetOrderNumberPrefix_IfUsed(typStocktake.WarehouseID, typConnection)
            Dim sSnapNoVar As String = " @StocktakeNo "
            sSQLString &= "DECLARE " & sSnapNoVar & " AS NVarchar(50) " & vbNewLine
            sSQLString &= " SET " & sSnapNoVar & " = (" & clsCommonFunctions.GenerateNumber(typConnection, clsAutoNumber.STOCKTAKE, sWarehousePrefix) & ")" & vbNewLine

            With typStocktake
                sSQLString &= " INSERT INTO [Stocktake] "
                sSQLString &= " ( "
                sSQLString &= "  [Description] "
                sSQLString &= ", [SnapshotNo] "
                sSQLString &= ", [WarehouseID] "
                sSQLString &= ", [ProductGroupID] "
                sSQLString &= ", [AreaID] "
                sSQLString &= ", [BinLocationID_From] "
                sSQLString &= ", [BinLocationID_To] "
                sSQLString &= ", [ProductID] "
                sSQLString &= ", [PrincipalID] "
                sSQLString &= ", [ReportGroupID] "
                sSQLString &= ", [StocktakeStatusID] "
                sSQLString &= ", [Printed] "
                sSQLString &= ", [Notes] "
                sSQLString &= ", [CreatedBy] "
                sSQLString &= ", [LastUpdated] "
                sSQLString &= ", [DateCreated] "
                sSQLString &= ", [LastUserID] "
                sSQLString &= ", [CustomerID] "
                sSQLString &= ", [OnlyOwnStock] "
                sSQLString &= ", [NoTransUntilDate] "
                sSQLString &= ", [EndOfMonthFlag] "
                sSQLString &= ", [ExcludeAlreadyCounted] "
                sSQLString &= ", [AisleFrom]"
                sSQLString &= ", [AisleTo]"
                sSQLString &= ", [ExcludeFinishedStock] "
                sSQLString &= ", [CycleCountID] "
                sSQLString &= ", [GradedStockCountEnum] "
                sSQLString &= ", [IsFullWarehouseStocktake] "
                sSQLString &= ", [IsFullWarehouseByPrincipal] "
                sSQLString &= ", [GradeID] "
                sSQLString &= ", [ZeroStockFlag] "
                sSQLString &= ", [ZeroStockSinceDate] "
                sSQLString &= " ) "
                sSQLString &= " VALUES "
                sSQLString &= " ( "

                sSQLString &= "  " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQLString &= ", " & sSnapNoVar
                sSQLString &= ", " & .WarehouseID
                sSQLString &= ", " & .ProductGroupID
                sSQLString &= ", " & .AreaID
                sSQLString &= ", " & .BinLocationID_From
                sSQLString &= ", " & .BinLocationID_To
                sSQLString &= ", " & .ProductID
                sSQLString &= ", " & .PrincipalID
                sSQLString &= ", " & .ReportGroupID
                sSQLString &= ", " & .StocktakeStatusID
                sSQLString &= ", " & .Printed
                sSQLString &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQLString &= ", " & typConnection.chlHandler.UserID
                sSQLString &= ", getdate() "
                sSQLString &= ", getdate() "
                sSQLString &= ", " & .LastUserID
                sSQLString &= ", " & .CustomerID
                sSQLString &= ", " & .OnlyOwnStock
                sSQLString &= ", " & typConnection.dbcConnector.Date2SQL(.NoTransUntilDate)
                sSQLString &= ", " & .EndOfMonthFlag
                sSQLString &= ", " & .ExcludeAlreadyCounted
                sSQLString &= ", " & .AisleFrom
                sSQLString &= ", " & .AisleTo
                sSQLString &= ", " & .ExcludeFinishedStock
                sSQLString &= ", " & .CycleCountID
                sSQLString &= ", " & .GradedStockCountEnum
                sSQLString &= ", " & .IsFullWarehouseStocktake
                sSQLString &= ", " & .IsFullWarehouseByPrincipal
                sSQLString &= ", " & .GradeID
                sSQLString &= ", " & .ZeroStockFlag
                sSQLString &= ", " & typConnection.dbcConnector.Date2SQL(.ZeroStockSinceDate)
                sSQLString &= " ) " & vbNewLine

            End With 'typStocktake
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString
    End Function
    ''' <summary>
    ''' Overwrites every header field from the object except DateCreated, which keeps its first
    ''' value; that date drives the end-of-month precount and the transactions' DocumentDate.
    ''' LastUpdated becomes the server time.
    ''' </summary>
    Public Shared Function GetSQL_Update_Stocktake(ByVal typStocktake As cls_Stocktake, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            With typStocktake
                sSQLString = " UPDATE [Stocktake] "
                sSQLString &= " SET "
                sSQLString &= "  [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQLString &= ", [SnapshotNo] = " & typConnection.dbcConnector.Str2SQL(.SnapshotNo)
                sSQLString &= ", [WarehouseID] = " & .WarehouseID
                sSQLString &= ", [ProductGroupID] = " & .ProductGroupID
                sSQLString &= ", [AreaID] = " & .AreaID
                sSQLString &= ", [BinLocationID_From] = " & .BinLocationID_From
                sSQLString &= ", [BinLocationID_To] = " & .BinLocationID_To
                sSQLString &= ", [ProductID] = " & .ProductID
                sSQLString &= ", [PrincipalID] = " & .PrincipalID
                sSQLString &= ", [ReportGroupID] = " & .ReportGroupID
                sSQLString &= ", [StocktakeStatusID] = " & .StocktakeStatusID
                sSQLString &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQLString &= ", [CreatedBy] = " & .CreatedBy
                sSQLString &= ", [LastUpdated] = getdate() "
                sSQLString &= ", [LastUserID] = " & .LastUserID
                sSQLString &= ", [CustomerID] = " & .CustomerID
                sSQLString &= ", [OnlyOwnStock] = " & .OnlyOwnStock
                sSQLString &= ", [NoTransUntilDate] = " & typConnection.dbcConnector.Date2SQL(.NoTransUntilDate)
                sSQLString &= ", [EndOfMonthFlag] = " & .EndOfMonthFlag
                sSQLString &= ", [ExcludeAlreadyCounted] = " & .ExcludeAlreadyCounted
                sSQLString &= ", [AisleFrom] = " & .AisleFrom
                sSQLString &= ", [AisleTo] = " & .AisleTo
                sSQLString &= ", [ExcludeFinishedStock] = " & .ExcludeFinishedStock
                sSQLString &= ", [CycleCountID] = " & .CycleCountID
                sSQLString &= ", [GradedStockCountEnum] = " & .GradedStockCountEnum
                sSQLString &= ", [IsFullWarehouseStocktake] = " & .IsFullWarehouseStocktake
                sSQLString &= ", [IsFullWarehouseByPrincipal] = " & .IsFullWarehouseByPrincipal
                sSQLString &= ", [GradeID] = " & .GradeID
                sSQLString &= ", [ZeroStockFlag] = " & .ZeroStockFlag
                sSQLString &= ", [ZeroStockSinceDate] = " & typConnection.dbcConnector.Date2SQL(.ZeroStockSinceDate)
                sSQLString &= " WHERE "
                sSQLString &= " [ID] "
                sSQLString &= " = "
                sSQLString &= .ID
            End With 'typStocktake
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString
    End Function
    ''' <summary>
    ''' Deletes only the header row; this statement does not remove lines.
    ''' </summary>
    Public Shared Function GetSQL_Delete_Stocktake(ByVal typStocktake As cls_Stocktake, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            sSQLString = " DELETE [Stocktake] "
            sSQLString &= " WHERE "
            sSQLString &= " [ID] = " & typStocktake.ID
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString
    End Function
    ''' <summary>
    ''' Returns the header SELECT with sCondition appended as given, so the condition must start
    ''' with WHERE and may add an ORDER BY, as in the end-of-month lookup of GetSQL_StocktakeLines.
    ''' The column list must stay in step with Populate_Stocktake, which reads each column by name.
    ''' </summary>
    Public Shared Function GetSQL_Stocktake(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQLString As String = ""
        Try
            sSQLString = " SELECT "
            sSQLString &= "  [ID] "
            sSQLString &= ", [Description] "
            sSQLString &= ", [SnapshotNo] "
            sSQLString &= ", [WarehouseID] "
            sSQLString &= ", [ProductGroupID] "
            sSQLString &= ", [AreaID] "
            sSQLString &= ", [BinLocationID_From] "
            sSQLString &= ", [BinLocationID_To] "
            sSQLString &= ", [ProductID] "
            sSQLString &= ", [PrincipalID] "
            sSQLString &= ", [ReportGroupID] "
            sSQLString &= ", [StocktakeStatusID] "
            sSQLString &= ", [Printed] "
            sSQLString &= ", [Notes] "
            sSQLString &= ", [CreatedBy] "
            sSQLString &= ", [LastUpdated] "
            sSQLString &= ", [DateCreated] "
            sSQLString &= ", [LastUserID] "
            sSQLString &= ", [CustomerID] "
            sSQLString &= ", [OnlyOwnStock] "
            sSQLString &= ", [NoTransUntilDate] "
            sSQLString &= ", [EndOfMonthFlag] "
            sSQLString &= ", [ExcludeAlreadyCounted] "
            sSQLString &= ", [AisleFrom] "
            sSQLString &= ", [AisleTo] "
            sSQLString &= ", [ExcludeFinishedStock] "
            sSQLString &= ", [CycleCountID] "
            sSQLString &= ", [GradedStockCountEnum] "
            sSQLString &= ", [IsFullWarehouseStocktake] "
            sSQLString &= ", [IsFullWarehouseByPrincipal] "
            sSQLString &= ", [GradeID] "
            sSQLString &= ", [ZeroStockFlag] "
            sSQLString &= ", [ZeroStockSinceDate] "
            sSQLString &= " FROM [Stocktake] "
            sSQLString &= sCondition
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString
    End Function
    ''' <summary>
    ''' Returns the header joined to display codes for its warehouse, product group, area, bin
    ''' range, product, principal, customer and report group. Each code uses the current-language
    ''' _ML value when that row exists, and the base value otherwise. All joins are LEFT, so a
    ''' header whose references are 0 still returns, with null codes. sExtraCondition follows WHERE
    ''' Stocktake.ID = n and must start with AND.
    ''' </summary>
    Public Shared Function GetSQL_StocktakeWithReferenceDetail(ByVal lStocktakeID As Int64, ByVal typConnection As clsConnectionVars _
            , Optional ByVal sExtraCondition As String = "") As String
        Dim sSQLString As String = ""
        Try
            sSQLString = " SELECT "
            sSQLString &= "  [Stocktake].[ID] " & vbNewLine
            sSQLString &= ", [Stocktake].[Description] " & vbNewLine
            sSQLString &= ", Stocktake.[SnapshotNo] " & vbNewLine
            sSQLString &= ", Stocktake.[WarehouseID] " & vbNewLine
            sSQLString &= ", Stocktake.[ProductGroupID] " & vbNewLine
            sSQLString &= ", Stocktake.[AreaID] " & vbNewLine
            sSQLString &= ", Stocktake.[BinLocationID_From] " & vbNewLine
            sSQLString &= ", Stocktake.[BinLocationID_To] " & vbNewLine
            sSQLString &= ", Stocktake.[ProductID] " & vbNewLine

            sSQLString &= ", Stocktake.[PrincipalID] " & vbNewLine
            sSQLString &= ", Stocktake.[ReportGroupID] " & vbNewLine
            sSQLString &= ", Stocktake.[StocktakeStatusID] " & vbNewLine
            sSQLString &= ", Stocktake.[Printed] " & vbNewLine
            sSQLString &= ", Stocktake.[Notes] " & vbNewLine
            sSQLString &= ", Stocktake.[CreatedBy] " & vbNewLine
            sSQLString &= ", Stocktake.[LastUpdated] " & vbNewLine
            sSQLString &= ", Stocktake.[LastUserID] " & vbNewLine
            sSQLString &= ", Stocktake.[DateCreated] " & vbNewLine
            sSQLString &= ", Stocktake.[CustomerID] " & vbNewLine
            sSQLString &= ", Stocktake.[OnlyOwnStock] " & vbNewLine
            sSQLString &= ", Stocktake.[NoTransUntilDate] " & vbNewLine
            sSQLString &= ", Stocktake.[EndOfMonthFlag] " & vbNewLine
            sSQLString &= ", Stocktake.[ExcludeAlreadyCounted] " & vbNewLine
            sSQLString &= ", Stocktake.[AisleFrom] " & vbNewLine
            sSQLString &= ", Stocktake.[AisleTo] " & vbNewLine
            sSQLString &= ", Stocktake.[ExcludeFinishedStock] " & vbNewLine
            sSQLString &= ", Stocktake.[CycleCountID] " & vbNewLine
            sSQLString &= ", Stocktake.[GradedStockCountEnum] " & vbNewLine
            sSQLString &= ", Stocktake.[IsFullWarehouseStocktake] " & vbNewLine
            sSQLString &= ", Stocktake.[IsFullWarehouseByPrincipal] " & vbNewLine
            sSQLString &= ", Stocktake.[GradeID] " & vbNewLine
            sSQLString &= ", Stocktake.[ZeroStockFlag] " & vbNewLine
            sSQLString &= ", Stocktake.[ZeroStockSinceDate] " & vbNewLine
            sSQLString &= ", CASE WHEN WH_ML.[ID] IS NULL THEN " & vbNewLine
            sSQLString &= "   WH.Code " & vbNewLine
            sSQLString &= "  ELSE " & vbNewLine
            sSQLString &= "   WH_ML.Code " & vbNewLine
            sSQLString &= "  END AS [Warehouse] " & vbNewLine
            sSQLString &= ", CASE WHEN WH_ML.[ID] IS NULL THEN " & vbNewLine
            sSQLString &= "   WH.Description " & vbNewLine
            sSQLString &= "  ELSE " & vbNewLine
            sSQLString &= "   WH_ML.Description " & vbNewLine
            sSQLString &= "  END AS [WarehouseDesc] " & vbNewLine
            sSQLString &= ", WH.SingleBinProduct " & vbNewLine
            sSQLString &= ", CASE WHEN PG_ML.[ID] IS NULL THEN " & vbNewLine
            sSQLString &= "   PG.Code " & vbNewLine
            sSQLString &= "  ELSE " & vbNewLine
            sSQLString &= "   PG_ML.Code " & vbNewLine
            sSQLString &= "  END AS [ProdGroup] " & vbNewLine
            sSQLString &= ", CASE WHEN Area_ML.[ID] IS NULL THEN " & vbNewLine
            sSQLString &= "   Area.AreaCode " & vbNewLine
            sSQLString &= "  ELSE " & vbNewLine
            sSQLString &= "   Area_ML.AreaCode " & vbNewLine
            sSQLString &= "  END AS [AreaCode] " & vbNewLine
            sSQLString &= ", CASE WHEN BinFrom_ML.[ID] IS NULL THEN " & vbNewLine
            sSQLString &= "   BinFrom.Code " & vbNewLine
            sSQLString &= "  ELSE " & vbNewLine
            sSQLString &= "   BinFrom_ML.Code " & vbNewLine
            sSQLString &= "  END AS [BinFromCode] " & vbNewLine
            sSQLString &= ", CASE WHEN BinTo_ML.[ID] IS NULL THEN " & vbNewLine
            sSQLString &= "   BinTo.Code " & vbNewLine
            sSQLString &= "  ELSE " & vbNewLine
            sSQLString &= "   BinTo_ML.Code " & vbNewLine
            sSQLString &= "  END AS [BinToCode] " & vbNewLine
            sSQLString &= ", CASE WHEN Prod_ML.[ID] IS NULL THEN " & vbNewLine
            sSQLString &= "   Prod.Code " & vbNewLine
            sSQLString &= "  ELSE " & vbNewLine
            sSQLString &= "   Prod_ML.Code " & vbNewLine
            sSQLString &= "  END AS [ProdCode] " & vbNewLine
            sSQLString &= ", CASE WHEN Prod_ML.[ID] IS NULL THEN " & vbNewLine
            sSQLString &= "   Prod.LongDescription " & vbNewLine
            sSQLString &= "  ELSE " & vbNewLine
            sSQLString &= "   Prod_ML.LongDescription " & vbNewLine
            sSQLString &= "  END AS [ProdDesc] " & vbNewLine
            sSQLString &= ", CASE WHEN Debtor_ML.[ID] IS NULL THEN " & vbNewLine
            sSQLString &= "   Debtor.DebtorNo " & vbNewLine
            sSQLString &= "  ELSE " & vbNewLine
            sSQLString &= "   Debtor_ML.DebtorNo " & vbNewLine
            sSQLString &= "  END AS [DebtorNo] " & vbNewLine
            sSQLString &= ", CASE WHEN Debtor_ML.[ID] IS NULL THEN " & vbNewLine
            sSQLString &= "   Debtor.DebtorName " & vbNewLine
            sSQLString &= "  ELSE " & vbNewLine
            sSQLString &= "   Debtor_ML.DebtorName " & vbNewLine
            sSQLString &= "  END AS [DebtorName] " & vbNewLine
            sSQLString &= ", CASE WHEN R_Group_ML.[ID] IS NULL THEN " & vbNewLine
            sSQLString &= "   R_Group.Code " & vbNewLine
            sSQLString &= "  ELSE " & vbNewLine
            sSQLString &= "   R_Group_ML.Code " & vbNewLine
            sSQLString &= "  END AS [ReportGroup] " & vbNewLine
            sSQLString &= ", CASE WHEN Customer_ML.[ID] IS NULL THEN " & vbNewLine
            sSQLString &= "   Customer.DebtorNo " & vbNewLine
            sSQLString &= "  ELSE " & vbNewLine
            sSQLString &= "   Customer_ML.DebtorNo " & vbNewLine
            sSQLString &= "  END AS [CustomerCode] " & vbNewLine
            sSQLString &= ", CASE WHEN Customer_ML.[ID] IS NULL THEN " & vbNewLine
            sSQLString &= "   Customer.DebtorName " & vbNewLine
            sSQLString &= "  ELSE " & vbNewLine
            sSQLString &= "   Customer_ML.DebtorName " & vbNewLine
            sSQLString &= "  END AS [CustomerDesc] " & vbNewLine
            sSQLString &= " FROM [Stocktake] " & vbNewLine
            sSQLString &= " LEFT JOIN [WMS_Warehouse] AS [WH] ON Stocktake.WarehouseID = WH.ID " & vbNewLine
            sSQLString &= " LEFT JOIN [WMS_Warehouse_ML] AS [WH_ML] ON WH.ID = WH_ML.WMS_WarehouseID AND WH_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            sSQLString &= " LEFT JOIN [Param] AS [PG] ON Stocktake.ProductGroupID = PG.ID " & vbNewLine
            sSQLString &= " LEFT JOIN [Param_ML] AS [PG_ML] ON PG.ID = PG_ML.ParamID AND PG_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            sSQLString &= " LEFT JOIN [WMS_WHArea] AS [Area] ON Stocktake.AreaID = Area.ID " & vbNewLine
            sSQLString &= " LEFT JOIN [WMS_WHArea_ML] AS [Area_ML] ON Area.ID = Area_ML.WMS_WHAreaID AND Area_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            sSQLString &= " LEFT JOIN [WMS_BinLocation] BinFrom ON [BinFrom].[ID] = [Stocktake].[BinLocationID_From] " & vbNewLine
            sSQLString &= " LEFT JOIN [WMS_BinLocation_ML] BinFrom_ML ON [BinFrom_ML].[WMS_BinLocationID] = [BinFrom].[ID] AND [BinFrom_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            sSQLString &= " LEFT JOIN [WMS_BinLocation] BinTo ON [BinTo].[ID] = [Stocktake].[BinLocationID_To] " & vbNewLine
            sSQLString &= " LEFT JOIN [WMS_BinLocation_ML] BinTo_ML ON [BinTo_ML].[WMS_BinLocationID] = [BinTo].[ID] AND [BinTo_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            sSQLString &= " LEFT JOIN [Product] Prod ON Prod.ID = Stocktake.ProductID " & vbNewLine
            sSQLString &= " LEFT JOIN [Product_ML] Prod_ML ON [Prod_ML].[ProductID] = [Prod].[ID] AND [Prod_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            sSQLString &= " LEFT JOIN [WMS_Principal] Principal ON [Principal].[ID] = [Stocktake].[PrincipalID] " & vbNewLine
            sSQLString &= " LEFT JOIN Debtor ON Principal.CustomerID = Debtor.ID " & vbNewLine
            sSQLString &= " LEFT JOIN Debtor_ML ON Debtor_ML.DebtorID = Debtor.ID AND Debtor_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            sSQLString &= " LEFT JOIN Debtor AS Customer ON Customer.ID = Stocktake.CustomerID " & vbNewLine
            sSQLString &= " LEFT JOIN Debtor_ML AS Customer_ML ON Customer_ML.DebtorID = Customer.ID AND Customer_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            sSQLString &= " LEFT JOIN [ProdReportGroup] ON [ProdReportGroup].[ID] = [Stocktake].[ReportGroupID] " & vbNewLine
            sSQLString &= " LEFT JOIN Param AS R_Group ON R_Group.ID = ProdReportGroup.GroupID " & vbNewLine
            sSQLString &= " LEFT JOIN Param_ML AS R_Group_ML ON (R_Group_ML.ParamID = R_Group.ID AND R_Group_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbNewLine
            sSQLString &= " WHERE Stocktake.ID = " & lStocktakeID & vbNewLine
            sSQLString &= sExtraCondition & vbNewLine
            sSQLString &= " ORDER BY WH.Code, WH_ML.Code, AreaCode, PG.Code, PG_ML.Code, Prod.Code, Prod_ML.Code "

        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString
    End Function
    ''' <summary>
    ''' Loads by ID: with display codes when bLoadReferenceDetails is set, otherwise through the
    ''' search-clause overload, which also loads product selections.
    ''' </summary>
    Public Shared Function GetStocktake(ByVal lStocktakeID As Int64, ByVal bLoadReferenceDetails As Boolean, ByVal typConnection As clsConnectionVars) As cls_Stocktake
        Dim typStocktake As New cls_Stocktake(typConnection)
        Try
            If bLoadReferenceDetails Then
                typStocktake = GetStocktakeWithReferenceDetail(lStocktakeID, typConnection)
            Else
                typStocktake = GetStocktake(" WHERE [ID] = " & lStocktakeID, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return typStocktake
    End Function
    ''' <summary>
    ''' Populates the header, loads product selections, then fills the display-code fields from the
    ''' same first row. A SingleBinProduct value of 1 marks the warehouse as single-bin.
    ''' </summary>
    Public Shared Function GetStocktakeWithReferenceDetail(ByVal lStocktakeID As Int64, ByVal typConnection As clsConnectionVars _
            , Optional ByVal sExtraCondition As String = "") As cls_Stocktake
        Dim typStocktake As New cls_Stocktake(typConnection)
        Try
            Dim sSQLString As String = ""
            sSQLString = GetSQL_StocktakeWithReferenceDetail(lStocktakeID, typConnection, sExtraCondition)
            Dim dtsDataset As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQLString)
            typStocktake = Populate_Stocktake(dtsDataset, typConnection)
            clsStocktakeProduct.GetStocktakeProducts(typStocktake, typConnection)
            With typConnection.dbcConnector
                Select Case .DatasetIsEmpty(dtsDataset)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), .GetErrorException(), MsgBoxStyle.Critical)
                    Case DBConnector.TrueFalseErrorType.False
                        With dtsDataset.Tables(0).Rows(0)
                            typStocktake._AreaCode = .Item("AreaCode").ToString
                            typStocktake._BinLocationCode_From = .Item("BinFromCode").ToString
                            typStocktake._BinLocationCode_To = .Item("BinToCode").ToString
                            typStocktake._PrincipalCode = .Item("DebtorNo").ToString
                            typStocktake._ProductCode = .Item("ProdCode").ToString
                            typStocktake._ProductGroupCode = .Item("ProdGroup").ToString
                            typStocktake._ReportGroupCode = .Item("ReportGroup").ToString
                            typStocktake._WarehouseCode = .Item("Warehouse").ToString
                            typStocktake._WarehouseDesc = .Item("WarehouseDesc").ToString
                            If Val(.Item("SingleBinProduct").ToString()) = 1 Then
                                typStocktake._WarehouseSingleBin = True
                            End If
                            typStocktake._CustomerCode = .Item("CustomerCode").ToString
                            typStocktake._CustomerDesc = .Item("CustomerDesc").ToString
                        End With
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return typStocktake
    End Function
    ''' <summary>
    ''' Reads the first row matching sSearchClause, looks up the warehouse's SingleBinProduct flag
    ''' when a warehouse is set, and loads product selections unless bHeaderOnly is set. With
    ''' several matches only row 0 is used, so callers that need a particular row order the clause.
    ''' </summary>
    Public Shared Function GetStocktake(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_Stocktake
        Dim typStocktake As New cls_Stocktake(typConnection)
        Try
            Dim sSQLString As String = ""
            sSQLString = GetSQL_Stocktake(typConnection, sSearchClause)
            Dim dtsDataset As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQLString)
            typStocktake = Populate_Stocktake(dtsDataset, typConnection, 0)
            If typStocktake.WarehouseID > 0 Then
                sSQLString = "SELECT SingleBinProduct FROM WMS_Warehouse WHERE ID = " & typStocktake.WarehouseID
                dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLString)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Case DBConnector.TrueFalseErrorType.False
                        If dtsDataset.Tables(0).Rows(0).Item("SingleBinProduct") = DBConnector.YesNoType.Yes Then
                            typStocktake._WarehouseSingleBin = True
                        End If

                End Select
            End If
            If bHeaderOnly = False Then
                clsStocktakeProduct.GetStocktakeProducts(typStocktake, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return typStocktake
    End Function
#End Region
#Region "Process Package"
    ''' <summary>
    ''' Reshapes a DataView of stock lines so each package shows as one pallet row, with its
    ''' contents copied into the grdStocktakePalletLines table. On generation, loose stock that
    ''' shares a batch-bin with a package is first split into its own line. The row kept for each
    ''' package gets blank batch, dates and grade, an SOHQty of 1 or 0 and a 1/0 CountQty, and
    ''' becomes a multi-product row when the package holds more than one product. Its other rows are
    ''' marked and deleted, and PackageID is then made auto-numbered, with a PalletLines relation
    ''' linking pallet rows to their lines.
    ''' </summary>
    Public Shared Sub ProcessPackagedStock(ByVal dtvStock As System.Data.DataView, ByVal bFromGenerate As Boolean _
                        , ByVal typConnection As clsConnectionVars)
        Try
            If dtvStock Is Nothing OrElse dtvStock.Table Is Nothing Then Exit Sub
            Dim typDataset As System.Data.DataSet = dtvStock.Table.DataSet
            Dim dtvTrans As New System.Data.DataView(dtvStock.Table)
            Dim dtvLineSum As System.Data.DataView
            Dim sTransSytmVar As String = ""
            Dim sMultiProdVar As String = ""

            ' The pallet-lines table must exist before rows are copied into it and before
            ' SetPackageIdentity relates to it.
            AddExtraTable(dtvStock, typConnection)

            dtvLineSum = New System.Data.DataView(dtvStock.Table.DataSet.Tables("grdStocktakePalletLines"))

            ' IsDeleted marks rows merged into a pallet row. They are deleted only after the loop,
            ' so the loop's indexes stay valid.
            If Not dtvStock.Table.Columns.Contains("IsDeleted") Then
                dtvStock.Table.Columns.Add(New DataColumn("IsDeleted", GetType(System.Int32)))
            End If

            'When generate stocktake , the stock line will be splited by the following order
            '       Loose stock follow by Partial Pallet
            '       If there are multiple partial pallet of same products in the same bin, there must have more than one row with loose stock
            ' not loose stock line is to be created by order

            '       If the partial pallet have more than one product and loose stock, this splitting will not affected, just treated like a loose stock
            '       with multiple product in the same bin loose multiple product which is nothing with pallet

            If bFromGenerate Then
                ' Split lines get negative PackageIDs, so the PackageID > 0 filter below leaves
                ' them as ordinary lines.
                SplitPartLooseStockLines(dtvStock, typConnection)
            End If


            ' A fresh view over the same table drops any filter the caller had set.
            dtvStock = New System.Data.DataView(dtvStock.Table)
            dtvStock.RowFilter = "PackageID > 0 "
            For ii As Int32 = 0 To dtvStock.Count - 1
                ' The first row met for a package becomes its pallet row. Later rows of that
                ' package were already marked IsDeleted, so they are skipped.
                If Val(dtvStock(ii).Item("IsDeleted").ToString) = 0 Then
                    dtvTrans.RowFilter = "PackageID = " & dtvStock(ii).Item("PackageID")

                    ' All rows of the package, including the one kept, are copied into the
                    ' pallet-lines table before the kept row is changed.
                    Call CopyLinesTotherTable(dtvTrans, dtvLineSum, typConnection)

                    dtvStock(ii).Item("Serial_Batch") = ""
                    dtvStock(ii).Item("UseByDate") = DBNull.Value
                    dtvStock(ii).Item("MfgDate") = DBNull.Value
                    dtvStock(ii).Item("GradeID") = 0
                    ' SOHQty becomes 1 when any row of the package has stock, and 0 otherwise, so
                    ' a pallet counts as one unit. Example: a package with rows of 5 and 3 gets
                    ' SOHQty 1.
                    dtvTrans.RowFilter = "PackageID = " & dtvStock(ii).Item("PackageID") & " AND SOHQty <> 0 "
                    If dtvTrans.Count > 0 Then
                        dtvStock(ii).Item("SOHQty") = 1
                    Else
                        dtvStock(ii).Item("SOHQty") = 0
                    End If
                    dtvTrans.RowFilter = "PackageID = " & dtvStock(ii).Item("PackageID")

                    ' Where counts exist, CountQty becomes 1 if any row counted above 0, and 0 if
                    ' none did but one counted 0. It is left as it was when every count is null,
                    ' and OrigCountQty follows it.
                    If dtvStock.Table.Columns.Contains("CountQty") Then
                        dtvTrans.RowFilter &= " AND CountQty > 0 "
                        If dtvTrans.Count > 0 Then
                            dtvStock(ii).Item("CountQty") = 1
                        Else
                            dtvTrans.RowFilter = "PackageID = " & dtvStock(ii).Item("PackageID") & " AND CountQty = 0 "
                            If dtvTrans.Count > 0 Then
                                dtvStock(ii).Item("CountQty") = 0
                            End If
                        End If
                        dtvStock(ii).Item("OrigCountQty") = dtvStock(ii).Item("CountQty")
                        dtvTrans.RowFilter = "PackageID = " & dtvStock(ii).Item("PackageID")
                    End If

                    ' A package with more than one product shows ProductID 0, with the Various and
                    ' Multiple Products translations as code and description and no customer or
                    ' UOM. The translations are looked up at most once per call.
                    If Not IsPackageOneProductOnly(dtvTrans, typConnection) Then
                        If sTransSytmVar = "" Then
                            sTransSytmVar = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Various", SearchParam_SortByTypes.ID)
                        End If
                        If sMultiProdVar = "" Then
                            sMultiProdVar = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Multiple Products", SearchParam_SortByTypes.ID)
                        End If
                        dtvStock(ii).Item("ProductID") = 0
                        dtvStock(ii).Item("ProdCode") = sTransSytmVar
                        dtvStock(ii).Item("ProdDesc") = sMultiProdVar
                        dtvStock(ii).Item("CustomerCode") = ""
                        dtvStock(ii).Item("CustomerDesc") = ""
                        dtvStock(ii).Item("UOM") = ""
                    End If


                    ' Any non-zero ConflictFlag or ConflictStocktakeID on a package row is carried
                    ' to the pallet row, with the last one found winning. Every row except the
                    ' kept one is marked IsDeleted.
                    For jj As Int32 = 0 To dtvTrans.Count - 1
                        If dtvTrans.Table.Columns.Contains("ConflictFlag") Then
                            If Val(dtvTrans(jj).Item("ConflictFlag").ToString) <> 0 Then
                                dtvStock(ii).Item("ConflictFlag") = dtvTrans(jj).Item("ConflictFlag")
                            End If

                            If Val(dtvTrans(jj).Item("ConflictStocktakeID").ToString) <> 0 Then
                                dtvStock(ii).Item("ConflictStocktakeID") = dtvTrans(jj).Item("ConflictStocktakeID")
                            End If
                        End If
                        If dtvTrans(jj).Row Is dtvStock(ii).Row Then
                        Else
                            dtvTrans(jj).Item("IsDeleted") = DBConnector.YesNoType.Yes
                        End If
                    Next jj
                End If

            Next ii
            ' Delete(0) is repeated because each delete drops the row from the filtered view,
            ' shifting the next row to index 0.
            dtvStock.RowFilter = "IsDeleted = " & DBConnector.YesNoType.Yes
            Do While dtvStock.Count > 0
                dtvStock.Delete(0)
            Loop
            ' Identity and relation are set last, once every pallet row has its final PackageID.
            SetPackageIdentity(dtvStock, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Creates grdStocktakePalletLines as an empty clone of the first table when it is missing or
    ''' has only one column. An existing one-column table is removed first, together with the
    ''' PalletLines relation and the first constraint of each of the two tables. In the new table,
    ''' CountQty and OrigCountQty default to null, so new pallet-line rows start uncounted.
    ''' </summary>
    Private Shared Sub AddExtraTable(ByVal dtvStock As System.Data.DataView, ByVal typConnection As clsConnectionVars)
        Try


            If dtvStock.Table.DataSet.Tables("grdStocktakePalletLines") Is Nothing OrElse dtvStock.Table.DataSet.Tables("grdStocktakePalletLines").Columns.Count = 1 Then
                If dtvStock.Table.DataSet.Tables("grdStocktakePalletLines") IsNot Nothing Then
                    If dtvStock.Table.DataSet.Relations.Contains("PalletLines") Then
                        dtvStock.Table.DataSet.Relations.Remove("PalletLines")
                        dtvStock.Table.DataSet.Tables("grdStocktakePalletLines").Constraints.RemoveAt(0)
                        dtvStock.Table.DataSet.Tables(0).Constraints.RemoveAt(0)
                    End If
                    dtvStock.Table.DataSet.Tables.Remove("grdStocktakePalletLines")
                End If
                With dtvStock.Table.DataSet
                    Dim dtbPallet As System.Data.DataTable = dtvStock.Table.DataSet.Tables(0).Clone
                    dtbPallet.TableName = "grdStocktakePalletLines"
                    dtvStock.Table.DataSet.Tables.Add(dtbPallet)
                    gcmlFunction.SetDefault(dtvStock.Table.DataSet)
                    gcmlFunction.SetDefault(dtvStock.Table.DataSet, "grdStocktakePalletLines")

                    If .Tables("grdStocktakePalletLines").Columns("CountQty") IsNot Nothing Then
                        .Tables("grdStocktakePalletLines").Columns("CountQty").DefaultValue = DBNull.Value
                        .Tables("grdStocktakePalletLines").Columns("OrigCountQty").DefaultValue = DBNull.Value
                    End If

                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Makes PackageID an auto-increment column counting down from minus the current tick count, so
    ''' rows added later get negative IDs kept apart from positive database IDs. It then adds the
    ''' PalletLines relation from the first table's PackageID to the pallet-lines table without
    ''' constraints. Relations.Add fails if a PalletLines relation already exists, and AddExtraTable
    ''' removes one only when it rebuilds the pallet table.
    ''' </summary>
    Private Shared Sub SetPackageIdentity(ByVal dtvStock As System.Data.DataView, ByVal typConnection As clsConnectionVars)
        Try
            Dim typDataset As System.Data.DataSet = dtvStock.Table.DataSet
            With typDataset
                ' The default is cleared first because a DataColumn rejects AutoIncrement while a
                ' DefaultValue is set.
                .Tables(0).Columns("PackageID").DefaultValue = Nothing
                .Tables(0).Columns("PackageID").AutoIncrement = True
                .Tables(0).Columns("PackageID").AutoIncrementSeed = -DateAndTime.Now.Ticks
                .Tables(0).Columns("PackageID").AutoIncrementStep = -1

                .Relations.Add(New System.Data.DataRelation("PalletLines", .Tables(0).Columns("PackageID"), .Tables("grdStocktakePalletLines").Columns("PackageID"), False))
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' For each package row with LooseStockQty, adds a copy that holds only the loose quantity:
    ''' SOHQty is that row's LooseStockQty, PackageID is minus WHBatchBinID, and PalletNo is blank.
    ''' LooseStockQty is then set to 0 on every package row of that batch-bin, so each batch-bin
    ''' gets one loose line and the loop ends. Example: WHBatchBinID 55 on two pallets with a loose
    ''' quantity of 4 gives one line with SOHQty 4 and PackageID -55. New rows are added after the
    ''' loop, so they are not in the view while it is being filtered.
    ''' </summary>
    Private Shared Sub SplitPartLooseStockLines(ByVal dtvStock As System.Data.DataView, ByVal typConnection As clsConnectionVars)
        Try

            Dim drwNewLooseLine As System.Data.DataRow
            Dim lstNewRows As New List(Of System.Data.DataRow)

            dtvStock = New System.Data.DataView(dtvStock.Table)
            dtvStock.RowFilter = "PackageID > 0 AND LooseStockQty > 0 "
            Do While dtvStock.Count > 0
                drwNewLooseLine = dtvStock.Table.NewRow
                For ii As Int32 = 0 To dtvStock.Table.Columns.Count - 1
                    drwNewLooseLine(ii) = dtvStock(0)(ii)
                Next
                drwNewLooseLine("SOHQty") = dtvStock(0).Item("LooseStockQty")
                drwNewLooseLine("PackageID") = drwNewLooseLine("WHBatchBinID") * -1
                drwNewLooseLine("PalletNo") = ""
                lstNewRows.Add(drwNewLooseLine)

                dtvStock.RowFilter = "WHBatchBinID = " & dtvStock(0)("WHBatchBinID") & " AND PackageID > 0 "
                For ii As Int32 = 0 To dtvStock.Count - 1
                    dtvStock(ii).Item("LooseStockQty") = 0
                Next ii
                dtvStock.RowFilter = "PackageID > 0 AND LooseStockQty > 0 "

            Loop

            For ii As Int32 = 0 To lstNewRows.Count - 1
                dtvStock.Table.Rows.Add(lstNewRows(ii))
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Copies every row of the source view into the destination table, setting only columns whose
    ''' names exist in both tables; other destination columns keep their defaults.
    ''' </summary>
    Private Shared Sub CopyLinesTotherTable(ByVal dtvSource As System.Data.DataView, ByVal dtvDest As System.Data.DataView, ByVal typConnection As clsConnectionVars)
        Try

            Dim drwNewLine As System.Data.DataRow
            For ii As Int32 = 0 To dtvSource.Count - 1
                drwNewLine = dtvDest.Table.NewRow
                For jj As Int32 = 0 To dtvSource.Table.Columns.Count - 1
                    If dtvDest.Table.Columns.Contains(dtvSource.Table.Columns(jj).ColumnName) Then
                        drwNewLine.Item(dtvSource.Table.Columns(jj).ColumnName) = dtvSource(ii)(jj)
                    End If
                Next jj
                dtvDest.Table.Rows.Add(drwNewLine)
            Next ii

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when every row's ProductID equals the first non-zero one met, and also for an
    ''' empty view. Example: products 8, 8 and 9 give False.
    ''' </summary>
    Private Shared Function IsPackageOneProductOnly(ByVal dtvStock As System.Data.DataView, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOneProdOnly As Boolean = True
        Try
            Dim lProductID As Int64

            For ii As Int32 = 0 To dtvStock.Count - 1
                If lProductID = 0 Then lProductID = dtvStock(ii).Item("ProductID")
                If dtvStock(ii).Item("ProductID") <> lProductID Then
                    bOneProdOnly = False
                    Exit For
                End If
            Next ii
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return bOneProdOnly
    End Function
#End Region

#Region "Interface Methods"
    ''' <summary>
    ''' Resolves a stocktake by ID or by SnapshotNo and fills lID, sCode and sDescription. Searches
    ''' other than by ID are wrapped in TOP 2 so a second match can be detected, and more than one
    ''' row returns False. A numeric sSearch2 filters by principal: when sSearch1 is "0", any
    ''' principal above 0; otherwise exactly sSearch2. It uses the handler's DatabaseObject rather
    ''' than a clsConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Int64, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try


            Dim sql As String = ""
            If eSearch <> eSearchField.ID Then
                sql &= " SELECT TOP 2 * FROM ("
            End If
            sql &= " SELECT "
            sql &= "  [ID] "
            sql &= ", [SnapshotNo] "
            sql &= ", [Description] "
            sql &= ", [PrincipalID] "
            sql &= " FROM "
            sql &= "   [Stocktake] "
            If eSearch = eSearchField.ID Then
                sql &= " WHERE [Stocktake].[ID] = " & lID
            Else
                sql &= " ) As [Stocktake] "
                sql &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sql &= " [SnapshotNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
                If IsNumeric(sSearch2) Then
                    If sSearch1 = "0" Then
                        sql &= " AND [PrincipalID] > 0"
                    Else
                        sql &= " AND [PrincipalID] = " & sSearch2
                    End If
                End If
            End If
            Dim dtsSnapshot As System.Data.DataSet = chlHandler.DatabaseObject.GetDataSet(sql)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsSnapshot)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' More than one row can only come from the TOP 2 form and means the code
                    ' matched several stocktakes.
                    If dtsSnapshot.Tables(0).Rows.Count > 1 Then Return False
                    sCode = dtsSnapshot.Tables(0).Rows(0)("SnapshotNo").ToString()
                    sDescription = dtsSnapshot.Tables(0).Rows(0)("Description").ToString
                    lID = dtsSnapshot.Tables(0).Rows(0)("ID")
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
#End Region
    ''' <summary>
    ''' Returns True when the warehouse has a full-warehouse or full-by-principal stocktake for this
    ''' principal or for principal 0, whose status Param has NumField1 below 4. Query errors return
    ''' False.
    ''' </summary>
    Public Shared Function WarehousePrincipal_InStockTake(ByVal lWarehouseID As Int64, ByVal lPrincipalID As Int64, ByVal typConnection As clsConnectionVars) As Boolean
        'This function check is stocktake is already generate for warehouse prinicipal
        Dim sSqlString As String = ""
        Try
            'Check non Complete Stocktake of the Specified Warehouse and Principal exist
            sSqlString = "Select STT.ID from Stocktake STT "
            sSqlString &= " Join Param STS on STS.ID = STT.StocktakeStatusID and STS.NumField1 < 4 "
            sSqlString &= " WHERE WarehouseID = " & lWarehouseID
            sSqlString &= " AND PrincipalID in (0, " & lPrincipalID & ")"
            sSqlString &= " AND (IsFullWarehouseByPrincipal = 1 Or IsFullWarehouseStocktake = 1) "

            Dim dtsStock As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSqlString)
            Select Case typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsStock)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the SnapshotNo of a stocktake that holds stock of any product on the stock order, or
    ''' an empty string. For each order line, CROSS APPLY takes one stocktake line on a batch-bin of
    ''' that product flagged InStockTake in the warehouse. Neither that TOP 1 nor the result is
    ''' ordered, so when there are several candidates, which snapshot is returned is not fixed.
    ''' </summary>
    Public Shared Function StockOrder_InStockTakeNo(ByVal lWarehouseID As Int64, ByVal lOrderID As Int64, ByVal typConnection As clsConnectionVars) As String
        'This function check is stocktake is already generate for warehouse prinicipal
        Dim sSqlString As String = ""
        Dim dtsStock As System.Data.DataSet
        Dim sSnapNo As String = ""
        Try
            sSqlString = " select SOL.ID as SOLinID, STT.StocktakeID, STT.SnapshotNo from StockOrderLine SOL "
            sSqlString &= " CROSS APPLY (Select TOP 1 STL.StocktakeID, STK.SnapshotNo FROM  WMS_ProdWHBatchBin PBB "
            sSqlString &= " Join StockTakeLine STL on STL.WHBatchBinID = PBB.ID  "
            sSqlString &= "  Join StockTake STK on STK.ID = STL.StocktakeID  "
            sSqlString &= "  WHERE PBB.ProductID = SOL.ProductID  and PBB.InStockTake = " & DBConnector.YesNoType.Yes
            sSqlString &= "    and PBB.WarehouseID = " & lWarehouseID & " ) STT"
            sSqlString &= " WHERE SOL.StockOrderID = " & lOrderID
            sSqlString &= " AND SOL.ProductID IN (SELECT TOP 1 PBB.ProductID FROM "
            sSqlString &= " WMS_ProdWHBatchBin PBB WHERE PBB.ProductID = SOL.ProductID  and PBB.InStockTake = " & DBConnector.YesNoType.Yes
            sSqlString &= " and PBB.WarehouseID = " & lWarehouseID & ")"

            dtsStock = typConnection.dbcConnector.GetDataSet(sSqlString)
            Select Case typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsStock)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return ""
                Case DBConnector.TrueFalseErrorType.False
                    sSnapNo = dtsStock.Tables(0).Rows(0)("SnapshotNo").ToString
                    Return sSnapNo
                Case DBConnector.TrueFalseErrorType.True
                    Return ""
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSnapNo
    End Function
    ''' <summary>
    ''' Runs the same lookup as StockOrder_InStockTakeNo against CustomerOrderLine, selecting by
    ''' CustomerOrderID.
    ''' </summary>
    Public Shared Function CustomerOrder_InStockTakeNo(ByVal lWarehouseID As Int64, ByVal lOrderID As Int64, ByVal typConnection As clsConnectionVars) As String
        'This function check is stocktake is already generate for warehouse prinicipal
        Dim sSqlString As String = ""
        Dim dtsStock As System.Data.DataSet
        Dim sSnapNo As String = ""
        Try
            sSqlString = " select SOL.ID as SOLinID, STT.StocktakeID, STT.SnapshotNo from CustomerOrderLine SOL "
            sSqlString &= " CROSS APPLY (Select TOP 1 STL.StocktakeID, STK.SnapshotNo FROM  WMS_ProdWHBatchBin PBB "
            sSqlString &= " Join StockTakeLine STL on STL.WHBatchBinID = PBB.ID  "
            sSqlString &= "  Join StockTake STK on STK.ID = STL.StocktakeID  "
            sSqlString &= "  WHERE PBB.ProductID = SOL.ProductID  and PBB.InStockTake = " & DBConnector.YesNoType.Yes
            sSqlString &= "  and PBB.WarehouseID = " & lWarehouseID & " ) STT"
            sSqlString &= " WHERE SOL.CustomerOrderID = " & lOrderID
            sSqlString &= " AND SOL.ProductID IN (SELECT TOP 1 PBB.ProductID FROM "
            sSqlString &= " WMS_ProdWHBatchBin PBB WHERE PBB.ProductID = SOL.ProductID  and PBB.InStockTake = " & DBConnector.YesNoType.Yes
            sSqlString &= " and PBB.WarehouseID = " & lWarehouseID & ")"

            dtsStock = typConnection.dbcConnector.GetDataSet(sSqlString)
            Select Case typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsStock)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return ""
                Case DBConnector.TrueFalseErrorType.False
                    sSnapNo = dtsStock.Tables(0).Rows(0)("SnapshotNo").ToString
                    Return sSnapNo
                Case DBConnector.TrueFalseErrorType.True
                    Return ""
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sSnapNo
    End Function

End Class
