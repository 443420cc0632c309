''' <summary>Finance, a bulk payment committed and a remittance advice e-mail's PDF; on the stand-in database.</summary>
Public Class FinanceBulkPaymentAndRemittanceTests

    <Fact>
    Public Sub BulkPaymentSavedAsADraftAndThenCommittedTakesAPaymentNumberInPlaceOfItsFolio()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBulk As New cls_FMS_CreditorPayment_Bulk With {.PaymentDate = #3/25/2026#, .PaymentsDueUptoDate = #3/31/2026#, .PaymentReference = "March run", .TotalAmount = 350, .Cheque_Auto_AccountID = 5}
        ' The False flag makes the insert SQL a draft; CompleteTransaction runs the built
        ' statements as one transaction.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCreditorPayment_Bulk.GetSQL_InsertCreditorPayment_Bulk(typBulk, False, typConnection)))
        Dim typDraft As cls_FMS_CreditorPayment_Bulk = clsCreditorPayment_Bulk.GetFMS_CreditorPayment_Bulk(" WHERE [PaymentReference] = 'March run'", typConnection)
        ' A draft carries only a folio number, BF0001 for the first one, and has no payment
        ' number.
        Assert.Equal({"BF0001", ""}, {typDraft.FolioNo, typDraft.PaymentNo})
        typDraft.ApprovedDate = #3/26/2026#

        ' With True the update commits the draft, as the asserts below show: the folio is cleared,
        ' BP0001 is given, and the current user is recorded as approver with the date set above.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCreditorPayment_Bulk.GetSQL_UpdateCreditorPayment_Bulk(typDraft, True, typConnection)))

        Dim typCommitted As cls_FMS_CreditorPayment_Bulk = clsCreditorPayment_Bulk.GetFMS_CreditorPayment_Bulk(typDraft.ID, typConnection)
        Assert.Equal({"", "BP0001"}, {typCommitted.FolioNo, typCommitted.PaymentNo})
        Assert.Equal(typConnection.chlHandler.UserID, typCommitted.ApprovedBy)
        Assert.Equal(#3/26/2026#, typCommitted.ApprovedDate)
        Assert.Equal(350.0, typCommitted.TotalAmount)
        ' The committed payment (a payment number, no folio) takes a corrected amount through the plain update.
        typCommitted.TotalAmount = 360
        ' The plain update writes the new amount of 360 over the committed payment, and the read
        ' back below checks it.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCreditorPayment_Bulk.GetSQL_Update_FMS_CreditorPayment_Bulk_NonML(typCommitted, typConnection)))
        Assert.Equal(360.0, clsCreditorPayment_Bulk.GetFMS_CreditorPayment_Bulk(typDraft.ID, typConnection).TotalAmount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RemittanceEmailAttachesItsPaymentsAdvicePrintedToPdfUnderTheLinesFileName()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorPaymentsHeader] ([PaymentNo], [TotalAmount]) VALUES ('P55', 120)"))
        Dim lPaymentID As Long = typConnection.dbcConnector.Identity()
        ' Two lines belong to P55 and one belongs to the next header ID, which has no row, so the
        ' advice has to pick its lines by their header.
        For Each lHeaderID In {lPaymentID, lPaymentID, lPaymentID + 1}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorPaymentsLines] ([CreditorPaymentsHeaderID], [PaymentReference]) VALUES (@ID, 'INV')", New Hashtable From {{"@ID", lHeaderID}}))
        Next
        ' Each run gets a new folder. It ends in a separator because the PDF path below is built
        ' by appending the file name.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "FinanceBulkPaymentAndRemittanceTests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)
        Try
            ' RefID picks the payment header, and TextField3 gives the attachment's file name.
            Dim lstAttachments As List(Of Net.Mail.Attachment) = clsEmail_RemittanceAdvice.GetMailAttachment(sFolder, New cls_EmailLogLines With {.RefID = lPaymentID, .TextField3 = "RA_P55.pdf"}, typConnection)

            Assert.Equal("RA_P55.pdf", Assert.Single(lstAttachments).Name)
            ' Disposing the attachment ends its hold on the PDF before the page is read and the
            ' folder is deleted.
            lstAttachments(0).Dispose()
            ' On the shipped layout: the payment's number at the top right, a row under the header for each of its two lines
            ' (from 50 mm down, 6 mm a row) and none for the other payment's line.
            Dim bmpPage As Drawing.Bitmap = Assert.Single(PrintedPage.PdfPages(sFolder & "RA_P55.pdf"))
            Assert.True(PrintedPage.HasInk(bmpPage, 150, 10, 50, 7))
            ' Rows sit at 50 and 56 mm; the next slot, 50 + 2 × 6 = 62 mm, must stay blank because
            ' the third line belongs to another payment.
            Assert.True(PrintedPage.HasInk(bmpPage, 10, 50, 40, 5))
            Assert.True(PrintedPage.HasInk(bmpPage, 10, 56, 40, 5))
            Assert.False(PrintedPage.HasInk(bmpPage, 10, 62, 40, 5))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' The recursive delete removes the PDF along with the folder, even when an assert has
            ' failed.
            Directory.Delete(sFolder, True)
        End Try
    End Sub

End Class
