' Exercises formulas at work. Products are seeded by raw SQL in kilograms, and a shared paint
' formula is saved through SavePaintFormula. Each test checks one part built on that formula:
' wastage, history, stock required, work centres, copied procedures or costs. The two Friend
' helpers can also be used elsewhere in the test assembly, and both rely on Kilogram, which finds
' or creates the KG unit so repeated calls against one database reuse it. SavePaintFormula clears
' the class caches before saving, since cached rows from an earlier test's database could share
' IDs with this one's.
Imports DBConnector

''' <summary>Formulas at work: their wastage, the stock their products need, their work centres and costs, on the stand-in database.</summary>
Public Class FormulaTests

    ''' <summary>The KG unit of measure, made once a database; returns its ID.</summary>
    Private Shared Function Kilogram(typConnection As clsConnectionVars) As Long
        ' The unit is looked up first, so a second call against the same database reuses the KG
        ' row instead of adding a duplicate code.
        Dim dtUnit As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [Param] WHERE [Param] = 'UNIT_OF_MEASURE' AND [Code] = 'KG'").Tables(0)
        If dtUnit.Rows.Count > 0 Then Return CLng(dtUnit.Rows(0)(0))
        ' AddParam's return is taken as the new unit's ID.
        Return TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "KG", 0)
    End Function

    ''' <summary>Inserts a product with the given code, stocked in kilograms, and returns its ID.</summary>
    Friend Shared Function SeedProduct(typConnection As clsConnectionVars, sCode As String) As Long
        Dim lKG As Long = Kilogram(typConnection)
        ' The code is used as the long description too; values go through the Hashtable parameters
        ' and are not joined into the SQL text.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [SOH_UOMID]) VALUES (@Code, @Code, @KG)", New Hashtable From {{"@Code", sCode}, {"@KG", lKG}}))
        Dim lProductID As Long = typConnection.dbcConnector.Identity
        ' Each product gets a KG to KG conversion of 1 under PrincipalID −1, so kilogram
        ' quantities convert one for one.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProdAltUOM] ([PrincipalID], [ProductID], [UOMID], [ConversionQty]) VALUES (-1, @ProductID, @KG, 1)", New Hashtable From {{"@ProductID", lProductID}, {"@KG", lKG}}))
        Return lProductID
    End Function

    ''' <summary>
    ''' Saves formula PAINT for 100 of product lFinished: one mix of 60 resin (line 2) and 40 solvent (line 3), with
    ''' dWastage per cent wastage on the resin. Returns the saved formula.
    ''' </summary>
    Friend Shared Function SavePaintFormula(typConnection As clsConnectionVars, lFinished As Long, lResin As Long, lSolvent As Long, dWastage As Decimal) As cls_FML_Formula
        ' A formula's procedures, procedure lines and wastage, and its product's units, are cached for the process by ID: another test's of that ID are dropped.
        clsProdAltUOM.ClearProdAltUOMCache(typConnection)
        clsProcedure.ClearProcedureCache(typConnection)
        clsProcedureLine.ClearProcedureLinesCache(typConnection)
        clsFML_Wastage.ClearWastageCache(typConnection)
        Dim lKG As Long = Kilogram(typConnection)
        Dim typFormula As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100, .UOMID = lKG}
        ' Line IDs 1 to 3 are only temporary keys that link child lines and wastage to their lines
        ' before saving. The save replaces them, and the wastage's FormulaLineID has to follow.
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .MixHeading = YesNoType.Yes, .MixName = "Mix"})
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 2, .ParentID = 1, .SortingPosition = 2, .ProductID = lResin, .Quantity = 60, .UOMID = lKG})
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 3, .ParentID = 1, .SortingPosition = 3, .ProductID = lSolvent, .Quantity = 40, .UOMID = lKG})
        typFormula.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lFinished, .IsDefault = 1})
        ' The wastage points at the resin line through its temporary ID 2.
        typFormula.FormulaWastage.Add(New cls_FML_Wastage With {.FormulaLineID = 2, .FinishedProductID = lFinished, .ProductID = lResin, .Wastage = dWastage})
        Assert.True(clsFormula.InsertFML_Formula(typFormula, False, typConnection))
        Return typFormula
    End Function

    <Fact>
    Public Sub WastageIsSavedAgainstTheFormulaLineAsSaved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        Dim lResin As Long = SeedProduct(typConnection, "RESIN")
        Dim lSolvent As Long = SeedProduct(typConnection, "SOLVENT")

        Dim typFormula As cls_FML_Formula = SavePaintFormula(typConnection, lPaint, lResin, lSolvent, 5D)

        ' Wastage is looked up by formula, finished product and ingredient.
        Dim typWastage As cls_FML_Wastage = clsFML_Wastage.GetFML_Wastage(typFormula.ID, lPaint, lResin, typConnection)
        Assert.Equal(5D, typWastage.Wastage)
        ' The wastage points at the resin line's new ID.
        Assert.Equal(typFormula.FormulaLines(1).ID, typWastage.FormulaLineID)
        Dim dtvLines As DataView = clsFML_Wastage.GetFML_WastageLinesForFormula(typFormula.ID, typConnection)
        Assert.Equal(1, dtvLines.Count)
        ' There is no wastage row for solvent, and the get returns an object with ID 0 for it
        ' rather than Nothing.
        Assert.Equal(0L, clsFML_Wastage.GetFML_Wastage(typFormula.ID, lPaint, lSolvent, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FormulaKeepsTheHistoryOfItsEntryAndUpdates()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typFormula As cls_FML_Formula = SavePaintFormula(typConnection, SeedProduct(typConnection, "PAINT"), SeedProduct(typConnection, "RESIN"), SeedProduct(typConnection, "SOLVENT"), 0D)
        typFormula.Description = "Paint, gloss"

        Assert.True(clsFormula.UpdateFML_Formula(typFormula, False, typConnection))

        ' History rows are filtered by formula and by the action's code as an integer.
        Dim typEntered As cls_FML_FormulaHistory = clsFormulaHistory.GetFML_FormulaHistory(" WHERE [FormulaID] = " & typFormula.ID & " AND [Action] = " & CInt(eFormulaHistoryAction.Create), typConnection)
        Dim typUpdated As cls_FML_FormulaHistory = clsFormulaHistory.GetFML_FormulaHistory(" WHERE [FormulaID] = " & typFormula.ID & " AND [Action] = " & CInt(eFormulaHistoryAction.Update), typConnection)
        Assert.True(typEntered.ID > 0)
        ' The creation row is written before the update's, so its ID is lower.
        Assert.True(typUpdated.ID > typEntered.ID)
        ' The update is recorded against the connection's user.
        Assert.Equal(typConnection.chlHandler.UserID, typUpdated.UserID)
        ' Fetching the update's row by ID returns the same formula as the WHERE lookup.
        Assert.Equal(typUpdated.FormulaID, clsFormulaHistory.GetFML_FormulaHistory(typUpdated.ID, typConnection).FormulaID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StockRequiredForAnOrderAddsWastageAndSetsItAgainstStock()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        Dim lResin As Long = SeedProduct(typConnection, "RESIN")
        Dim lSolvent As Long = SeedProduct(typConnection, "SOLVENT")
        Dim typFormula As cls_FML_Formula = SavePaintFormula(typConnection, lPaint, lResin, lSolvent, 5D)
        ' 100 kg of resin in warehouse 3; no solvent is stocked.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 3, 100)", New Hashtable From {{"@ProductID", lResin}}))
        ' The products asked for, as the stock required screen lists them: 200 kg of paint.
        Dim dtSearch As New DataTable
        For Each sColumn As String In {"ProductID", "ParamUOMID", "FormulaID"}
            dtSearch.Columns.Add(sColumn, GetType(Long))
        Next
        dtSearch.Columns.Add("RequiredQty", GetType(Decimal))
        dtSearch.Columns.Add("ProductCode", GetType(String))
        dtSearch.Columns.Add("ProductDesc", GetType(String))
        dtSearch.Rows.Add(lPaint, Kilogram(typConnection), typFormula.ID, 200D, "PAINT", "PAINT")

        ' The first flag is False here, and resin's shortfall is reported as it stands. The next
        ' test passes True, and there resin's own formula is used for the part stock can't cover.
        Dim dtvNeeded As DataView = New clsFMLStockRequired().GetRequiredStock(3, #1/5/2027#, dtSearch.DefaultView, False, False, typConnection)

        ' 120 of resin and 5% over it, against the 100 in stock; 80 of solvent, none in stock.
        Assert.Equal({"RESIN", "SOLVENT"}, dtvNeeded.Cast(Of DataRowView).Select(Function(r) r("ProductCode").ToString).ToArray)
        ' 200 kg is twice the 100 base. Resin: 2 × 60 = 120, plus 5% wastage = 126. Solvent: 2 ×
        ' 40 = 80, with no wastage.
        Assert.Equal({126D, 80D}, dtvNeeded.Cast(Of DataRowView).Select(Function(r) CDec(r("NeededQty"))).ToArray)
        ' Balance is stock less need: 100 − 126 = −26 for resin and 0 − 80 = −80 for solvent.
        Assert.Equal({-26D, -80D}, dtvNeeded.Cast(Of DataRowView).Select(Function(r) CDec(r("Balance"))).ToArray)
        ' One unit of paint, from the product's own formula.
        Dim dtvOne As DataView = New clsFMLStockRequired().GetProductRequiredStock(3, lPaint, typConnection)
        ' Per kilogram of paint: resin 60 / 100 × 1.05 = 0.63, solvent 40 / 100 = 0.4.
        Assert.Equal({0.63D, 0.4D}, dtvOne.Cast(Of DataRowView).Select(Function(r) CDec(r("NeededQty"))).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StockUsedByOneOrderIsNotCountedAgainForTheNext()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        Dim lResin As Long = SeedProduct(typConnection, "RESIN")
        Dim lOil As Long = SeedProduct(typConnection, "OIL")
        Dim typPaint As cls_FML_Formula = SavePaintFormula(typConnection, lPaint, lResin, SeedProduct(typConnection, "SOLVENT"), 0D)
        ' Resin is made from oil, one for one, and 100 of it is in stock.
        Dim typResin As New cls_FML_Formula With {.Code = "RESIN", .Description = "Resin", .DefaultEntry = 1, .BaseQty = 100, .UOMID = Kilogram(typConnection)}
        typResin.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .MixHeading = YesNoType.Yes, .MixName = "Mix"})
        typResin.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 2, .ParentID = 1, .SortingPosition = 2, .ProductID = lOil, .Quantity = 100, .UOMID = Kilogram(typConnection)})
        typResin.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lResin, .IsDefault = 1})
        Assert.True(clsFormula.InsertFML_Formula(typResin, False, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 3, 100)", New Hashtable From {{"@ProductID", lResin}}))
        ' Two orders of 100 kg of paint, each needing 60 of resin.
        Dim dtSearch As New DataTable
        For Each sColumn As String In {"ProductID", "ParamUOMID", "FormulaID"}
            dtSearch.Columns.Add(sColumn, GetType(Long))
        Next
        dtSearch.Columns.Add("RequiredQty", GetType(Decimal))
        dtSearch.Columns.Add("ProductCode", GetType(String))
        dtSearch.Columns.Add("ProductDesc", GetType(String))
        dtSearch.Rows.Add(lPaint, Kilogram(typConnection), typPaint.ID, 100D, "PAINT", "PAINT")
        dtSearch.Rows.Add(lPaint, Kilogram(typConnection), typPaint.ID, 100D, "PAINT", "PAINT")

        ' With the first flag True, resin not covered by stock is worked down into its own
        ' formula's oil.
        Dim dtvNeeded As DataView = New clsFMLStockRequired().GetRequiredStock(3, #1/5/2027#, dtSearch.DefaultView, True, False, typConnection)

        ' The first order takes 60 of the 100 in stock, so the second finds 40 and makes the other 20 from oil.
        Assert.Equal({"OIL", "RESIN", "SOLVENT"}, dtvNeeded.Cast(Of DataRowView).Select(Function(r) r("ProductCode").ToString).ToArray)
        ' Resin need is 60 + 60 = 120. Stock covers 60, then the remaining 40, leaving 20 to make
        ' from oil one for one. Solvent is 2 × 40 = 80. Rows are listed in code order.
        Assert.Equal({20D, 120D, 80D}, dtvNeeded.Cast(Of DataRowView).Select(Function(r) CDec(r("NeededQty"))).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FormulaWorkCentresKeepOneDefaultAndAreCopiedToANewVersion()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        Dim typFormula As cls_FML_Formula = SavePaintFormula(typConnection, lPaint, SeedProduct(typConnection, "RESIN"), SeedProduct(typConnection, "SOLVENT"), 0D)
        Dim typMixer As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixer", .NoShifts = 1, .HoursDay = 8}
        Dim typTank As New cls_MFG_WorkCentre With {.Code = "TANK", .Description = "Big tank", .NoShifts = 1, .HoursDay = 8}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typMixer, typConnection))
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typTank, typConnection))

        ' The tank is made the default after the mixer: the mixer is no longer the default.
        Assert.True(clsFMWorkCentre.InsertFML_FMWorkCentre(New cls_FML_FMWorkCentre With {.FormulaID = typFormula.ID, .WorkCentreID = typMixer.ID, .MaxQuantity = 500, .IsDefault = YesNoType.Yes}, typConnection))
        ' Saving a second default for the same formula clears the default on the first link.
        Assert.True(clsFMWorkCentre.InsertFML_FMWorkCentre(New cls_FML_FMWorkCentre With {.FormulaID = typFormula.ID, .WorkCentreID = typTank.ID, .MaxQuantity = 2000, .IsDefault = YesNoType.Yes}, typConnection))

        ' GetFMWorkCentreID returns the formula's default link, which is loaded with its work
        ' centre (third argument True) so its code can be read.
        Dim typDefault As cls_FML_FMWorkCentre = clsFMWorkCentre.GetFML_FMWorkCentre(clsFMWorkCentre.GetFMWorkCentreID(typFormula.ID, typConnection), typConnection, True)
        Assert.Equal("TANK", typDefault._WorkCentre.Code)
        Assert.Equal(2000.0, typDefault.MaxQuantity)
        ' The mixer link still exists, only no longer as the default.
        Assert.Equal(YesNoType.No, clsFMWorkCentre.GetFML_FMWorkCentre(typFormula.ID, typMixer.ID, typConnection).IsDefault)
        Assert.True(clsFMWorkCentre.IsExistFMWorkCentre(typMixer.ID, typFormula.ID, typConnection))
        ' Only the default TANK is listed here, though both centres are linked.
        Assert.Equal({"TANK"}, clsFMWorkCentre.GetFMWorkCentreLevels(typFormula.ID, typConnection).Select(Function(w) w._WorkCentre.Code).ToArray)
        ' A new version of the formula takes both work centres.
        Assert.True(clsFMWorkCentre.CopyFMWorkCentres(typFormula.ID, typFormula.ID + 100, typConnection))
        Assert.Equal(2, clsFMWorkCentre.GetAllFMWorkCentres(typFormula.ID + 100, typConnection).Count)
        ' The lookup by the work centre's code, for this formula.
        Dim lFoundID As Long, sDescription As String = ""
        ' The lookup finds the work centre by code within the formula, passed as text, and returns
        ' its description through sDescription.
        Assert.True(New clsFMWorkCentre().GetDetails(lFoundID, "MIX1", sDescription, CStr(typFormula.ID), "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))
        Assert.Equal("Mixer", sDescription)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub NewFormulaVersionCopiesItsActiveProceduresWithTheirLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT"), lResin As Long = SeedProduct(typConnection, "RESIN")
        Dim typFormula As cls_FML_Formula = SavePaintFormula(typConnection, lPaint, lResin, SeedProduct(typConnection, "SOLVENT"), 0D)
        ' The line type ID for a product line comes from the parameter table.
        Dim lProductType As Long = CLng(clsProcedureLineTypeVar.GetValue(eProcedureLineType.Product, typConnection, ManageParameters.ReturnTypes.ID))
        Dim typProcedure As New cls_FML_Procedure With {.FormulaID = typFormula.ID, .Hours = 2, .Notes = "Mix in the big tank"}
        typProcedure.ProcedureLines = {New cls_FML_ProcedureLine With {.LineNumber = 1, .LineTypeID = lProductType, .ProductID = lResin, .Quantity = 60}}
        typProcedure.ProcedureFinProducts.Add(New cls_FML_ProcedureFinProduct With {.ProductID = lPaint, .UnitsPerHour = 100, .NumberOfPersons = 2})
        Assert.True(clsProcedure.InsertFML_Procedure(typProcedure, typConnection))
        ' _OriginalID and _CopyProcedure set on the new version make the insert copy the original
        ' formula's procedures onto it.
        Dim typVersion As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100, .UOMID = typFormula.UOMID,
                                                    ._OriginalID = typFormula.ID, ._CopyProcedure = True, ._ExistProcedureID = -1}

        Assert.True(clsFormula.InsertFML_Formula(typVersion, False, typConnection))

        Dim typCopy As cls_FML_Procedure = clsProcedure.GetFML_Procedure(" WHERE [FormulaID] = " & typVersion.ID, typConnection)
        ' The copy is a new procedure row under the new version, not the original one moved.
        Assert.True(typCopy.ID > typProcedure.ID)
        Assert.Equal("Mix in the big tank", typCopy.Notes)
        ' The source procedure sets no DefaultEntry, yet the copy is saved as the default entry.
        Assert.Equal(YesNoType.Yes, typCopy.DefaultEntry)
        ' _ReferenceCode gives each copied line's product code.
        Assert.Equal({"RESIN"}, clsProcedureLine.GetProcedureLinesStruct(typCopy.ID, typConnection).Select(Function(l) l._ReferenceCode).ToArray)
        ' The copied finished-product row keeps its 100 units per hour.
        Assert.Equal(100.0, clsProcedureFinProduct.GetFML_ProcedureFinProduct(" WHERE [ProcedureID] = " & typCopy.ID, typConnection).UnitsPerHour)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FormulaCostsAreSavedWithTheFormulaAndListedWithTheirCodes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLabour As Long = TestDatabase.AddParam(typConnection, "PRODUCT_COST", "LABOUR", 0)
        ' Freight is marked with FlagField1 = 1, which the cost list returns as IsFreight.
        Dim lFreight As Long = TestDatabase.AddParam(typConnection, "PRODUCT_COST", "FREIGHT", 0, iFlagField1:=1)
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        Dim typFormula As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100}
        typFormula.FormulaCosts.Add(New cls_FML_FormulaCost With {.CostID = lLabour, .CostValue = 12.5, .ParentProductID = lPaint})
        typFormula.FormulaCosts.Add(New cls_FML_FormulaCost With {.CostID = lFreight, .CostValue = 3, .ParentProductID = lPaint})

        Assert.True(clsFormula.InsertFML_Formula(typFormula, False, typConnection))

        Dim dtvCosts As DataView = clsFormulaCost.GetFormulaCosts(typFormula.ID, typConnection)
        ' Sorted by code so the check doesn't depend on the order the rows come back in.
        dtvCosts.Sort = "CostCode"
        Assert.Equal({"FREIGHT", "LABOUR"}, dtvCosts.Cast(Of DataRowView).Select(Function(r) r("CostCode").ToString).ToArray)
        Assert.Equal(1, CInt(dtvCosts(0)("IsFreight")))
        ' Looked up by cost ID; FormulaID was filled in when the formula was saved.
        Dim typLabour As cls_FML_FormulaCost = clsFormulaCost.GetFML_FormulaCost(" WHERE [CostID] = " & lLabour, typConnection)
        Assert.Equal(typFormula.ID, typLabour.FormulaID)
        Assert.Equal(12.5, CDbl(typLabour.CostValue))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
