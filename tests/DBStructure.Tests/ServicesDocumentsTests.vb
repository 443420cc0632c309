''' <summary>
''' The services' document records on the stand-in database: reprint audit entries, address correction
''' rules and third-party documents with their lines.
''' </summary>
Public Class ServicesDocumentsTests

    <Fact>
    Public Sub ReprintsAreAuditedPerDocumentAndTheLatestEntryRead()
        ' Each test opens its own connection; the empty message history checked at the end shows
        ' that none of the calls logged an error or warning through the connection's handler.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Keys are document reference IDs and values are their print counts, so 101 was printed
        ' once and 102 three times. The read of 102 below expects the count 3 from this
        ' dictionary.
        Dim dicPrinted As New Dictionary(Of Long, Integer) From {{101, 1}, {102, 3}}

        ' The 7 and the 4 come back below as AuthorisationUserID and ReprintReasonID. This shows
        ' which argument fills which field, and that the manual reason is stored with each entry.
        Assert.True(clsRePrintAuditLog.InsertRePrintEntries(enumICSFormsReportItem.Consignment, 7, 4, "Torn label", dicPrinted, typConnection))

        ' The entry is looked up by report item and reference ID together, so the count read back
        ' is the one given for 102, not the one for 101.
        Dim typRead As cls_RePrintAuditLog = clsRePrintAuditLog.GetRePrintAuditLog(enumICSFormsReportItem.Consignment, 102, typConnection)
        Assert.Equal(3, typRead.PrintCount)
        Assert.Equal(7L, typRead.AuthorisationUserID)
        Assert.Equal(4L, typRead.ReprintReasonID)
        Assert.Equal("Torn label", typRead.ManualReason)
        ' The same reference under another report item finds nothing, which shows the lookup is
        ' keyed on the report item too. A miss returns an object whose ID is 0 rather than
        ' Nothing.
        Assert.Equal(0L, clsRePrintAuditLog.GetRePrintAuditLog(enumICSFormsReportItem.Consignment_Label, 102, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AddressCorrectionRulesAreSavedOnceAndApplied()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A STATE parameter is added and its ID is used as the rule's state fix. The apply step
        ' below reports it back as the parameter's code through _StateFixCode.
        Dim lStateID As Long = TestDatabase.AddParam(typConnection, "STATE", "NSW", 0)
        ' Name, Address and Suburb are the fields a rule matches on, and the Fix fields are what a
        ' match is corrected to. Here the address and suburb change and the name stays the same.
        Dim typRule As New cls_AddressCorrection With {.Name = "Acme", .Address = "1 Main St", .Suburb = "Sprngfield",
                                                      .NameFix = "Acme", .AddressFix = "1 Main Street", .SuburbFix = "Springfield", .StateIDFix = lStateID}
        ' A rule that changes nothing is refused.
        Assert.False(clsAddressCorrection.QuickSaveAddressCorrectionRule(New cls_AddressCorrection With {.Name = "Acme", .Address = "1 Main St", .NameFix = "Acme", .AddressFix = "1 Main St"}, typConnection))

        ' This rule saves because its fixes differ from its match fields, unlike the refused one
        ' above.
        Assert.True(clsAddressCorrection.QuickSaveAddressCorrectionRule(typRule, typConnection))
        ' Saving the same match again overwrites the rule.
        Assert.True(clsAddressCorrection.QuickSaveAddressCorrectionRule(New cls_AddressCorrection With {.Name = "Acme", .Address = "1 Main St", .Suburb = "Sprngfield",
                                                                                                      .NameFix = "Acme", .AddressFix = "1 Main Street", .SuburbFix = "Springfield", .PostCodeFix = "2000", .StateIDFix = lStateID}, typConnection))
        ' There is one row after two successful saves with the same match. The second save
        ' replaced the first rather than adding a row, and the refused rule added nothing.
        Assert.Equal(1, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [AddressCorrection]").Rows.Count)

        ' Apply takes only the match fields of an address and returns the stored fixes. The post
        ' code 2000 was only in the overwriting save, so it is the replacing rule that is applied.
        Dim typFixed As cls_AddressCorrection = clsAddressCorrection.Apply_AddressCorrection(New cls_AddressCorrection With {.Name = "Acme", .Address = "1 Main St", .Suburb = "Sprngfield"}, typConnection)
        Assert.Equal("1 Main Street", typFixed.AddressFix)
        Assert.Equal("Springfield", typFixed.SuburbFix)
        Assert.Equal("2000", typFixed.PostCodeFix)
        ' The state fix is returned as the parameter's code, here NSW, as well as the stored ID.
        Assert.Equal("NSW", typFixed._StateFixCode)
        ' Another name matches no rule.
        Assert.Equal("", clsAddressCorrection.Apply_AddressCorrection(New cls_AddressCorrection With {.Name = "Other", .Address = "1 Main St", .Suburb = "Sprngfield"}, typConnection).AddressFix)

        ' isExist returns the ID of the rule whose match fields equal these, which the read and
        ' the delete below then use.
        Dim lRuleID As Long = clsAddressCorrection.isExist_AddressCorrection(New cls_AddressCorrection With {.Name = "Acme", .Address = "1 Main St", .Suburb = "Sprngfield"}, typConnection)
        Assert.Equal("2000", clsAddressCorrection.GetAddressCorrection(lRuleID, typConnection).PostCodeFix)
        Assert.True(clsAddressCorrection.Delete_AddressCorrection(lRuleID, typConnection))
        ' After the delete, a read of the old ID returns an empty object with ID 0 rather than
        ' failing.
        Assert.Equal(0L, clsAddressCorrection.GetAddressCorrection(lRuleID, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAddressCorrectionRuleForAPostcodeOverridesTheRuleForAnyPostcode()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The rule for postcode 2000 is saved first, the broader rule for any postcode after it.
        Assert.True(clsAddressCorrection.QuickSaveAddressCorrectionRule(New cls_AddressCorrection With {.Name = "Acme", .Address = "1 Main St", .Suburb = "Sprngfield", .PostCode = "2000",
                                                                                                      .NameFix = "Acme", .AddressFix = "1 Main St", .SuburbFix = "Springfield"}, typConnection))
        ' These are the same match fields without a post code. The test expects this to be kept as
        ' a separate rule, not to overwrite the rule for 2000.
        Assert.True(clsAddressCorrection.QuickSaveAddressCorrectionRule(New cls_AddressCorrection With {.Name = "Acme", .Address = "1 Main St", .Suburb = "Sprngfield",
                                                                                                      .NameFix = "Acme", .AddressFix = "1 Main St", .SuburbFix = "Springvale"}, typConnection))

        ' Post code 2000 still gets the postcode-specific fix, although the broader rule was saved
        ' later, so a rule with a matching post code is chosen over one with none.
        Assert.Equal("Springfield", clsAddressCorrection.Apply_AddressCorrection(New cls_AddressCorrection With {.Name = "Acme", .Address = "1 Main St", .Suburb = "Sprngfield", .PostCode = "2000"}, typConnection).SuburbFix)
        ' Post code 3000 has no rule of its own, so the rule saved without a post code applies and
        ' gives Springvale.
        Assert.Equal("Springvale", clsAddressCorrection.Apply_AddressCorrection(New cls_AddressCorrection With {.Name = "Acme", .Address = "1 Main St", .Suburb = "Sprngfield", .PostCode = "3000"}, typConnection).SuburbFix)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A third-party document's lines, as their callers read them.</summary>
    Private Shared Function ReadLines(lDocumentID As Long, typConnection As clsConnectionVars) As String()
        ' The document's lines are selected through the class's own SQL builder with a WHERE on
        ' the document ID. ORDER BY [ID] keeps them in insertion order, so the array comparisons
        ' in the tests are stable.
        Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(clsThirdPartyDocumentLine.GetSQL_ThirdPartyDocumentLine(typConnection, " WHERE [ThirdPartyDocumentID] = " & lDocumentID & " ORDER BY [ID]"))
        ' Each row index is populated into a line object and formatted as product and quantity.
        ' For example, BOLT10 with quantity 5 gives "BOLT10 x 5".
        Return Enumerable.Range(0, dtsLines.Tables(0).Rows.Count).Select(Function(i)
                                                                              Dim typLine = clsThirdPartyDocumentLine.Populate_ThirdPartyDocumentLine(dtsLines, typConnection, i)
                                                                              Return typLine.ProductNumber & " x " & typLine.Quantity
                                                                          End Function).ToArray
    End Function

    <Fact>
    Public Sub ThirdPartyDocumentIsSavedWithItsAddressesAndLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' This looks up the ID of the ADDRESS group among the client preference group names.
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        ' A Yes default is stored for the ADDRESS group's DO_NOT_AUTOMATICALLY_GEOCODE preference
        ' before the document and its two addresses are saved.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DO_NOT_AUTOMATICALLY_GEOCODE', @YesID)",
                                                       New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}}))
        ' Both addresses are given as objects rather than IDs. The insert saves them, and the read
        ' below finds the destination through DestinationAddressID.
        Dim typDocument As New cls_ThirdPartyDocument With {.InvoiceNumber = "TP-500", .InvoiceDate = #2026-04-30#, .BillToName = "Acme Pty Ltd", .TotalAmount = 55,
                                                           .BillToAddress = New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"},
                                                           .DestinationAddress = New cls_Address With {.Address = "9 Dock Road", .Suburb = "Port", .Postcode = "2001"}}
        typDocument.ThirdPartyDocumentLines.Add(New cls_ThirdPartyDocumentLine With {.ProductNumber = "BOLT10", .Quantity = 5, .UnitPrice = 10})

        ' The message history is passed as the assertion's message, so a failed insert shows what
        ' the services logged.
        Assert.True(clsThirdPartyDocument.InsertThirdPartyDocument(typDocument, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' The insert fills typDocument.ID, which both the read and the line query use.
        Dim typRead As cls_ThirdPartyDocument = clsThirdPartyDocument.GetThirdPartyDocument(typDocument.ID, typConnection)
        Assert.Equal("TP-500", typRead.InvoiceNumber)
        Dim typAddress As New cls_Address
        ' GetAddress fills the object passed in from the stored destination address ID, which
        ' shows the address was saved as its own record.
        clsAddress.GetAddress(typConnection, typRead.DestinationAddressID, typAddress)
        Assert.Equal("9 Dock Road", typAddress.Address)
        Assert.Equal({"BOLT10 x 5"}, ReadLines(typDocument.ID, typConnection))
        Assert.True(clsThirdPartyDocument.IsExist_ThirdPartyDocument("TP-500", typConnection))
        ' Passing the document's own ID as the third argument leaves that document out. An invoice
        ' number therefore counts as taken only when another document holds it.
        Assert.False(clsThirdPartyDocument.IsExist_ThirdPartyDocument("TP-500", typConnection, typDocument.ID))

        ' The saved line is updated and a new one added.
        typDocument.ThirdPartyDocumentLines(0).Quantity = 6
        ' The first line was saved by the insert, while this one is new, so the update has to both
        ' change the first line and insert the second.
        typDocument.ThirdPartyDocumentLines.Add(New cls_ThirdPartyDocumentLine With {.ProductNumber = "NUT10", .Quantity = 6})
        Assert.True(clsThirdPartyDocument.UpdateThirdPartyDocument(typDocument, typConnection))
        ' Two lines rather than three show that the saved BOLT10 line was updated in place, going
        ' from 5 to 6, and not inserted again.
        Assert.Equal({"BOLT10 x 6", "NUT10 x 6"}, ReadLines(typDocument.ID, typConnection))
        ' The line existence check looks a line up by its product number alone.
        Assert.True(clsThirdPartyDocumentLine.IsExist_ThirdPartyDocumentLine("NUT10", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
