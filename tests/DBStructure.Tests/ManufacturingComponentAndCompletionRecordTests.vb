' Checks two things against a database from TestDatabase.Connect: replacing a component on a BOM
' that a job already uses, and saving, finding and updating batch-card completion parts and
' over-completion log entries. Each test opens its own connection, seeds products through
' FormulaTests.SeedProduct and writes through the public Insert or Replace call. It then reads
' back, first with the WHERE-clause overload and then with the ID overload. Each test ends by
' asserting the handler's message history is empty, so a logged message fails the test even when
' every call returned True.
Imports DBConnector

''' <summary>Manufacturing reached from its own public calls: a component replaced on a new BOM version carried up to the BOMs linking it, and a batch card's completion parts and over-completion log, on the stand-in database.</summary>
Public Class ManufacturingComponentAndCompletionRecordTests

    <Fact>
    Public Sub ComponentReplacedOnANewVersionIsCarriedUpToTheBOMsLinkingIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTable As Long = FormulaTests.SeedProduct(typConnection, "TABLE"), lLeg As Long = FormulaTests.SeedProduct(typConnection, "LEG")
        Dim lScrew As Long = FormulaTests.SeedProduct(typConnection, "SCREW"), lBolt As Long = FormulaTests.SeedProduct(typConnection, "BOLT")
        ' The process rows are tied by the ID and ParentID given here. The root has ID 1 and
        ' TopLevel 1, and the screw row has ParentID 1 and no TopLevel, so the later queries find
        ' the component with TopLevel = 0.
        Dim typLegBOM As New cls_MFG_BOM With {.Name = "LEG", .ProductID = lLeg, .DefaultEntry = 1}
        typLegBOM.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lLeg, .Quantity = 1, ._IsNew = True},
                               New cls_MFG_BOMProcess With {.ID = 2, .ParentID = 1, .SortingPosition = 2, .ProductID = lScrew, .Quantity = 2, ._IsNew = True}}
        ' This insert has to come first, because the table BOM below reads typLegBOM.ID after this
        ' call as its OtherBOMID.
        Assert.True(clsBOM.InsertMFG_BOM(typLegBOM, typConnection), typConnection.chlHandler.GetMessageHistory())
        Dim typTableBOM As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        ' The table's leg row points at the leg BOM through OtherBOMID, and the replacement on the
        ' leg BOM must move this link to the new version.
        typTableBOM.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lTable, .Quantity = 1, ._IsNew = True},
                                 New cls_MFG_BOMProcess With {.ID = 2, .ParentID = 1, .SortingPosition = 2, .ProductID = lLeg, .Quantity = 4, .OtherBOMID = typLegBOM.ID, ._IsNew = True}}
        Assert.True(clsBOM.InsertMFG_BOM(typTableBOM, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' A job has built legs on this BOM, so a change needs a new version of it.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [MFG_Job] ([BOMID]) VALUES (@BOMID)", New Hashtable From {{"@BOMID", typLegBOM.ID}}))

        ' Screws give way to bolts on a new leg version, made default, the old one made inactive.
        Dim lNewLegBOMID As Long = New clsBOM().ReplaceBOMProducts(typLegBOM.ID, lScrew, 0, lBolt, 0, True, True, True, 0, typConnection)

        ' ReplaceBOMProducts returns the ID of the BOM that now holds the change. A non-zero ID
        ' that differs from the leg BOM's shows a new version was made, not an edit in place.
        Assert.NotEqual(0L, lNewLegBOMID)
        Assert.NotEqual(typLegBOM.ID, lNewLegBOMID)
        ' The new version's component holds bolts at quantity 2, the screws' quantity, so only the
        ' product was swapped.
        Dim typNewLeg As cls_MFG_BOMProcess = clsBOMProcess.GetMFG_BOMProcess(" WHERE [MFG_BOMProcess].[BOMID] = " & lNewLegBOMID & " AND [MFG_BOMProcess].[TopLevel] = 0", typConnection)
        Assert.Equal(lBolt, typNewLeg.ProductID)
        Assert.Equal(2D, CDec(typNewLeg.Quantity))
        ' The old version still lists screws, so the change was made on a copy and not written
        ' back onto the old rows.
        Assert.Equal(lScrew, clsBOMProcess.GetMFG_BOMProcess(" WHERE [MFG_BOMProcess].[BOMID] = " & typLegBOM.ID & " AND [MFG_BOMProcess].[TopLevel] = 0", typConnection).ProductID)
        Assert.Equal(0, clsBOM.GetBOMHeader(typLegBOM.ID, typConnection).Active)
        ' The table's BOM now links the new leg version.
        Dim typTableLeg As cls_MFG_BOMProcess = clsBOMProcess.GetMFG_BOMProcess(" WHERE [MFG_BOMProcess].[BOMID] = " & typTableBOM.ID & " AND [MFG_BOMProcess].[ProductID] = " & lLeg, typConnection)
        Assert.Equal(lNewLegBOMID, typTableLeg.OtherBOMID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CompletionPartIsSavedFoundAndChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        ' BatchCardID 7 and BatchCompletionID 11 are plain numbers, and this test inserts no card
        ' or completion. The 11 is the key the part is found by next.
        Dim typPart As New cls_FML_BatchCardCompletePart With {.BatchCardID = 7, .BatchCompletionID = 11, .ProductID = lResin, .SerialBatch = "R1", .MixName = "Mix", .Quantity = 30}
        Assert.True(clsBatchCardCompletePart.InsertFML_BatchCardCompletePart(typPart, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typSaved As cls_FML_BatchCardCompletePart = clsBatchCardCompletePart.GetFML_BatchCardCompletePart(" WHERE [BatchCompletionID] = 11", typConnection)
        Assert.Equal("R1", typSaved.SerialBatch)
        ' Both Quantity (30 to 45) and SerialBatch (R1 to R2) change, so the read-back shows the
        ' update writes more than one column.
        typSaved.Quantity = 45
        typSaved.SerialBatch = "R2"
        Assert.True(clsBatchCardCompletePart.UpdateFML_BatchCardCompletePart(typSaved, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_FML_BatchCardCompletePart = clsBatchCardCompletePart.GetFML_BatchCardCompletePart(typSaved.ID, typConnection)
        Assert.Equal("R2", typRead.SerialBatch)
        Assert.Equal(45D, CDec(typRead.Quantity))
        ' ProductID was left as saved, so reading it back unchanged shows the update kept that
        ' column.
        Assert.Equal(lResin, typRead.ProductID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OverCompletionLogEntryIsSavedFoundAndChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        ' The quantities agree: completing 120 against 100 required is 20 over, which is 20
        ' percent, the BatchOverCompPerc given.
        Dim typLog As New cls_FML_BatchCardOverCompLog With {.BatchCardID = 7, .ProductID = lResin, .SerialBatch = "R1", .CompletionQty = 120, .RequiredQty = 100, .AvailableQty = 80, .BatchOverCompPerc = 20}
        Assert.True(clsBatchCardOverCompLog.InsertFML_BatchCardOverCompLog(typLog, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typSaved As cls_FML_BatchCardOverCompLog = clsBatchCardOverCompLog.GetFML_BatchCardOverCompLog(" WHERE [BatchCardID] = 7", typConnection)
        Assert.Equal("R1", typSaved.SerialBatch)
        Assert.Equal(100D, CDec(typSaved.RequiredQty))
        ' Only AvailableQty changes (80 to 90), so CompletionQty still reading 120 shows the
        ' update left the other quantities alone.
        typSaved.AvailableQty = 90
        Assert.True(clsBatchCardOverCompLog.UpdateFML_BatchCardOverCompLog(typSaved, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_FML_BatchCardOverCompLog = clsBatchCardOverCompLog.GetFML_BatchCardOverCompLog(typSaved.ID, typConnection)
        Assert.Equal(90D, CDec(typRead.AvailableQty))
        Assert.Equal(120D, CDec(typRead.CompletionQty))
        Assert.Equal(lResin, typRead.ProductID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
