''' <summary>
''' The services' support and document printouts on their preview and printer paths, and the generic
''' mail builder's attachment.
''' </summary>
Partial Public Class ServicesMailAttachmentTests

    ''' <summary>
    ''' The number of pages a print document sends. This machine has no printer, and PrintDocument.Print asks the device
    ''' for its page size, so the document's own page events are raised as a print would raise them.
    ''' </summary>
    Private Shared Function CountPages(docPrint As Drawing.Printing.PrintDocument) As Integer
        Dim flgProtected As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        GetType(Drawing.Printing.PrintDocument).GetMethod("OnBeginPrint", flgProtected).Invoke(docPrint, {New Drawing.Printing.PrintEventArgs})
        Dim iPages As Integer
        Using bmpPage As New Drawing.Bitmap(10, 10), grpPage As Drawing.Graphics = Drawing.Graphics.FromImage(bmpPage)
            Dim ePage As Drawing.Printing.PrintPageEventArgs
            Do
                ePage = New Drawing.Printing.PrintPageEventArgs(grpPage, Drawing.Rectangle.Empty, Drawing.Rectangle.Empty, Nothing)
                GetType(Drawing.Printing.PrintDocument).GetMethod("OnPrintPage", flgProtected).Invoke(docPrint, {ePage})
                iPages += 1
            Loop While ePage.HasMorePages
        End Using
        Return iPages
    End Function

    ''' <summary>Runs actPrint, counting the pages of each preview shown and closing it; returns the counts, a preview each.</summary>
    Private Shared Function PreviewPageCounts(actPrint As Action) As List(Of Integer)
        Print_Preview.PrintPreview.ErrorException = Nothing
        Dim lstPages As New List(Of Integer)
        Dim hdlIdle As EventHandler = Sub()
                                          For Each dlg As Windows.Forms.PrintPreviewDialog In Windows.Forms.Application.OpenForms.OfType(Of Windows.Forms.PrintPreviewDialog).ToList()
                                              If dlg.Visible AndAlso dlg.Tag Is Nothing Then
                                                  dlg.Tag = "counted"
                                                  lstPages.Add(CountPages(dlg.Document))
                                                  dlg.Close()
                                              End If
                                          Next
                                      End Sub
        AddHandler Windows.Forms.Application.Idle, hdlIdle
        Try
            actPrint()
        Finally
            RemoveHandler Windows.Forms.Application.Idle, hdlIdle
        End Try
        Return lstPages
    End Function

    ''' <summary>
    ''' A support note's printouts (specification, quote, notification) each preview their own stored layout over the
    ''' note's lines: every shipped layout lists the lines of %NotesID%; given bodies of different heights here, a page holds
    ''' as many lines as its body has rows, so the page count tells which layout ran over which note's lines.
    ''' </summary>
    <Fact>
    Public Sub ASupportNotesPrintoutsPreviewTheirOwnLayoutsOverTheNotesLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, Add(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')"))
        Dim lNoteID As Long = Add(typConnection, "INSERT INTO [Support_Notes] ([TxnNo]) VALUES ('SN-1')")
        For i As Integer = 1 To 6
            Add(typConnection, "INSERT INTO [SupportLine] ([SupportNoteID], [LineDetail]) VALUES (@p0, @p1)", lNoteID, "Step " & i)
        Next
        Add(typConnection, "INSERT INTO [SupportLine] ([SupportNoteID], [LineDetail]) VALUES (@p0, 'Other note')", Add(typConnection, "INSERT INTO [Support_Notes] ([TxnNo]) VALUES ('SN-2')"))
        ' A site's own quote layout, a copy of the shipped one.
        Add(typConnection, "INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement], [LastUpdated]) SELECT 'Support_Quote_Fixed', [Report], [SQL_Statement], [LastUpdated] FROM [PrintingFormat] WHERE [Name] = 'Support_Quote'")
        For Each kvp In New Dictionary(Of String, Integer) From {{"Support_Specification", 1}, {"Support_Quote", 2}, {"Support_Quote_Fixed", 3}, {"Support_Notification_Live", 6}, {"Support_Notification_Test", 2}}
            Add(typConnection, "UPDATE [PrintingFormat] SET [Report] = REPLACE([Report], '<BODY HEIGHT=""200""', @p0) WHERE [Name] = @p1", "<BODY HEIGHT=""" & 6 * kvp.Value & """", kvp.Key)
        Next

        Dim lstPages As List(Of Integer) = PreviewPageCounts(Sub()
                                                                 clsSupport_Notes.PrintSpecification(lNoteID, typConnection)
                                                                 clsSupport_Notes.PrintQuote(lNoteID, typConnection)
                                                                 clsSupport_Notes.PrintQuote(lNoteID, typConnection, "Support_Quote_Fixed")
                                                                 clsSupport_Notes.PrintNotification(lNoteID, True, typConnection)
                                                                 clsSupport_Notes.PrintNotification(lNoteID, False, typConnection)
                                                             End Sub)

        ' Six lines: one a page, two a page, three a page, all on one page, two a page.
        Assert.Equal({6, 3, 2, 1, 3}, lstPages.ToArray)
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The generic builder's attachment: the mailing type names a report item (TextField5 on, TextField6 the item, TextField2
    ''' its criterion), here the despatch docket, whose legacy printer writes the PDF at the path the builder hands it.
    ''' </summary>
    <Fact>
    Public Sub AGenericMailIsSentWithTheReportItemOfItsMailingTypePrintedToPdf()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.CustomerOrder, EnumEmailLogDetailRunType.CustomerOrder)
        Dim lDebtorTypeID As Long = EmailJobsTests.AddEnumParam(typConnection, "CRM_REFERENCE_TYPE", "DEBTOR", ReferenceType.DEBTOR)
        Dim lStatementID As Long = Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('CUSTOMER_ORDER_RECEIVER', 'SELECT [CustomerID] AS [ReceiverID] FROM [CustomerOrder] WHERE [ID] = %DocumentID%', 'Customer order receiver')")
        Dim lDocketItemID As Long = clsParamVar.GetID(typConnection, "ICS_FORMS_REPORT_ITEM", enumICSFormsReportItem.WMS_DespatchDocket, ManageParameters.ReturnTypes.NumField1)
        Add(typConnection, "UPDATE [Param] SET [NumField3] = @p1, [NumField4] = @p2, [FlagField1] = 1, [TextField2] = 'CustomerOrderID', [TextField5] = '1', [TextField6] = @p3 WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @p0",
            CInt(EnumEmailAndExportType.CustomerOrder), lDebtorTypeID, lStatementID, lDocketItemID.ToString)
        Dim lMailTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.CustomerOrder, ManageParameters.ReturnTypes.NumField1)
        EmailJobsTests.AddTemplate(typConnection, sFolder, lMailTypeID, "Order <<ORDERNO>> despatched", "Docket_<<ORDERNO>>")
        Dim lOrderID As Long = Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [CustomerID], [Reference]) VALUES ('CO-7', @p0, 'PO 55')", EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "orders@acme.test"))
        Assert.True(New clsEmailLog.CustomerOrder(typConnection).EmailCustomerOrder(lOrderID, "PO 55"))

        Assert.Equal({"Docket_CO-7.pdf %PDF"}, SendAndAttach(typConnection, sFolder))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' A product's stored documents sent to a printer chosen before (no print dialog): each active one is copied from the
    ''' store, where it is named by its ID, to a temporary file under its own name, handed to the file printer and removed.
    ''' </summary>
    <Fact>
    Public Sub AProductsStoredDocumentsAreCopiedFromTheStoreForThePrinterAndTheCopiesRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sStore As String = Path.Combine(Path.GetTempPath(), "ServicesMailAttachmentTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sStore)
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, "DOCUMENT_STORAGE").ID, .DirectoryPath = sStore}, typConnection))
        Dim lProductRefID As Long = clsParamVar.GetID(typConnection, "DOC_STORAGE_REF_TYPE", e_DocumentStorage_RefType.Product, ManageParameters.ReturnTypes.NumField1)
        Dim sName As String = "label-" & Guid.NewGuid().ToString("N") & ".png"
        Dim lDocID As Long = Add(typConnection, "INSERT INTO [DocumentStorage] ([ReferenceTypeID], [ReferenceID], [Filename], [Active]) VALUES (@p0, 12, @p1, 1)", lProductRefID, sName)
        File.WriteAllBytes(Path.Combine(sStore, CStr(lDocID)), {137, 80, 78, 71})
        ' An inactive one stays in the store: its file is missing, so copying it would fail.
        Add(typConnection, "INSERT INTO [DocumentStorage] ([ReferenceTypeID], [ReferenceID], [Filename], [Active]) VALUES (@p0, 12, 'old.png', 0)", lProductRefID)
        Dim pstPrinter As New Drawing.Printing.PrinterSettings
        Dim bPrompt As Boolean = False

        Assert.True(clsDocumentStorage.PrintDocumentStorage(typConnection, 12, e_DocumentStorage_RefType.Product, 0, 0, pstPrinter, bPrompt))

        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), sName)))
        Assert.True(File.Exists(Path.Combine(sStore, CStr(lDocID))))
        ' A reference with no stored document prints nothing.
        Assert.False(clsDocumentStorage.PrintDocumentStorage(typConnection, 13, e_DocumentStorage_RefType.Product, 0, 0, pstPrinter, bPrompt))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sStore, True)
    End Sub

End Class
