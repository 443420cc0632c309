''' <summary>More transport jobs on the stand-in database: consignments grouped by receiver under a consolidated parent, the commodities offered to a customer.</summary>
Public Class TransportConsignmentJobsTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        ' With no values the loop does not run, and the Hashtable stays empty for statements whose
        ' values are all literals. Keys come from the index, so they never collide, and a
        ' placeholder used twice in the SQL is bound once.
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        ' The connector reports failure through its return value rather than an exception, so its
        ' last error message is passed as the assertion text. The ?. keeps the message lookup from
        ' throwing when no error object is held.
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub ManifestConsignmentsAreGroupedByReceiverOntoTheirOpenParent()
        ' Each test opens its own connection here and asserts at the end that the connection's
        ' handler logged no messages.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The statuses of an open consolidated parent, with their codes.
        Dim lFinEnteredID As Long = clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        ' The parent row is stored with whatever GetID returns for these status codes, so the
        ' collector's check for an open parent compares against the same values the database
        ' holds.
        Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Confirmed, ManageParameters.ReturnTypes.NumField1)
        ' Receiver 21 has an open parent on manifest 9.
        Dim lParentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [IsConsolidatedParent], [FinancialStatusID], [PhysicalStatusID], [ReceiverID]) VALUES ('CN-P', 1, @p0, @p1, 21)", lFinEnteredID, lConfirmedID)
        ' Places the parent on manifest 9 as a delivery line. The check at the end of this test
        ' depends on that manifest link. The enum is passed as an Integer so the parameter binds
        ' as a plain number.
        Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [ManifestType]) VALUES (9, @p0, @p1)", lParentID, CInt(e_ManifestType.Delivery))
        ' The manifest's lines as its screen lists them: the parent, a new consignment for 21, two for 22, one for 23, a pickup for 22.
        Dim tblLines As New DataTable
        ' Columns are typed Long, so the enum values and 0/1 flags passed to Rows.Add are stored
        ' as numbers, matching what the collector reads from the view.
        For Each sColumn As String In {"ConsignmentID", "ReceiverID", "ManifestType", "IsConsolidatedParent"}
            tblLines.Columns.Add(sColumn, GetType(Long))
        Next
        tblLines.Columns.Add("ReceiverName", GetType(String))
        tblLines.Rows.Add(lParentID, 21, e_ManifestType.Delivery, 1, "Acme")
        tblLines.Rows.Add(101, 21, e_ManifestType.Delivery, 0, "Acme")
        tblLines.Rows.Add(102, 22, e_ManifestType.Delivery, 0, "Bolt")
        tblLines.Rows.Add(103, 22, e_ManifestType.Delivery, 0, "Bolt")
        tblLines.Rows.Add(104, 23, e_ManifestType.Delivery, 0, "Crane")
        tblLines.Rows.Add(105, 22, e_ManifestType.Pickup, 0, "Bolt")

        ' Passes manifest 9 together with the screen rows. The asserts below show how the rows
        ' were grouped. Receiver 21 has its parent row plus 101. Receiver 22 has deliveries 102
        ' and 103, and its pickup 105 is left out. Receiver 23 has only 104 and gets no entry.
        Dim dicReceivers As Dictionary(Of Long, clsConsolidatedConsignmentFunction.ReceiverInfo) = clsConsolidatedConsignmentFunction.CollectReadyManifestItems(9, New DataView(tblLines), typConnection)

        ' 21 joins its parent; 22's two deliveries make a new one; 23's single consignment stays as it is.
        Assert.Equal({21L, 22L}, dicReceivers.Keys.ToArray())
        ' Receiver 21 is linked to the parent created above rather than to a new one, because that
        ' parent is already open on this manifest.
        Assert.Equal(lParentID, dicReceivers(21).ConsolidatedParentID)
        ' Pickup 105 is absent although it belongs to receiver 22, so only delivery lines are
        ' gathered for a receiver.
        Assert.Equal({102L, 103L}, dicReceivers(22).ChildIDs.ToArray())
        ' One line per receiver, joined by a newline. The count for receiver 21 is 1 because the
        ' parent row itself is not counted among the consignments to add. The existing parent's
        ' number is followed by a comma.
        Assert.Equal("Acme - Add 1 consignments to existing: CN-P," & vbNewLine & "Bolt - Create new with 2 consignments", clsConsolidatedConsignmentFunction.CreateConsolidateInnerMessage(dicReceivers, typConnection))
        ' The parent is open to this manifest only.
        Dim lFoundID As Long
        ' Asked with manifest 10 under the same-manifest rule, the lookup returns False even
        ' though receiver 21's parent exists, because that parent sits only on manifest 9.
        ' lFoundID is passed ByRef to receive the parent's ID on success.
        Assert.False(clsConsolidatedConsignmentFunction.DoesOpenConsolidatedConsignmentExist(typConnection, 21, clsConsolidatedConsignmentFunction.enumMergeOntoParentRules.OnlyIfOnTheSameManifest, lFoundID, "", 10))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CustomersProductListOffersItsOwnAllowedAndOpenCommoditiesButNotBlockedOnes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Maps each commodity code to the ID of its new Param row, so the link rows and the ID
        ' assertion can refer to commodities by code.
        Dim dicCommodities As New Dictionary(Of String, Long)
        For Each sCode As String In {"GENERAL", "OWN", "LINKED", "OTHERS", "BLOCKED"}
            ' @p0 fills both Code and Description. NumField2 is 57 only for OWN. The results below
            ' show that this ties OWN to customer 57: it is offered to 57 and not to 58.
            dicCommodities(sCode) = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField2]) VALUES ('COMMODITY', @p0, @p0, @p1)", sCode, If(sCode = "OWN", 57, 0))
        Next
        ' LINKED is allowed for customer 57, OTHERS for customer 58 alone; BLOCKED is blocked for 57.
        Dim sLink As String = "INSERT INTO [TMS_CommodityDebtor] ([CommodityID], [DebtorID], [Active], [AllowUse], [BlockUse]) VALUES (@p0, @p1, 1, @p2, @p3)"
        ' AllowUse=1 with BlockUse=0 permits LINKED for customer 57 only.
        Add(typConnection, sLink, dicCommodities("LINKED"), 57, 1, 0)
        Add(typConnection, sLink, dicCommodities("OTHERS"), 58, 1, 0)
        ' AllowUse=0 with BlockUse=1 blocks BLOCKED for customer 57 only. Customer 58 has no row
        ' for it.
        Add(typConnection, sLink, dicCommodities("BLOCKED"), 57, 0, 1)
        ' A repository combo item can be filled without a form or control, which is all
        ' PopulateProductCombo needs here.
        Dim cboProduct As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox

        clsConsignmentProductCombo.PopulateProductCombo(cboProduct, True, typConnection, 57)

        ' The list comes out sorted by code. OTHERS is missing because its only allow link is for
        ' customer 58. BLOCKED is missing because of its block row for 57. GENERAL, with no links
        ' and NumField2 0, is offered.
        Assert.Equal({"GENERAL", "LINKED", "OWN"}, cboProduct.Items.Cast(Of clsConsignmentProductCombo.ProductItem).Select(Function(p) p.ProductCode).ToArray())
        ' Item 1 is LINKED, and each item carries the Param row ID of its commodity as ProductID.
        Assert.Equal(dicCommodities("LINKED"), cboProduct.Items.Cast(Of clsConsignmentProductCombo.ProductItem)()(1).ProductID)
        ' Customer 58 is offered its own link and the open one.
        Dim lstFor58 As New List(Of clsConsignmentProductCombo.ProductItem)
        ' For customer 58, BLOCKED counts as open because its block applies to 57 only. OWN drops
        ' out because its NumField2 names 57. LINKED drops out because its allow link is for 57.
        Assert.True(clsConsignmentProductCombo.LoadProductDetails(lstFor58, True, typConnection, 58))
        Assert.Equal({"BLOCKED", "GENERAL", "OTHERS"}, lstFor58.Select(Function(p) p.ProductCode).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestsPartSavedDeviceUpdateIsFoundForTheStatusItWasQueuedFor()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A device's part-saved departure (update type 5) for manifest 9, and a part-saved update for any other status (4) for manifest 10.
        Add(typConnection, "INSERT INTO [PDA_ManifestQueue] ([ManifestID], [UpdateType]) VALUES (9, 5)")
        Add(typConnection, "INSERT INTO [PDA_ManifestQueue] ([ManifestID], [UpdateType]) VALUES (10, 4)")

        ' For manifest 9, only the in-transit status finds its type-5 record. Asking about
        ' completion looks for type 4, which manifest 9 does not have.
        Assert.True(clsManifestQueue.DoesPartialSaveRecordsExist(9, e_ManifestStatus.InTransit, typConnection))
        Assert.False(clsManifestQueue.DoesPartialSaveRecordsExist(9, e_ManifestStatus.Completed, typConnection))
        ' For manifest 10, the type-4 record answers for the completed status but not for
        ' in-transit. Records are also matched by manifest, so manifest 9's type-5 row does not
        ' count here.
        Assert.True(clsManifestQueue.DoesPartialSaveRecordsExist(10, e_ManifestStatus.Completed, typConnection))
        Assert.False(clsManifestQueue.DoesPartialSaveRecordsExist(10, e_ManifestStatus.InTransit, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ItemBarcodeFollowsTheCustomersLabelFormatOrElseTheGeneralOne()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        ' Each LABEL_BARCODE_FORMAT row keeps its merge template in Value. A template is made of
        ' <TAG> fields and the literal text between them.
        Dim sFormat As String = "INSERT INTO [Param] ([Param], [Code], [Description], [Value]) VALUES ('LABEL_BARCODE_FORMAT', @p0, @p0, @p1)"
        ' The CONSIGNMENT row is the general template, used while the consignment has no debtor
        ' whose own format applies.
        Add(typConnection, sFormat, "CONSIGNMENT", "<CONSIGNMENTNO><ITEMNO>")
        ' The new row's ID is saved on the debtor as ConsignBarcodeFmtID. That link is how the
        ' debtor's own template is found.
        Dim lAcmeFormatID As Long = Add(typConnection, sFormat, "ACME", "<REFERENCE>-<RECV_POSTCODE>-<LINE_REFERENCE>-<ITEMNO>")
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D001", .DebtorName = "Acme Stores", .Active = 1, .ConsignBarcodeFmtID = lAcmeFormatID}
        ' On failure the handler's logged messages become the assertion text.
        Assert.True(clsDebtor.InsertDebtor(typDebtor, typConnection), typConnection.chlHandler.GetMessageHistory())
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Number = "CN0042", .Consignment_Reference = "PO77"}
        typConsignment.ReceiverAddress.Postcode = "2320"
        ' A line whose ID matches the line ID passed to the barcode call, so <LINE_REFERENCE> can
        ' resolve to L5.
        typConsignment.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.ID = 5, .Reference = "L5"}}

        ' DebtorID is not yet set, so the general template applies. The consignment number CN0042
        ' is followed by item 3, rendered as 003: three digits, zero-padded.
        Assert.Equal("CN0042003", clsConsignmentLabel.GetItemBarcodeUsingMergeFormat(typConsignment, 3, 5, typConnection))
        typConsignment.DebtorID = typDebtor.ID
        Assert.Equal("PO77-2320-L5-003", clsConsignmentLabel.GetItemBarcodeUsingMergeFormat(typConsignment, 3, 5, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WebUserIsQueuedAnEmailWhenTheirConsignmentsNumberChanges()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The e-mail queue's statuses and run types.
        Dim lCreatedID As Long = clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Created, ManageParameters.ReturnTypes.NumField1)
        ' Sets that Param row's Value to the row's own ID. This is an UPDATE, so the helper's
        ' returned identity is discarded.
        Add(typConnection, "UPDATE [Param] SET [Value] = [ID] WHERE [ID] = @p0", lCreatedID)
        ' Web user Jo sees prices, Kim does not; both have an address.
        Dim sUser As String = "INSERT INTO [WebUser] ([UserName], [DisplayName], [Active], [HidePricing]) VALUES (@p0, @p0, 1, @p1)"
        ' Addresses are tied to a web user through ReferenceType and ReferenceID. Each one is
        ' marked IsDefault.
        Dim sEmail As String = "INSERT INTO [Email] ([EmailTypeID], [ReferenceID], [ReferenceType], [EmailAddress], [IsDefault]) VALUES (0, @p0, @p1, @p2, 1)"
        ' HidePricing 0: this user sees prices. The second user, added next, has HidePricing 1.
        Dim lJoID As Long = Add(typConnection, sUser, "Jo", 0)
        Add(typConnection, sEmail, lJoID, CInt(ReferenceType.WEBUSER), "jo@example.test")
        Dim lKimID As Long = Add(typConnection, sUser, "Kim", 1)
        Add(typConnection, sEmail, lKimID, CInt(ReferenceType.WEBUSER), "kim@example.test")
        ' WebUserID on the object must match the stored row. The consignment's ID is filled from
        ' the insert on the next line.
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Number = "CN000009", .WebUserID = lJoID}
        typConsignment.ID = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [WebUserID]) VALUES (@p0, @p1)", typConsignment.Consignment_Number, lJoID)

        ' Returns True here when the e-mail line has been queued.
        Assert.True(clsConsignmentEmail.ConsignmentEmail(typConsignment, typConnection))

        ' Queued for the consignment as a changed-number e-mail; the user is told where it goes.
        Dim rLine As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [RefID], [NumField1] FROM [EmailLogLines]").Rows.Cast(Of DataRow).Single()
        ' Single() above already fails if zero lines or more than one line were queued. RefID must
        ' be the consignment's own ID.
        Assert.Equal(typConsignment.ID, CLng(rLine("RefID")))
        ' NumField1 on the queued line carries the e-mail kind, compared as integers.
        Assert.Equal(CInt(clsEmail_Consignment.EnumConsignmentEmailType.ForWebUser_ConnoteChanged), CInt(rLine("NumField1")))
        ' The handler's last entry is the notice with message key frmInvoiceListing_8, followed by
        ' the address the e-mail goes to.
        Assert.EndsWith(" frmInvoiceListing_8: jo@example.test", typConnection.chlHandler.GetMessageHistory())
        ' Kim's consignments are not e-mailed: it counts as done, and nothing more is queued.
        typConsignment.WebUserID = lKimID
        ' For a user with HidePricing set, the call still returns True, but the queue count below
        ' shows nothing new was added.
        Assert.True(clsConsignmentEmail.ConsignmentEmail(typConsignment, typConnection))
        Assert.Equal(1, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [EmailLogLines]").Rows.Count)
        ' That user's address is still found, so the skipped e-mail is not caused by a missing
        ' address.
        Assert.Equal("kim@example.test", Assert.Single(clsConsignmentEmail.GetReceiverEmail(ReferenceType.WEBUSER, lKimID, typConnection)).EmailAddress)
        ' Nothing but that one notice was kept.
        Assert.Single(typConnection.chlHandler.GetMessageHistory().Split({vbNewLine}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

    <Fact>
    Public Sub SuppliersInvoicePdfIsRewrittenWithItsPagesForMerging()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A new Guid in "N" format, 32 hex digits without hyphens, gives each run its own
        ' temporary file name.
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "TransportConsignmentJobsTests-" & Guid.NewGuid().ToString("N") & ".pdf")
        ' Builds a two-page source document with one portrait page and one landscape page, so the
        ' page count after rewriting can be checked.
        Using pdfInvoice As New PdfSharp.Pdf.PdfDocument
            pdfInvoice.AddPage()
            pdfInvoice.AddPage().Orientation = PdfSharp.PageOrientation.Landscape
            pdfInvoice.Save(sFile)
        End Using

        ' Takes the file path and hands back the rewritten PDF as an in-memory stream, which the
        ' test disposes.
        Using stmRewritten As MemoryStream = clsTMS_ThirdPartyInvoice.ReturnCompatiblePdfFromInputStream(sFile, typConnection)
            ' Import mode is the PdfSharp open mode that allows pages to be copied into another
            ' document. Being able to open the result this way is what merging needs.
            Using pdfRead As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(stmRewritten, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
                Assert.Equal(2, pdfRead.PageCount)
                ' PdfSharp reports the version as an integer, so 14 means PDF 1.4.
                Assert.Equal(14, pdfRead.Version)
            End Using
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub OrdersLatestDeliveryAttemptIsFoundWithItsConfirmedDate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The document type enum is widened to Long, the type the insert and the lookup take for
        ' ReferenceTableTypeID.
        Dim lOrderType As Long = clsPreDeliveryConfirmation.enumDocumentType.CustomerOrder
        ' Customer order 44 was confirmed twice: for 5 March, then (second attempt) for 9 March.
        Dim adtConfirmed() As Date = {#3/5/2026#, #3/9/2026#}
        For iAttempt As Integer = 1 To 2
            ' Attempts run from 1, so iAttempt - 1 picks the matching 0-based entry of the
            ' confirmed dates.
            Dim typLine As New cls_TMS_PreDeliveryConfirmationLine With {.PreDeliveryConfirmationID = 1, .ReferenceTableTypeID = lOrderType, .ReferenceTableID = 44, .AttemptNumber = iAttempt, .ConfirmedDeliveryDate = adtConfirmed(iAttempt - 1)}
            Assert.True(clsPreDeliveryConfirmationLine.InsertTMS_PreDeliveryConfirmationLine(typLine, typConnection, False))
        Next

        Dim dtLatest As Date
        ' Returns 2 for the order's two stored attempts and sets dtLatest ByRef to the later date,
        ' the one confirmed on attempt 2.
        Assert.Equal(2, clsPreDeliveryConfirmationLine.GetPreDeliveryAttempts(lOrderType, 44, typConnection, dtLatest))
        Assert.Equal(#3/9/2026#, dtLatest)
        ' An order never confirmed is on its first attempt, its date left as it was.
        Dim dtNone As Date = #1/1/2026#
        ' With no rows for order 45, the result is 1. The variable is preset to a known date so
        ' the assert after this call can show it was not written.
        Assert.Equal(1, clsPreDeliveryConfirmationLine.GetPreDeliveryAttempts(lOrderType, 45, typConnection, dtNone))
        Assert.Equal(#1/1/2026#, dtNone)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CancelledSubcontractorInvoiceCancelsItsPaymentsAndReopensItsManifest()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The payment statuses are read once for the whole process; they are read afresh from this database, and dropped after.
        Dim fldStatuses As Reflection.FieldInfo = GetType(clsSubcontractorPaymentStatusVar).GetField("dtvDataview", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        fldStatuses.SetValue(Nothing, Nothing)
        Try
            Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "SUBCONTRACTOR_PAYMENT_STATUS", eSubcontractorPaymentStatus.Entered, ManageParameters.ReturnTypes.NumField1)
            Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "SUBCONTRACTOR_PAYMENT_STATUS", eSubcontractorPaymentStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
            ' Invoice 70 has two payment headers and invoice 71 has one. All start as Entered, so
            ' the later check can show that only invoice 70's rows changed.
            For Each lInvoiceID As Long In {70, 70, 71}
                Add(typConnection, "INSERT INTO [SubcontractorPaymentHeader] ([InvoiceID], [StatusID]) VALUES (@p0, @p1)", lInvoiceID, lEnteredID)
            Next
            ' The manifest starts with a payment status value, Cancelled, in its
            ' FinancialStatusID, so an update to Entered is visible.
            Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber], [FinancialStatusID]) VALUES ('M1', @p0)", lCancelledID)

            ' Cancelling creditor invoice 70 runs both in one batch, as the invoice's cancellation does.
            Dim sSQL As String = clsSubcontractorPaymentFunction.GetSQL_CancelSubcontractorPaymentByInvoiceID(70, typConnection) & vbNewLine &
                                 clsManifestInvoicingFunction.GetSQL_UpdateManifestFinancialStatus(lManifestID, eSubcontractorPaymentStatus.Entered, typConnection)
            ' The two SQL texts, joined by a newline, run as one batch through
            ' CompleteTransaction.
            Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, sSQL))

            ' Headers are read in ID order. The two for invoice 70 are now Cancelled, and the one
            ' for invoice 71 is left Entered.
            Assert.Equal(String.Join(";", lCancelledID, lCancelledID, lEnteredID), String.Join(";", typConnection.dbcConnector.GetDataTable("SELECT [StatusID] FROM [SubcontractorPaymentHeader] ORDER BY [ID]").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
            ' The manifest's status is written as the ID of the Entered payment status, not the
            ' enum code.
            Assert.Equal(lEnteredID, CLng(typConnection.dbcConnector.GetDataTable("SELECT [FinancialStatusID] FROM [TMS_Manifest]").Rows(0)(0)))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Cleared again whatever the outcome, so no later test reuses statuses read from this
            ' database.
            fldStatuses.SetValue(Nothing, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ConsignmentsSupplierInvoiceAndManifestsScanFileAreFiledAndFoundAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A supplier's invoice for consignment 31, filed under its folder, then moved to another.
        Dim typDocument As New cls_ConsignmentInvoiceDocument With {.ConsignmentID = 31, .Reference = "INV-9", .Filename = "inv9.pdf", .FolderName = "2026-03"}
        ' The insert only stores the object. The row is read back next to get it as stored,
        ' including the ID that the update and the lookup by ID use.
        Assert.True(clsConsignmentInvoiceDocument.InsertConsignmentInvoiceDocument(typDocument, typConnection))
        ' The leading space matters because the condition text is appended to the query.
        typDocument = clsConsignmentInvoiceDocument.GetConsignmentInvoiceDocument(" WHERE ConsignmentID = 31", typConnection)
        typDocument.FolderName = "2026-04"
        Assert.True(clsConsignmentInvoiceDocument.UpdateConsignmentInvoiceDocument(typDocument, typConnection))
        Dim typDocRead As cls_ConsignmentInvoiceDocument = clsConsignmentInvoiceDocument.GetConsignmentInvoiceDocument(typDocument.ID, typConnection)
        ' Four fields joined with "|" are compared in one assert, so any field that differs shows
        ' in the failure message.
        Assert.Equal(String.Join("|", 31, "INV-9", "inv9.pdf", "2026-04"), String.Join("|", typDocRead.ConsignmentID, typDocRead.Reference, typDocRead.Filename, typDocRead.FolderName))
        ' A manifest's scanned run sheet, renamed.
        Dim typScan As New cls_ConsignmentScanFile With {.ManifestID = 9, .Filename = "M9.tif", .LastUpdated = #3/2/2026#}
        Assert.True(clsConsignmentScanFile.InsertConsignmentScanFile(typScan, typConnection))
        ' Read back by manifest to get the stored row and its ID before renaming.
        typScan = clsConsignmentScanFile.GetConsignmentScanFile(" WHERE ManifestID = 9", typConnection)
        typScan.Filename = "M9-signed.tif"
        Assert.True(clsConsignmentScanFile.UpdateConsignmentScanFile(typScan, typConnection))
        ' The lookup by ID must return the new file name, which proves the update hit the same
        ' row.
        Assert.Equal("M9-signed.tif", clsConsignmentScanFile.GetConsignmentScanFile(typScan.ID, typConnection).Filename)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReadyConsignmentsAreGroupedByReceiverOntoTodaysOpenParent()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFinEnteredID As Long = clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        ' Here the open parents carry the Entered operational status rather than Confirmed.
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        ' Receiver 21's open parent was entered today, receiver 22's yesterday.
        Dim sParent As String = "INSERT INTO [TMS_Consignment] ([Consignment_Number], [IsConsolidatedParent], [FinancialStatusID], [PhysicalStatusID], [ReceiverID], [DateEntered]) VALUES (@p0, 1, @p1, @p2, @p3, @p4)"
        ' Now marks receiver 21's parent as entered today. Receiver 22's parent is dated one day
        ' back.
        Dim lParentID As Long = Add(typConnection, sParent, "CN-P21", lFinEnteredID, lEnteredID, 21, Now)
        Add(typConnection, sParent, "CN-P22", lFinEnteredID, lEnteredID, 22, Now.AddDays(-1))
        ' The consignments marked ready: two for 21, one for 22, and a cancelled one for 23.
        Dim tblReady As New DataTable
        For Each sColumn As String In {"ID", "ReceiverID", "StatusValue"}
            tblReady.Columns.Add(sColumn, GetType(Long))
        Next
        tblReady.Columns.Add("ReceiverName", GetType(String))
        ' StatusValue holds the enum code itself, not a Param row ID like the database rows above.
        tblReady.Rows.Add(101, 21, eConsignOperStatus.Confirmed, "Acme")
        tblReady.Rows.Add(102, 21, eConsignOperStatus.Confirmed, "Acme")
        tblReady.Rows.Add(103, 22, eConsignOperStatus.Confirmed, "Bolt")
        tblReady.Rows.Add(104, 23, eConsignOperStatus.Cancelled, "Crane")

        ' Unlike the manifest version, this collector takes only the ready rows, with no manifest.
        Dim dicReceivers As Dictionary(Of Long, clsConsolidatedConsignmentFunction.ReceiverInfo) = clsConsolidatedConsignmentFunction.CollectReadyConsignmentItems(New DataView(tblReady), typConnection)

        ' Receiver 23's only row is cancelled, so it gets no entry.
        Assert.Equal({21L, 22L}, dicReceivers.Keys.ToArray())
        Assert.Equal(lParentID, dicReceivers(21).ConsolidatedParentID)
        ' Receiver 21 gets 2 consignments onto today's CN-P21. Receiver 22's parent dated
        ' yesterday is not used, so a new parent is proposed for its single consignment.
        Assert.Equal("Acme - Add 2 consignments to existing: CN-P21," & vbNewLine & "Bolt - Create new with 1 consignments", clsConsolidatedConsignmentFunction.CreateConsolidateInnerMessage(dicReceivers, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ServiceRunOfDevicePickupsProcessesThemThenClosesItsConnection()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Kept locally because the run sets typConnection.dbcConnector to Nothing, and the
        ' connector's final status can only be read through this reference.
        Dim dbcConnector As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler
        ' The device reported its arrival at consignment CN000001's sender.
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000001')")
        ' Stores one device report for the consignment on manifest 9 for the run to pick up.
        Assert.True(clsTMSPOP.InsertTMS_POP(New cls_TMSPOP With {.ReasonNote = "arrived", .ConsignmentID = lConsignmentID, .ManifestID = 9, .DateArrived = #3/2/2026 9:15:00 AM#}, typConnection))
        Dim objRun As New clsTMSPOP
        Dim bComplete As Boolean
        ' The lambda sets the captured local when the run raises ProcessingComplete. The flag is
        ' checked after the run returns.
        AddHandler objRun.ProcessingComplete, Sub(oSender, e) bComplete = True

        ' The result is converted with CBool before the assert.
        Assert.True(CBool(objRun.StartProcessPDAPickups(typConnection)))

        ' Done: the service is told, and the connection it was handed is closed and let go.
        Assert.True(bComplete)
        Assert.Equal(DBConnector.ConnectStatusType.Closed, dbcConnector.ConnectionStatus)
        Assert.Null(typConnection.dbcConnector)
        ' The saved handler is read directly, so the check does not depend on what the run left in
        ' typConnection.
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UndoneConsolidationCancelsTheParentAndFreesItsChildren()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The consignment statuses are kept for the whole process; they are read afresh from this database, and dropped after.
        TransportJobsTests.ClearStatusLists()
        Try
            Dim lFinEnteredID As Long = clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.Entered, ManageParameters.ReturnTypes.NumField1)
            Dim lFinCancelledID As Long = clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
            Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Confirmed, ManageParameters.ReturnTypes.NumField1)
            Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
            Dim typStatuses As New clsConsignmentStatusVar(typConnection)
            ' A confirmed parent with its two children, and an item that points at a child's item.
            Dim sConsignment As String = "INSERT INTO [TMS_Consignment] ([Consignment_Number], [IsConsolidatedParent], [IsConsolidatedChild], [ConsolidatedParentID], [FinancialStatusID], [PhysicalStatusID], [Consignment_Reference], [CustomerName], [CustomerAddress], [CustomerContactName], [SealNo]) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, '', '', '', '', '')"
            ' The parent starts with no parent of its own, at Entered/Confirmed. The empty text
            ' columns are given literal '' values.
            Dim lParentID As Long = Add(typConnection, sConsignment, "CN-P", 1, 0, 0, lFinEnteredID, lConfirmedID)
            For Each sChild As String In {"CN-1", "CN-2"}
                ' Each child points at the parent and starts Cancelled in both statuses. The
                ' asserts after the run show the parent's earlier statuses being copied onto them.
                Add(typConnection, sConsignment, sChild, 0, 1, lParentID, lFinCancelledID, lCancelledID)
            Next
            Dim lLineID As Long = Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@p0)", lParentID)
            ' The parent's item refers to child item 77 through ChildCNItemLineID.
            Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ChildCNItemLineID]) VALUES (@p0, 77)", lLineID)

            ' Returns True once the parent is cancelled and its children and item links are
            ' released.
            Assert.True(clsConsolidatedConsignmentFunction.DeconstructParentConsignment(lParentID, typConnection))

            ' The parent is cancelled; its children are free again with the parent's earlier statuses, still marked as children.
            Dim sStatuses As String = "SELECT [Consignment_Number], [ConsolidatedParentID], [IsConsolidatedChild], [PhysicalStatusID], [FinancialStatusID] FROM [TMS_Consignment] ORDER BY [ID]"
            ' Rows in ID order. The parent takes both Cancelled statuses. Each child loses its
            ' parent ID but keeps IsConsolidatedChild = 1, and takes Confirmed and Entered.
            Assert.Equal(String.Join(";", String.Join("|", "CN-P", 0, 0, lCancelledID, lFinCancelledID), String.Join("|", "CN-1", 0, 1, lConfirmedID, lFinEnteredID), String.Join("|", "CN-2", 0, 1, lConfirmedID, lFinEnteredID)),
                         String.Join(";", typConnection.dbcConnector.GetDataTable(sStatuses).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray))))
            ' The item's link to the child's item is reset to 0.
            Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataTable("SELECT [ChildCNItemLineID] FROM [TMS_CNItemLine]").Rows(0)(0)))
            ' Only the question whether to go on was asked.
            Assert.EndsWith(" clsConsolidatedConsignmentFunction_2", typConnection.chlHandler.GetMessageHistory().TrimEnd())
            ' Exactly one non-empty message line was logged. The run went on past that question,
            ' as the changes above show.
            Assert.Single(typConnection.chlHandler.GetMessageHistory().Split({vbNewLine}, StringSplitOptions.RemoveEmptyEntries))
        Finally
            TransportJobsTests.ClearStatusLists()
        End Try
    End Sub

End Class
