''' <summary>
''' Works out how much of each ingredient is needed to make the given finished products. It walks
''' each product's formula, follows ingredients that have a formula of their own recursively, and
''' sums the totals per ingredient into one shared results DataView. GetRequiredStock and
''' GetProductRequiredStock both reset the shared state (results view, warehouse, stock flags and
''' the product-warehouse cache) before calling ProcessProduct, so calls on one instance must not
''' overlap. ProcessProduct scales each formula line, adds wastage, rounds the amount, and then
''' either adds it to an existing result row or creates one through AddProductToResults. When
''' existing stock is used, the cached warehouse records are drawn down, so later lines, nested
''' formulas and later input products see the reduced stock. Exceptions go to the connection's error
''' handler instead of propagating.
''' </summary>
Public Class clsFMLStockRequired

    ''' <summary>
    ''' Indicates that a record has been added or deleted.  May be a temporary record
    ''' Can be better for wrappers to update the main window.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ProcessedRecord(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Finished processing all the records
    ''' </summary>
    ''' <param name="e">The results</param>
    Public Event FinishedProcessing(ByVal sender As Object, ByVal e As FinishedEventArgs)

    'Call variables
    Private _lWarehouseID As Long
    Private _dteEffectiveDate As Date
    Private _dtvResults As DataView
    Private _bUseExistingStock As Boolean
    Private _bIncludeWIPInCalc As Boolean
    ''' <summary>
    ''' Recreated from the STOCK_REQUIRED client defaults at the start of every ProcessProduct call,
    ''' recursive calls included.
    ''' </summary>
    Private _typSTKClientPrefs As clsDefaultValueVar
    ''' <summary>
    ''' Set True by ProcessProduct when the SOH_REDUCE_BY_GRADED_STOCK preference equals the Yes ID;
    ''' graded stock is then subtracted from each newly cached SOH.
    ''' </summary>
    Private _bReduceSOHbyGraded As Boolean = False


    'object dictionary to save getting the same stock warehouse records over and over for
    'formula lines.
    Private _dicProdWH As New Generic.Dictionary(Of Long, cls_WMS_ProdWH)

    ''' <summary>
    ''' Carries the finished results to FinishedProcessing handlers; Results is the same DataView
    ''' object that GetRequiredStock returns.
    ''' </summary>
    Public Class FinishedEventArgs
        Inherits EventArgs

        Private _dtvResults As DataView
        Public Property Results() As DataView
            Get
                Return _dtvResults
            End Get
            Set(ByVal value As DataView)
                _dtvResults = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The input view must supply FormulaID, ProductID, RequiredQty, ParamUOMID, ProductCode and
    ''' ProductDesc columns. If an exception is handled, the function ends without a Return and so
    ''' gives Nothing.
    ''' </summary>
    Public Function GetRequiredStock(ByVal lWarehouseID As Long, ByVal dteEffectiveDate As Date, ByVal dtvSearchProducts As DataView, ByVal bUseExistingStock As Boolean, ByVal bIncludeWIPInCalc As Boolean, ByVal typConnection As clsConnectionVars) As DataView

        Try
            Dim typFinished As New FinishedEventArgs

            ' A fresh view is needed because ProcessProduct only ever adds to or subtracts from
            ' existing rows; stale rows would inflate the totals.
            _dtvResults = InitialiseDataview(typConnection)
            _lWarehouseID = lWarehouseID
            _dteEffectiveDate = dteEffectiveDate
            _bUseExistingStock = bUseExistingStock
            _bIncludeWIPInCalc = bIncludeWIPInCalc

            'reset dictionary just incase
            _dicProdWH = New Generic.Dictionary(Of Long, cls_WMS_ProdWH)

            ' All input rows share the results and the cache. An ingredient used by two products
            ' therefore gets one summed row, and stock drawn by the first product is not available
            ' to the second.
            For iCounter As Integer = 0 To dtvSearchProducts.Count - 1

                Dim drProd As DataRowView = dtvSearchProducts(iCounter)

                ' Rows without a formula are reported and skipped, but they still raise
                ' ProcessedRecord below, so listeners see one event per input row.
                If drProd.Item("FormulaID") > 0 Then
                    ProcessProduct(CLng(drProd.Item("ProductID")), CDec(drProd.Item("RequiredQty")), CLng(drProd.Item("ParamUOMID")), CLng(drProd.Item("FormulaID")), typConnection)
                Else
                    'no formula, show message of no formulation record created instead of error
                    typConnection.chlHandler.MLMsg_Handler("clsFMLStockRequired_3", MsgBoxStyle.Exclamation, drProd.Item("ProductCode"), drProd.Item("ProductDesc"))
                End If

                drProd = Nothing

                RaiseEvent ProcessedRecord(Me, New System.EventArgs)
            Next

            'set event variable & raise event
            typFinished.Results = _dtvResults
            ' ProcessProduct leaves RowFilter set to the last ingredient's ProductID. Clearing it
            ' here exposes every row before the handlers and the caller see the view.
            _dtvResults.RowFilter = ""
            _dtvResults.Sort = "ProductDesc"
            RaiseEvent FinishedProcessing(Me, typFinished)

            Return _dtvResults

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Calculates the ingredients for one unit of the product in its SOH unit, with existing stock
    ''' ignored. bSupressErrors hides only the not-found and no-formula messages; database errors
    ''' are still reported.
    ''' </summary>
    Public Function GetProductRequiredStock(ByVal lWarehouseID As Long, ByVal lProductID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bSupressErrors As Boolean = False) As DataView
        Try

            Dim strSQL As String = ""
            Dim lUOMID As Long
            Dim lFormulaID As Long

            _dtvResults = InitialiseDataview(typConnection)
            _lWarehouseID = lWarehouseID
            _dteEffectiveDate = Today
            _bUseExistingStock = False

            'reset dictionary just incase
            _dicProdWH = New Generic.Dictionary(Of Long, cls_WMS_ProdWH)

            'set up product uom and formula ID
            strSQL = "SELECT SOH_UOMID, FormulaID FROM Product WHERE ID = " & lProductID

            ' The product row provides both the SOH unit that the quantity of 1 is expressed in
            ' and the formula to expand.
            Dim dsFormula As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' Error means the query failed, False means rows were returned, and anything else is
            ' treated as no matching product.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsFormula)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    With dsFormula.Tables(0).Rows(0)
                        lUOMID = CLng(.Item("SOH_UOMID"))
                        lFormulaID = CLng(.Item("FormulaID"))
                    End With

                    If lFormulaID = 0 Then
                        If Not bSupressErrors Then typConnection.chlHandler.MLMsg_Handler("clsFMLStockRequired_1", MsgBoxStyle.Exclamation)
                        ' Exit Try skips processing, and the method returns the empty view built
                        ' above.
                        Exit Try
                    End If
                Case Else
                    If Not bSupressErrors Then typConnection.chlHandler.MLMsg_Handler("clsFMLStockRequired_2", MsgBoxStyle.Exclamation)
                    Exit Try
            End Select

            ' One unit of the product in its SOH unit, passed as the required quantity.
            ProcessProduct(lProductID, 1, lUOMID, lFormulaID, typConnection)

            _dtvResults.RowFilter = ""

            _dtvResults.Sort = "ProductDesc"
            Return _dtvResults

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _dtvResults

    End Function

    ''' <summary>
    ''' Process the product
    ''' </summary>
    ''' <param name="lProductID">The ID of the product</param>
    ''' <param name="decQtyRequired">The required quantity</param>
    ''' <param name="lParamUOMID">The UOMID for the required quantity</param>
    ''' <param name="lFormulaID">The formula ID</param>
    ''' <param name="typConnection">The connection variables</param>
    ''' <remarks></remarks>
    Private Sub ProcessProduct(ByVal lProductID As Long, ByVal decQtyRequired As Decimal, ByVal lParamUOMID As Long, ByVal lFormulaID As Long, ByVal typConnection As clsConnectionVars)
        ' ProcessProduct calls itself for ingredients that have their own formula, passing the
        ' ingredient's needed quantity. Nested totals therefore add into the same result rows and
        ' draw from the same cached stock as the top level.
        Dim decUOMQtyRequired As Decimal
        Dim typFormula As cls_FML_Formula
        Dim dtvWastage As DataView
        Dim typWH As cls_WMS_ProdWH
        Dim decScale As Decimal
        Dim decLineQty As Decimal
        Dim decFullFinProdQty As Decimal
        Dim lConvertUOMID As Long
        Dim typAltUOM As cls_ProdAltUOM
        Dim blnConvertToDeclaredAmount As Boolean
        Dim decTargetAmount As Decimal
        Dim decGRDQty As Decimal
        Const WAREHOUSE_ID As Long = -1


        Try

            typAltUOM = New cls_ProdAltUOM

            _typSTKClientPrefs = New clsDefaultValueVar(typConnection, "STOCK_REQUIRED")

            ' The preference is read as a number and compared with the ID of the Yes parameter
            ' value, not with text.
            If CLng(Val(_typSTKClientPrefs.GetValue("SOH_REDUCE_BY_GRADED_STOCK", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                _bReduceSOHbyGraded = True
            End If

            'get formula
            typFormula = clsFormula.GetFML_Formula(lFormulaID, typConnection, False, False)

            'get the quantity to calculate
            decUOMQtyRequired = clsUnitOfMeasure.GetUnitOfMeasureQty(lParamUOMID, typFormula.UOMID, lProductID, decQtyRequired, typConnection)

            ' The formula's base quantity is the amount of finished product that the line
            ' quantities make.
            decFullFinProdQty = CDec(typFormula.BaseQty)

            ' A default target amount rescales the requirement by declared/target weight, e.g.
            ' declared 500 and target 510 turn 102 required into 100.
            If clsProduct.GetDefaultProductTargetAmount(WAREHOUSE_ID, lProductID, typAltUOM, typConnection) Then
                blnConvertToDeclaredAmount = True
                decUOMQtyRequired = decUOMQtyRequired * (CDec(typAltUOM.DeclaredWeight) / CDec(typAltUOM.TargetWeight))
            Else
                blnConvertToDeclaredAmount = False
            End If

            'reduce qty required by scale.  i.e. if formula for 10kg and we need to 
            'produce 1kg, reduce by 10.
            'This will do the first level of the formula.
            If decFullFinProdQty > 0 Then
                ' The scale is required/base, e.g. a base of 10 kg with 1 kg required gives 0.1.
                ' If BaseQty is 0, decScale stays 0 and every scaled line comes out as zero.
                decScale = decUOMQtyRequired / decFullFinProdQty
            End If

            'get wastage records
            dtvWastage = clsFML_Wastage.GetFML_WastageLinesForFormula(lFormulaID, typConnection)

            'loop through formula lines
            For iCounter As Integer = 0 To typFormula.FormulaLines.Count - 1

                With typFormula.FormulaLines(iCounter)

                    ' Only plain top-level lines are used: not added formulas and not mix
                    ' headings. Packaging and pre-pack lines count only when their ParentProductID
                    ' is this product.
                    If (.TopLevel = 0 And Not ._IsAddedFormula And .MixHeading = DBConnector.YesNoType.No) AndAlso ((.IsPackaging = DBConnector.YesNoType.No And .IsPrePack = DBConnector.YesNoType.No) Or (lProductID > 0 And .ParentProductID = lProductID)) Then

                        decGRDQty = 0

                        'get product warehouse SOH
                        If _dicProdWH.ContainsKey(.ProductID) Then
                            typWH = _dicProdWH.Item(.ProductID)
                        Else
                            'find the product SOH in the warehouse
                            typWH = clsProductWarehouse.GetWMS_ProdWH(_lWarehouseID, WAREHOUSE_ID, .ProductID, typConnection)
                            'Get the quantity of graded stock.  This will be done in 'use existing sock' routine

                            If typWH.SOHQty > 0 Then
                                decGRDQty = clsProductWarehouse.getGradedQty(typWH.WarehouseID, typWH.ProductID, typConnection)
                            End If

                            If _bReduceSOHbyGraded Then
                                typWH.SOHQty -= decGRDQty
                            End If
                            _dicProdWH.Add(.ProductID, typWH)
                        End If

                        'get wastage
                        dtvWastage.RowFilter = "FormulaLineID = " & .ID & " AND FinishedProductID = " & lProductID
                        decTargetAmount = 0
                        ' With several wastage rows, the first row's target is used even for
                        ' packaging lines. A single row is used only for lines that are not
                        ' packaging or pre-pack.
                        If dtvWastage.Count > 1 Then
                            decTargetAmount = CDec(dtvWastage.Item(0).Item("TargetAmount"))
                        ElseIf dtvWastage.Count = 1 And Not .IsPackaging = 1 And Not .IsPrePack = 1 Then
                            decTargetAmount = CDec(dtvWastage.Item(0).Item("TargetAmount"))
                        End If
                        'calc SOH UOM qty required...
                        If .IsPackaging = 1 Or .IsPrePack = 1 Then
                            ' lConvertUOMID is local to this call, so the alternate unit is looked
                            ' up once and reused for every packaging line of this product.
                            If lConvertUOMID = 0 Then
                                lConvertUOMID = clsProdAltUOM.GetProdAltUOM(typConnection, WAREHOUSE_ID, lProductID, lParamUOMID).ID
                            End If
                            ' Packaging lines scale with the unconverted requested quantity in its
                            ' SOH unit, not with decScale.
                            decLineQty = .Quantity * clsUnitOfMeasure.GetStockOnHandUOMQty(lConvertUOMID, decQtyRequired, typConnection)
                        ElseIf blnConvertToDeclaredAmount AndAlso decTargetAmount > 0 Then
                            ' Example: target 510, declared 500, base 10 and scale 0.2 give
                            ' 510/500*10*0.2 = 2.04 in the formula unit, which is then converted
                            ' to the line unit.
                            decLineQty = decTargetAmount / CDec(typAltUOM.DeclaredWeight) * decFullFinProdQty * decScale
                            decLineQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typFormula.UOMID, .UOMID, .ProductID, decLineQty, typConnection)
                        Else
                            decLineQty = .Quantity * decScale
                        End If

                        'convert to SOH qty
                        decLineQty = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductID, .UOMID, decLineQty, typConnection)

                        'add 'wastage' if exists
                        If dtvWastage.Count > 0 AndAlso dtvWastage.Item(0).Item("Wastage") > 0 Then
                            ' Wastage is a percentage added on top, e.g. 5 turns 100 into 105.
                            decLineQty += decLineQty * (dtvWastage.Item(0).Item("Wastage") / 100)
                        End If

                        ' Quantities above 10 are rounded to 3 places and smaller ones to 4, so
                        ' small amounts keep more precision.
                        If decLineQty > 10 Then
                            decLineQty = Mod_GlobalVariables.gcmlFunction.RoundNumber(decLineQty, 3)
                        Else
                            decLineQty = Mod_GlobalVariables.gcmlFunction.RoundNumber(decLineQty, 4)
                        End If

                        ' The filter stays in place on purpose: Item(0) below, including the row
                        ' AddProductToResults is about to add, is this ingredient's row.
                        _dtvResults.RowFilter = "ProductID = " & .ProductID
                        If _dtvResults.Count > 0 Then
                            ' An existing row only accumulates NeededQty and reduces Balance; its
                            ' SOHQty, GRDQty and WIPQty columns keep the values from when the row
                            ' was created.
                            _dtvResults.Item(0).Item("NeededQty") += decLineQty
                            _dtvResults.Item(0).Item("Balance") -= decLineQty
                        Else
                            AddProductToResults(.ProductID, decLineQty, typWH, decGRDQty, typConnection)
                        End If

                        'set a formula ID if it doesn't exist
                        'Mod - 13/10/08.  possibly a nearly out of date SOH product being used
                        'the cost will be recalculated, but the variant search the parent product
                        'on this search (see the catch below) and didn't have a value to join onto
                        If .OtherFormulaID = 0 Then
                            If Val(_dtvResults.Item(0).Item("FormulaID").ToString) > 0 Then
                                .OtherFormulaID = CLng(_dtvResults.Item(0).Item("FormulaID"))
                            End If
                        End If

                        ' This is the cached stock, which may already be reduced by earlier lines,
                        ' nested formulas or earlier input products.
                        Dim decSOH As Decimal = CDec(typWH.SOHQty)
                        'add any wip?
                        If _bIncludeWIPInCalc Then
                            decSOH += typWH.WIPQty
                        End If

                        ' The ingredient is expanded when it has a formula and either stock is not
                        ' being used or the stock is short. Example: need 8 with SOH 3 gives a
                        ' recursion for 5 and zeroes the stock; without using stock, the recursion
                        ' is for the full 8.
                        If (Not _bUseExistingStock Or decLineQty > decSOH) And .OtherFormulaID > 0 Then

                            ' Removed Use SOH function since it already checked based on global setting upon form level.
                            If _bUseExistingStock And decSOH > 0 Then
                                decLineQty -= decSOH
                                typWH.SOHQty = 0
                                If _bIncludeWIPInCalc Then
                                    typWH.WIPQty = 0
                                End If
                            End If

                            ' The ingredient's SOH unit from its result row is passed as the
                            ' parameter unit, because decLineQty is already in SOH units.
                            ProcessProduct(.ProductID, decLineQty, CLng(_dtvResults.Item(0).Item("ParamUOMID")), .OtherFormulaID, typConnection)
                        ElseIf _bUseExistingStock Then
                            'subtract qty from SOH
                            If _bIncludeWIPInCalc AndAlso typWH.WIPQty > 0 Then
                                ' WIP is consumed first. Example: WIP 2, need 5, SOH 10 leaves WIP
                                ' 0, takes 3 from SOH, and SOH ends at 7.
                                decSOH = Math.Min(CDec(typWH.WIPQty), decLineQty)
                                typWH.WIPQty -= decLineQty
                                If typWH.WIPQty < 0 Then
                                    typWH.WIPQty = 0
                                End If
                                decLineQty -= decSOH
                            End If
                            typWH.SOHQty -= decLineQty
                        End If
                    End If
                End With
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Add a line to the results dataview
    ''' </summary>
    ''' <param name="lProductID">The ID of the product</param>
    ''' <param name="decSOHQtyRequired">The qty needed in SOH UOM</param>
    ''' <param name="typProdWH">The prodwarehouse data</param>
    ''' <param name="typConnection">The connection variables</param>
    ''' <remarks>For Printing Ingredients</remarks>
    Private Sub AddProductToResults(ByVal lProductID As Long, ByVal decSOHQtyRequired As Decimal, ByVal typProdWH As cls_WMS_ProdWH, ByVal decGRDQty As Decimal, ByVal typConnection As clsConnectionVars)
        ' Balance is fixed from the stock at the moment the row is created; later requirements for
        ' the same product are subtracted from it in ProcessProduct.
        Try
            Dim lUOMID As Long

            Dim typProd As cls_Product = clsProduct.GetProduct(typConnection, lProductID, False, True)
            Dim drRow As DataRow = _dtvResults.Table.NewRow

            'add records
            drRow.Item("ProductID") = lProductID
            drRow.Item("ProductCode") = typProd.Code
            drRow.Item("ProductDesc") = typProd.LongDescription
            drRow.Item("NeededQty") = decSOHQtyRequired
            ' When graded reduction is on, the cached SOH has already had graded stock taken off.
            drRow.Item("SOHQty") = Mod_GlobalVariables.gcmlFunction.RoundNumber(typProdWH.SOHQty, 3)
            drRow.Item("GRDQty") = Mod_GlobalVariables.gcmlFunction.RoundNumber(decGRDQty, 3)
            drRow.Item("WIPQty") = Mod_GlobalVariables.gcmlFunction.RoundNumber(typProdWH.WIPQty, 3)
            If _bIncludeWIPInCalc Then
                drRow.Item("Balance") = Mod_GlobalVariables.gcmlFunction.RoundNumber(typProdWH.SOHQty + typProdWH.WIPQty - decSOHQtyRequired, 3)
            Else
                drRow.Item("Balance") = Mod_GlobalVariables.gcmlFunction.RoundNumber(typProdWH.SOHQty - decSOHQtyRequired, 3)
            End If

            'get UOMID
            lUOMID = clsProdAltUOM.GetProductSOH_UOMID(typConnection, lProductID)

            drRow.Item("UOMID") = lUOMID
            'get parameter UOMID...
            drRow.Item("ParamUOMID") = typProd.SOH_UOMID
            '...and the UOMCode
            drRow.Item("UOMCode") = clsParamVar.GetValue(typConnection, "UNIT_OF_MEASURE", ManageParameters.ReturnTypes.ID, typProd.SOH_UOMID, ManageParameters.ReturnTypes.Code, False, False)
            ' On-order combines purchase and manufacturing orders.
            drRow.Item("OnOrderQty") = Mod_GlobalVariables.gcmlFunction.RoundNumber(typProdWH.OnOrderQty + typProdWH.MFGOnOrderQty, 3)
            ' ProcessProduct reads this back as the fallback sub-formula for lines that have none.
            drRow.Item("FormulaID") = typProd.FormulaID

            'add row
            _dtvResults.Table.Rows.Add(drRow)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an empty table whose column names are the ones the other methods index by. If an
    ''' exception is handled, it returns Nothing.
    ''' </summary>
    Private Function InitialiseDataview(ByVal typConnection As clsConnectionVars) As DataView
        Try
            Dim dtTable As New DataTable("Table")
            Dim colCollection As DataColumnCollection
            Dim dtvReturn As DataView

            colCollection = dtTable.Columns
            colCollection.Add(New DataColumn("ProductID", GetType(System.Int64)))
            colCollection.Add(New DataColumn("ProductCode", GetType(System.String)))
            colCollection.Add(New DataColumn("ProductDesc", System.Type.GetType("System.String")))
            colCollection.Add(New DataColumn("NeededQty", System.Type.GetType("System.Decimal")))
            colCollection.Add(New DataColumn("SOHQty", System.Type.GetType("System.Decimal")))
            colCollection.Add(New DataColumn("GRDQty", System.Type.GetType("System.Decimal")))
            colCollection.Add(New DataColumn("WIPQty", System.Type.GetType("System.Decimal")))
            colCollection.Add(New DataColumn("Balance", System.Type.GetType("System.Decimal")))
            colCollection.Add(New DataColumn("OnOrderQty", System.Type.GetType("System.Decimal")))
            colCollection.Add(New DataColumn("UOMID", System.Type.GetType("System.Int64")))
            colCollection.Add(New DataColumn("ParamUOMID", System.Type.GetType("System.Int64")))
            colCollection.Add(New DataColumn("UOMCode", System.Type.GetType("System.String")))
            colCollection.Add(New DataColumn("FormulaID", System.Type.GetType("System.Int64")))

            ' The view starts unfiltered and unsorted; callers set RowFilter and Sort as needed.
            dtvReturn = New DataView(dtTable)

            Return dtvReturn
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
