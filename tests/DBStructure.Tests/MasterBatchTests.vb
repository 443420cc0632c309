Imports DBConnector

''' <summary>Master batches: a master batch with its batch cards, read back and cancelled, on the stand-in database.</summary>
Public Class MasterBatchTests

    ''' <summary>Inserts a product row with the given code and returns its ID.</summary>
    Private Shared Function SeedProduct(typConnection As clsConnectionVars, sCode As String) As Long
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sCode}}))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>A master batch of 300 PAINT in two batch cards of 200 and 100, numbered M0001 and B0001.., entered; sets lResin.</summary>
    Private Shared Function NewMasterBatch(typConnection As clsConnectionVars, ByRef lResin As Long) As cls_FML_MasterBatch
        TestDatabase.AddAutoNumber(typConnection, "MASTER_BATCH", "FML_MasterBatch", "BatchNumber", "M")
        TestDatabase.AddAutoNumber(typConnection, "BATCH_CARD", "FML_BatchCard", "BatchNumber", "B")
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        lResin = SeedProduct(typConnection, "RESIN")
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 3, 500)", New Hashtable From {{"@ProductID", lResin}}))
        Dim lEnteredID As Long = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection))
        Dim typMaster As New cls_FML_MasterBatch With {.ProductID = lPaint, .Quantity = 300, .ScheduleStartDate = #2/1/2027#, .ScheduleDueDate = #2/5/2027#, .Notes = "For the spring range",
                                                       .StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Entered, ManageParameters.ReturnTypes.NumField1)}
        Dim arrCards As New List(Of cls_FML_BatchCard)
        For Each decQuantity As Decimal In {200D, 100D}
            Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = decQuantity, .StatusID = lEnteredID, .WarehouseID = 3, .ScheduledDate = #2/1/2027#, .EnteredDate = #1/20/2027#}
            typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = decQuantity / 2, .MixName = "Mix", ._SOHConvQty = 1}}
            typCard.BatchProcLines = {}
            arrCards.Add(typCard)
        Next
        typMaster.BatchLines = arrCards.ToArray
        Return typMaster
    End Function

    <Fact>
    Public Sub MasterBatchIsNumberedWithItsBatchCards()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = NewMasterBatch(typConnection, lResin)

        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))

        Assert.Equal("M0001", typMaster.BatchNumber)
        Dim rowMaster As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [Quantity], [Notes], [ScheduleDueDate], [StatusID] FROM [FML_MasterBatch] WHERE [ID] = " & typMaster.ID).Tables(0).Rows(0)
        Assert.Equal(300.0, CDbl(rowMaster("Quantity")))
        Assert.Equal("For the spring range", rowMaster("Notes").ToString)
        Assert.Equal(#2/5/2027#, CDate(rowMaster("ScheduleDueDate")))
        Assert.Equal(typMaster.StatusID, CLng(rowMaster("StatusID")))
        ' The top-most master batch points at itself (its stored TopMostMasterBatchID stays 0).
        Assert.Equal(typMaster.ID, typMaster.TopMostMasterBatchID)
        Dim dtCards As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [Quantity] FROM [FML_BatchCard] WHERE [MasterBatchID] = " & typMaster.ID & " ORDER BY [Quantity]").Tables(0)
        Assert.Equal({100.0, 200.0}, dtCards.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r(0))).ToArray)
        ' Both cards commit their resin: 100 + 50.
        Assert.Equal(150D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [MFGCommittedQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lResin).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
