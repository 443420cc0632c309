''' <summary>Barcode jobs on the stand-in database: generated numbers, print definitions, read layouts and unmatched scans.</summary>
Public Class BarcodeTests

    <Fact>
    Public Sub GeneratedBarcodeNumbersFollowOnAndAreKept()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        ' On a fresh connection the first call gives BC0001 and the second BC0002, so each call
        ' takes the next number in the sequence instead of repeating one.
        Assert.Equal("BC0001", clsBarCodeNumber.GenerateBarcodeNumber(typConnection))
        Assert.Equal("BC0002", clsBarCodeNumber.GenerateBarcodeNumber(typConnection))

        ' Both numbers must also be stored as BarcodeNumber rows with WhenGenerated filled in, not
        ' only returned.
        Assert.Equal(2, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [BarcodeNumber] WHERE [WhenGenerated] IS NOT NULL").Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABarcodeDefinitionIsSavedFoundByCodeAndItsCodeIsTaken()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typInfo As New cls_BarCodeInfo With {.Code = clsBarCodeInfoName.BinLabel, .Name = "Bin label", .Width = 60, .Height = 20, .Font = "Arial", .FontSize = 8}

        Assert.True(clsBarCodeInfo.InsertBarCodeInfo(typInfo, typConnection))
        ' The row is found by the text BIN_LABEL, so the BinLabel name is saved as that code. The
        ' where clause is passed with its leading space.
        Dim typRead As cls_BarCodeInfo = clsBarCodeInfo.GetBarCodeInfo(" WHERE [Code] = 'BIN_LABEL'", typConnection)

        Assert.Equal("Bin label", typRead.Name)
        Assert.Equal(60D, typRead.Width)
        ' With 0 as the ID to leave out, the code counts as taken. Leaving out the saved row's own
        ' ID finds no other row, so a record is not a duplicate of itself.
        Assert.True(clsBarCodeInfo.IsExist_BarCodeInfo(clsBarCodeInfoName.BinLabel, 0, typConnection))
        Assert.False(clsBarCodeInfo.IsExist_BarCodeInfo(clsBarCodeInfoName.BinLabel, typRead.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AScannedBarcodeIsReadThroughTheOneLayoutItFits()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typProduct As New cls_Product With {.Code = "WIDG", .LongDescription = "Widget"}
        Assert.True(clsProduct.InsertProduct(typProduct, typConnection))
        ' A nine-character scan must start with 93. Characters 3 to 6 are the product and 7 to 9
        ' the batch, so 93WIDG123 reads as product WIDG and batch 123.
        Dim typLayout As New cls_BarCodeRead With {.Code = "SUPPLIER93", .Description = "Supplier 93 cartons", .MinLength = 9, .MaxLength = 9,
            .MapConstants = "93       ", .MapFields = "  PPPPBBB", .CharForProduct = "P", .CharForBatchLot = "B"}
        Assert.True(clsBarCodeRead.InsertBarCodeRead(typLayout, typConnection))

        Dim typRead As cls_BarCodeRead = clsBarCodeRead.BarCodeRead_Identify("93WIDG123", typConnection)

        Assert.Equal("SUPPLIER93", typRead.Code)
        Assert.Equal("WIDG", typRead._ProductCode)
        ' The product code read from the scan is matched to the product inserted above, which
        ' gives its ID.
        Assert.Equal(typProduct.ID, typRead._ProductID)
        Assert.Equal("123", typRead._Batch)
        ' A scan whose leading constants differ fits no layout. The result is then a layout with a
        ' blank Code rather than Nothing.
        Assert.Equal("", clsBarCodeRead.BarCodeRead_Identify("94WIDG123", typConnection).Code)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnUnmatchedBarcodeIsKeptWithItsScanTime()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dteScan As Date = New Date(2024, 5, 1, 9, 30, 0)

        Assert.True(clsUnmatchedBarcodes.SaveUnmatchedBarcodes(New cls_UnmatchedBarcodes With {.Barcode = "0099887766", .BarcodeScanLogID = 4, .ScanWhen = dteScan}, typConnection))
        Dim typRead As cls_UnmatchedBarcodes = clsUnmatchedBarcodes.GetUnmatchedBarcodes(" WHERE [Barcode] = '0099887766'", typConnection)

        Assert.Equal(4L, typRead.BarcodeScanLogID)
        ' The scan time must come back exactly as saved, to the second.
        Assert.Equal(dteScan, typRead.ScanWhen)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
