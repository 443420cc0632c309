Imports System.Drawing

''' <summary>
''' The production report (clsProductionPrint) on the statements and layout that db/schema.sql ships, on a fresh
''' database: its detail and daily pages show the period and the caller's completions with their values.
''' </summary>
Public Class ProductionReportTests

    <Fact>
    Public Sub AShiftsCompletionPreviewsWithItsQuantityAndMaterialValue()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lLitre As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "L", 0)
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [SOH_UOMID]) VALUES ('PAINT', 'White paint', @UOMID)", New Hashtable From {{"@UOMID", lLitre}}))
        Dim lPaint As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice], [MaterialCost]) VALUES (@ProductID, '2027-01-01T00:00:00', 1.5, 1.5)", New Hashtable From {{"@ProductID", lPaint}}))
        Assert.True(dbc.ExecSQL("INSERT INTO [Shift] ([Code], [Name], [StartTime], [EndTime]) VALUES ('DAY', 'Day shift', '1900-01-01T06:00:00', '1900-01-01T14:00:00')"))
        Dim lShiftID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [FML_BatchCard] ([BatchNumber], [ProductID], [Quantity]) VALUES ('B0001', @ProductID, 200)", New Hashtable From {{"@ProductID", lPaint}}))
        Assert.True(dbc.ExecSQL("INSERT INTO [FML_BatchCardCompletion] ([BatchCardID], [ProductID], [UOMID], [ActualQty], [CompletionDate], [ShiftID]) VALUES (@CardID, @ProductID, @UOMID, 100, '2027-01-06T10:00:00', @ShiftID)",
                                New Hashtable From {{"@CardID", dbc.Identity}, {"@ProductID", lPaint}, {"@UOMID", lLitre}, {"@ShiftID", lShiftID}}))
        Dim sMarkup As String = Nothing

        ' The 6th of January, for all customers: a detail page and a daily page, 297 by 210 mm.
        Dim lstPages As List(Of Bitmap) = PrintLayoutsWarehouseManufacturingTests.PreviewPages(typConnection,
            Sub() Call New clsProductionPrint(#1/6/2027#, #1/6/2027#, "", New AdvancedTextBox.AdvancedTextBox, typConnection).PrintDocument(typConnection), sMarkup, 297, 210)

        ' The card's 100 litres in the day shift, its material at the product's cost of 1.50 a litre.
        Dim sPages() As String = sMarkup.Split(New String() {"<!--PAGE-->"}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, sPages.Length)
        Assert.Contains(">06/01 DAY PAINT White paint<", sPages(0))
        Assert.Contains(">100.00 L<", sPages(0))
        Assert.Contains(">0.00 +150.00 0.00 0.00<", sPages(0))
        Assert.Contains(">06 Jan 2027 DAY<", sPages(1))
        Assert.Contains(">0.00 +150.00 0.00 0.00<", sPages(1))
        Assert.DoesNotMatch("%[A-Za-z]", sMarkup)
        Assert.All(lstPages, Sub(bmpPage) Assert.True(PrintedPage.HasInk(bmpPage, 150, 10, 50, 6, 297)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
