''' <summary>Warehouse jobs of round 7 on the stand-in database: barcode images and the calls no earlier test reached.</summary>
Public Class WarehouseRoundSevenTests

    ''' <summary>The text a barcode image carries, read back by ZXing.Net (the library the DevExpress stand-in draws with).</summary>
    Private Shared Function ReadBarcode(imgBarcode As Drawing.Image) As String
        Dim typResult = New ZXing.BarcodeReader().Decode(New Drawing.Bitmap(imgBarcode))
        Return If(typResult Is Nothing, Nothing, typResult.Text)
    End Function

    <Fact>
    Public Sub ABarcodeImageIsDrawnFromItsStoredDefinitionAndReadsAsItsText()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typInfo As New cls_BarCodeInfo With {.Code = clsBarCodeInfoName.PurchaseOrderReceipt, .Name = "Receipt", .Symbology = 2, .CharSet = 2,
                                                 .ModuleWidth = 0.3D, .Width = 60, .Height = 20, .ShowText = DBConnector.YesNoType.No, .Font = "Arial", .FontSize = 8}
        Assert.True(clsBarCodeInfo.InsertBarCodeInfo(typInfo, typConnection))

        Assert.Equal("WIDG-42", ReadBarcode(clsBarCodeInfo.GetBarCodeImage(clsBarCodeInfoName.PurchaseOrderReceipt, "WIDG-42", typConnection)))
        Assert.Null(clsBarCodeInfo.GetBarCodeImage(clsBarCodeInfoName.Manifest, "WIDG-42", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABarcodeImageIsDrawnFromTheSettingsGiven()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        Assert.Equal("PAL-0007", ReadBarcode(clsBarCode.GetBarCodeImage("PAL-0007", 60, 300, eBarcodeType.Code_39, False, False, typConnection)))
        Assert.Equal("PAL-0007", ReadBarcode(clsBarCode.GetBarCodeImage("PAL-0007", 60, 300, eBarcodeType.Code_128, True, False, typConnection)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
