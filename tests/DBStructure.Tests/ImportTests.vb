''' <summary>
''' Imports on the stand-in database: templates made from a pricing code, import mappings and data-map layouts.
''' </summary>
Public Class ImportTests

    <Fact>
    Public Sub TemplateFromAQuantityBreakPricingCodeSendsItsColumnsStraightIntoThePricingTablesAndSavesAFilesRates()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A quantity break pricing code and its pricing type (TextField3).
        Dim lPricingTypeID As Long = TestDatabase.AddParam(typConnection, "PRICING_TYPE", "STORAGE", 1)
        ' The pricing type's ID is passed through CStr so it can be stored in the text field
        ' TextField3. FlagField1 is set on this pricing code, and the field targets checked at the
        ' end follow the quantity break routing (NumField8).
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1], [TextField3]) VALUES ('PRICING_CODE', 'PALLET', 'Pallet storage', 1, @Type)", New Hashtable From {{"@Type", CStr(lPricingTypeID)}}))
        ' Identity is read straight after the insert, before any other statement can change it.
        Dim lPricingCodeID As Long = typConnection.dbcConnector.Identity
        Dim lTemplateID As Long
        ' The signed-in user, as the calling program sets it.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, 1)

        Using objImport As New clsImport(clsImport.enumImportGenDestinationType.Pricing, typConnection)
            ' The first import object only builds the template, and the new template's ID comes
            ' back through the ByRef lTemplateID.
            Assert.True(objImport.CreateTemplateFromPricingCode(lPricingCodeID, lTemplateID))
        End Using
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "ImportTests-" & Guid.NewGuid().ToString("N") & ".csv")
        ' The file's header row is built from the template's field names in ID order. The query
        ' does not filter by template, so it relies on this being the only template in the
        ' database.
        Dim sCols = String.Join(",", typConnection.dbcConnector.GetDataSet("SELECT [TextField1] FROM [Param] WHERE [Param] = 'IMPORT_TEMPLATE_FIELDS' ORDER BY [ID]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
        ' There is one data row, matched to the header by position: three date columns, three
        ' empty columns, then the four numbers 1, 10, 2.5 and 5 that are checked after saving.
        File.WriteAllText(sFile, sCols & vbCrLf & "01/07/2026,01/07/2027,01/06/2027,,,,1,10,2.5,5" & vbCrLf)
        Using objImport As New clsImport(clsImport.enumImportGenDestinationType.Pricing, typConnection)
            ' TemplateID is set before LoadInputFile so the file is read against this template's
            ' columns.
            objImport.TemplateID = lTemplateID
            Assert.True(objImport.LoadInputFile(sFile))
            Dim grdImported As New ICSGrid.XtraDBGrid
            ' ProcessImportedTable works on a grid view, so the sequence here is load the file,
            ' show it in a grid, process the grid's view, then save.
            objImport.DisplayInGrid(grdImported)
            Assert.True(objImport.ProcessImportedTable(CType(grdImported.MainView, ICSGrid.XtraDBGridView)))
            Assert.Equal(1L, objImport.ImportValidRows)
            Assert.True(objImport.CanSave)
            Assert.True(objImport.SaveImportedTable(True))
        End Using
        File.Delete(sFile)
        ' The file's rates are saved under the pricing code: its effective date and its quantity break.
        Dim dtbSaved As DataTable = typConnection.dbcConnector.GetDataSet("SELECT H.[PricingCodeID], Q.[QtyFrom], Q.[QtyTo], Q.[ValuePerUnit], Q.[FixedValue] FROM [PricingHeader] H INNER JOIN [PricingEffectiveDate] E ON E.[PricingHeaderID] = H.[ID] INNER JOIN [PricingQuantityBreak] Q ON Q.[PricingEffectiveDateID] = E.[ID]").Tables(0)
        ' The inner joins chain header to effective date to quantity break, so a row appears only
        ' if all three levels were saved.
        Assert.Equal(1, dtbSaved.Rows.Count)
        Assert.Equal(lPricingCodeID, CLng(dtbSaved.Rows(0)("PricingCodeID")))
        ' The decimals are compared as an array, in the column order listed.
        Assert.Equal({1D, 10D, 2.5D, 5D}, {"QtyFrom", "QtyTo", "ValuePerUnit", "FixedValue"}.Select(Function(c) CDec(dtbSaved.Rows(0)(c))).ToArray)

        ' Each field: where its value goes for a plain pricing code (NumField9) and for a quantity break one (NumField8).
        Dim dtbFields As DataTable = typConnection.dbcConnector.GetDataSet("SELECT F.[TextField1] AS [Column], D.[TextField1] + '.' + D.[TextField2] AS [Direct], Q.[TextField1] + '.' + Q.[TextField2] AS [QtyBk] FROM [Param] F LEFT JOIN [Param] D ON D.[ID] = F.[NumField9] LEFT JOIN [Param] Q ON Q.[ID] = F.[NumField8] WHERE F.[Param] = 'IMPORT_TEMPLATE_FIELDS' AND F.[NumField1] = @Template ORDER BY F.[ID]", New Hashtable From {{"@Template", lTemplateID}}).Tables(0)
        ' Each value is "direct|quantity break". In SQL a NULL target makes the whole
        ' concatenation NULL, and ToString turns that into an empty side of the pair.
        Dim dicFields = dtbFields.Rows.Cast(Of DataRow).ToDictionary(Function(r) r("Column").ToString, Function(r) r("Direct").ToString & "|" & r("QtyBk").ToString)
        Assert.Equal("PricingEffectiveDate.EffectiveDate|PricingEffectiveDate.EffectiveDate", dicFields("Effective date"))
        Assert.Equal("PricingEffectiveDate.MaximumQtyTypeEnum|PricingEffectiveDate.MaximumQtyTypeEnum", dicFields("Max Qty Type"))
        ' Quantity from has no direct target, which leaves the left side empty.
        Assert.Equal("|PricingQuantityBreak.QtyFrom", dicFields("QTY FROM"))
        ' Fixed value goes to the effective date for a plain pricing code but to the quantity
        ' break row for this one.
        Assert.Equal("PricingEffectiveDate.FixedValue|PricingQuantityBreak.FixedValue", dicFields("Fixed Value"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CreditorInvoiceImportedWithoutTaxInclusiveAmountsTakesItsTotalsFromTheLineAmounts()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The invoice is declared outside the Using block so it can still be checked after the
        ' import object is disposed.
        Dim typInvoice As cls_FMS_CreditorInvoice = Nothing
        ' SHOW_TAXINCLUSIVE is not set, so the line amount is the whole line and the header's zero gross is taken from the lines.
        Using objImport As clsImport = LoadCreditorInvoiceFile(typConnection, "ACME,Acme,INV-8,01/07/2026,31/07/2026,0,0,0,HO,6100,Freight,Carriage,100")
            Dim grdImported As New ICSGrid.XtraDBGrid
            objImport.DisplayInGrid(grdImported)
            Assert.True(objImport.ProcessImportedTable(CType(grdImported.MainView, ICSGrid.XtraDBGridView)))
            Assert.True(objImport.SaveImportedTable(True))
            ' ImportedClass is read before disposal, and only the returned invoice object is used
            ' after the block ends.
            typInvoice = CType(objImport.ImportedClass, cls_FMS_CreditorInvoice)
        End Using

        ' Gross and nett both equal the single line amount of 100, and tax stays 0 even though the
        ' file gives 0 for all three header amounts.
        Assert.Equal({100D, 100D, 0D}, {CDec(typInvoice.GrossAmount), CDec(typInvoice.NettAmount), CDec(typInvoice.TaxAmount)})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CreditorInvoiceWhoseFirstRowHasAnUnreadableGrossFlagsTheRow()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The gross column has a letter O between its digits, so it cannot be read as an amount.
        Using objImport As clsImport = LoadCreditorInvoiceFile(typConnection, "ACME,Acme,INV-9,01/07/2026,31/07/2026,1O0,100,0,HO,6100,Freight,Carriage,100")
            Dim grdImported As New ICSGrid.XtraDBGrid
            objImport.DisplayInGrid(grdImported)
            ' Processing returns False and counts the row as skipped; the import does not fail
            ' with an error.
            Assert.False(objImport.ProcessImportedTable(CType(grdImported.MainView, ICSGrid.XtraDBGridView)))
            Assert.Equal(1L, objImport.ImportSkippedRows)
        End Using
        ' The row is marked in the grid; nothing goes wrong to report.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A creditor with a freight account at head office, and a creditor invoice file of one line loaded for import.</summary>
    Private Shared Function LoadCreditorInvoiceFile(typConnection As clsConnectionVars, sLine As String) As clsImport
        ' TransportManifestJobsTests.Add runs an insert and returns its identity; that identity is
        ' used below for the account ID.
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Creditor] ([Code], [Name]) VALUES ('ACME', 'Acme')")
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FMS_GL_Location] ([Code], [Description]) VALUES ('HO', 'Head office')")
        Dim lAccountID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FMS_Account] ([AccountName]) VALUES ('Freight')")
        ' @p0 takes the first extra argument to Add, which links the GL account number to the new
        ' account.
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FMS_GL_Account] ([GL_AccountNo], [AccountID]) VALUES ('6100', @p0)", lAccountID)
        ' The handler is given a session for user 1 before the import object is created.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, 1)
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "ImportTests-" & Guid.NewGuid().ToString("N") & ".csv")
        ' The header names are the column names the creditor invoice import reads. Each test
        ' supplies its own data row through sLine.
        File.WriteAllText(sFile, "CR Code,Creditor,Invoice No,Invoice Date,Due Date,Gross,Nett,Tax,Location,Account No,Account Name,Description,Line Amount" & vbCrLf & sLine & vbCrLf)
        Dim objImport As New clsImport(clsImport.enumImportGenDestinationType.CreditorInvoice, typConnection)
        Assert.True(objImport.LoadInputFile(sFile))
        ' The file is deleted as soon as it is loaded, so the loaded contents must already be held
        ' by the import object. The caller owns the returned object and disposes of it.
        File.Delete(sFile)
        Return objImport
    End Function

End Class
