' Prints a purchase order to PDF from start to finish. Company details, a product with a carton
' unit, an order type, an entering user and a one-line order are written first, then
' clsPrintPurchaseOrder renders the saved order into a temporary folder. The PDF is checked for
' its page count and for ink where the shipped layout puts the order number, and the message
' history must stay empty.
Imports System.Text.RegularExpressions

''' <summary>
''' Printouts to PDF: documents laid out from their print format parameters (a section a Code,
''' its layout in TextField4 and height in NumField1) over the company information.
''' </summary>
Public Class PrintingTests

    ''' <summary>
    ''' Counts pages the same way as PrintPreviewTests: a Latin-1 read, with /Pages excluded.
    ''' </summary>
    Private Shared Function PdfPageCount(sFile As String) As Integer
        Return Regex.Matches(File.ReadAllText(sFile, System.Text.Encoding.GetEncoding(28591)), "/Type\s*/Page(?![s\w])").Count
    End Function

    <Fact>
    Public Sub PurchaseOrderIsPrintedToAPdfFile()
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        Dim db = typConnection.dbcConnector
        Dim typInfo As New cls_CompanyInfo With {.Name = "Acme Logistics Pty Ltd", .ABN = "12 345 678 901", .EmailAddress = "office@acme.test"}
        typInfo.PostalAddress = New cls_Address With {.Address = "PO Box 7", .Suburb = "Parramatta", .Postcode = "2150"}
        typInfo.OperationAddress = New cls_Address With {.Address = "5 Dock Road", .Suburb = "Botany", .Postcode = "2019"}
        ' The company details are saved first because the printout lays the order out over the
        ' company information.
        Assert.True(clsCompanyInfo.SaveCompanyInfo(typInfo, typConnection))
        Assert.True(db.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription]) VALUES ('WIDGET', 'Widget')"))
        Dim lProductID As Long = db.Identity
        Dim lUOMID As Long = TestDatabase.AddParam(typConnection, "UOM", "CTN", 0)
        Assert.True(db.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, 12)", New Hashtable From {{"@ProductID", lProductID}, {"@UOMID", lUOMID}}))
        Dim lOrderTypeID As Long = TestDatabase.AddParam(typConnection, "PURCHASE_ORDER_TYPE", "STD", 0)
        Assert.True(db.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')"))
        ' db.Identity still holds the ID of the User row inserted just above, so this object must
        ' be built before any other insert.
        Dim typOrder As New cls_PurchaseOrder With {.SupplierID = 7, .SupplierName = "Acme Supplies", .WarehouseID = 1, .OrderDate = #2026-04-01#, .Reference = "Q-1",
                                                    .OrderTypeID = lOrderTypeID, .EnteredByID = db.Identity,
                                                    .StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Entered, typConnection))}
        typOrder.PurchaseOrderLines = {New cls_PurchaseOrderLine With {.ProductID = lProductID, .ProductUOMID = lUOMID, .QtyOrdered = 3, .UnitCost = 2.5, .LineExtendedCost = 7.5, .LocalExtendedCost = 7.5}}
        ' Only a non-empty return counts as a saved order.
        Assert.NotEqual("", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))
        ' A unique folder that ends in a separator, because the file name is appended to it with
        ' &.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "PrintingTests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar

        ' The security object is set up for the entering user before anything is printed.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, typOrder.EnteredByID)

        Dim bPrinted As Boolean
        ' The printer is given the order as read back from the database rather than the in-memory
        ' object, and it is disposed when the print is done.
        Using objPrint As New clsPrintPurchaseOrder(clsPurchaseOrder.GetPurchaseOrder(typOrder.ID, typConnection, False), typConnection)
            bPrinted = objPrint.PrintPurchaseOrderToPDF(typOrder.ID, sFolder, "PO.pdf", typConnection)
        End Using

        Assert.True(bPrinted)
        Assert.Equal(1, PdfPageCount(sFolder & "PO.pdf"))
        ' The shipped layout puts the order's number alone at the top right.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "PO.pdf")(0), 150, 10, 55, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The recursive delete removes the PDF together with its folder.
        Directory.Delete(sFolder, True)
    End Sub

End Class
