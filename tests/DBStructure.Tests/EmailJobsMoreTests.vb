''' <summary>
''' The e-mail builders of the queue run that EmailJobsTests leaves: the transport documents and
''' alerts, the data wizard and a sales quote's pro forma invoice.
''' </summary>
Public Class EmailJobsMoreTests

    ''' <summary>A consignment for the debtor, saved and numbered through the class's own call; returns it.</summary>
    Private Shared Function AddConsignment(typConnection As clsConnectionVars, lDebtorID As Long) As cls_TMS_Consignment
        TransportTests.SeedConsignmentNumbering(typConnection)
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = #2026-03-02#, .DebtorID = lDebtorID, .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders"}
        typConsignment.SenderAddress = New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}
        typConsignment.ReceiverAddress = New cls_Address With {.Address = "9 High Street", .Suburb = "Shelbyville", .Postcode = "3000"}
        typConsignment.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 4, .Weight = 120.5D}}
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
        Return typConsignment
    End Function

    <Fact>
    Public Sub AConsignmentNoteIsMailedToItsDebtor()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.Consignment, EnumEmailLogDetailRunType.ConsignmentNote)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.Consignment_ForDebtor, "MAILMERGE_CONSIGNMENT", "Consignment <<CONSIGNMENTNO>> for <<CUSTOMERNO>>", "CN_<<CONSIGNMENTNO>>")
        Dim typConsignment As cls_TMS_Consignment = AddConsignment(typConnection, EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "freight@acme.test"))

        Assert.True(New clsEmailLog.Consignment(typConnection).EmailConsignment(typConsignment.ID, clsEmail_Consignment.EnumConsignmentEmailType.ForDebtor, typConsignment.Consignment_Number))

        EmailJobsTests.AssertQueued(typConnection, sFolder, "Consignment CN000001 for ACME", "CN_CN000001.pdf", "freight@acme.test")
    End Sub

End Class
