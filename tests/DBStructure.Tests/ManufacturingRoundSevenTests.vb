Imports DBConnector

''' <summary>Manufacturing jobs of round 7 on the stand-in database.</summary>
Public Class ManufacturingRoundSevenTests

    <Fact>
    Public Sub SubBatchBelowItsWorkCentresMinimumIsFoundWhenItsParentIsAboveIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lBase As Long = FormulaTests.SeedProduct(typConnection, "BASE"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        Dim lKG As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [SOH_UOMID] FROM [Product] WHERE [ID] = " & lPaint).Tables(0).Rows(0)(0))
        Dim typBase As New cls_FML_Formula With {.Code = "BASE", .Description = "Base", .DefaultEntry = 1, .BaseQty = 100, .UOMID = lKG}
        typBase.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .SortingPosition = 1, .ProductID = lResin, .Quantity = 100, .UOMID = lKG})
        typBase.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lBase, .IsDefault = 1})
        Assert.True(clsFormula.InsertFML_Formula(typBase, False, typConnection))
        Assert.True(clsProcedure.InsertFML_Procedure(New cls_FML_Procedure With {.FormulaID = typBase.ID, .Hours = 1}, typConnection))
        ' 200 of paint takes 100 of base, made on MIX2 at no less than 150 a batch; the paint itself is above 150.
        Dim typPaint As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100, .UOMID = lKG}
        typPaint.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .SortingPosition = 1, .ProductID = lBase, .Quantity = 50, .UOMID = lKG, .OtherFormulaID = typBase.ID})
        typPaint.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lPaint, .IsDefault = 1})
        Assert.True(clsFormula.InsertFML_Formula(typPaint, False, typConnection))
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX2", .Description = "Base mixing", .NoShifts = 1, .HoursDay = 8}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        Assert.True(clsFMWorkCentre.InsertFML_FMWorkCentre(New cls_FML_FMWorkCentre With {.FormulaID = typBase.ID, .WorkCentreID = typCentre.ID, .IsDefault = YesNoType.Yes, .MinQuantity = 150}, typConnection))
        Dim lstCentres As New List(Of cls_FML_FMWorkCentre) From {clsFMWorkCentre.GetFML_FMWorkCentre(CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [FML_FMWorkCentre]").Tables(0).Rows(0)(0)), typConnection, True)}
        Dim typMaster As New cls_FML_MasterBatch With {.ProductID = lPaint, .Quantity = 200, .UOMID = lKG}
        typMaster.BatchLines = {New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 200, .FormulaQty = 200, .UOMID = lKG, .WarehouseID = 3, .FormulaID = typPaint.ID,
                                                              .Formula = clsFormula.GetFML_Formula(typPaint.ID, typConnection)}}
        Dim lstForced As List(Of clsBatchCard.clsForceBatchQty) = Nothing
        clsProcedure.ClearProcedureCache(typConnection)
        clsFML_Wastage.ClearWastageCache(typConnection)
        Try
            Assert.True(clsMasterBatch.CapacityCheckForNewMaster(typMaster, lstCentres, typConnection, 0D, 1, lstForced))
        Finally
            clsProcedure.ClearProcedureCache(typConnection)
            clsFML_Wastage.ClearWastageCache(typConnection)
        End Try

        ' The base card of 100 is found below MIX2's 150 and forced up to it.
        Assert.NotNull(lstForced)
        Assert.Equal(lBase & " 150", String.Join(";", lstForced.Select(Function(f) f.ProductID & " " & f.NewQTY.ToString("0"))))
        Dim sHistory As String = typConnection.chlHandler.GetMessageHistory()
        Assert.True(sHistory.Contains("clsBatchCard_13: MIX2, 150.000, , 100.000"), sHistory)
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(sHistory, "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d ", Text.RegularExpressions.RegexOptions.Multiline).Count)
    End Sub

    <Fact>
    Public Sub FormulaWhoseSubFormulaHasNoLinesYetKeepsItsOtherLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lBase As Long = FormulaTests.SeedProduct(typConnection, "BASE"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        Dim lKG As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [SOH_UOMID] FROM [Product] WHERE [ID] = " & lPaint).Tables(0).Rows(0)(0))
        ' The base formula is saved before its lines are entered.
        Dim typBase As New cls_FML_Formula With {.Code = "BASE", .Description = "Base", .DefaultEntry = 1, .BaseQty = 100, .UOMID = lKG}
        typBase.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lBase, .IsDefault = 1})
        Assert.True(clsFormula.InsertFML_Formula(typBase, False, typConnection))
        Dim typPaint As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100, .UOMID = lKG}
        typPaint.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .SortingPosition = 1, .ProductID = lBase, .Quantity = 50, .UOMID = lKG, .OtherFormulaID = typBase.ID})
        typPaint.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 2, .SortingPosition = 2, .ProductID = lResin, .Quantity = 50, .UOMID = lKG})
        typPaint.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lPaint, .IsDefault = 1})
        Assert.True(clsFormula.InsertFML_Formula(typPaint, False, typConnection))

        Dim typRead As cls_FML_Formula = clsFormula.GetFML_Formula(typPaint.ID, typConnection)

        Assert.Equal(lBase & " " & lResin, String.Join(" ", typRead.FormulaLines.Select(Function(l) l.ProductID)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
