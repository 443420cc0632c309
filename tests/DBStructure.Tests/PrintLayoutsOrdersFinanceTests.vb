Imports System.Drawing

''' <summary>
''' The printouts of orders, POS and finance on the layouts that db/schema.sql ships: each printed from its public call on a
''' fresh database shows the document's own values where its layout puts them, with no error kept by the handler.
''' </summary>
Public Class PrintLayoutsOrdersFinanceTests
    Implements IDisposable

    ''' <summary>A printer failure a test leaves in the shared ErrorException would be reported by the next job that prints.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Print_Preview.PrintPreview.ErrorException = Nothing
    End Sub

    ''' <summary>
    ''' Runs actPrint, closing each print preview it shows; returns the pages of each preview as the preview prints them
    ''' (asked of its document page by page, since this machine has no printer to print a preview through), a pixel
    ''' 0.01 inch, so that PreviewHasInk reads a box in mm off them.
    ''' </summary>
    Friend Shared Function PreviewedPages(actPrint As Action) As List(Of Bitmap)
        Dim lstPages As New List(Of Bitmap)
        Dim mthPrintPage = GetType(Drawing.Printing.PrintDocument).GetMethod("OnPrintPage", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim hdlIdle As EventHandler = Sub()
                                          For Each dlgPreview In Windows.Forms.Application.OpenForms.OfType(Of Windows.Forms.PrintPreviewDialog)().ToList()
                                              Dim bMore As Boolean = True
                                              Do While bMore
                                                  Dim bmpPage As New Bitmap(850, 1170)
                                                  Using g = Graphics.FromImage(bmpPage)
                                                      g.Clear(Color.White)
                                                      Dim e As New Drawing.Printing.PrintPageEventArgs(g, New Rectangle(0, 0, 850, 1170), New Rectangle(0, 0, 850, 1170), Nothing)
                                                      mthPrintPage.Invoke(dlgPreview.Document, {e})
                                                      bMore = e.HasMorePages
                                                  End Using
                                                  lstPages.Add(bmpPage)
                                              Loop
                                              dlgPreview.Close()
                                          Next
                                      End Sub
        Print_Preview.PrintPreview.ErrorException = Nothing
        AddHandler Windows.Forms.Application.Idle, hdlIdle
        Try
            actPrint()
        Finally
            RemoveHandler Windows.Forms.Application.Idle, hdlIdle
        End Try
        Return lstPages
    End Function

    ''' <summary>True when a previewed page carries ink in the box (mm from its top left).</summary>
    Friend Shared Function PreviewHasInk(bmpPage As Bitmap, sngX As Single, sngY As Single, sngWidth As Single, sngHeight As Single) As Boolean
        Return PrintedPage.HasInk(bmpPage, sngX, sngY, sngWidth, sngHeight, bmpPage.Width * 0.254F)
    End Function

    ''' <summary>Signs a user in on the connection, as the suite's programs print; returns the connection.</summary>
    Friend Shared Function SignIn(typConnection As clsConnectionVars) As clsConnectionVars
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')"))
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, typConnection.dbcConnector.Identity)
        Return typConnection
    End Function

    ''' <summary>
    ''' Drops the layouts that a print class keeps for the process in its Shared field, so that its next print reads them from
    ''' its own database again: a test that changes a shipped layout calls it afterwards.
    ''' </summary>
    Friend Shared Sub ForgetLayouts(typPrint As Type, sField As String)
        typPrint.GetField(sField, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' A pro forma whose layout lacks its line rows still finishes: the lines take no height and their descriptions are fitted
    ''' in no room, which the library's text wrap meets by taking a line at a time (it once fitted nothing, and the pro forma
    ''' waited for ever); the page carries the header with the order number.
    ''' </summary>
    <Fact>
    Public Sub AProFormaWhoseLineRowsAreMissingStillPrints()
        Dim typConnection As clsConnectionVars = SalesDespatchTests.ConnectWithoutGeocoding()
        Dim lCartonID, lBatchBinID As Long
        Dim lProductID As Long = SalesDespatchTests.SeedStockInBin(typConnection, 100, lCartonID, lBatchBinID)
        Dim typOrder As cls_SalesOrder = SalesDespatchTests.SaveOrder(typConnection, lProductID, lCartonID, 5)
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [LongDescription] = 'White widget, boxed'"))
        Assert.True(typConnection.dbcConnector.ExecSQL("DELETE FROM [Param] WHERE [Param] = 'SALES_ORD_PRO_FORMA_PRINT_FORMAT' AND [Code] IN ('LineDetail', 'LineNotes')"))
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "PrintLayoutsOrdersFinanceTests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)
        Dim bPrinted As Boolean
        ' The layout is read from this database, and kept for the process only as long as this test needs it.
        ForgetLayouts(GetType(clsSalesOrderProFormaInvoice), "_hstCustOrderFormats")
        Try
            Dim tskPrint = Threading.Tasks.Task.Run(Function() clsSalesOrderProFormaInvoice.PrintProFormaInvoiceToPDF(typOrder.ID, sFolder, "SO0001.pdf", typConnection))
            Assert.True(tskPrint.Wait(60000), "The pro forma did not finish.")
            bPrinted = tskPrint.Result
        Finally
            ForgetLayouts(GetType(clsSalesOrderProFormaInvoice), "_hstCustOrderFormats")
        End Try

        Assert.True(bPrinted)
        Assert.True(PrintedPage.HasInk(Assert.Single(PrintedPage.PdfPages(sFolder & "SO0001.pdf")), 150, 10, 50, 7))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

End Class
