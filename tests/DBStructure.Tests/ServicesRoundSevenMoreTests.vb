''' <summary>
''' The services' jobs of round 7 (second half of the todo list) on the stand-in database: grid printing's result,
''' document mail options and the records their screens save.
''' </summary>
Public Class ServicesRoundSevenMoreTests

    ''' <summary>A grid printed through the report tool (bUseDevExpress) answers True once its preview has been shown, as the listing path does.</summary>
    <Fact>
    Public Sub AGridPrintedThroughTheReportToolReportsSuccessAfterItsPreview()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim grdList As New ICSGrid.XtraDBGrid
        CType(grdList.MainView, ICSGrid.XtraDBGridView).Columns.AddVisible("Code").Width = 120
        Dim tblList As New DataTable("List")
        tblList.Columns.Add("Code")
        tblList.Rows.Add("P7")
        grdList.DataSource = New DataView(tblList)

        Dim iPreviews As Integer
        Dim bPrinted As Boolean
        ServicesPrintTests.PreviewMarkups(Sub() bPrinted = New clsPrintObject().PrintXtraGrid(New Windows.Forms.Form With {.Text = "Products (1)"}, grdList, ICS_Enums.enumPaperLayoutType.PL_Landscape, typConnection, "", bUseDevExpress:=True), iPreviews)

        Assert.True(bPrinted)
        Assert.Equal(1, iPreviews)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The purchase order's preview offers its mail from the order's template: the subject and file name carry the order
    ''' number, and with no supplier address of the template's type the creditor's default address receives it.
    ''' </summary>
    <Fact>
    Public Sub APurchaseOrdersPreviewOffersItsMailToTheSuppliersDefaultAddress()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "ServicesRoundSevenMoreTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Dim lDirectoryTypeID As Long = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, "EMAIL_TEMPLATE").ID
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lDirectoryTypeID, .DirectoryPath = sFolder}, typConnection))
        Assert.True(db.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [Value], [NumField1]) VALUES ('EXPORT_MAILING_TYPE', 'INVOICE', 'Invoice', 'MAILMERGE_INVOICE', @Enum)", New Hashtable From {{"@Enum", CInt(EnumEmailAndExportType.Invoice)}}))
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = "Order", .Sender = "office@example.test", .Subject = "Order <<ORDERNO>>", .Active = 1, .Filename = "PO_<<ORDERNO>>", .DefaultPath = "",
            .TemplateForID = EmailJobsTests.AddEnumParam(typConnection, "EXPORT_MAILING_TYPE", "PURCHASEORDER", EnumEmailAndExportType.PurchaseOrder, "MAILMERGE_PURCHASE_ORDER")}
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        File.WriteAllText(Path.Combine(sFolder, typTemplate.ID & ".rtf"), "{\rtf1\ansi Please find the document attached.}")
        Dim lCreditorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.CREDITOR, "sales@supplies.test")
        Assert.True(db.ExecSQL("INSERT INTO [PurchaseOrder] ([OrderNo], [SupplierID]) VALUES ('PO-12', @Creditor)", New Hashtable From {{"@Creditor", lCreditorID}}))

        Dim typOptions As Print_Preview.PrintingOptions = clsPrintingOption.GetPurchaseOrderPrintingOption(db.Identity, typConnection)

        Assert.Equal({"Order PO-12", "sales@supplies.test", "PO_PO-12"}, {typOptions.Email.Subject, typOptions.Email.Receiver, typOptions.ExportOptions.Filename})
        Assert.Contains("Please find the document attached.", typOptions.Email.Body)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

End Class
