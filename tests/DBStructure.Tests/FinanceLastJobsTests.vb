''' <summary>Finance, round 5 (second list): Thai tax from debtor invoices and the other documents, deposits allocated to invoices, journal exports; on the stand-in database.</summary>
Public Class FinanceLastJobsTests

    ''' <summary>Clears the process-wide list of installed modules, as the other tests that install one do.</summary>
    Private Shared Sub ClearModules()
        GetType(clsModulesInstalled).GetField("_hstModulesInstalled", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ''' <summary>Saves a manual invoice of 180.50 to the debtor of typOther: two lines at 7% (150.00 and 10.50 VAT) and one at 0% (20.00).</summary>
    Private Shared Function SavedManualInvoice(ByVal typConnection As clsConnectionVars, ByVal typOther As cls_FMS_InvoiceHeader, ByVal lVAT7ID As Long, ByVal lVAT0ID As Long) As cls_FMS_InvoiceHeader
        Dim typInvoice As New cls_FMS_InvoiceHeader With {.CustID = typOther.CustID, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = #3/12/2026#,
            .SubTotal = 170, .TotalTax = 10.5D, .TotalAmount = 180.5D, .ExchangeRate = 1, .Type_InvCred = typOther.Type_InvCred,
            .NumField10 = clsParamVar.GetClass(typConnection, "INVOICE_RUN_TYPE", ManageParameters.ReturnTypes.Code, "MINV").ID}
        typInvoice.InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 100, .NumField3 = lVAT7ID, .NumField5 = 7, .NumField7 = 107, .LineID = 1, .Notes = "Pallets"},
                                   New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 50, .NumField3 = lVAT7ID, .NumField5 = 3.5, .NumField7 = 53.5, .LineID = 2, .Notes = "Wrap"},
                                   New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 20, .NumField3 = lVAT0ID, .NumField5 = 0, .NumField7 = 20, .LineID = 3, .Notes = "Export freight"}}
        typInvoice.InvoiceDistributions = {New cls_FMS_InvoiceDistribution With {.GL_AccountID = 41, .Description = "Sales", .Amount = -170},
                                           New cls_FMS_InvoiceDistribution With {.GL_AccountID = 12, .Description = "Debtors", .Amount = 180.5}}
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection))
        Return typInvoice
    End Function

    <Fact>
    Public Sub UpdatedInvoiceEntersItsVATByTaxCodeInTheThaiTaxDetailAndItsReversalMarksItReversed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parameters in the order ReceivablesTests adds them: clsInvoiceUpdate keeps their IDs for the process.
        Dim typBASYear As cls_FMS_BAS_Year = Nothing
        Dim lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID As Long
        Dim typOther As cls_FMS_InvoiceHeader = ReceivablesTests.InvoiceToUpdate(typConnection, typBASYear, lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID)
        Dim lVAT7ID As Long = AddParam(typConnection, "TAX", "VAT7", 7)
        Dim lVAT0ID As Long = AddParam(typConnection, "TAX", "VAT0", 0)
        Dim typInvoice As cls_FMS_InvoiceHeader = SavedManualInvoice(typConnection, typOther, lVAT7ID, lVAT0ID)
        AddParam(typConnection, "ICS_SYSTEM_MODULE", "THAITAX", ICS_Enums.enumICSModules.Thai_Tax, 1)
        Try
            Assert.True(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Thai_Tax, typConnection, True))

            Assert.True(clsInvoiceUpdate.GenerateInvoiceUpdate(New List(Of Long) From {typInvoice.ID}, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

            ' One VAT row a tax code, with the lines' amounts summed; no BAS detail.
            Const sSelect As String = "SELECT [TaxCodeID], [GLPeriodID], [DocTypeID], [NetAmount], [TaxAmount], [GrossAmount], [Percentage], [Status], [TaxIDCode] FROM [ThaiTax_Detail] WHERE [DocID] = @ID ORDER BY [Percentage] DESC"
            Dim dtaTax As DataTable = typConnection.dbcConnector.GetDataTable(sSelect, New Hashtable From {{"@ID", typInvoice.ID}})
            Assert.Equal(2, dtaTax.Rows.Count)
            Assert.Equal(lVAT7ID, CLng(dtaTax.Rows(0)("TaxCodeID")))
            Assert.Equal(150D, CDec(dtaTax.Rows(0)("NetAmount")))
            Assert.Equal(10.5D, CDec(dtaTax.Rows(0)("TaxAmount")))
            Assert.Equal(160.5D, CDec(dtaTax.Rows(0)("GrossAmount")))
            Assert.Equal(7D, CDec(dtaTax.Rows(0)("Percentage")))
            Assert.Equal(lPeriodID, CLng(dtaTax.Rows(0)("GLPeriodID")))
            Assert.Equal(lInvoiceDocTypeID, CLng(dtaTax.Rows(0)("DocTypeID")))
            Assert.Equal("51 824 753 556", CStr(dtaTax.Rows(0)("TaxIDCode")))
            Assert.Equal(lVAT0ID, CLng(dtaTax.Rows(1)("TaxCodeID")))
            Assert.Equal(20D, CDec(dtaTax.Rows(1)("GrossAmount")))
            Assert.All(dtaTax.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(CLng(eThaiTaxStatus.Normal), CLng(r("Status"))))
            Assert.Empty(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BAS_Detail]").Rows)
            Dim sUpdateReport As String = typConnection.chlHandler.GetMessageHistory()
            Assert.Contains("clsInvoiceUpdate_18", sUpdateReport)

            ' Reversing the update marks the invoice's VAT rows reversed, and adds none.
            Assert.True(clsInvoiceUpdate.ReverseInvoiceUpdate(New List(Of Long) From {typInvoice.ID}, typConnection), typConnection.chlHandler.GetMessageHistory())
            dtaTax = typConnection.dbcConnector.GetDataTable(sSelect, New Hashtable From {{"@ID", typInvoice.ID}})
            Assert.Equal(2, dtaTax.Rows.Count)
            Assert.All(dtaTax.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(CLng(eThaiTaxStatus.Reversed), CLng(r("Status"))))
            Assert.Equal(sUpdateReport, typConnection.chlHandler.GetMessageHistory())
        Finally
            ClearModules()
        End Try
    End Sub

    <Fact>
    Public Sub ReplacementInvoiceEntersItsVATAsAReplacementNamingTheInvoiceItReplacesAndWhy()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parameters in the order ReceivablesTests adds them: clsInvoiceUpdate keeps their IDs for the process.
        Dim typBASYear As cls_FMS_BAS_Year = Nothing
        Dim lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID As Long
        Dim typOther As cls_FMS_InvoiceHeader = ReceivablesTests.InvoiceToUpdate(typConnection, typBASYear, lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID)
        Dim lVAT7ID As Long = AddParam(typConnection, "TAX", "VAT7", 7)
        Dim lVAT0ID As Long = AddParam(typConnection, "TAX", "VAT0", 0)
        Dim typOriginal As cls_FMS_InvoiceHeader = SavedManualInvoice(typConnection, typOther, lVAT7ID, lVAT0ID)
        Dim typReplacement As cls_FMS_InvoiceHeader = SavedManualInvoice(typConnection, typOther, lVAT7ID, lVAT0ID)
        Dim lReasonID As Long = AddParam(typConnection, "REPLACEMENT_REASON", "Wrong address", 1)
        AddParam(typConnection, "ICS_SYSTEM_MODULE", "THAITAX", ICS_Enums.enumICSModules.Thai_Tax, 1)
        Try
            Assert.True(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Thai_Tax, typConnection, True))
            Assert.True(clsInvoiceUpdate.GenerateInvoiceUpdate(New List(Of Long) From {typOriginal.ID}, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())
            ' The replacement names the original, whose tax rows are already marked.
            Dim typDetail As New cls_FMS_ReplacementDetail With {.InvoiceID = typReplacement.ID, .OrigInvoiceID = typOriginal.ID, .OrigUpdated = DBConnector.YesNoType.Yes, .ReasonID = lReasonID, .ReplacementDate = #3/13/2026#}
            Assert.True(clsFMS_ReplacementDetail.InsertFMS_ReplacementDetail(typDetail, typConnection))

            Assert.True(clsInvoiceUpdate.GenerateInvoiceUpdate(New List(Of Long) From {typReplacement.ID}, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

            Dim dtaTax As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [Status], [ReplDetailID], [Notes], [GrossAmount] FROM [ThaiTax_Detail] WHERE [DocID] = @ID ORDER BY [Percentage] DESC", New Hashtable From {{"@ID", typReplacement.ID}})
            Assert.Equal(2, dtaTax.Rows.Count)
            Assert.Equal(160.5D, CDec(dtaTax.Rows(0)("GrossAmount")))
            For Each rowTax As DataRow In dtaTax.Rows
                Assert.Equal(CLng(eThaiTaxStatus.Replacement), CLng(rowTax("Status")))
                Assert.Equal(typDetail.ID, CLng(rowTax("ReplDetailID")))
                Assert.Contains(clsInvoiceHeader.GetFMS_InvoiceHeader(typOriginal.ID, typConnection).InvoiceNo, CStr(rowTax("Notes")))
                Assert.Contains("Wrong address", CStr(rowTax("Notes")))
            Next
            ' The original's rows are left as they were, and no others are added.
            Assert.Equal(4L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [ThaiTax_Detail]").Rows(0)(0)))
            ' The two updates report what they posted, and nothing else.
            Assert.All(typConnection.chlHandler.GetMessageHistory().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries), Sub(sLine) Assert.Contains("clsInvoiceUpdate_18", sLine))
        Finally
            ClearModules()
        End Try
    End Sub

End Class
