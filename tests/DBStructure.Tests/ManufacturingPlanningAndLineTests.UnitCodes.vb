' Checks that a batch card saved for a paint formula reads back with its unit of measure code
' filled in, on both the card and the formula it loads. The card uses the formula's own unit and
' an Entered status looked up through clsBatchCardStatusVar. It has one resin line and no
' procedure lines, and the handler's history is the failure text so a failed insert shows why.
Partial Class ManufacturingPlanningAndLineTests

    <Fact>
    Public Sub ReadBatchCardShowsTheCodesOfItsUnits()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        Dim typFormula As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, lPaint, lResin, FormulaTests.SeedProduct(typConnection, "SOLVENT"), 0D)
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 100, .FormulaID = typFormula.ID, .FormulaQty = 100, .UOMID = typFormula.UOMID, .WarehouseID = 3,
                                                   .StatusID = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)), .ScheduledDate = #1/6/2027#, .EnteredDate = #1/5/2027#}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = 60, .MixName = "Mix", ._SOHConvQty = 1}}
        ' An empty array is given for the procedure lines rather than Nothing.
        typCard.BatchProcLines = {}
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_FML_BatchCard = clsBatchCard.GetFML_BatchCard(typCard.ID, typConnection)

        ' The card and its formula are in kilograms: each shows the unit's code.
        Assert.Equal("KG", typRead._UOMCode)
        Assert.Equal("KG", typRead.Formula._UOMCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
