''' <summary>
''' Round 7 of the services (issue #18): the decisions on last round's open items, and the todo calls no test named yet,
''' on the stand-in database.
''' </summary>
Public Class ServicesRoundSevenTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub APickupInTransitAlertIsSentWithTheConsignmentPrintedIntoItsAttachment()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        TransportTests.SeedConsignmentNumbering(typConnection)
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = #2026-03-02#, .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders",
            .ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 4, .Weight = 120.5D}}}
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
        Assert.True(clsPrintingFormat.InsertPrintingFormat(New cls_PrintingFormat With {.Name = "TMS_Consignment", .LastUpdated = Now,
            .Report = "<REPORT WIDTH=""210"" HEIGHT=""297""><HEADER HEIGHT=""20""/><BODY HEIGHT=""50"" REPEAT=""TRUE"" REPEAT-ROW-HEIGHT=""10""><DATA X=""10"" WIDTH=""50"" HEIGHT=""6"">Consignment_Number</DATA></BODY><FOOTER HEIGHT=""10""/></REPORT>",
            .SQL_Statement = "<|START|=Table>SELECT [Consignment_Number], [Consignment_Reference] FROM [TMS_Consignment] WHERE [ID] = %ConsignmentID%<|END|>"}, typConnection))
        Dim typLine As New cls_EmailLogLines With {.RefID = typConsignment.ID, .TextField3 = "CN_" & typConsignment.Consignment_Number}
        Dim lstAttachments As List(Of System.Net.Mail.Attachment) = Nothing
        Dim bPreviewShown As Boolean

        AreaPrintTests.PreviewMarkup(typConnection, Sub() lstAttachments = New clsEmail_ConsignPickupInTransitAlert().GetMailAttachments(typLine, typConnection), bPreviewShown)

        Assert.False(bPreviewShown)
        Assert.Equal("CN_CN000001.pdf %PDF", lstAttachments.Single().Name & " " & New IO.StreamReader(lstAttachments.Single().ContentStream).ReadToEnd().Substring(0, 4))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAccountsEmailListIsCheckedAsItsGridShowsIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim objEmail As New clsEmail
        Using grdEmails As New Windows.Forms.DataGrid
            objEmail.SetTableStyle(grdEmails, typConnection)
            Dim typKept As New cls_Email With {.EmailTypeID = 3, .EmailAddress = "accounts@acme.test", .IsDefault = 1}
            ' A removed row's default does not count against the kept one.
            Assert.True(objEmail.ValidateEmail({typKept, New cls_Email With {.EmailTypeID = 3, .EmailAddress = "old@acme.test", .IsDefault = 1, ._IsDeleted = True}}, typConnection))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

            Assert.False(objEmail.ValidateEmail({typKept, New cls_Email With {.EmailTypeID = 4, .EmailAddress = "sales@acme.test", .IsDefault = 1}}, typConnection))
            Assert.EndsWith(" Email_1", typConnection.chlHandler.GetMessageHistory())
        End Using
    End Sub

End Class
