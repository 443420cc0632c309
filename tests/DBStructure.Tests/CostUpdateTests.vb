' Tests manufacturing cost updates and how product cost rows are written. NewCostUpdate builds a
' one-line update that InsertMFG_CostUpdate saves. With False it is saved as a numbered proposal
' that can be cancelled, and with True as a numbered update that writes a ProductCost row.
' UpdateProductCosts derives costs for the listed products from a bill of materials with routing,
' from a formula, or from averaged batch cards. The method it uses follows the DEFAULT_METHOD row
' in ClientPreferences, which SeedTheoreticalDefault or a test inserts beforehand.
' SeedCostedProduct gives each component a cost from 2026 on, and CostOn reads back the newest
' cost row.
Imports DBConnector

''' <summary>Manufacturing cost updates: a proposed update and a committed one that sets the products' costs, on the stand-in database.</summary>
Public Class CostUpdateTests

    ''' <summary>A cost update dated 1 March 2027 with one line recommending costs of 3.30 for the product.</summary>
    Friend Shared Function NewCostUpdate(typConnection As clsConnectionVars, ByRef lProductID As Long) As cls_MFG_CostUpdate
        ' The product's ID is read from Identity right after its insert and handed back through
        ' the ByRef argument, so the caller can check the ProductCost rows for that product.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('TABLE', 'Table')"))
        lProductID = typConnection.dbcConnector.Identity
        Dim typUpdate As New cls_MFG_CostUpdate With {.CostDate = #3/1/2027#, .ProductID = lProductID, .DefaultMethod = eMFGCostUpdateGroup.Theoretical}
        ' The four recommended parts add up to the total: 2.5 + 0.4 + 0.3 + 0.1 = 3.3. The
        ' committed test expects CostPrice to be that 3.3 and MaterialCost to be 2.5.
        typUpdate.MFGCostUpdateLines = {New cls_MFG_CostUpdateLine With {.ProductID = lProductID, .UpdateFlag = 1, .RecommMaterialCost = 2.5, .RecommLabourCost = 0.4,
                                                                         .RecommOverheadCost = 0.3, .RecommExternalCost = 0.1, .RecommTotalCost = 3.3}}
        Return typUpdate
    End Function

    <Fact>
    Public Sub ProposedCostUpdateIsNumberedAndCanBeCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim typProposal As cls_MFG_CostUpdate = NewCostUpdate(typConnection, lProductID)

        ' False saves the update as a proposal only; the committed test passes True instead.
        Assert.True(clsMFG_CostUpdate.InsertMFG_CostUpdate(typProposal, False, typConnection))

        ' A proposal gets an F folio number and keeps UpdateNo empty. Expecting F0001 assumes no
        ' earlier cost update exists on this connection.
        Assert.Equal("F0001", typProposal.FolioNo)
        Assert.Equal("", typProposal.UpdateNo)
        Assert.Equal(#3/1/2027#, clsMFG_CostUpdate.GetMFG_CostUpdate(typProposal.ID, typConnection).CostDate)
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [MFG_CostUpdateLine] WHERE [CostUpdateID] = " & typProposal.ID).Tables(0).Rows(0)(0)))
        ' A proposal changes no product cost, and cancelling it removes it with its lines.
        Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [ProductCost]").Tables(0).Rows(0)(0)))
        ' Cancelling must delete the header and its lines together. Reading the header back
        ' afterwards gives an object with ID 0 rather than failing.
        Assert.True(clsMFG_CostUpdate.CancelMFG_CostUpdate(typProposal.ID, typConnection))
        Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [MFG_CostUpdateLine]").Tables(0).Rows(0)(0)))
        Assert.Equal(0, clsMFG_CostUpdate.GetMFG_CostUpdate(typProposal.ID, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CommittedCostUpdateSetsTheProductCost()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim typUpdate As cls_MFG_CostUpdate = NewCostUpdate(typConnection, lProductID)

        ' True commits the update: it gets a U number and writes the product's cost row.
        Assert.True(clsMFG_CostUpdate.InsertMFG_CostUpdate(typUpdate, True, typConnection))

        Assert.Equal("U0001", typUpdate.UpdateNo)
        ' The cost row takes the cost date as its EffectiveDate, CostPrice from RecommTotalCost
        ' and MaterialCost from RecommMaterialCost.
        Dim rowCost As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [CostPrice], [MaterialCost], [EffectiveDate] FROM [ProductCost] WHERE [ProductID] = " & lProductID).Tables(0).Rows(0)
        Assert.Equal(3.3D, CDec(rowCost("CostPrice")))
        Assert.Equal(2.5D, CDec(rowCost("MaterialCost")))
        Assert.Equal(#3/1/2027#, CDate(rowCost("EffectiveDate")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Inserts a product row with the given code and a cost from 2026 on; returns its ID.</summary>
    Private Shared Function SeedCostedProduct(typConnection As clsConnectionVars, sCode As String, decCost As Decimal) As Long
        ' The code is used for both Code and LongDescription, and the product's ID is read from
        ' Identity immediately after the insert.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sCode}}))
        Dim lProductID As Long = typConnection.dbcConnector.Identity
        ' The seeded cost is effective from 2026, before the update's cost date. This makes it the
        ' existing cost the calculation reads for a component, and it is the older row for a
        ' product that CostOn must skip.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice], [MaterialCost]) VALUES (@ProductID, '2026-01-01T00:00:00', @Cost, @Cost)",
                                                       New Hashtable From {{"@ProductID", lProductID}, {"@Cost", decCost}}))
        Return lProductID
    End Function

    ''' <summary>The cost update's default method, as a client sets it up: the theoretical costs.</summary>
    Private Shared Sub SeedTheoreticalDefault(typConnection As clsConnectionVars)
        ' GetClass finds the preference group by its code MFG_COST_UPDATE. GetID finds the method
        ' parameter whose NumField1 equals the Theoretical enum value.
        Dim colParameters As New Hashtable From {{"@GroupID", clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "MFG_COST_UPDATE").ID},
                                                 {"@MethodID", clsParamVar.GetID(typConnection, "MFG_COST_UPDATE_GROUPS", eMFGCostUpdateGroup.Theoretical, ManageParameters.ReturnTypes.NumField1)}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DEFAULT_METHOD', @MethodID)", colParameters))
    End Sub

    ''' <summary>The cost row the update wrote for the product, from 1 March 2027 on.</summary>
    Private Shared Function CostOn(typConnection As clsConnectionVars, lProductID As Long) As DataRow
        ' TOP 1 ordered by ID descending picks the row the update wrote, not the row
        ' SeedCostedProduct seeded. The EffectiveDate assertion confirms that the new row was
        ' picked.
        Dim rowCost As DataRow = typConnection.dbcConnector.GetDataSet("SELECT TOP 1 [CostPrice], [MaterialCost], [LabourCost], [OverheadCost], [PackagingCost], [EffectiveDate] FROM [ProductCost] WHERE [ProductID] = @ProductID ORDER BY [ID] DESC",
                                                                      New Hashtable From {{"@ProductID", lProductID}}).Tables(0).Rows(0)
        Assert.Equal(#3/1/2027#, CDate(rowCost("EffectiveDate")))
        Return rowCost
    End Function

    <Fact>
    Public Sub ProductMadeByABillOfMaterialsIsCostedFromItsComponentsAndRouting()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        SeedTheoreticalDefault(typConnection)
        Dim lTable As Long = SeedCostedProduct(typConnection, "TABLE", 0)
        Dim lLeg As Long = SeedCostedProduct(typConnection, "LEG", 2)
        Dim lTop As Long = SeedCostedProduct(typConnection, "TOP", 10)
        Dim typBOM As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        ' Process 1 is the top-level table; processes 2 and 3 hang under it through ParentID 1.
        ' Per table, that is 4 legs at 2 and 1 top at 10.
        typBOM.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lTable, .Quantity = 1, ._IsNew = True},
                            New cls_MFG_BOMProcess With {.ID = 2, .ParentID = 1, .SortingPosition = 2, .ProductID = lLeg, .Quantity = 4, ._IsNew = True},
                            New cls_MFG_BOMProcess With {.ID = 3, .ParentID = 1, .SortingPosition = 3, .ProductID = lTop, .Quantity = 1, ._IsNew = True}}
        Assert.True(clsBOM.InsertMFG_BOM(typBOM, typConnection))
        ' DirectHour 40 and OverheadHour 10 are the hourly rates the routing hours are priced at.
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "ASSY", .Description = "Assembly", .NoShifts = 1, .HoursDay = 8, .DirectHour = 40, .OverheadHour = 10}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        ' Half an hour to set up a batch of two, then half an hour a table.
        Dim typRouting As New cls_MFG_RoutingDetail With {.BOMID = typBOM.ID, .BatchSize = 2}
        typRouting.OperationLines = {New cls_MFG_RoutingOperation With {.OperationNo = 10, .OperationDesc = "Assemble", .WorkCentreID = typCentre.ID, .SetupHours = 0.5, .FabricationHours = 0.5}}
        ' The routing ties the work centre to the bill of materials through BOMID. BatchSize 2
        ' spreads the setup hours over two tables.
        Assert.True(clsRoutingDetail.InsertMFG_RoutingDetail(typRouting, typConnection))

        Assert.True(clsMFG_CostUpdate.UpdateProductCosts(New List(Of Long) From {lTable}, #3/1/2027#, False, typConnection))

        ' Material 4 x 2 + 10; labour (0.25 + 0.5) hours at 40; overhead at 10.
        Dim rowCost As DataRow = CostOn(typConnection, lTable)
        ' 0.5 setup hours / 2 + 0.5 hours = 0.75 hours. Labour is 0.75 x 40 = 30 and overhead is
        ' 0.75 x 10 = 7.5. CostPrice is 18 + 30 + 7.5 = 55.5.
        Assert.Equal(18D, CDec(rowCost("MaterialCost")))
        Assert.Equal(30D, CDec(rowCost("LabourCost")))
        Assert.Equal(7.5D, CDec(rowCost("OverheadCost")))
        Assert.Equal(55.5D, CDec(rowCost("CostPrice")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProductMadeByAFormulaIsCostedFromItsLinesPerBaseQuantity()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' No default method is set up: the theoretical costs are used.
        Dim lPaint As Long = SeedCostedProduct(typConnection, "PAINT", 0)
        Dim lResin As Long = SeedCostedProduct(typConnection, "RESIN", 2)
        Dim lPigment As Long = SeedCostedProduct(typConnection, "PIGMENT", 10)
        Dim lTin As Long = SeedCostedProduct(typConnection, "TIN", 0.5D)
        ' BaseQty 100 is the batch size that the line quantities are divided by.
        Dim typFormula As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100}
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lResin, .Quantity = 60})
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 2, .TopLevel = 1, .SortingPosition = 2, .ProductID = lPigment, .Quantity = 40})
        ' The tin line is flagged as packaging, so its cost goes to PackagingCost instead of
        ' MaterialCost.
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 3, .TopLevel = 1, .SortingPosition = 3, .ProductID = lTin, .Quantity = 100, .IsPackaging = YesNoType.Yes})
        ' IsDefault marks PAINT as the product this formula makes, which is how the cost update
        ' finds the formula for lPaint.
        typFormula.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lPaint, .IsDefault = 1})
        Assert.True(clsFormula.InsertFML_Formula(typFormula, False, typConnection))

        Assert.True(clsMFG_CostUpdate.UpdateProductCosts(New List(Of Long) From {lPaint}, #3/1/2027#, True, typConnection))

        ' A base batch of 100: (60 x 2 + 40 x 10) / 100 of material and 100 tins of 0.5 / 100 of packaging.
        Dim rowCost As DataRow = CostOn(typConnection, lPaint)
        ' Material is (120 + 400) / 100 = 5.2 and packaging is 100 x 0.5 / 100 = 0.5, so CostPrice
        ' is 5.2 + 0.5 = 5.7.
        Assert.Equal(5.2D, CDec(rowCost("MaterialCost")))
        Assert.Equal(0.5D, CDec(rowCost("PackagingCost")))
        Assert.Equal(5.7D, CDec(rowCost("CostPrice")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AverageCostOfAFormulaProductTakesItsBatchesInEveryUnit()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Same preference row as SeedTheoreticalDefault, but pointing at the Average method, so
        ' the batch cards drive the cost instead of the formula.
        Dim colDefault As New Hashtable From {{"@GroupID", clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "MFG_COST_UPDATE").ID},
                                              {"@MethodID", clsParamVar.GetID(typConnection, "MFG_COST_UPDATE_GROUPS", eMFGCostUpdateGroup.Average, ManageParameters.ReturnTypes.NumField1)}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DEFAULT_METHOD', @MethodID)", colDefault))
        Dim lPaint As Long = SeedCostedProduct(typConnection, "PAINT", 0)
        Dim lLitre As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "L", 0)
        Dim lDrum As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "DRUM", 0)
        ' Only DRUM gets a conversion row: 100 litres to a drum. Quantities in drums are scaled by
        ' it, while litre batches are taken as they are.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, 100)", New Hashtable From {{"@ProductID", lPaint}, {"@UOMID", lDrum}}))
        ' Updated batches: 100 litres at 1.10 a litre, and 3 drums of 100 litres at 130 a drum.
        Dim lUpdatedID As Long = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Updated, typConnection, CType(6, ManageParameters.ReturnTypes)))
        ' Each array holds a batch number, a unit, a completed quantity and a cost. Both batches
        ' are completed in February, before the cost date, and carry the Updated status.
        For Each objBatch As Object() In {New Object() {"B1", lLitre, 100, 1.1D}, New Object() {"B2", lDrum, 3, 130D}}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_BatchCard] ([BatchNumber], [ProductID], [UOMID], [QtyCompleted], [TotalMaterialCost], [StatusID], [CompletionDate]) VALUES (@Batch, @ProductID, @UOMID, @Qty, @Cost, @StatusID, '2027-02-01T00:00:00')",
                                                           New Hashtable From {{"@Batch", objBatch(0)}, {"@ProductID", lPaint}, {"@UOMID", objBatch(1)}, {"@Qty", objBatch(2)}, {"@Cost", objBatch(3)}, {"@StatusID", lUpdatedID}}))
        Next

        Assert.True(clsMFG_CostUpdate.UpdateProductCosts(New List(Of Long) From {lPaint}, #3/1/2027#, True, typConnection))

        ' (100 x 1.10 + 3 x 130) over 400 litres.
        Assert.Equal(1.25D, CDec(CostOn(typConnection, lPaint)("MaterialCost")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CostUpdateWithFractionalCostsIsSavedWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim typProposal As cls_MFG_CostUpdate = NewCostUpdate(typConnection, lProductID)
        ' de-DE uses a comma as the decimal separator. Saving under it checks that the fractional
        ' costs reach the table with their values intact.
        Dim cltSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(clsMFG_CostUpdate.InsertMFG_CostUpdate(typProposal, False, typConnection))
        Finally
            ' The Finally block puts the thread's original culture back even when the insert
            ' throws, so later code on the thread runs under its usual culture.
            Threading.Thread.CurrentThread.CurrentCulture = cltSaved
        End Try

        Dim rowLine As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [RecommMaterialCost], [RecommTotalCost] FROM [MFG_CostUpdateLine] WHERE [CostUpdateID] = " & typProposal.ID).Tables(0).Rows(0)
        ' Reading back 2.5 and 3.3 shows the amounts were stored as numbers and not mangled by the
        ' comma separator.
        Assert.Equal(2.5D, CDec(rowLine("RecommMaterialCost")))
        Assert.Equal(3.3D, CDec(rowLine("RecommTotalCost")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
