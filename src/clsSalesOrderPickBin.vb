''' <summary>
''' Chooses warehouse pick bins for a product by building SQL around the database function
''' dbo.GetPickBins, running it, and checking each returned bin and package row against an in-memory
''' reservations view to work out how much of it is still free. GetPickBinsSQL builds the query.
''' GetPickBins repeats it with the quantity still needed and keeps one row per pass.
''' GetReservations and GetOtherAllocations change the RowFilter of the shared view that
''' InitialiseReservationsView creates. GetPickBins_Kit splits kit products into components and
''' trims each row to the quantity it supplies. Errors go to the connection's handler instead of
''' being raised, so callers get Nothing, an empty string or zero.
''' </summary>
Public Class clsSalesOrderPickBin

    Public Shared Function GetPickBins(ByVal dteOrderDate As Date, _
                                       ByVal lstPackageIDToBeExcluded As List(Of Long), _
                                       ByVal lProductID As Long, _
                                       ByVal decSOHQty As Decimal, _
                                       ByVal lWarehouseID As Long, _
                                       ByVal dtvReservations As DataView, _
                                       ByVal typConnection As clsConnectionVars, _
                                       Optional ByVal lSerialBatchID As Long = 0, _
                                       Optional ByVal bRequirePackage As Boolean = False, _
                                       Optional ByVal bPickNegative As Boolean = False, _
                                       Optional ByVal lPrincipalID As Long = -1, _
                                       Optional ByVal lGradeID As Long = -1, _
                                       Optional ByVal bGradedStockOnly As Boolean = False, _
                                       Optional ByVal bDefaultBinOnly As Boolean = False, _
                                       Optional ByVal iMinShelfLifePerc As Integer = 0, _
                                       Optional ByVal bShowShelfLife As Boolean = False, _
                                       Optional ByVal bRequireSlipSheet As Boolean = False) As DataSet

        ' Stays Nothing if the first query fails, so callers must test for Nothing before reading
        ' Tables(0).
        GetPickBins = Nothing
        Dim decRemainingSOHQty As Decimal
        Dim strSQL As String
        Dim dstResults As DataSet
        Dim decLineSOH As Decimal
        Dim viwDataView As DataView

        Try

            'Set the initial values......
            strSQL = ""
            dstResults = New DataSet
            viwDataView = New DataView
            ' The shortfall still to cover. Each chosen row subtracts its whole free quantity, so
            ' the value can go below zero. For example, a request of 10 with a first bin at 6 free
            ' leaves 4; a next bin at 7 free leaves -3 and ends the loop.
            decRemainingSOHQty = decSOHQty

            'Loop until we have allocated the full qty
            While decRemainingSOHQty > 0

                'Rebuild the SQL to include the new lines to be excluded from the pick.....
                strSQL = GetPickBinsSQL(dteOrderDate, _
                                        lstPackageIDToBeExcluded, _
                                        lProductID, _
                                        decRemainingSOHQty, _
                                        lWarehouseID, _
                                        typConnection, _
                                        lSerialBatchID, _
                                        bRequirePackage, _
                                        lPrincipalID, _
                                        lGradeID, _
                                        bGradedStockOnly, _
                                        bDefaultBinOnly, _
                                        iMinShelfLifePerc, _
                                        bShowShelfLife, _
                                        bRequireSlipSheet)
                ' Each pass re-runs the query with the reduced quantity, so the database function
                ' is asked only for what is still needed.
                dstResults = typConnection.dbcConnector.GetDataSet(strSQL)

                'Check that the query was successful....
                If typConnection.dbcConnector.DatasetIsEmpty(dstResults) = DBConnector.TrueFalseErrorType.Error Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                           typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit While
                End If

                'Check if we have a file to return....
                If GetPickBins Is Nothing Then
                    GetPickBins = New DataSet
                    ' Clone copies only the schema, so the result table has exactly the query's
                    ' columns and ImportRow can copy rows across unchanged.
                    GetPickBins.Tables.Add(dstResults.Tables(0).Clone)
                    ' This view over the result table is how later passes see which bin and
                    ' package pairs have already been taken, since the SQL itself is not told
                    ' about them.
                    viwDataView = New DataView(GetPickBins.Tables(0))
                End If

                'Process the records.....
                Dim blnProcessed As Boolean = False
                For Each rowResult As DataRow In dstResults.Tables(0).Rows

                    'Set the row filter on the dataview to ensure it hasn't been moved before.....
                    viwDataView.RowFilter = "ID = " & rowResult("ID") & " AND PackageID = " & rowResult("PackageID")
                    ' A zero count means this ID and PackageID pair is not yet in the result. The
                    ' same bin with a different package counts as a separate candidate.
                    If viwDataView.Count = 0 Then

                        'Get the line SOH quantity......
                        decLineSOH = gcmlFunction.GetValue(rowResult("SOHQty").ToString, 6)

                        'Remove the line reservation qty.....
                        decLineSOH = decLineSOH - gcmlFunction.GetValue(rowResult("ReservedQty").ToString, 6)

                        'Check it has not already been reserved.....
                        decLineSOH = decLineSOH + GetReservations(rowResult, dtvReservations, typConnection)

                        'Check if the line has been tagged already to be shipped.....
                        decLineSOH = decLineSOH - GetOtherAllocations(rowResult, dtvReservations, typConnection)

                        'Check if there is sufficient stock available on the pick bin......
                        If decLineSOH > 0 Then

                            'Process the row.....
                            GetPickBins.Tables(0).ImportRow(rowResult)
                            ' The imported row keeps its full SOHQty rather than the amount
                            ' needed, so the total of the result can exceed the request.
                            decRemainingSOHQty -= decLineSOH
                            blnProcessed = True
                            ' Leaves after the first usable row, so each pass of the While adds at
                            ' most one row in the order set by the SQL's ORDER BY.
                            Exit For

                        End If        'Check if there is sufficient stock available on the pick bin

                    End If        'Check if the line has been reserved already

                Next        'Loop through each record

                'Check if we have processed any records
                If blnProcessed = False Then Exit While

            End While        'Loop until we have allocated the full qty

            'Check if we need to pick from the negative bins....
            '   bPickNegative = Pick from the negative bins
            '   TrueFalseErrorType.False = Ignore positive bins
            '   decRemainingSOHQty > 0 = Re-check bins if full quantity could not be allocated from positives
            If bPickNegative = True _
            And typConnection.dbcConnector.DatasetIsEmpty(dstResults) = DBConnector.TrueFalseErrorType.False _
            And decRemainingSOHQty > 0 Then

                'Loop through each record in the result table....
                For Each rowResult As DataRow In dstResults.Tables(0).Rows

                    'Set the row filter on the dataview to ensure it hasn't been moved before.....
                    viwDataView.RowFilter = "ID = " & rowResult("ID") & " AND PackageID = " & rowResult("PackageID")
                    ' In the negative pass, dstResults is the last query's set, and every row not
                    ' already chosen is added with no free-quantity check. This can include bins
                    ' with zero or negative free stock.
                    If viwDataView.Count = 0 Then

                        'Process the row.....
                        GetPickBins.Tables(0).ImportRow(rowResult)

                    End If        'Check if the line has been reserved already

                Next        'Loop through each record

            End If        'Check if we need to pick from the negative bins

        Catch ex As Exception
            ' After an exception the function returns whatever had been gathered by then, which
            ' may be Nothing or a partial table.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns pick rows for a product. A kit product is handled through its components. Each
    ''' returned row's SOHQty is set to the quantity to pick from it, and ProductID is set to the
    ''' component. On any component shortfall the rows are cleared and an empty table is returned.
    ''' </summary>
    Public Shared Function GetPickBins_Kit(ByVal dteOrderDate As Date, _
                                           ByVal lstPackageIDToBeExcluded As List(Of Long), _
                                           ByVal lProductID As Long, _
                                           ByVal decProductSOHQty As Decimal, _
                                           ByVal lWarehouseID As Long, _
                                           ByVal dtvReservations As DataView, _
                                           ByVal typConnection As clsConnectionVars, _
                                           Optional ByVal lSerialBatchID As Long = 0, _
                                           Optional ByVal bRequirePackage As Boolean = False, _
                                           Optional ByVal bPickNegative As Boolean = False, _
                                           Optional ByVal lPrincipalID As Long = -1, _
                                           Optional ByVal lGradeID As Long = -1, _
                                           Optional ByVal bShowErrors As Boolean = True) As DataSet


        ' Stays Nothing when every component needs zero or less, and also when the product is not
        ' a kit and the inner call fails.
        Dim dstData As DataSet = Nothing
        Try

            Dim dstResults As DataSet
            Dim decLineSOH As Decimal = Nothing
            Dim objKitProduct As cls_Product
            Dim dstKitProduct As DataSet
            Dim intProdKitProdCount As Integer = 0
            Dim lKitProductID As Long = 0
            Dim decKitProductSOHQty As Decimal = 0
            Dim decKitProductSSM As Decimal = 0
            Dim decRemainingSOHQty As Decimal = 0
            Dim bNotEnoughStock As Boolean = False

            'Get the Product details......
            objKitProduct = clsProduct.GetProduct(typConnection, lProductID, False, True)
            ' Non-kit products, and kits that are assembled before picking, are picked as
            ' themselves. Negative picking is forced off. The graded, default-bin, shelf-life and
            ' slip-sheet options are not passed on, so they take GetPickBins' defaults.
            If objKitProduct.IsKitProduct = DBConnector.YesNoType.No Or objKitProduct.IsKitAssembledPrePick = DBConnector.YesNoType.Yes Then
                dstData = GetPickBins(dteOrderDate, _
                                      lstPackageIDToBeExcluded, _
                                      lProductID, _
                                      decProductSOHQty, _
                                      lWarehouseID, _
                                      dtvReservations, _
                                      typConnection, _
                                      lSerialBatchID, _
                                      bRequirePackage, _
                                      bPickNegative:=False, _
                                      lPrincipalID:=lPrincipalID, _
                                      lGradeID:=lGradeID)
                ' This result comes straight from GetPickBins. Its rows are untrimmed and may
                ' total more than the request.
                Return dstData
            End If

            ' Each row of the component set gives a component product and the quantity of it per
            ' unit of the parent.
            dstKitProduct = clsProdKitProd.GetProdKitProdSet(lProductID, typConnection)

            'Get all the kit components which needs to be picked........
            For intProdKitProdCount = 0 To dstKitProduct.Tables(0).Rows.Count - 1

                lKitProductID = CLng(dstKitProduct.Tables(0).Rows(intProdKitProdCount).Item("KitProductID"))
                ' Component need = KitQuantity × parent quantity. For example, 2 per kit × 5 kits
                ' = 10.
                decKitProductSSM = CDec(dstKitProduct.Tables(0).Rows(intProdKitProdCount).Item("KitQuantity"))

                'Calculate the number of Kit component required for the quantity of the Product required
                decKitProductSOHQty = decKitProductSSM * decProductSOHQty

                ' Components with a zero or negative need are skipped without a query.
                If decKitProductSOHQty <= 0 Then Continue For

                'Get the Pick Bins for the Kit Component........
                dstResults = GetPickBins(dteOrderDate, _
                                         lstPackageIDToBeExcluded, _
                                         lKitProductID, _
                                         decKitProductSOHQty, _
                                         lWarehouseID, _
                                         dtvReservations, _
                                         typConnection, _
                                         lSerialBatchID, _
                                         bRequirePackage, _
                                         bPickNegative:=False, _
                                         lPrincipalID:=lPrincipalID, _
                                         lGradeID:=lGradeID)

                If dstData Is Nothing Then
                    dstData = New DataSet
                    ' The combined table takes its schema from the first component's results.
                    ' Later components' rows are imported into it, which relies on all calls
                    ' returning the same columns.
                    dstData.Tables.Add(dstResults.Tables(0).Clone)
                End If

                ' The remaining need is reset for each component, so one component's surplus never
                ' counts toward another.
                decRemainingSOHQty = decKitProductSOHQty

                'Process the records.....
                For Each rowResult As DataRow In dstResults.Tables(0).Rows

                    'Set the kit component ID
                    rowResult("ProductID") = lKitProductID

                    'Get the available qty........
                    'Get the line SOH quantity......
                    decLineSOH = gcmlFunction.GetValue(rowResult("SOHQty").ToString, 6) - gcmlFunction.GetValue(rowResult("ReservedQty").ToString, 6)

                    'Check it has not already been reserved.....
                    decLineSOH = decLineSOH + GetReservations(rowResult, dtvReservations, typConnection)

                    'Check if the line has been tagged already to be shipped.....
                    decLineSOH = decLineSOH - GetOtherAllocations(rowResult, dtvReservations, typConnection)

                    'Set the qty to be used for pick against it........
                    If decLineSOH > decRemainingSOHQty Then decLineSOH = decRemainingSOHQty

                    ' Each row's free quantity is capped at what is still needed. For example,
                    ' with a need of 10 and rows free 6 and 7, the rows give 6 and then 4, and any
                    ' later rows give 0 and are left out by the check below.
                    decRemainingSOHQty = decRemainingSOHQty - decLineSOH

                    'Add the record if the pick qty is not 0........
                    If decLineSOH <> 0 Then
                        ' Overwriting SOHQty with the pick quantity and zeroing ReservedQty lets
                        ' later code treat each row's SOHQty as exactly what to take. These
                        ' changes are made on the query's row before it is copied.
                        rowResult("SOHQty") = decLineSOH
                        rowResult("ReservedQty") = 0
                        dstData.Tables(0).ImportRow(rowResult)
                    End If

                Next

                ' One short component stops the loop. lKitProductID and decKitProductSOHQty keep
                ' that component's values for the message below.
                If decRemainingSOHQty > 0 Then
                    bNotEnoughStock = True
                    Exit For
                End If

            Next

            If bNotEnoughStock = True Then

                ' Earlier components' rows are cleared so the caller never receives a partial kit.
                ' AcceptChanges commits the removal so the rows are not left pending as deletions.
                If typConnection.dbcConnector.DatasetIsEmpty(dstData) <> DBConnector.TrueFalseErrorType.Error Then
                    dstData.Tables(0).Rows.Clear()
                    dstData.AcceptChanges()
                End If

                If bShowErrors = True Then
                    'Show the error message......
                    Dim objProduct As New clsProduct
                    Dim strCode As String = ""
                    Dim strDescription As String = ""
                    ' Looks up the short component's code so the message names it.
                    objProduct.GetDetails(lKitProductID, strCode, strDescription, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                    ' The message is given the parent kit code, the component quantity that was
                    ' needed (formatted, e.g. 1,234.5), and the component code.
                    typConnection.chlHandler.MLMsg_Handler("frmStockMovement_26", MsgBoxStyle.Exclamation, objKitProduct.Code, Format(decKitProductSOHQty, "#,##0.##"), strCode)
                End If

                ' On shortfall this returns an empty table, not Nothing, so callers can tell a
                ' shortfall apart from a kit that needs no components.
                Return dstData

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached after success or after a caught exception. In the exception case it may return a
        ' partly filled table.
        Return dstData

    End Function

#Region "Private Functions......"

    ''' <summary>
    ''' Sums OrigSOHQtyShipped over the reservation rows whose original bin and package match this
    ''' result row. The caller adds this back to the free quantity.
    ''' </summary>
    Private Shared Function GetReservations(ByVal rowResult As DataRow, _
                                            ByVal dtvReservations As DataView, _
                                            ByVal typConnection As clsConnectionVars) As Decimal

        GetReservations = 0
        Try

            ' Setting RowFilter changes the caller's shared view, and the filter stays in place
            ' after return. Anyone reading the view afterwards sees only this row's matches.
            dtvReservations.RowFilter = "OrigProdWHBatchBinID = " & rowResult("ID") _
                                      & " AND OrigPackageID = " & rowResult("PackageID")
            For intCount As Integer = 0 To dtvReservations.Count - 1
                ' A Count of zero skips the loop and returns 0. Matching rows are added one at a
                ' time into the function's Decimal result.
                GetReservations += dtvReservations(intCount)("OrigSOHQtyShipped")
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same as GetReservations, but it matches the current ProdWHBatchBinID and PackageID and sums
    ''' SOHQtyShipped. The caller subtracts this from the free quantity.
    ''' </summary>
    Private Shared Function GetOtherAllocations(ByVal rowResult As DataRow, _
                                                ByVal dtvReservations As DataView, _
                                                ByVal typConnection As clsConnectionVars) As Decimal

        GetOtherAllocations = 0
        Try

            ' This also replaces the shared view's RowFilter, overwriting the one GetReservations
            ' just set. Only the last filter stays.
            dtvReservations.RowFilter = "ProdWHBatchBinID = " & rowResult("ID") _
                                      & " AND PackageID = " & rowResult("PackageID")
            For intCount As Integer = 0 To dtvReservations.Count - 1
                GetOtherAllocations += dtvReservations(intCount)("SOHQtyShipped")
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Creates the empty reservations table that both helpers filter on. Its column names must
    ''' match the names in their RowFilter expressions and the fields they sum.
    ''' </summary>
    Public Shared Function InitialiseReservationsView(ByVal typConnection As clsConnectionVars) As DataView

        ' An empty view is returned if building the table fails, so callers still get a
        ' non-Nothing object.
        InitialiseReservationsView = New DataView
        Try

            Dim dstReserved As New DataSet
            Dim dtbReserved As New DataTable("TABLE")
            dtbReserved.Columns.Add("ProdWHBatchBinID", GetType(System.Int64))
            dtbReserved.Columns.Add("PackageID", GetType(System.Int64))
            dtbReserved.Columns.Add("SOHQtyShipped", GetType(System.Decimal))
            dtbReserved.Columns.Add("OrigProdWHBatchBinID", GetType(System.Int64))
            dtbReserved.Columns.Add("OrigPackageID", GetType(System.Int64))
            dtbReserved.Columns.Add("OrigSOHQtyShipped", GetType(System.Decimal))
            dstReserved.Tables.Add(dtbReserved)
            gcmlFunction.SetDefault(dstReserved, "")

            ' The view wraps dtbReserved directly, so rows added to that table appear in the view
            ' and are picked up by the helpers' filters.
            InitialiseReservationsView = New DataView(dtbReserved)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the SQL text for candidate pick bins, or an empty string if building it fails. The
    ''' caller runs it; nothing is executed here.
    ''' </summary>
    Public Shared Function GetPickBinsSQL(ByVal dteOrderDate As Date, _
                                          ByVal lstPackageIDToBeExcluded As List(Of Long), _
                                          ByVal lProductID As Long, _
                                          ByVal decSOHQty As Decimal, _
                                          ByVal lWarehouseID As Long, _
                                          ByVal typConnection As clsConnectionVars, _
                                          Optional ByVal lSerialBatchID As Long = 0, _
                                          Optional ByVal bRequirePackage As Boolean = False, _
                                          Optional ByVal lPrincipalID As Long = -1, _
                                          Optional ByVal lGradeID As Long = -1, _
                                          Optional ByVal bGradedStockOnly As Boolean = False, _
                                          Optional ByVal bDefaultBinOnly As Boolean = False, _
                                          Optional ByVal iMinShelfLifePerc As Integer = 0, _
                                          Optional ByVal bCalcShelfLifePerc As Boolean = False, _
                                          Optional ByVal bRequireSlipSheet As Boolean = False) As String

        GetPickBinsSQL = ""
        Dim strSQL As String
        Dim strPackages As String
        Try

            strSQL = ""
            strPackages = ""

            ' The outer SELECT * wrapper lets the final ORDER BY use the computed BinLocationCode
            ' alias.
            strSQL += " SELECT * FROM ("

            strSQL += "SELECT PickBins.* "
            ' The bin code comes through the multi-language field helper and is aliased
            ' BinLocationCode, which the ordering at the end depends on.
            strSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")
            strSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationDesc")
            ' These columns rely on the joins added further down under the same flag. Both parts
            ' must change together.
            If bRequireSlipSheet Then
                strSQL += " , WMS_Package.IncludeSlipsheet "
                strSQL += " , P_IncludeSlipsheet.Code AS IncludeSlipsheetCode "
            End If
            ' The function's arguments, in order: product, principal (-1 when none), warehouse,
            ' order date, quantity, a fixed 0, minimum shelf-life percent, and a yes/no value for
            ' calculating shelf life.
            strSQL += " FROM dbo.GetPickBins(" & lProductID
            ' Both branches append the same value, because the default principal is already -1.
            If lPrincipalID <> -1 Then
                strSQL += ", " & lPrincipalID
            Else
                strSQL += ", " & -1
            End If
            strSQL += ", " & lWarehouseID
            strSQL += "," & typConnection.dbcConnector.Date2SQL(dteOrderDate)
            ' Invariant culture keeps the decimal point as a period whatever the locale, so 12.5
            ' is sent as 12.5 rather than 12,5.
            strSQL += ", " & decSOHQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += ", 0 "
            strSQL += "," & iMinShelfLifePerc
            strSQL += ", " & clsCommonFunctions.BooleanToYesNo(bCalcShelfLifePerc, typConnection)
            strSQL += ") as PickBins "
            strSQL += " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = PickBins.BinLocationID "
            strSQL += " LEFT JOIN WMS_BinLocation_ML ON (WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID "
            ' The language test sits in the join condition, so bins with no translation for the
            ' current language still appear.
            strSQL += " AND WMS_BinLocation_ML.LanguageID = " & sysInfo.CurrentLanguageID & ")"

            If bDefaultBinOnly = True Then
                ' This join supplies the product's default bin for the filter added near the end.
                ' It is only joined when that filter is used.
                strSQL += " LEFT JOIN WMS_ProdWH ON WMS_ProdWH.ProductID = PickBins.ProductID "
                strSQL += "   AND WMS_ProdWH.PrincipalID = PickBins.PrincipalID "
                strSQL += "   AND WMS_ProdWH.WarehouseID = PickBins.WarehouseID "
            End If

            If bRequireSlipSheet Then
                strSQL += " LEFT JOIN WMS_Package ON WMS_Package.ID = PickBins.PackageID "
                strSQL += " LEFT JOIN Param AS P_IncludeSlipsheet ON P_IncludeSlipsheet.Param = 'YESNO' AND P_IncludeSlipsheet.NumField1 = WMS_Package.IncludeSlipsheet "
            End If

            ' Start WHERE
            strSQL += " WHERE "

            'If a specific batch was specified then only pick that specific batch
            If lSerialBatchID > 0 Then
                ' A batch ID above zero replaces all grade filtering. Otherwise, graded-only means
                ' a given grade or any grade above 0, and the normal case means a given grade or
                ' ungraded (0). For example, grade 3 without graded-only gives GradeID = 3.
                strSQL += " ProdWHBatchID = " & lSerialBatchID
            ElseIf bGradedStockOnly = True Then
                'Only Pick the graded stock
                If lGradeID > 0 Then
                    strSQL += " GradeID = " & lGradeID
                Else
                    strSQL += " GradeID > 0 "
                End If
            Else
                If lGradeID > 0 Then
                    strSQL += " GradeID = " & lGradeID
                Else
                    strSQL += " GradeID = 0 "
                End If
            End If

            If bRequirePackage = True Then
                ' Stock that is not in a package has PackageID 0 and is left out here.
                strSQL += " AND PackageID > 0 "
            End If

            ' An empty list adds no condition. Otherwise a string such as ",5,9" is built and its
            ' leading comma is removed to give "5,9".
            If lstPackageIDToBeExcluded.Count > 0 Then

                For Each lPackageID As Long In lstPackageIDToBeExcluded
                    strPackages += "," & lPackageID
                Next
                strPackages = strPackages.Substring(1)
                strSQL += " AND PackageID NOT IN( " & strPackages & ")"

            End If

            ' Barred bins are never offered.
            strSQL += " AND BarredFlag = 0 "

            If bDefaultBinOnly = True Then
                ' Because of the LEFT JOIN, rows with no matching product-warehouse record fail
                ' this equality test and are dropped.
                strSQL += " AND PickBins.BinLocationID = WMS_ProdWH.BinLocationID "
            End If

            If iMinShelfLifePerc > 0 Then
                ' Rows pass if they have no use-by date or the product has no shelf life.
                ' Otherwise the remaining percentage must meet the minimum; with a minimum of 60,
                ' a row at 55% is excluded.
                strSQL += " AND (PickBins.UseByDate IS NULL OR [ProductShelfLifeInDays] = 0 OR [ShelfLifeRemainingPerc] >= " & iMinShelfLifePerc & ")"
            End If

            If bRequireSlipSheet = True Then
                ' Only packages flagged Yes for slip sheets are kept.
                strSQL += " AND WMS_Package.IncludeSlipsheet = " & DBConnector.YesNoType.Yes
            End If

            strSQL += " ) AS Bins ORDER BY "
            ' Highest PickRating comes first, then lowest AccessRating, then bin code. GetPickBins
            ' takes the first usable row, so this order decides which bin gets picked.
            strSQL += " PickRating DESC, AccessRating, BinLocationCode "

            GetPickBinsSQL = strSQL

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns SQL, not data, for the batch detail lines already shipped on one sales order for a
    ''' product and warehouse. The columns are aliased to match pick-bin rows (ID, SOHQty,
    ''' ReservedQty, ProdWHBatchID, ShelfLifeRemainingPerc), so the results can be handled like pick
    ''' rows.
    ''' </summary>
    Public Shared Function GetSalesOrderCreditBins(ByVal lSalesOrderID As Long, _
                                                   ByVal lstPackageIDToBeExcluded As List(Of Long), _
                                                   ByVal lProductID As Long, _
                                                   ByVal lWarehouseID As Long, _
                                                   ByVal typConnection As clsConnectionVars) As String

        GetSalesOrderCreditBins = ""
        Dim strPackages As String
        Try

            strPackages = ""

            GetSalesOrderCreditBins = "SELECT "
            GetSalesOrderCreditBins += "  " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")
            GetSalesOrderCreditBins += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationDesc")
            ' The shipped line's bin record becomes ID, the same key the reservation helpers
            ' filter on.
            GetSalesOrderCreditBins += ", SalesOrderBatchDetail.ProdwHBatchBinID AS [ID] "
            GetSalesOrderCreditBins += ", SalesOrderLine.[ProductID] "
            GetSalesOrderCreditBins += ", WMS_ProdWHBatchBin.[BinLocationID] "
            GetSalesOrderCreditBins += ", SalesOrderBatchDetail.[SerialBatch] AS [Serial_Batch] "
            GetSalesOrderCreditBins += ", SalesOrderBatchDetail.[GradeID] "
            ' The shipped quantity is presented as SOHQty, and ReservedQty is fixed at 0, so a
            ' row's free quantity starts at the amount shipped.
            GetSalesOrderCreditBins += ", SalesOrderBatchDetail.SOHQtyShipped AS [SOHQty] "
            GetSalesOrderCreditBins += ", 0 AS [ReservedQty] "
            GetSalesOrderCreditBins += ", SalesOrderBatchDetail.[UseByDate] "
            GetSalesOrderCreditBins += ", SalesOrderBatchDetail.[MFGDate] "
            GetSalesOrderCreditBins += ", WMS_ProdWHBatchBin.[LastReceiptDate]" & vbTab
            GetSalesOrderCreditBins += ", SalesOrderBatchDetail.SerialBatchID AS [ProdWHBatchID] "
            GetSalesOrderCreditBins += ", SalesOrderBatchDetail.[PackageID] "
            GetSalesOrderCreditBins += ", WMS_Package.[PalletNo] "
            GetSalesOrderCreditBins += ", 0 AS [ShelfLifeRemainingPerc] "

            GetSalesOrderCreditBins += " FROM SalesOrderBatchDetail "
            GetSalesOrderCreditBins += " INNER JOIN SalesOrderLine ON SalesOrderLine.ID = SalesOrderBatchDetail.SalesOrderLineID "
            GetSalesOrderCreditBins += " LEFT JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = SalesOrderBatchDetail.ProdWHBatchBinID "
            GetSalesOrderCreditBins += " LEFT JOIN WMS_Package ON WMS_Package.ID = SalesOrderBatchDetail.PackageID "
            GetSalesOrderCreditBins += " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID "
            GetSalesOrderCreditBins += " LEFT JOIN WMS_BinLocation_ML ON (WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID "
            GetSalesOrderCreditBins += " AND WMS_BinLocation_ML.LanguageID = " & sysInfo.CurrentLanguageID & ")"
            GetSalesOrderCreditBins += " WHERE SalesOrderLine.SalesOrderID = " & lSalesOrderID
            GetSalesOrderCreditBins += " AND SalesOrderLine.WarehouseID = " & lWarehouseID
            GetSalesOrderCreditBins += " AND SalesOrderLine.ProductID = " & lProductID
            ' Only lines with no package, or with a package already marked despatched, are
            ' returned. A missing package record counts as not despatched.
            GetSalesOrderCreditBins += " AND (SalesOrderBatchDetail.PackageID = 0 OR ISNULL(WMS_Package.IsDespatched,0) = 1) "

            If lstPackageIDToBeExcluded.Count > 0 Then

                For Each lPackageID As Long In lstPackageIDToBeExcluded
                    strPackages += "," & lPackageID
                Next
                strPackages = strPackages.Substring(1)
                ' Built the same way as in GetPickBinsSQL. An empty list adds no condition.
                GetSalesOrderCreditBins += " AND SalesOrderBatchDetail.PackageID NOT IN( " & strPackages & ")"

            End If
            ' Rows come back in the order the batch details were created.
            GetSalesOrderCreditBins += " ORDER BY SalesOrderBatchDetail.ID "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetTotalPickableSOH(ByVal lProductID As Long, _
                                               ByVal lWarehouseID As Long, _
                                               ByVal typConnection As clsConnectionVars, _
                                               ByVal lPrincipalID As Long, _
                                               Optional ByVal bGradedStockOnly As Boolean = False, _
                                               Optional ByVal lGradeID As Long = -1) As Decimal
        '#########################################################################################
        ' Purpose: Get the total quantity that can be picked for the product within a warehouse. 
        '          Excludes blocked bins. 
        ' Params: ProductID, WarehouseID
        '#########################################################################################

        Try
            Dim strSQL As String = ""

            ' SUM over no matching rows still returns one row, with a NULL total, which the DBNull
            ' check below handles.
            strSQL = "SELECT SUM(SOHQty) AS SOHQty" & vbNewLine
            strSQL += " FROM WMS_ProdWHBatchBin " & vbNewLine
            strSQL += " INNER JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
            strSQL += " LEFT JOIN Param AS P_Access ON P_Access.ID = WMS_BinLocation.AccessRatingID " & vbNewLine
            ' Bins whose access rating has FlagField1 set are left out. Bins with no access
            ' rating, where the join finds nothing, are counted.
            strSQL += " WHERE ISNULL(P_Access.FlagField1, 0) = 0 "
            strSQL += " AND WMS_ProdWHBatchBin.WarehouseID = " & lWarehouseID
            strSQL += " AND WMS_ProdWHBatchBin.ProductID =  " & lProductID
            ' The principal is always filtered, so passing -1 matches only rows stored with
            ' PrincipalID -1.
            strSQL += " AND WMS_ProdWHBatchBin.PrincipalID = " & lPrincipalID
            ' These grade rules give the same results as GetPickBinsSQL, but there is no batch
            ' option here.
            If lGradeID > 0 Then
                strSQL += " AND GradeID = " & lGradeID
            ElseIf bGradedStockOnly = True Then
                'Only Pick the graded stock
                strSQL += " AND GradeID > 0 "
            Else
                strSQL += " AND GradeID = 0 "
            End If
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Dim iError As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstData)
            ' Error and empty results fall through to the Decimal default, so 0 is returned. A
            ' total is returned only when a non-null value comes back.
            Select Case iError
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Exit Function returns 0, so a failed query cannot be told apart from no
                    ' stock by the return value alone.
                    Exit Function
                Case DBConnector.TrueFalseErrorType.False
                    If IsDBNull(dstData.Tables(0).Rows(0).Item("SOHQty")) = False Then
                        Return CDec(dstData.Tables(0).Rows(0).Item("SOHQty"))
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                              ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
