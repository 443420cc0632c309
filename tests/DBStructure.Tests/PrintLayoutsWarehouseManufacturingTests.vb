Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Reflection

''' <summary>
''' The warehouse and manufacturing printouts over the layouts db/schema.sql ships, on a fresh
''' database: each page carries the document's own value where the shipped layout puts it.
''' </summary>
Public Class PrintLayoutsWarehouseManufacturingTests

    ''' <summary>
    ''' Runs a print that previews (as AreaPrintTests.PreviewMarkup does: a super user, each
    ''' preview closed) and returns the page images the preview showed, drawn at 100 dots an inch
    ''' on pages of sngPageWidth by sngPageHeight mm; sMarkup is the page markup shown.
    ''' </summary>
    Friend Shared Function PreviewPages(typConnection As clsConnectionVars, actPrint As Action, ByRef sMarkup As String,
                                        Optional sngPageWidth As Single = 210, Optional sngPageHeight As Single = 297) As List(Of Bitmap)
        Dim lstPages As New List(Of Bitmap)
        ' Added before PreviewMarkup's own handler, so the pages are read before it closes the preview.
        Dim hdlIdle As EventHandler = Sub()
                                          For Each dlgPreview In Windows.Forms.Application.OpenForms.OfType(Of Windows.Forms.PrintPreviewDialog)().ToList()
                                              If lstPages.Count = 0 Then lstPages.AddRange(DocumentPages(dlgPreview.Document, sngPageWidth, sngPageHeight))
                                          Next
                                      End Sub
        AddHandler Windows.Forms.Application.Idle, hdlIdle
        Try
            Dim bShown As Boolean
            sMarkup = AreaPrintTests.PreviewMarkup(typConnection, actPrint, bShown)
        Finally
            RemoveHandler Windows.Forms.Application.Idle, hdlIdle
        End Try
        Return lstPages
    End Function

    ''' <summary>The pages a print document draws, each onto a blank page image (no printer needed).</summary>
    Private Shared Function DocumentPages(docPrint As PrintDocument, sngPageWidth As Single, sngPageHeight As Single) As List(Of Bitmap)
        Dim lstPages As New List(Of Bitmap)
        Dim flgMethod As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        GetType(PrintDocument).GetMethod("OnBeginPrint", flgMethod).Invoke(docPrint, {New PrintEventArgs})
        Dim bMore As Boolean = True
        Do While bMore AndAlso lstPages.Count < 50
            Dim bmpPage As New Bitmap(CInt(sngPageWidth / 25.4F * 100), CInt(sngPageHeight / 25.4F * 100))
            bmpPage.SetResolution(100, 100)
            Using g As Graphics = Graphics.FromImage(bmpPage)
                g.Clear(Color.White)
                ' Print units are hundredths of an inch: one a pixel here.
                g.PageUnit = GraphicsUnit.Pixel
                Dim rctPage As New Rectangle(0, 0, bmpPage.Width, bmpPage.Height)
                Dim e As New PrintPageEventArgs(g, rctPage, rctPage, Nothing)
                GetType(PrintDocument).GetMethod("OnPrintPage", flgMethod).Invoke(docPrint, {e})
                bMore = e.HasMorePages
            End Using
            lstPages.Add(bmpPage)
        Loop
        Return lstPages
    End Function

    <Fact>
    Public Sub AStockTransfersPickSlipPreviewsItsNumberAndLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH5', 'Fifth warehouse')"))
        Dim lToID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [StockMovement] ([StockMovementNo], [StockMovementDate], [FromWarehouseID], [ToWarehouseID], [Reference]) VALUES ('SM0007', '2027-01-06', @FromID, @ToID, 'Restock')", New Hashtable From {{"@FromID", lIDs(0)}, {"@ToID", lToID}}))
        Dim lMovementID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [StockMovementLine] ([StockMovementID], [ProductID], [UOMID], [TransferQty], [SOHQuantity]) VALUES (@MovementID, @ProductID, @UOMID, 3, 10)", New Hashtable From {{"@MovementID", lMovementID}, {"@ProductID", lIDs(3)}, {"@UOMID", lIDs(4)}}))
        Dim sMarkup As String = Nothing

        ' A transfer between two warehouses, printed as its pick slip.
        Dim lstPages As List(Of Bitmap) = PreviewPages(typConnection, Sub() clsStockMovementPrint.PrintStockMovement(lMovementID, True, typConnection), sMarkup)

        Assert.Contains(">SM0007<", sMarkup)
        Assert.DoesNotContain("%", sMarkup)
        Assert.Matches(">WH4 Fourth warehouse WH5 Fifth warehouse<", sMarkup)
        Assert.Matches(">NUT Nut<.*>3(\.0+)? EACH ", sMarkup)
        Assert.True(PrintedPage.HasInk(lstPages.First(), 150, 9, 50, 5))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockOrdersReceiptLabelsPreviewALabelAStorageUnitWithItsOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        typConnection.chlHandler.MultiLingualObject = typConnection.mlpProcessor
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim typOrder As New cls_StockOrder With {.WarehouseID = lIDs(0), .OrderDate = Today}
        ' A second line with no product, only its own description.
        typOrder.StockOrderLines = {New cls_StockOrderLine With {.LineNumber = "1", .ProductID = lIDs(3), .ProductUOMID = lIDs(4), .QtyOrdered = 2}, New cls_StockOrderLine With {.LineNumber = "2", .ProductDesc = "Pallet hire", .QtyOrdered = 1}}
        Assert.Equal("SO0001", clsStockOrder.InsertStockOrder(typOrder, typConnection))
        Dim lReceiptedID As Long = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Receipted, ManageParameters.ReturnTypes.NumField1, False)
        Dim dtsLabels As DataSet = clsStockOrderReceiptLabels.GetReceiptLabelCountData(typOrder.ID, 0, lReceiptedID, 1, 0, typConnection)
        Dim sMarkup As String = Nothing
        Dim bPrinted As Boolean

        ' No printer named: the labels are previewed.
        Dim lstLabels As List(Of Bitmap) = PreviewPages(typConnection, Sub() bPrinted = clsStockOrderReceiptLabels.Print(dtsLabels, 2, Today, "", typConnection), sMarkup, 100, 50)

        Assert.True(bPrinted)
        Assert.Contains(">SO0001-", sMarkup)
        Assert.Contains(">NUT<", sMarkup)
        Assert.DoesNotContain("%", sMarkup)
        Assert.Equal(2, lstLabels.Count)
        Assert.All(lstLabels, Sub(bmpLabel) Assert.True(PrintedPage.HasInk(bmpLabel, 22, 4, 35, 4, 100)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
