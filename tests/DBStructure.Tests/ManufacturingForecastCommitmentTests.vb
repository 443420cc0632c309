' Checks that a colour substitution on a job in Forecast status moves the job's forecast stock
' commitment from the old tube product to the new one. A released job comes from the MfgJobTests
' helpers and its status is switched to Forecast before it is inserted. A second tube is seeded,
' and both tubes get the same colour object and material but different colours. The substitution
' then runs, and warehouse 3's stock rows for both tubes are read back.
Imports DBConnector

''' <summary>Manufacturing: a forecast job's commitment moved by a colour change, on the stand-in database.</summary>
Public Class ManufacturingForecastCommitmentTests

    <Fact>
    Public Sub ColourChangeOfAForecastJobMovesItsForecastCommitment()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFrame, lTube As Long
        Dim typJob As cls_MFG_Job = MfgJobTests.NewReleasedJob(typConnection, lFrame, lTube)
        typJob.StatusID = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Forecast, ManageParameters.ReturnTypes.NumField1)
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))
        Dim lBlueTube As Long = MfgJobTests.SeedProduct(typConnection, "TUBE-BLUE")
        ' Both tubes share colour object 11 and material 5. The old tube gets colour 21 and the
        ' blue one 22, which are the from and to colours the substitution call names next.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [ProductColourObjectID] = 11, [ProductMaterialID] = 5, [ProductColourID] = CASE WHEN [ID] = @Tube THEN 21 ELSE 22 END, [Active] = 1 WHERE [ID] IN (@Tube, @Blue)",
                                                       New Hashtable From {{"@Tube", lTube}, {"@Blue", lBlueTube}}))

        Assert.True(clsMFGJobProductColour.JobProductColour_ProcessSubstitutions(New cls_MFG_JobProductColour With {.JobID = typJob.ID, .ProductColourObjectID = 11, .ProductMaterialID = 5, .ProductColourID = 21, ._ChangeToProductColourID = 22}, typConnection, False))

        ' The forecast job's 40 tubes were committed as forecast; the commitment moves there, and the firm columns stay 0.
        Dim dtsStock As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [ProductID], [FcstMFGCommittedQty], [MFGCommittedQty] FROM [WMS_ProdWH] WHERE [WarehouseID] = 3 AND [ProductID] IN (" & lTube & ", " & lBlueTube & ") ORDER BY [ProductID]")
        ' Rows are sorted by ProductID, and the blue tube is seeded second, so its ID is expected
        ' to be the larger. The first pair is therefore the old tube, emptied to 0, and the second
        ' the blue tube with the 40. In each pair the forecast column comes first, then the firm
        ' one.
        Assert.Equal("0 0;40 0", String.Join(";", dtsStock.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDec(r(1)).ToString("0") & " " & CDec(r(2)).ToString("0"))))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
