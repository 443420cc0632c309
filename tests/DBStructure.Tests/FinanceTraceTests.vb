Imports System.Text.RegularExpressions

''' <summary>Finance, round 7b: the todo calls the area's tests did not run under a trace (a bulk payment committed, a remittance advice e-mail's PDF); on the stand-in database.</summary>
Public Class FinanceTraceTests

    <Fact>
    Public Sub BulkPaymentSavedAsADraftAndThenCommittedTakesAPaymentNumberInPlaceOfItsFolio()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBulk As New cls_FMS_CreditorPayment_Bulk With {.PaymentDate = #3/25/2026#, .PaymentsDueUptoDate = #3/31/2026#, .PaymentReference = "March run", .TotalAmount = 350, .Cheque_Auto_AccountID = 5}
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCreditorPayment_Bulk.GetSQL_InsertCreditorPayment_Bulk(typBulk, False, typConnection)))
        Dim typDraft As cls_FMS_CreditorPayment_Bulk = clsCreditorPayment_Bulk.GetFMS_CreditorPayment_Bulk(" WHERE [PaymentReference] = 'March run'", typConnection)
        Assert.Equal({"BF0001", ""}, {typDraft.FolioNo, typDraft.PaymentNo})
        typDraft.ApprovedDate = #3/26/2026#

        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCreditorPayment_Bulk.GetSQL_UpdateCreditorPayment_Bulk(typDraft, True, typConnection)))

        Dim typCommitted As cls_FMS_CreditorPayment_Bulk = clsCreditorPayment_Bulk.GetFMS_CreditorPayment_Bulk(typDraft.ID, typConnection)
        Assert.Equal({"", "BP0001"}, {typCommitted.FolioNo, typCommitted.PaymentNo})
        Assert.Equal(typConnection.chlHandler.UserID, typCommitted.ApprovedBy)
        Assert.Equal(#3/26/2026#, typCommitted.ApprovedDate)
        Assert.Equal(350.0, typCommitted.TotalAmount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RemittanceEmailAttachesItsPaymentsAdvicePrintedToPdfUnderTheLinesFileName()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorPaymentsHeader] ([PaymentNo], [TotalAmount]) VALUES ('P55', 120)"))
        Dim lPaymentID As Long = typConnection.dbcConnector.Identity()
        For Each lHeaderID In {lPaymentID, lPaymentID, lPaymentID + 1}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorPaymentsLines] ([CreditorPaymentsHeaderID], [PaymentReference]) VALUES (@ID, 'INV')", New Hashtable From {{"@ID", lHeaderID}}))
        Next
        ' The advice layout: one page a line of the payment it is handed.
        Assert.True(clsPrintingFormat.InsertPrintingFormat(New cls_PrintingFormat With {.Name = "REMITTANCE_ADVICE_PRINT", .LastUpdated = Now,
            .Report = "<REPORT WIDTH=""210"" HEIGHT=""297""><HEADER HEIGHT=""20""/><BODY HEIGHT=""50"" REPEAT=""TRUE"" REPEAT-ROW-HEIGHT=""50""><DATA X=""10"" WIDTH=""50"" HEIGHT=""6"">PaymentReference</DATA></BODY><FOOTER HEIGHT=""10""/></REPORT>",
            .SQL_Statement = "<|START|=Table>SELECT [PaymentReference] FROM [FMS_CreditorPaymentsLines] WHERE [CreditorPaymentsHeaderID] = %PaymentID%<|END|>"}, typConnection))
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "FinanceTraceTests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)
        Try
            Dim lstAttachments As List(Of Net.Mail.Attachment) = clsEmail_RemittanceAdvice.GetMailAttachment(sFolder, New cls_EmailLogLines With {.RefID = lPaymentID, .TextField3 = "RA_P55.pdf"}, typConnection)

            Assert.Equal("RA_P55.pdf", Assert.Single(lstAttachments).Name)
            lstAttachments(0).Dispose()
            Assert.Equal(2, Regex.Matches(File.ReadAllText(sFolder & "RA_P55.pdf", System.Text.Encoding.GetEncoding(28591)), "/Type\s*/Page(?![s\w])").Count)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            Directory.Delete(sFolder, True)
        End Try
    End Sub

End Class
