''' <summary>Finance, the supplier invoice export written to its file; on the stand-in database.</summary>
Public Class FinanceSupplierInvoiceExportTests

    ''' <summary>
    ''' Sets up the export parameters, a GL mapping, a creditor and a posted supplier invoice. It
    ''' then creates an export header and a line for the invoice and runs
    ''' GetCreditorInvoiceIDforExport. Finally it checks the single file it writes into a fresh
    ''' folder.
    ''' </summary>
    <Fact>
    Public Sub LinehaulExportIsWrittenToTheExportFolderUnderItsLinehaulPrefixAndSuffix()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A unique folder under the temp path, ending with the directory separator. The expected
        ' path below is this folder joined directly to the file name, so the separator must be
        ' there.
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "cie_" & Guid.NewGuid().ToString("N")) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(sFolder)
        ' Global variables are set up with a client library whose GeneralLedger is the payables
        ' tests' ledger. The Finally block resets them with Nothing so later tests do not inherit
        ' it.
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New PayablesTests.ClientLedger}, typConnection)
        Try
            ' All of these go into Param under CREDITOR_INVOICE_EXPORT, with the code as the
            ' description and the value in TextField1. DEFAULT_EXPORT_PATH points the export at
            ' the temp folder.
            For Each kvp In New Dictionary(Of String, String) From {{"Desc_Invoice", "Supplier invoice"}, {"Doc_Type_Invoice", "1"}, {"DIST_REFERENCE_INVOICE", "Freight in"},
                                                                    {"PREFIX_LINEHAUL", "LH"}, {"SUFFIX_LINEHAUL", "_A"}, {"PREFIX_LOCALSUB", "LS"}, {"SUFFIX_LOCALSUB", "_B"}, {"DEFAULT_EXPORT_PATH", sFolder}}
                Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('CREDITOR_INVOICE_EXPORT', @Code, @Code, @Text)", New Hashtable From {{"@Code", kvp.Key}, {"@Text", kvp.Value}}))
            Next
            Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
            Dim lFreightID As Long = LedgerTests.AddGLAccount(typConnection, "6200")
            Dim lCreditorsID As Long = LedgerTests.AddGLAccount(typConnection, "2100")
            Dim typMapping As New cls_FMS_GLMappingHeader With {.TypeDescription = "Outside ledger"}
            ' Maps account 6200 at the location to the outside codes FRT01 and 10. The dictionary
            ' key is the account number.
            typMapping.GLMappingDetail.Add("6200", New cls_FMS_GLMappingDetail With {.GL_AccountID = lFreightID, .GL_LocationID = lLocationID, .Extrend_GL_Acct = "FRT01", .Extrend_GL_Loc = "10"})
            Assert.True(clsGLMappingHeader.SaveGLMapping(typMapping, 0, ICS_Enums.enumFormOpeningMode.New_Mode, typConnection))
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('C001', 'Bolt Supplies')"))
            ' Identity() right after the creditor insert gives that creditor's ID. _AutoInvoiceNo
            ' lets the insert number the invoice, which appears as CI0001 in the file.
            Dim typInvoice As New cls_FMS_CreditorInvoice With {.CreditorID = typConnection.dbcConnector.Identity(), .InvoiceRef = "SUP-9", .InvoiceDate = #3/5/2026#, .DueDate = #4/4/2026#, .GrossAmount = 100, .NettAmount = 100, .ExchangeRate = 1, ._AutoInvoiceNo = True}
            typInvoice.InvoiceDistributions = {New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = lFreightID, .GL_LocationID = lLocationID, .Description = "Freight", .Amount = 100},
                                               New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = lCreditorsID, .GL_LocationID = lLocationID, .Description = "Creditors", .Amount = -100}}
            Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection))
            ' Only the type is set on the export header. The number EX0001 that the next query
            ' looks for is assigned by the insert on an empty table.
            Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsFMS_CreditorInvoiceExportHeader.GetSQL_Insert_FMS_CreditorInvoiceExportHeader(New cls_FMS_CreditorInvoiceExportHeader With {.Invoice_Type = eCreditor_Export_Type.Linehaul}, typConnection)))
            Dim lExportID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorInvoiceExportHeader] WHERE [Export_Number] = 'EX0001'").Rows(0)(0))
            ' Links the invoice to the export header; typInvoice.ID was filled in by the insert
            ' above.
            Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsFMS_CreditorInvoiceExportLines.GetSQL_Insert_FMS_CreditorInvoiceExportLines(New cls_FMS_CreditorInvoiceExportLines With {.HeaderID = lExportID, .CreditorInvID = typInvoice.ID}, typConnection)))

            ' This call reads the header back and writes the file; its result is not used.
            clsCreditorInvoiceExport.GetCreditorInvoiceIDforExport(lExportID, typConnection)

            ' The header is read back as a linehaul export numbered EX0001, so the file takes the linehaul prefix and suffix; it holds the heading and the invoice's debit line, then the writer's own line end.
            Dim sFiles() As String = IO.Directory.GetFiles(sFolder)
            ' The file name is prefix LH + number EX0001 + suffix _A + .csv, so the linehaul
            ' parameters were used rather than the LS and _B ones.
            Assert.Equal({sFolder & "LHEX0001_A.csv"}, sFiles)
            ' TrimEnd drops the writer's final line end, so splitting leaves exactly the heading
            ' and the debit line.
            Dim sLines() As String = IO.File.ReadAllText(sFiles(0)).TrimEnd().Split({vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal(2, sLines.Length)
            ' The debit line starts with document type 1, the quoted invoice date written day
            ' first, the invoice description parameter, the creditor code and the invoice number.
            Assert.StartsWith("1,""05/03/2026"",Supplier invoice,C001,CI0001,", sLines(1))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
            ' Deletes the folder and its file recursively, even if an assertion failed.
            IO.Directory.Delete(sFolder, True)
        End Try
    End Sub

End Class
