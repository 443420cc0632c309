Imports DBConnector

''' <summary>Manufacturing cost updates: a proposed update and a committed one that sets the products' costs, on the stand-in database.</summary>
Public Class CostUpdateTests

    ''' <summary>A cost update dated 1 March 2027 with one line recommending costs of 3.30 for the product.</summary>
    Private Shared Function NewCostUpdate(typConnection As clsConnectionVars, ByRef lProductID As Long) As cls_MFG_CostUpdate
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('TABLE', 'Table')"))
        lProductID = typConnection.dbcConnector.Identity
        Dim typUpdate As New cls_MFG_CostUpdate With {.CostDate = #3/1/2027#, .ProductID = lProductID, .DefaultMethod = eMFGCostUpdateGroup.Theoretical}
        typUpdate.MFGCostUpdateLines = {New cls_MFG_CostUpdateLine With {.ProductID = lProductID, .UpdateFlag = 1, .RecommMaterialCost = 2.5, .RecommLabourCost = 0.4,
                                                                         .RecommOverheadCost = 0.3, .RecommExternalCost = 0.1, .RecommTotalCost = 3.3}}
        Return typUpdate
    End Function

    <Fact>
    Public Sub ProposedCostUpdateIsNumberedAndCanBeCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        TestDatabase.AddAutoNumber(typConnection, "PRE_MFGCOST_UPDATE", "MFG_CostUpdate", "FolioNo", "F")
        Dim lProductID As Long
        Dim typProposal As cls_MFG_CostUpdate = NewCostUpdate(typConnection, lProductID)

        Assert.True(clsMFG_CostUpdate.InsertMFG_CostUpdate(typProposal, False, typConnection))

        Assert.Equal("F0001", typProposal.FolioNo)
        Assert.Equal("", typProposal.UpdateNo)
        Assert.Equal(#3/1/2027#, clsMFG_CostUpdate.GetMFG_CostUpdate(typProposal.ID, typConnection).CostDate)
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [MFG_CostUpdateLine] WHERE [CostUpdateID] = " & typProposal.ID).Tables(0).Rows(0)(0)))
        ' A proposal changes no product cost, and cancelling it removes it with its lines.
        Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [ProductCost]").Tables(0).Rows(0)(0)))
        Assert.True(clsMFG_CostUpdate.CancelMFG_CostUpdate(typProposal.ID, typConnection))
        Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [MFG_CostUpdateLine]").Tables(0).Rows(0)(0)))
        Assert.Equal(0, clsMFG_CostUpdate.GetMFG_CostUpdate(typProposal.ID, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CommittedCostUpdateSetsTheProductCost()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        TestDatabase.AddAutoNumber(typConnection, "MFG_COST_UPDATE", "MFG_CostUpdate", "UpdateNo", "U")
        Dim lProductID As Long
        Dim typUpdate As cls_MFG_CostUpdate = NewCostUpdate(typConnection, lProductID)

        Assert.True(clsMFG_CostUpdate.InsertMFG_CostUpdate(typUpdate, True, typConnection))

        Assert.Equal("U0001", typUpdate.UpdateNo)
        Dim rowCost As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [CostPrice], [MaterialCost], [EffectiveDate] FROM [ProductCost] WHERE [ProductID] = " & lProductID).Tables(0).Rows(0)
        Assert.Equal(3.3D, CDec(rowCost("CostPrice")))
        Assert.Equal(2.5D, CDec(rowCost("MaterialCost")))
        Assert.Equal(#3/1/2027#, CDate(rowCost("EffectiveDate")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
