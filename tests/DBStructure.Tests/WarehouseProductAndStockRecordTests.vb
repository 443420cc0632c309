''' <summary>Warehouse jobs on the stand-in database: a stocktake's lines for count entry folded by package, products' saves, rules and texts, and the stock records.</summary>
Public Class WarehouseProductAndStockRecordTests

    <Fact>
    Public Sub AStocktakesLinesLoadedByPackageShowOneRowAPalletWithItsLinesBeneath()
        ' Each test opens its own connection from TestDatabase.Connect. Each one ends by asserting
        ' that the connection's handler logged no messages, so a call that reports a problem
        ' through the handler fails the test even if it returned True.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' SeedStatuses returns the stocktake status IDs keyed by eStocktakeStatus. The Generated
        ' one marks the stocktake below.
        Dim dicStatus = StockCountTests.SeedStatuses(typConnection)
        ' Here lIDs(0) is the warehouse, lIDs(1) the bin and lIDs(2) the hinge product, whose
        ' HINGE code comes back in the pallet's child rows.
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        Dim lStocktakeID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('LATCH', 'Latch')"))
            ' Identity is read straight after each insert, before the next ExecSQL moves it on to
            ' another row.
            Dim lLatchID As Long = .Identity
            ' The package gets no product, bin or quantity here. What it holds shows only through
            ' the stocktake lines that point at it.
            Assert.True(.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo], [WarehouseID]) VALUES ('PAL-1', @WarehouseID)", New Hashtable From {{"@WarehouseID", lIDs(0)}}))
            Dim lPackageID As Long = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Stocktake] ([Description], [WarehouseID], [StocktakeStatusID], [DateCreated]) VALUES ('Pallets', @WarehouseID, @StatusID, GETDATE())", New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@StatusID", dicStatus(eStocktakeStatus.Generated)}}))
            lStocktakeID = .Identity
            ' Loose hinges, a pallet of hinges and latches (the hinges counted), and precounted latches the entry leaves out.
            For Each oLine As Object() In {New Object() {lIDs(2), 0L, 4D, DBNull.Value, 0}, New Object() {lIDs(2), lPackageID, 6D, 6D, 0}, New Object() {lLatchID, lPackageID, 3D, DBNull.Value, 0}, New Object() {lLatchID, 0L, 2D, DBNull.Value, 1}}
                Assert.True(.ExecSQL("INSERT INTO [StocktakeLine] ([StocktakeID], [WarehouseID], [BinLocationID], [ProductID], [PackageID], [SOHQty], [CountQty], [PreCounted], [PageNo], [LineNo]) VALUES (@StocktakeID, @WarehouseID, @BinID, @ProductID, @PackageID, @SOH, @Count, @Pre, 1, 1)",
                                     New Hashtable From {{"@StocktakeID", lStocktakeID}, {"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}, {"@ProductID", oLine(0)}, {"@PackageID", oLine(1)}, {"@SOH", oLine(2)}, {"@Count", oLine(3)}, {"@Pre", oLine(4)}}))
            Next
        End With

        ' True asks for the lines folded by package. The view's table belongs to a DataSet that
        ' carries the PalletLines relation read below.
        Dim dtvLines As DataView = clsStocktakeLine.GetStocktakeLines(lStocktakeID, True, typConnection)

        ' The folded lines are deleted from the table; the view shows the rows that stay.
        Dim drwRows() As DataRow = dtvLines.Cast(Of DataRowView).Select(Function(v) v.Row).ToArray()
        ' Four lines were written. The precounted latch line drops out and the pallet's two lines
        ' fold into one header row, leaving 4 − 1 − 2 + 1 = 2 visible rows.
        Assert.Equal(2, drwRows.Length)
        ' CStr throws on DBNull, so this lookup also proves the loose row's PalletNo is an empty
        ' string rather than null.
        Dim drwLoose As DataRow = drwRows.Single(Function(r) CStr(r("PalletNo")) = "")
        ' The loose hinge line keeps its own item quantity of 4, unlike the pallet row, which
        ' counts pallets.
        Assert.Equal(4D, CDec(drwLoose("SOHQty")))
        Dim drwPallet As DataRow = drwRows.Single(Function(r) CStr(r("PalletNo")) = "PAL-1")
        ' A pallet of two products shows as "Various", counted (one line counted) and in stock: 1 pallet each.
        Assert.Equal("Various 0 1 1", drwPallet("ProdCode") & " " & drwPallet("ProductID") & " " & CDec(drwPallet("SOHQty")) & " " & CDec(drwPallet("CountQty")))
        ' The folded lines hang under the pallet row through PalletLines and still count items: 6
        ' hinges and 3 latches. Sorting the strings makes the check independent of child row
        ' order.
        Assert.Equal({"HINGE 6", "LATCH 3"}, drwPallet.GetChildRows("PalletLines").Select(Function(r) r("ProdCode") & " " & CDec(r("SOHQty"))).OrderBy(Function(s) s).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWholeProductSaveRecountsItsFormulasProcedureHoursFromTheBatchSize()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddParam returns the ID of a new UNIT_OF_MEASURE row coded CASE. The alternative unit
        ' inserted below converts 5 items to one such case.
        Dim lCaseID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "CASE", 0)
        Dim typProduct As New cls_Product With {.Code = "JAM", .LongDescription = "Jam"}
        Assert.True(clsProduct.InsertProduct(typProduct, typConnection))
        Dim lLineID As Long
        With typConnection.dbcConnector
            Dim colIDs As New Hashtable From {{"@ProductID", typProduct.ID}, {"@UOMID", lCaseID}}
            ' One Hashtable serves both inserts, since each statement reads both @ProductID and
            ' @UOMID.
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, 5)", colIDs))
            ' BaseQty 200 is in cases because the formula's UOMID is the case unit.
            Assert.True(.ExecSQL("INSERT INTO [FML_Formula] ([Code], [ProductID], [UOMID], [BaseQty]) VALUES ('JAM', @ProductID, @UOMID, 200)", colIDs))
            ' The product handed to UpdateProduct carries this formula's ID.
            typProduct.FormulaID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [FML_Procedure] ([FormulaID], [Active]) VALUES (@FormulaID, 1)", New Hashtable From {{"@FormulaID", typProduct.FormulaID}}))
            ' The Hashtable is built before this ExecSQL runs, so @ProcedureID takes the identity
            ' of the FML_Procedure insert above. Identity moves on to the new finished-product
            ' line only after this statement.
            Assert.True(.ExecSQL("INSERT INTO [FML_ProcedureFinProduct] ([ProcedureID], [ProductID], [UnitsPerHour], [NumberOfPersons]) VALUES (@ProcedureID, @ProductID, 400, 3)", New Hashtable From {{"@ProcedureID", .Identity}, {"@ProductID", typProduct.ID}}))
            lLineID = .Identity
        End With

        ' No hours were written when the procedure line was inserted, so any value read below
        ' comes from this save.
        Assert.True(clsProduct.UpdateProduct(typProduct, typConnection))

        ' 200 cases of 5 at 400 an hour take 2.5 hours, 7.5 for three people.
        Dim drwLine As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [OverheadHours], [LabourHours] FROM [FML_ProcedureFinProduct] WHERE [ID] = " & lLineID).Tables(0).Rows(0)
        Assert.Equal("2.5 7.5", CDec(drwLine("OverheadHours")) & " " & CDec(drwLine("LabourHours")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsUseInActiveFormulasAndOpenBatchCardsIsCountedBeforeItChanges()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Open cards take the status whose NumField1 holds eBatchCardStatus.Entered, and closed
        ' cards take the one holding STATUS_CLOSED.
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "BATCH_CARD_STATUS", eBatchCardStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        Dim lClosedID As Long = clsParamVar.GetID(typConnection, "BATCH_CARD_STATUS", clsStandardVar.STATUS_CLOSED, ManageParameters.ReturnTypes.NumField1)
        With typConnection.dbcConnector
            ' Product 5 is made by formula F1 (and by F0, switched off) and used in two lines of formula F2.
            Assert.True(.ExecSQL("INSERT INTO [FML_Formula] ([Code], [ProductID], [Active]) VALUES ('F1', 5, 1), ('F0', 5, 0), ('F2', 6, 1)"))
            ' After the three-row insert, Identity is taken as the key of F2, the last row of the
            ' VALUES list.
            Dim lF2 As Long = .Identity
            ' Product 5 appears in two of F2's lines and product 9 in the third.
            Assert.True(.ExecSQL("INSERT INTO [FML_FormulaLine] ([FormulaID], [ProductID]) VALUES (@F2, 5), (@F2, 5), (@F2, 9)", New Hashtable From {{"@F2", lF2}}))
            ' An open card of product 5 with two lines, one with none yet, and a closed one left out.
            Assert.True(.ExecSQL("INSERT INTO [FML_BatchCard] ([BatchNumber], [ProductID], [StatusID]) VALUES ('B1', 5, @Open), ('B2', 5, @Closed), ('B3', 5, @Open)", New Hashtable From {{"@Open", lOpenID}, {"@Closed", lClosedID}}))
            ' B1 gets a line of product 7 and, below, one of product 8 through INSERT...SELECT on
            ' its batch number. B3 keeps no lines.
            Assert.True(.ExecSQL("INSERT INTO [FML_BatchCardLine] ([BatchCardID], [ProductID]) SELECT [ID], 7 FROM [FML_BatchCard] WHERE [BatchNumber] = 'B1'"))
            Assert.True(.ExecSQL("INSERT INTO [FML_BatchCardLine] ([BatchCardID], [ProductID]) SELECT [ID], 8 FROM [FML_BatchCard] WHERE [BatchNumber] = 'B1'"))
        End With
        ' Both dictionaries are filled by the calls below, keyed by formula code and by batch
        ' number.
        Dim dicFormulas As New Dictionary(Of String, Long)
        Dim dicBatches As New Dictionary(Of String, Long)

        ' 3 counts F1, which makes product 5, plus F2's two lines of it; the switched-off F0 is
        ' left out. F2 is counted twice, yet it is one key in the dictionary.
        Assert.Equal(3L, clsProduct.AssessFormulasForProduct(5, typConnection, Nothing, Nothing, dicFormulas))
        ' Two open cards and their three rows with lines (B3 has none: one row).
        Assert.Equal(5L, clsProduct.AssesBatchCardsForProduct(5, typConnection, Nothing, Nothing, dicBatches))

        ' The keys are sorted so the check does not depend on dictionary order. F0 and the closed
        ' B2 are absent.
        Assert.Equal({"F1", "F2"}, dicFormulas.Keys.OrderBy(Function(k) k).ToArray())
        Assert.Equal({"B1", "B3"}, dicBatches.Keys.OrderBy(Function(k) k).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsTraceabilityRuleSaysWhetherItsUseByAndMadeDatesAreEntered()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        With typConnection.dbcConnector
            ' A rule of its own ID: clsProductTraceability keeps each rule it reads by ID for the process.
            Assert.True(.ExecSQL("INSERT INTO [Param] ([ID], [Param], [Code], [Description], [NumField2], [NumField3]) VALUES (960014, 'PROD_TRACEABILITY', 'USEBY', 'Use-by date', @Yes, 0)", New Hashtable From {{"@Yes", clsYesNoVar.Yes(typConnection)}}))
            ' The product points at the new rule through TraceabilityID.
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [TraceabilityID]) VALUES ('MILK', 'Milk', 960014)"))
            lProductID = .Identity
        End With

        ' GetProductTraceability hands back the rule's Param ID unchanged.
        Assert.Equal(960014L, clsProduct.GetProductTraceability(lProductID, typConnection))
        ' The rule's NumField2 holds the Yes value, and use-by tracing reads as True.
        Assert.True(clsProduct.IsTracableByUseBy(lProductID, typConnection))
        ' NumField3 is 0 rather than the Yes value, so the made date reads as not asked for.
        Assert.False(clsProduct.IsTracableByMFGDate(lProductID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsPictureIsSavedWithItAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typProduct As New cls_Product With {.Code = "CHAIR", .LongDescription = "Chair"}
        Assert.True(clsProduct.InsertProduct(typProduct, typConnection))
        ' A fresh product has no picture yet, and the read returns Nothing.
        Assert.Null(clsProduct.GetProductImage(typProduct.ID, typConnection))

        ' A blank 40 by 20 bitmap is enough, since only the presence and size of the stored
        ' picture are checked.
        typProduct.ProductImage = New System.Drawing.Bitmap(40, 20)
        ' Both the picture and its changed flag are set before the save that should write it.
        typProduct._ImageHasChanged = True
        Assert.True(clsProduct.UpdateProduct(typProduct, typConnection, False, True))

        Dim imgRead As System.Drawing.Image = clsProduct.GetProductImage(typProduct.ID, typConnection)
        Assert.NotNull(imgRead)
        ' Only a width above 1 is checked, so the picture may come back at any size it is stored
        ' at, not only 40.
        Assert.True(imgRead.Width > 1)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AGridsTargetColumnIsHeadedWithTheProductsTargetWeightAndUnit()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('FLOUR', 'Flour')"))
            lProductID = .Identity
            Dim lBagID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "BAG", 0)
            ' PrincipalID -1 marks the stock unit row. TargetWeight 25.1 is what the header must
            ' show, and DeclaredWeight 25 is not part of any check.
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([PrincipalID], [ProductID], [UOMID], [ConversionQty], [TargetWeight], [DeclaredWeight]) VALUES (-1, @ProductID, @UOMID, 1, 25.1, 25)", New Hashtable From {{"@ProductID", lProductID}, {"@UOMID", lBagID}}))
        End With
        ' The stock units of principal -1 are kept by product ID for the process.
        clsProdAltUOM.ClearProdAltUOMCache(typConnection)
        ' The grid gets one table style of two text columns, with the target column at width 50.
        Dim grdGrid As New ICSGrid.StdGrid
        Dim tsStyle As New System.Windows.Forms.DataGridTableStyle
        tsStyle.GridColumnStyles.Add(New System.Windows.Forms.DataGridTextBoxColumn With {.MappingName = "ProductDesc", .Width = 200})
        tsStyle.GridColumnStyles.Add(New System.Windows.Forms.DataGridTextBoxColumn With {.MappingName = "TargetAmount", .Width = 50})
        grdGrid.TableStyles.Add(tsStyle)

        ' The call both relabels and widens the target column: its width goes from 50 to 100.
        Assert.True(clsProduct.SetTargetAmountColumn(lProductID, grdGrid, True, typConnection))

        Dim colTarget As System.Windows.Forms.DataGridColumnStyle = grdGrid.TableStyles(0).GridColumnStyles(1)
        ' The expected header is built with the same FormatNumber and Round_3 format, so the check
        ' holds whatever separator or decimals that format gives.
        Assert.Equal("Target (" & typConnection.mlpProcessor.FormatNumber(25.1, "Round_3") & " BAG)", colTarget.HeaderText)
        Assert.Equal(100, colTarget.Width)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsStockHoldingForAnAdjustmentListsEachPalletInItsBinAndTheLooseRest()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        With typConnection.dbcConnector
            ' The bin holds 100 (no principal): pallets of 30 and 50 and 20 loose; a despatched pallet is not counted.
            Assert.True(.ExecSQL("UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = 100 WHERE [ID] = @ID", New Hashtable From {{"@ID", lIDs(3)}}))
            ' A bin of a type (not work in progress, which a user who is not a super user does not see).
            Assert.True(.ExecSQL("UPDATE [WMS_BinLocation] SET [BinTypeID] = 3 WHERE [ID] = @ID", New Hashtable From {{"@ID", lIDs(1)}}))
            For Each oPallet As Object() In {New Object() {"PAL-30", 30D, 0}, New Object() {"PAL-50", 50D, 0}, New Object() {"PAL-GONE", 40D, 1}}
                ' @Gone fills IsDespatched, and only the third pallet is marked despatched.
                Assert.True(.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo], [WarehouseID], [BinLocationID], [IsDespatched]) VALUES (@PalletNo, @WarehouseID, @BinID, @Gone)", New Hashtable From {{"@PalletNo", oPallet(0)}, {"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}, {"@Gone", oPallet(2)}}))
                ' This Hashtable is built after the package insert, so @PackageID is that
                ' package's key. Every line holds the hinge with an empty batch and grade 0.
                Assert.True(.ExecSQL("INSERT INTO [WMS_PackageLine] ([PackageID], [ProductID], [SerialBatch], [GradeID], [Quantity]) VALUES (@PackageID, @ProductID, '', 0, @Qty)", New Hashtable From {{"@PackageID", .Identity}, {"@ProductID", lIDs(2)}, {"@Qty", oPallet(1)}}))
            Next
        End With

        ' The handler gets a security object for its own user before the read, so the bin type
        ' check mentioned above can be made.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, typConnection.chlHandler.UserID)
        ' GetStockHolding is called with principal 0, the hinge, the warehouse, an empty string
        ' and True.
        Dim dtsStock As DataSet = clsStockAdjustment.GetStockHolding(0, lIDs(2), lIDs(0), "", True, typConnection)

        ' ToString gives an empty pallet number for the loose row, hence " 20" with a leading
        ' space, which sorts before the pallet numbers.
        Assert.Equal({" 20", "PAL-30 30", "PAL-50 50"}, dtsStock.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("PalletNo").ToString & " " & CDec(r("SOHQty"))).OrderBy(Function(x) x).ToArray())
        ' Every row, pallet or loose, refers to the same batch-bin row and carries its whole
        ' original 100 as OrigSOHQty.
        Assert.True(dtsStock.Tables(0).Rows.Cast(Of DataRow).All(Function(r) CLng(r("ID")) = lIDs(3) AndAlso CDec(r("OrigSOHQty")) = 100D))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockTransactionIsRecordedCorrectedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The transaction starts with Qty and TransactionQty both at 5.
        Dim typTransaction As New cls_WMS_StockTransaction With {.ProductID = 7, .WarehouseID = 2, .BinLocationID = 3, .Serial_Batch = "B1", .Qty = 5, .TransactionQty = 5,
                                                                 .TransactionType = StockTransType.STOCKADJUST, .TransactionDate = Today, .DocumentDate = Today, .Reference = "Found"}
        Assert.True(clsStockTransaction.InsertWMS_StockTransaction(typTransaction, typConnection))
        ' The insert writes the new key back to typTransaction.ID, which the update and the read
        ' below use.
        Assert.True(typTransaction.ID > 0)

        typTransaction.Qty = 4
        typTransaction.Reference = "Recounted"
        ' Only Qty and Reference change before the update. Serial_Batch stays as inserted.
        Assert.True(clsStockTransaction.UpdateWMS_StockTransaction(typTransaction, typConnection))

        Dim typRead As cls_WMS_StockTransaction = clsStockTransaction.GetWMS_StockTransaction(typTransaction.ID, typConnection)
        ' Read by ID, the row holds the corrected 4 and Recounted next to the unchanged batch.
        Assert.Equal("B1 4 Recounted", typRead.Serial_Batch & " " & CDec(typRead.Qty) & " " & typRead.Reference)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADocumentsProductBatchIsRecordedCorrectedAndFoundWithTheDocument()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBatch As New cls_WMS_ProductBatch With {.DocumentType = ReferenceType.CUSTOMERORDER, .DocumentID = 9, .DocumentLineID = 4, .ProductID = 7, .SerialBatch = "B1", .Quantity = 3}
        Assert.True(clsProductBatch.InsertWMS_ProductBatch(typBatch, typConnection, False))
        ' The key is taken from the document's batches rather than from typBatch. Single also
        ' fails unless exactly one row was written.
        typBatch.ID = CLng(clsProductBatch.GetDocumentBatches(ReferenceType.CUSTOMERORDER, 9, typConnection).Tables(0).Rows.Cast(Of DataRow).Single()("ID"))

        typBatch.Quantity = 2
        ' TransactionDate is set before the update, alongside the new quantity of 2.
        typBatch.TransactionDate = Today
        Assert.True(clsProductBatch.UpdateWMS_ProductBatch(typBatch, typConnection))

        Dim drwBatch As DataRow = clsProductBatch.GetDocumentBatches(ReferenceType.CUSTOMERORDER, 9, typConnection).Tables(0).Rows.Cast(Of DataRow).Single()
        ' DocumentLineID 4 survives the update unchanged.
        Assert.Equal("B1 2 4", drwBatch("SerialBatch") & " " & CDec(drwBatch("Quantity")) & " " & drwBatch("DocumentLineID"))
        ' The same DocumentID 9 under STOCKORDER finds nothing, so batches are found by document
        ' type as well as ID.
        Assert.Empty(clsProductBatch.GetDocumentBatches(ReferenceType.STOCKORDER, 9, typConnection).Tables(0).Rows)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReceiptsTransactionIsCorrected()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typTransaction As New cls_WMS_ReceiptTransaction With {.ReceiptID = 4, .DocumentDate = Today, .TransactionDate = Today, .TransactionQty = 3, .TransactionType = StockTransType.STOCKRECEIPT}
        Assert.True(clsWMS_ReceiptTransaction.InsertWMS_ReceiptTransaction(typTransaction, typConnection))
        ' Re-reading by WHERE clause loads the stored row, key included, before it is changed. The
        ' clause string carries its own leading space and WHERE.
        typTransaction = clsWMS_ReceiptTransaction.GetWMS_ReceiptTransaction(" WHERE [ReceiptID] = 4", typConnection)

        typTransaction.TransactionQty = 5
        Assert.True(clsWMS_ReceiptTransaction.UpdateWMS_ReceiptTransaction(typTransaction, typConnection))

        ' The row found by ReceiptID 4 now holds 5 instead of 3.
        Assert.Equal(5D, CDec(clsWMS_ReceiptTransaction.GetWMS_ReceiptTransaction(" WHERE [ReceiptID] = 4", typConnection).TransactionQty))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ALockedProductsCodeIsFoundTakenByAnotherRowOnly()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [LockedProducts] ([ProductID], [SenderReceiverID], [Code]) VALUES (7, 3, 'LOCK-7')"))
        Dim lID As Long = typConnection.dbcConnector.Identity

        ' The second argument 0 excludes no row, so the stored LOCK-7 counts as taken.
        Assert.True(clsLockedProducts.IsExist_LockedProducts("LOCK-7", 0, typConnection))
        ' Passing the row's own ID excludes it, so a row checked against its own code finds no
        ' clash.
        Assert.False(clsLockedProducts.IsExist_LockedProducts("LOCK-7", lID, typConnection))
        ' A code no row holds is reported free.
        Assert.False(clsLockedProducts.IsExist_LockedProducts("LOCK-8", 0, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ANewPalletOfStockInItsBinIsSavedUnderItsReservedNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        Dim lNumberID As Long
        With typConnection.dbcConnector
            ' The number starts out Reserved, with the status value taken from
            ' clsPackageNumberStatusVar.
            Assert.True(.ExecSQL("INSERT INTO [WMS_PackageNumber] ([PackageNumber], [StatusID]) VALUES ('SSCC-1', @Reserved)", New Hashtable From {{"@Reserved", clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Reserved, typConnection)}}))
            lNumberID = .Identity
        End With
        ' The pallet has no ID yet. It names the reserved number by both PalletNo and
        ' PackageNumberID and sits in the bin where the hinges already lie.
        Dim typPallet As New cls_WMS_Package With {.PalletNo = "SSCC-1", .PackageNumberID = lNumberID, .WarehouseID = lIDs(0), .BinLocationID = lIDs(1)}
        ' Six of the ten hinges already in the bin go onto the pallet: no stock moves.
        typPallet.PackageLines.Add(New cls_WMS_PackageLine With {.ProductID = lIDs(2), .Quantity = 6, ._BinLocationID = lIDs(1), ._OrigPalletLineQuantity = 6})

        ' MaintainPackages takes a list of packages and a date; here the list holds one pallet.
        Assert.True(clsPackage.MaintainPackages(New List(Of cls_WMS_Package) From {typPallet}, Today, typConnection))

        ' Saving writes the new key back onto typPallet.
        Assert.True(typPallet.ID > 0)
        With typConnection.dbcConnector
            Dim drwNumber As DataRow = .GetDataSet("SELECT [PackageID], [StatusID] FROM [WMS_PackageNumber] WHERE [ID] = " & lNumberID).Tables(0).Rows(0)
            ' After the save, the number row names the pallet and has moved from Reserved to Used.
            Assert.Equal(typPallet.ID & " " & clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Used, typConnection), drwNumber("PackageID") & " " & drwNumber("StatusID"))
            Assert.Equal(6D, CDec(.GetDataSet("SELECT [Quantity] FROM [WMS_PackageLine] WHERE [PackageID] = " & typPallet.ID).Tables(0).Rows.Cast(Of DataRow).Single()(0)))
            ' The line's bin and original quantity match the new line, and no WMS_StockTransaction
            ' rows are written at all.
            Assert.Equal(0, .GetDataSet("SELECT [ID] FROM [WMS_StockTransaction]").Tables(0).Rows.Count)
        End With
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStocktakeOfChosenProductsCountsOnlyThoseAndKeepsTheChoice()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus = StockCountTests.SeedStatuses(typConnection)
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        With typConnection.dbcConnector
            ' A second product of the same group in the same bin, not chosen.
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [ProductGroupID]) SELECT 'LATCH', 'Latch', [ProductGroupID] FROM [Product] WHERE [ID] = @ProductID", New Hashtable From {{"@ProductID", lIDs(2)}}))
            ' The Hashtable is built before this ExecSQL, so @ProductID is the latch just
            ' inserted. The latch holds 4 in the same bin.
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (@ProductID, @WarehouseID, @BinID, 4)", New Hashtable From {{"@ProductID", .Identity}, {"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}}))
        End With
        Dim typStocktake As New cls_Stocktake With {.Description = "Hinges", .WarehouseID = lIDs(0), .StocktakeStatusID = dicStatus(eStocktakeStatus.Generated), .DateCreated = Now}
        ' ProductSelections holds product IDs, and only the hinge is chosen.
        typStocktake.ProductSelections.Add(lIDs(2))

        ' After the insert, StocktakeLine rows already exist for the stocktake, built from the
        ' stock in its warehouse.
        Assert.True(clsStocktake.InsertStocktake(typStocktake, False, False, False, typConnection))

        ' Array equality checks length too, so this means exactly one line, for the hinge, and
        ' none for the latch.
        Assert.Equal({lIDs(2)}, typConnection.dbcConnector.GetDataSet("SELECT [ProductID] FROM [StocktakeLine] WHERE [StocktakeID] = " & typStocktake.ID).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray())
        ' Read back with True, the stocktake returns the saved choice in ProductSelections.
        Assert.Equal({lIDs(2)}, clsStocktake.GetStocktake(typStocktake.ID, True, typConnection).ProductSelections.ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AConsolidatedChargeRegeneratedOverALongerRangeTakesInTheLaterReceipt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both orders are Priced in financial status, and below they are Receipted in order
        ' status, as looked up by these enum values.
        Dim lPricedID As Long = clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", eStockOrderFinStatus.Priced)
        Dim lOrderIDs As New List(Of Long)
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('BOX', 'Box')"))
            Dim lProductID As Long = .Identity
            For Each dteReceipt As Date In {New Date(2024, 5, 10), New Date(2024, 6, 10)}
                ' Each order's status ID is looked up inside the loop, with an extra False
                ' argument.
                Dim colOrder As New Hashtable From {{"@StatusID", clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Receipted, ManageParameters.ReturnTypes.NumField1, False)}, {"@FinStatusID", lPricedID}, {"@ReceiptDate", dteReceipt}}
                ' Both orders share number SO9, principal 3 and warehouse 2, the same principal
                ' and warehouse as the charge.
                Assert.True(.ExecSQL("INSERT INTO [StockOrder] ([OrderNo], [BackOrderNo], [PrincipalID], [WarehouseID], [StatusID], [FinancialStatusID], [ReceiptDate]) VALUES ('SO9', '00', 3, 2, @StatusID, @FinStatusID, @ReceiptDate)", colOrder))
                lOrderIDs.Add(.Identity)
                ' The Hashtable is built before this ExecSQL, so @OrderID is the order just
                ' inserted. Identity then moves on to the line.
                Assert.True(.ExecSQL("INSERT INTO [StockOrderLine] ([StockOrderID], [ProductID], [ServiceID], [ServiceUOMID], [ServiceQuantity]) VALUES (@OrderID, @ProductID, 8, 9, 5)", New Hashtable From {{"@OrderID", .Identity}, {"@ProductID", lProductID}}))
            Next
        End With
        ' The first range takes in only the first receipt; the second receipt falls after its
        ' ToDate.
        Dim typCharge As New cls_WMS_ConsolCharge With {.PrincipalID = 3, .WarehouseID = 2, .FromDate = New Date(2024, 5, 1), .ToDate = New Date(2024, 5, 31)}
        Assert.True(clsWMSConsolCharge.InsertWMS_ConsolCharge(typCharge, typConnection))
        ' Re-reading loads the saved charge, key included, before its range is widened.
        typCharge = clsWMSConsolCharge.GetWMS_ConsolCharge(typCharge.ID, typConnection)

        typCharge.ToDate = New Date(2024, 6, 30)
        ' Saved with False and True as its last arguments, the update rebuilds the charge over the
        ' wider range, as the checks below show.
        Assert.True(clsWMSConsolCharge.UpdateWMS_ConsolCharge(typCharge, typConnection, False, True))

        With typConnection.dbcConnector
            ' The orders were inserted in ascending identity order, so ORDER BY DocumentID lines
            ' up with lOrderIDs.
            Assert.Equal(lOrderIDs.ToArray(), .GetDataSet("SELECT [DocumentID] FROM [WMS_ConsolChargeDoc] WHERE [ConsolChargeID] = " & typCharge.ID & " ORDER BY [DocumentID]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray())
            ' Two summary rows are expected once the charge is rebuilt.
            Assert.Equal(2, .GetDataSet("SELECT [ID] FROM [WMS_ConsolChargeSummary] WHERE [ConsolChargeID] = " & typCharge.ID).Tables(0).Rows.Count)
            Dim lProcessedID As Long = clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", eStockOrderFinStatus.Processed)
            ' Every stock order, the earlier and the later one, ends as Processed.
            Assert.True(.GetDataSet("SELECT [FinancialStatusID] FROM [StockOrder]").Tables(0).Rows.Cast(Of DataRow).All(Function(r) CLng(r(0)) = lProcessedID))
        End With
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAssetMovedToAnotherParentLeavesTheOldOneAndIsNumberedUnderTheNew()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Truck and trailer have no parent, and both use product 1.
        Dim typTruck As New cls_AMS_Asset With {.ProductID = 1, .PurchaseDate = Today, .PurchaseCost = 900}
        Dim typTrailer As New cls_AMS_Asset With {.ProductID = 1, .PurchaseDate = Today, .PurchaseCost = 500}
        Assert.True(clsAsset.InsertAMS_Asset(typTruck, typConnection))
        Assert.True(clsAsset.InsertAMS_Asset(typTrailer, typConnection))
        ' The tyre starts linked under the truck through ParentID.
        Dim typTyre As New cls_AMS_Asset With {.ProductID = 2, .ParentID = typTruck.ID, .PurchaseDate = Today, .PurchaseCost = 100}
        Assert.True(clsAsset.InsertAMS_Asset(typTyre, typConnection))

        ' The tyre is re-read before the move, so the update starts from the stored record.
        typTyre = clsAsset.GetAMS_Asset(typTyre.ID, typConnection)
        typTyre.ParentID = typTrailer.ID
        Assert.True(clsAsset.UpdateAMS_Asset(typTyre, typConnection))

        ' GetSubAssets leaves out the truck's old link, which still exists but is switched off.
        Assert.Empty(clsSubAsset.GetSubAssets(typTruck.ID, typConnection))
        Assert.Equal({typTyre.ID}, clsSubAsset.GetSubAssets(typTrailer.ID, typConnection).ToArray())
        ' The old link is kept, switched off with the date it was removed.
        Dim drwOld As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [Active], [RemovedDate] FROM [AMS_SubAsset] WHERE [ParentID] = " & typTruck.ID).Tables(0).Rows(0)
        Assert.Equal(0, CInt(drwOld("Active")))
        ' Date drops the time part, so the check holds whatever time of day the removal was
        ' stamped.
        Assert.Equal(Today, CDate(drwOld("RemovedDate")).Date)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWarehousesBinsAreRecountedFromTheStockTheyHold()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        Dim lEachID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "EA", 0)
        With typConnection.dbcConnector
            ' Ten hinges of 0.5 volume and 2 weight each; the bin shows an old, wrong use.
            Assert.True(.ExecSQL("UPDATE [Product] SET [SOH_UOMID] = @UOMID WHERE [ID] = @ProductID", New Hashtable From {{"@UOMID", lEachID}, {"@ProductID", lIDs(2)}}))
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty], [Volume], [Weight]) VALUES (@ProductID, @UOMID, 1, 0.5, 2)", New Hashtable From {{"@UOMID", lEachID}, {"@ProductID", lIDs(2)}}))
            ' 99 in all three columns shows that the recount overwrites the totals rather than
            ' adding to them.
            Assert.True(.ExecSQL("UPDATE [WMS_BinLocation] SET [VolumeUse] = 99, [WeightUse] = 99, [QuantityUse] = 99 WHERE [ID] = @BinID", New Hashtable From {{"@BinID", lIDs(1)}}))
        End With
        ' Warehouses are kept by bin for the process.
        clsWarehouse_Cached.Reset(typConnection)

        ' UpdateTotalUsedInBins is called with the connection, 0 and the warehouse, and it
        ' recounts that warehouse's bin.
        Assert.True(clsBinUsage.UpdateTotalUsedInBins(typConnection, 0, lIDs(0)))

        Dim drwBin As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [VolumeUse], [WeightUse], [QuantityUse] FROM [WMS_BinLocation] WHERE [ID] = " & lIDs(1)).Tables(0).Rows(0)
        ' 10 hinges × 0.5 = 5 volume, 10 × 2 = 20 weight, and 10 items. The 99s are gone.
        Assert.Equal("5 20 10", CDec(drwBin("VolumeUse")) & " " & CDec(drwBin("WeightUse")) & " " & CDec(drwBin("QuantityUse")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsGradedStockInAWarehouseIsSummedAndItsPlaceThereChecked()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        With typConnection.dbcConnector
            ' Beside the ten ungraded hinges, 3 and 4 in two grades.
            For Each oGrade As Object() In {New Object() {5, 3D}, New Object() {6, 4D}}
                ' Grades 5 and 6 hold 3 and 4 in the same bin as the ten ungraded hinges.
                Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([ProductID], [WarehouseID], [BinLocationID], [GradeID], [SOHQty]) VALUES (@ProductID, @WarehouseID, @BinID, @GradeID, @Qty)",
                                     New Hashtable From {{"@ProductID", lIDs(2)}, {"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}, {"@GradeID", oGrade(0)}, {"@Qty", oGrade(1)}}))
            Next
            ' ProdWH holds 17 = 10 + 3 + 4 for the warehouse.
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty]) VALUES (@ProductID, @WarehouseID, 17)", New Hashtable From {{"@ProductID", lIDs(2)}, {"@WarehouseID", lIDs(0)}}))
        End With

        ' Only graded rows are summed, 3 + 4 = 7. The ten ungraded hinges are left out.
        Assert.Equal(7D, clsProductWarehouse.getGradedQty(lIDs(0), lIDs(2), typConnection))
        Assert.True(clsProductWarehouse.IsValidProductInProdWH(lIDs(2), lIDs(0), typConnection, False))
        ' The ID one above the warehouse has no ProdWH row for the hinge, so the product is not
        ' valid there.
        Assert.False(clsProductWarehouse.IsValidProductInProdWH(lIDs(2), lIDs(0) + 1, typConnection, False))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACorrectedCountReplacesTheEnteredOneInItsLinesCountedQuantity()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus = StockCountTests.SeedStatuses(typConnection)
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        Dim lStocktakeID, lLineID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Stocktake] ([Description], [WarehouseID], [StocktakeStatusID], [DateCreated]) VALUES ('Aisle A', @WarehouseID, @StatusID, GETDATE())", New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@StatusID", dicStatus(eStocktakeStatus.Generated)}}))
            lStocktakeID = .Identity
            ' The line stands for the ten hinges of the batch-bin row, with SOH 10 and no count
            ' yet.
            Assert.True(.ExecSQL("INSERT INTO [StocktakeLine] ([StocktakeID], [WHBatchBinID], [WarehouseID], [BinLocationID], [ProductID], [SOHQty], [PageNo], [LineNo]) VALUES (@StocktakeID, @BatchBinID, @WarehouseID, @BinID, @ProductID, 10, 1, 1)",
                                 New Hashtable From {{"@StocktakeID", lStocktakeID}, {"@BatchBinID", lIDs(3)}, {"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}, {"@ProductID", lIDs(2)}}))
            lLineID = .Identity
        End With
        ' CountQty and EnteredQty carry the same value, both on insert and on correction.
        Dim typCount As New cls_StocktakeLineCount With {.StocktakeID = lStocktakeID, .CountQty = 6, .EnteredQty = 6}
        ' The count's StocktakeLine gives stocktake, warehouse, bin and product but no line ID.
        ' The final check shows that the matching line still receives the count.
        typCount.StocktakeLine = New cls_StocktakeLine With {.StocktakeID = lStocktakeID, .WarehouseID = lIDs(0), .BinLocationID = lIDs(1), .ProductID = lIDs(2)}
        Assert.True(clsStocktakeLineCount.InsertStocktakeLineCount(typCount, typConnection))
        ' The count's key is read from the only StocktakeLineCount row.
        typCount = clsStocktakeLineCount.GetStocktakeLineCount(CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [StocktakeLineCount]").Tables(0).Rows(0)(0)), typConnection)

        typCount.CountQty = 8
        typCount.EnteredQty = 8
        ' After the update, the line's CountQty follows the count: 6 is replaced by 8, not added
        ' to.
        Assert.True(clsStocktakeLineCount.UpdateStocktakeLineCount(typCount, typConnection))

        Assert.Equal(8.0, clsStocktakeLineCount.GetStocktakeLineCount(typCount.ID, typConnection).CountQty)
        Assert.Equal(8D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [CountQty] FROM [StocktakeLine] WHERE [ID] = " & lLineID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockRevaluationIsRecordedAndItsNewCostCorrected()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typRevaluation As New cls_WMS_StockRevaluation With {.ProductID = 7, .WarehouseID = 2, .PrevCostPrice = 4, .NewCostPrice = 5, .SOHQty = 10, .UpdatedDate = Today}
        Assert.True(clsWMS_StockRevaluation.InsertWMS_StockRevaluation(typRevaluation, typConnection))
        ' The row is re-read by WHERE clause to get it with its key.
        typRevaluation = clsWMS_StockRevaluation.GetWMS_StockRevaluation(" WHERE [ProductID] = 7", typConnection)

        typRevaluation.NewCostPrice = 5.5
        Assert.True(clsWMS_StockRevaluation.UpdateWMS_StockRevaluation(typRevaluation, typConnection))

        Dim typRead As cls_WMS_StockRevaluation = clsWMS_StockRevaluation.GetWMS_StockRevaluation(typRevaluation.ID, typConnection)
        ' PrevCostPrice and SOHQty keep 4 and 10; only NewCostPrice moves from 5 to 5.5.
        Assert.Equal("4 5.5 10", typRead.PrevCostPrice & " " & typRead.NewCostPrice & " " & typRead.SOHQty)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReOrderLinesQuantityIsChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsStockReOrderLine.InsertStockReOrderLine(New cls_StockReOrderLine With {.StockReOrderID = 4, .ProductID = 8, .WarehouseID = 1, .OrderQty = 24}, typConnection))
        ' The line is looked up by WHERE clause, since the inserted object is not kept.
        Dim typLine As cls_StockReOrderLine = clsStockReOrderLine.GetStockReOrderLine(" WHERE [ProductID] = 8", typConnection)

        typLine.OrderQty = 36
        Assert.True(clsStockReOrderLine.UpdateStockReOrderLine(typLine, typConnection))

        ' Read by ID, the 24 has become 36.
        Assert.Equal(36D, clsStockReOrderLine.GetStockReOrderLine(typLine.ID, typConnection).OrderQty)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStocktakesDepartmentIsSavedThenChangedInPlace()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A new object without an ID is inserted by SaveStocktakeDepartment.
        Assert.True(clsStocktakeDepartment.SaveStocktakeDepartment(New cls_StocktakeDepartment With {.StocktakeID = 4, .DepartmentID = 2}, typConnection))
        Dim typDepartment As cls_StocktakeDepartment = clsStocktakeDepartment.GetStocktakeDepartment(" WHERE [StocktakeID] = 4", typConnection)

        typDepartment.DepartmentID = 3
        ' The re-read object carries its ID, so the same save call changes the row in place.
        Assert.True(clsStocktakeDepartment.SaveStocktakeDepartment(typDepartment, typConnection))

        ' Exactly one row with department 3 remains: the change replaced the row rather than
        ' adding a second.
        Assert.Equal({3}, typConnection.dbcConnector.GetDataSet("SELECT [DepartmentID] FROM [StocktakeDepartment]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductEditedInASecondLanguageKeepsThatTextApartAndItsBaseText()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typProduct As New cls_Product With {.Code = "CHAIR", .LongDescription = "Chair"}
        Assert.True(clsProduct.InsertProduct(typProduct, typConnection))

        ' Edited twice in language 2: one row of its own, the product's own text untouched.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        ' With the handler's language at 2, the description saves are checked against Product_ML.
        typProduct.LongDescription = "Stuhl"
        Assert.True(clsProduct.UpdateProduct(typProduct, typConnection, False, True))
        typProduct.LongDescription = "Sessel"
        ' The second save in the same language changes that language's row rather than adding one.
        Assert.True(clsProduct.UpdateProduct(typProduct, typConnection, False, True))

        Dim drwText As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [LongDescription], [LanguageID] FROM [Product_ML] WHERE [ProductID] = " & typProduct.ID).Tables(0).Rows.Cast(Of DataRow).Single()
        ' Only one row exists, holding the latest text and language 2.
        Assert.Equal("Sessel 2", drwText("LongDescription") & " " & drwText("LanguageID"))
        ' The base Product row keeps the text it was inserted with.
        Assert.Equal("Chair", CStr(typConnection.dbcConnector.GetDataSet("SELECT [LongDescription] FROM [Product] WHERE [ID] = " & typProduct.ID).Tables(0).Rows(0)(0)))
        ' The handler is set back to language 1 after the checks.
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAssetProductEditedInASecondLanguageKeepsThatTextApart()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsAMS_Product.InsertAMS_Product(New cls_AMS_Product With {.Code = "LAPTOP", .Description = "Laptop", .Brand = "Acme"}, typConnection))
        ' The WHERE clause qualifies Code with the table name AMS_Product.
        Dim typProduct As cls_AMS_Product = clsAMS_Product.GetAMS_Product(" WHERE [AMS_Product].[Code] = 'LAPTOP'", typConnection)

        ' The calling program keeps the handler's language and its own in step.
        Dim iLanguageID As Integer = Mod_GlobalVariables.sysInfo.CurrentLanguageID
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        ' The handler and the global sysInfo are both set to 2 before the save.
        Mod_GlobalVariables.sysInfo.CurrentLanguageID = 2
        typProduct.Description = "Tragbarer Rechner"
        Try
            Assert.True(clsAMS_Product.UpdateAMS_Product(typProduct, typConnection))
        Finally
            ' Finally restores the global language even if the update throws, since sysInfo lives
            ' in a module and is shared across the process.
            Mod_GlobalVariables.sysInfo.CurrentLanguageID = iLanguageID
        End Try

        Dim drwText As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [Description], [LanguageID] FROM [AMS_Product_ML] WHERE [AMS_ProductID] = " & typProduct.ID).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal("Tragbarer Rechner 2", drwText("Description") & " " & drwText("LanguageID"))
        ' The base AMS_Product row keeps Laptop.
        Assert.Equal("Laptop", CStr(typConnection.dbcConnector.GetDataSet("SELECT [Description] FROM [AMS_Product] WHERE [ID] = " & typProduct.ID).Tables(0).Rows(0)(0)))
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABinEditedInASecondLanguageKeepsThatTextApart()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        ' The bin is read with True as its last argument before its description is changed.
        Dim typBin As cls_WMS_BinLocation = clsBinLocation.GetWMS_BinLocation(lIDs(1), typConnection, True)

        typConnection.chlHandler.Language.CurrentLanguageID = 2
        typBin.Description = "Gang A"
        ' With language 2, the new text goes to WMS_BinLocation_ML, keyed by the bin ID.
        Assert.True(clsBinLocation.UpdateBinLocation(typBin, typConnection))

        Dim drwText As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [Description], [LanguageID] FROM [WMS_BinLocation_ML] WHERE [WMS_BinLocationID] = " & lIDs(1)).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal("Gang A 2", drwText("Description") & " " & drwText("LanguageID"))
        ' The base bin keeps Aisle A, the description SeedTenToCount gave it.
        Assert.Equal("Aisle A", CStr(typConnection.dbcConnector.GetDataSet("SELECT [Description] FROM [WMS_BinLocation] WHERE [ID] = " & lIDs(1)).Tables(0).Rows(0)(0)))
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APalletSplitLineByLineGoesOntoTheNextFreeNumberAndQueuesBothLabels()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' In this seed, lIDs(1) is bin A.
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        ' The saved package holds the ten in bin A: 4 + 6 after the split.
        Dim typPackage As cls_WMS_Package = WarehouseTests.SavePackageOfTheTenInBinA(typConnection, lIDs)
        ' The free number starts Available, and after the split it names the new package.
        Dim typFree As New cls_WMS_PackageNumber With {.PackageNumber = "PAL0002", .BarCode = "00093000000002", .StatusID = CLng(clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Available, typConnection))}
        Assert.True(clsPackageNumber.InsertWMS_PackageNumber(typFree, typConnection))
        ' The package is re-read with its lines (last argument True), so the line quantities below
        ' can be set.
        typPackage = clsPackage.GetWMS_Package(typConnection, typPackage.ID, False, True)
        ' Four of the ten stay, six move.
        typPackage.PackageLines(0).Quantity = 4
        ' _NewPackageQuantity is the share that moves and Quantity the share that stays: 6 + 4 =
        ' 10.
        typPackage.PackageLines(0)._NewPackageQuantity = 6

        ' SplitPackageMultiLine is given the package, 4, 1, False, the connection and 0.
        Assert.True(clsPackage.SplitPackageMultiLine(typPackage, 4, 1, False, typConnection, 0))

        ' The new package's ID is read from the number row, which the split has pointed at it.
        Dim lNewID As Long = clsPackageNumber.GetWMS_PackageNumber(typFree.ID, typConnection).PackageID
        Assert.Equal(4D, clsPackage.GetPackageLineTotalItemQuantity(typPackage.ID, typConnection))
        Assert.Equal(6D, clsPackage.GetPackageLineTotalItemQuantity(lNewID, typConnection))
        Assert.Equal("PAL0002", clsPackage.GetWMS_Package(typConnection, lNewID, False).PalletNo)
        ' Two print requests are queued, first for the original package and then for the new one.
        Assert.Equal({typPackage.ID, lNewID}, typConnection.dbcConnector.GetDataSet("SELECT [DocumentID] FROM [PrintRequest] ORDER BY [ID]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray())
        ' The bin still holds 10 in total, so the split only moves stock between packages.
        Assert.Equal(10D, CDec(typConnection.dbcConnector.GetDataSet("SELECT SUM([SOHQty]) FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lIDs(1)).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockOrderLeftLockedIsUnlocked()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The stock order lock type (NumField1 59, as the receipt revert routines look it up).
        Dim lLockTypeID As Long = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 59, ManageParameters.ReturnTypes.NumField1)
        ' Record 9 is locked under that type, which makes one RecordLock row.
        Assert.True(clsRecordLock.LockRecord(lLockTypeID, 9L, typConnection))
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [RecordLock]").Tables(0).Rows.Count)

        ' UnlockStockOrder takes only the order ID and finds the lock by the stock order lock
        ' type.
        clsStockOrder.UnlockStockOrder(9, typConnection)

        ' CheckLock reports False for the record, and the table is empty again.
        Assert.Equal(DBConnector.TrueFalseErrorType.False, clsRecordLock.CheckLock(lLockTypeID, 9L, False, typConnection))
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [RecordLock]").Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABinsProductsAreListedWithTheRoomTheyTake()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        Dim lEachID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "EA", 0)
        Dim lBinBID, lLatchID As Long
        With typConnection.dbcConnector
            ' Bin B is a second bin in the same warehouse.
            Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (@WarehouseID, 'B-01', 'Aisle B')", New Hashtable From {{"@WarehouseID", lIDs(0)}}))
            lBinBID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('LATCH', 'Latch')"))
            lLatchID = .Identity
            For Each lProductID As Long In {lIDs(2), lLatchID}
                Assert.True(.ExecSQL("UPDATE [Product] SET [SOH_UOMID] = @UOMID WHERE [ID] = @ProductID", New Hashtable From {{"@UOMID", lEachID}, {"@ProductID", lProductID}}))
                ' Both products count 0.5 volume and 2 weight per item in the EA unit.
                Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty], [Volume], [Weight]) VALUES (@ProductID, @UOMID, 1, 0.5, 2)", New Hashtable From {{"@UOMID", lEachID}, {"@ProductID", lProductID}}))
            Next
            ' Bin A holds the ten hinges; bin B two hinges and three latches.
            For Each oStock As Object() In {New Object() {lIDs(2), 2D}, New Object() {lLatchID, 3D}}
                ' Bin A's ten hinges stay where SeedTenToCount put them and must not appear in bin
                ' B's list.
                Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (@ProductID, @WarehouseID, @BinID, @Qty)",
                                     New Hashtable From {{"@ProductID", oStock(0)}, {"@WarehouseID", lIDs(0)}, {"@BinID", lBinBID}, {"@Qty", oStock(1)}}))
            Next
        End With

        ' The list is asked for bin B only.
        Dim lstProducts As List(Of cls_BinUsage) = clsBinUsage.GetBinUseageProductList(lBinBID, typConnection)

        ' 2 hinges take 1 volume and 4 weight, and 3 latches take 1.5 and 6. The expected array is
        ' not sorted, so the list order is part of the check: hinge first.
        Assert.Equal({lBinBID & " " & lIDs(2) & " 2 1 4", lBinBID & " " & lLatchID & " 3 1.5 6"},
                     lstProducts.Select(Function(p) p.BinLocationID & " " & p.ProductID & " " & p.Quantity & " " & p.Volume & " " & p.Weight).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AGridShowsTheBatchColumnsTheProductsTraceabilityRuleAsksFor()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A rule of its own ID (rules are kept by ID for the process): batch and use-by entered, no made date.
        Dim lYesID As Long = clsYesNoVar.Yes(typConnection)
        ' NumField1 and NumField2 hold Yes for batch and use-by, and NumField3 is 0 for the made
        ' date.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([ID], [Param], [Code], [Description], [NumField1], [NumField2], [NumField3]) VALUES (960015, 'PROD_TRACEABILITY', 'BATCHUSEBY', 'Batch and use-by', @Yes, @Yes, 0)", New Hashtable From {{"@Yes", lYesID}}))
        Dim grdGrid As New ICSGrid.StdGrid
        Dim tsStyle As New System.Windows.Forms.DataGridTableStyle
        For Each sColumn As String In {"SerialBatch", "UseByDate", "MfgDate", "GradeDesc"}
            ' Every column starts at width 0 except GradeDesc at 120, so any non-zero width
            ' afterwards was set by the call.
            tsStyle.GridColumnStyles.Add(New System.Windows.Forms.DataGridTextBoxColumn With {.MappingName = sColumn, .Width = If(sColumn = "GradeDesc", 120, 0)})
        Next
        grdGrid.TableStyles.Add(tsStyle)

        ' The rule's ID is passed straight in, not read from a product.
        clsProductTraceability.SetBatchColumnVisibility(grdGrid, 960015, typConnection)

        Dim colStyles = grdGrid.TableStyles(0).GridColumnStyles
        ' Use-by is shown at 75, and the made date stays hidden at 0.
        Assert.Equal(75, colStyles(1).Width)
        Assert.Equal(0, colStyles(2).Width)
        ' The batch column is shown and takes the grid's spare room (at least 100).
        Assert.True(colStyles(0).Width >= 100)
        ' The grade column goes from 120 to 90.
        Assert.Equal(90, colStyles(3).Width)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProductsCustomFieldsAreListedAndAFirstFieldAlreadyTakenIsFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        For Each oProduct As Object() In {New Object() {7L, "RED-01"}, New Object() {8L, "BLU-01"}}
            ' Each product gets one value in custom field 1.
            Dim typFields As New cls_ProductCustomFields With {.ProductID = CLng(oProduct(0))}
            typFields.CustomFieldValues.Add(New cls_ProductCustomField With {.CustomFieldNo = 1, .CustomField = CStr(oProduct(1))})
            Assert.True(clsProductCustomField.SaveProductCustomField(typFields, typConnection))
        Next

        ' The list takes a WHERE clause of its own.
        Dim lstFields As List(Of cls_ProductCustomFields) = clsProductCustomField.GetProductCustomFieldList(" WHERE [ProductID] IN (7, 8)", typConnection)

        Assert.Equal({7L, 8L}, lstFields.Select(Function(f) f.ProductID).OrderBy(Function(l) l).ToArray())
        Dim lRedID As Long = lstFields.Single(Function(f) f.ProductID = 7).ID
        ' Without an exclude ID, RED-01 is found as taken.
        Assert.True(clsProductCustomField.IsExist_ProductCustomField("RED-01", typConnection))
        ' Excluding product 7's own row leaves RED-01 free, so a row checked against its own value
        ' finds no clash.
        Assert.False(clsProductCustomField.IsExist_ProductCustomField("RED-01", typConnection, lRedID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWarehouseFilterTakesInItsActiveChildWarehousesExceptForAStockCount()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parent-child warehouse preference is switched on for this test.
        ProductTests.AddPreference(typConnection, "WAREHOUSE", "PARENT_CHILD_WAREHOUSE_FUNCTIONALITY", clsYesNoVar.Yes(typConnection))
        Dim lParentID, lChildID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description], [Active]) VALUES ('MAIN', 'Main', 1)"))
            lParentID = .Identity
            ' MAIN gets two children: ANNEX is active and OLD is not.
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description], [Active], [ParentWarehouseID]) VALUES ('ANNEX', 'Annex', 1, @ParentID), ('OLD', 'Closed annex', 0, @ParentID)", New Hashtable From {{"@ParentID", lParentID}}))
            ' ANNEX's key is read by code, since Identity after a two-row insert would give only
            ' the last row.
            lChildID = CLng(.GetDataSet("SELECT [ID] FROM [WMS_Warehouse] WHERE [Code] = 'ANNEX'").Tables(0).Rows(0)(0))
        End With

        ' In normal mode, with a filter already present, the clause starts with AND and lists the
        ' parent and its active child only. OLD is left out.
        Assert.Equal(" AND  WarehouseID IN (" & lParentID & " , " & lChildID & " )", clsWarehouse.WarehouseGenerateWhere(lParentID, "Active = 1", ICS_Enums.enumFormOpeningMode.NormalMode, typConnection))
        ' In StockCount mode, with an empty filter, the clause holds the parent alone, with no
        ' children and no AND.
        Assert.Equal(" WarehouseID = " & lParentID, clsWarehouse.WarehouseGenerateWhere(lParentID, "", ICS_Enums.enumFormOpeningMode.StockCount, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductWarehousesBinRangesAreEditedAndListedByRank()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' In this seed, lIDs(3) serves as the product and lIDs(1) and lIDs(2) as bins.
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        ' Principal 5 makes the row easy to find again by WHERE clause.
        Dim typProdWH As New cls_WMS_ProdWH With {.ProductID = lIDs(3), .WarehouseID = lIDs(0), .PrincipalID = 5, .BinLocationID = lIDs(1)}
        ' There are two ranges: ranking 1 on lIDs(1) with max 40, and ranking 2 on lIDs(2) with
        ' max 20.
        typProdWH.BinRanges = {New cls_WMS_ProdWHBinRange With {.Ranking = 1, .BinLocationFromID = lIDs(1), .BinLocationToID = lIDs(1), .MaxStockLevel = 40},
                               New cls_WMS_ProdWHBinRange With {.Ranking = 2, .BinLocationFromID = lIDs(2), .BinLocationToID = lIDs(2), .MaxStockLevel = 20}}
        ' The insert saves the ProdWH together with its ranges.
        Assert.True(clsProductWarehouse.InsertWMS_ProdWH(typConnection, typProdWH))
        typProdWH = clsProductWarehouse.GetWMS_ProdWH(typConnection, " WHERE [PrincipalID] = 5", True)
        ' The returned DataSet is not used here; as the final check shows, the call also fills
        ' typProdWH.BinRanges.
        clsProductWarehouseBinRange.GetProductWarehouseBinRanges(typProdWH, typConnection)

        ' The first range is dropped and the second becomes first.
        typProdWH.BinRanges(0)._IsDeleted = True
        ' The surviving range takes over ranking 1.
        typProdWH.BinRanges(1).Ranking = 1
        ' The update drops the flagged range and saves the new ranking.
        Assert.True(clsProductWarehouse.UpdateWMS_ProdWH(typProdWH, typConnection))

        Dim dtsRanges As DataSet = clsProductWarehouseBinRange.GetProductWarehouseBinRanges(typProdWH, typConnection)
        Dim drwRange As DataRow = dtsRanges.Tables(0).Rows.Cast(Of DataRow).Single()
        ' Only lIDs(2) is left, with ranking 1 and max 20.
        Assert.Equal(lIDs(2) & " 1 20", drwRange("BinLocationFromID") & " " & drwRange("Ranking") & " " & CDec(drwRange("MaxStockLevel")))
        ' The same call that returns the DataSet has reloaded BinRanges, which now holds only that
        ' range.
        Assert.Equal(lIDs(2), typProdWH.BinRanges.Single().BinLocationFromID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockListingHidesItsZeroLinesWhenTheWarehouseDefaultsSaySo()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' HIDE_ZERO_LINES under WMS_GEN_DEFAULTS is set to Yes.
        ProductTests.AddPreference(typConnection, "WMS_GEN_DEFAULTS", "HIDE_ZERO_LINES", clsYesNoVar.Yes(typConnection))
        ' The preference row is also marked hidden.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [ClientPreferences] SET [Hide] = 1 WHERE [FieldName] = 'HIDE_ZERO_LINES'"))
        Dim chkHideZeroLines As New AdvancedTextBox.StdCheckBox

        ' For a listing that is not a stock order (False), the box starts ticked.
        clsWarehouse.chkHideZeroLinesInitialise(Nothing, chkHideZeroLines, WMS_CommonFunction.e_SystemType.WMS, False, typConnection)

        Assert.True(chkHideZeroLines.Checked)
        ' A ticked box with a filter present yields the NOT clause over SOH, committed and
        ' on-order quantities, prefixed by AND.
        Assert.Equal(" AND  NOT (SOHQty = 0 AND CommittedQty = 0 AND OnOrderQty = 0)  ", clsWarehouse.chkHideZeroLinesGenerateWhere(chkHideZeroLines, "WarehouseID = 2", typConnection))
        ' A stock order's listing shows the box unticked.
        Dim chkOrderLines As New AdvancedTextBox.StdCheckBox
        ' With True for a stock order's listing, the box stays unticked and no clause is produced.
        clsWarehouse.chkHideZeroLinesInitialise(Nothing, chkOrderLines, WMS_CommonFunction.e_SystemType.WMS, True, typConnection)
        Assert.Equal("", clsWarehouse.chkHideZeroLinesGenerateWhere(chkOrderLines, "", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheWarehouseColumnsOfAProductListTheActiveWarehouses()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' MAIN is active and single-bin, while OLD is inactive.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description], [Active], [SingleBinProduct]) VALUES ('MAIN', 'Main', 1, 1), ('OLD', 'Closed', 0, 0)"))

        Dim dtbColumns As DataTable = clsProductWarehouse.GetWarehousesColumns(typConnection).Tables(0)

        Dim drwMain As DataRow = dtbColumns.Rows.Cast(Of DataRow).Single(Function(r) r("WarehouseCode").ToString = "MAIN")
        ' MAIN's row carries its description, SingleBinProduct 1 and a Select column starting at
        ' 0.
        Assert.Equal("Main 1 0", drwMain("WarehouseDesc") & " " & drwMain("SingleBinProduct") & " " & drwMain("Select"))
        ' The inactive warehouse gets no row.
        Assert.DoesNotContain(dtbColumns.Rows.Cast(Of DataRow), Function(r) r("WarehouseCode").ToString = "OLD")
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockOnlyBoxReadsCustomersOrOwnStockByWhetherACustomerIsChosen()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim chkOwnStockOnly As New System.Windows.Forms.CheckBox

        ' A non-zero customer ID (9) gives the customer wording, and 0 gives the own-stock
        ' wording.
        clsProduct.SetOwnStockOnlyText(9, chkOwnStockOnly, typConnection)
        Assert.Equal("Customer's Stock Only", chkOwnStockOnly.Text)
        clsProduct.SetOwnStockOnlyText(0, chkOwnStockOnly, typConnection)
        Assert.Equal("Own stock only", chkOwnStockOnly.Text)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductStylesSalesUnitIsTheOneItsProductsAreSoldIn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both products of style 4 are sold in unit 12.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [ProductStyleID], [Sales_UOMID]) VALUES ('TEE-S', 'Tee small', 4, 12), ('TEE-M', 'Tee medium', 4, 12)"))

        Assert.Equal(12L, clsProductStyle.GetProductStyleSalesUOM(4, typConnection))
        ' A style with no products gives 0.
        Assert.Equal(0L, clsProductStyle.GetProductStyleSalesUOM(5, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
