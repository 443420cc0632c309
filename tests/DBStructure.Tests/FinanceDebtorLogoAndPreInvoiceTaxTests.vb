''' <summary>Finance, a debtor's logo cleared while working in another language, and a pre-invoice's tax recalculated on its total; on the stand-in database.</summary>
Public Class FinanceDebtorLogoAndPreInvoiceTaxTests

    <Fact>
    Public Sub DebtorLogoClearedWhileWorkingInAnotherLanguageIsRemoved()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        AddParam(typConnection, "SYS_PREFERENCES", "LANGCOMBO", 0, 1)
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D001", .DebtorName = "Acme Stores"}
        ' A 3 × 2 bitmap is enough for a logo that is not empty; it is disposed at End Using,
        ' after the insert has stored it.
        Using bmpLogo As New System.Drawing.Bitmap(3, 2)
            typDebtor.Logo = bmpLogo
            ' The change flag is set together with the image, here and again before the save
            ' below.
            typDebtor._LogoHasChanged = True
            Assert.True(clsDebtor.InsertDebtor(typDebtor, typConnection))
        End Using
        Assert.NotNull(clsDebtor.GetDebtorLogo(CInt(typDebtor.ID), typConnection))

        ' The user works in the second language and takes the logo off.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        ' The debtor is read back while the second language is current, and the save works on what
        ' this read returns.
        Dim typDebtorRead As cls_Debtor = clsDebtor.GetDebtor(typDebtor.ID, typConnection)
        typDebtorRead.Logo = Nothing
        typDebtorRead._LogoHasChanged = True
        ' The debtor is saved in edit mode, and the message history is the failure text.
        Assert.True(clsDebtor.SaveDebtor(typDebtorRead, ICS_Enums.enumFormOpeningMode.MODE_EDIT, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' A null logo read back shows that the save removed the stored image.
        Assert.Null(clsDebtor.GetDebtorLogo(CInt(typDebtor.ID), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PreInvoiceTaxIsRecalculatedOnTheTotalWhenTheSettingIsYes()
        ' The private shared _typWMSDefaults is cleared first so the defaults are read fresh from
        ' this connection, with the preference added below; Finally clears it again so later tests
        ' do not start with this test's values.
        Dim fldDefaults As Reflection.FieldInfo = GetType(clsPreInvoiceHeader).GetField("_typWMSDefaults", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        fldDefaults.SetValue(Nothing, Nothing)
        Try
            Dim typConnection As clsConnectionVars = TestDatabase.Connect()
            ' The inner AddParam creates a TAX row GST20 at 20 and returns its ID, and the
            ' BAS_DEFAULT_TAX row then points to it as the default tax.
            AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", AddParam(typConnection, "TAX", "GST20", 20), enumParameterStatus.psACTIVE)
            ProductTests.AddPreference(typConnection, "WMS_GEN_DEFAULTS", "WMS_CALC_TAX_ON_TOTAL", clsYesNoVar.Yes(typConnection))
            Dim typPreInvoice As New cls_FMS_PreInvoiceHeader With {.CustID = 7, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = #3/31/2026#}
            Assert.True(clsPreInvoiceHeader.InsertFMS_PreInvoiceHeader(typPreInvoice, typConnection))
            ' The only header in the table is the one just inserted, so its ID is read from the
            ' first row.
            typPreInvoice.ID = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_PreInvoiceHeader]").Rows(0)(0))
            ' One service charge of 100.00 whose line carries 10.00 tax.
            typPreInvoice.InvoiceLines = {New cls_FMS_PreInvoiceLines With {.Qty = 1, .Amount = 110, .NumField2 = 100, .NumField3 = 10, .TextField1 = "SC0001", .InvoiceSublines = {}}}
            ' Lines and header totals are saved in one transaction, lines first so the totals can
            ' be taken from them.
            Assert.True(typConnection.dbcConnector.BeginTransaction())
            Assert.True(clsPreInvoiceLines.SavePreInvoiceLines(typPreInvoice, typConnection))
            Assert.True(clsPreInvoiceHeader.UpdateTotalsFromLines(typPreInvoice.ID, typConnection))
            Assert.True(typConnection.dbcConnector.CommitTransaction())

            ' The setting is Yes, so the tax is taken again on the total at the default tax's 20%.
            Dim typRead As cls_FMS_PreInvoiceHeader = clsPreInvoiceHeader.GetFMS_PreInvoiceHeader(typPreInvoice.ID, typConnection)
            ' The line's own tax of 10.00 is replaced: 100.00 × 20% gives 20.00 tax and 120.00
            ' total, where the line alone would give 110.00.
            Assert.Equal((100.0, 20.0, 120.0), (CDbl(typRead.SubTotal), CDbl(typRead.TotalTax), CDbl(typRead.TotalAmount)))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            fldDefaults.SetValue(Nothing, Nothing)
        End Try
    End Sub

End Class
