' Runs jobs that write mail drafts or spreadsheets and checks what they leave behind. DraftOf
' lists the temp folder's draft files before and after a job and returns the text of the single
' new one. AddNote seeds a debtor, a support category and a note, and the three support tests
' compare the draft against the note's values and read the note's sent flags through Flag. The two
' import tests write a file under a fresh temp name and run it through a product import template
' with LoadAndProcess. One then saves and reads back a sample workbook with NPOI, and the other
' saves the rows into the Product table. Each test ends by requiring an empty message history on
' the connection, so nothing was reported to the user.
Imports NPOI.SS.UserModel

''' <summary>
''' The jobs that start Outlook or Excel through CreateObject (the stand-ins in stubs/Outlook and stubs/Excel):
''' a support note's drafts for review, and an import's spreadsheets.
''' </summary>
Public Class OfficeProgramTests

    ''' <summary>Runs the job and gives the text of the one Outlook draft it left in the draft folder (the temp folder).</summary>
    Friend Shared Function DraftOf(ByVal subJob As Action) As String
        ' The snapshot is taken before the job runs, so drafts left in the temp folder by earlier
        ' runs are removed by Except below and are not mistaken for this job's draft.
        Dim lstBefore = Directory.GetFiles(Path.GetTempPath(), "Outlook draft *.txt")
        subJob()
        ' Assert.Single fails the test if the job wrote no draft or more than one.
        Dim sDraft As String = Assert.Single(Directory.GetFiles(Path.GetTempPath(), "Outlook draft *.txt").Except(lstBefore))
        Dim sText As String = File.ReadAllText(sDraft)
        ' The draft is deleted once its text is read, so the temp folder does not fill up with
        ' drafts across runs.
        File.Delete(sDraft)
        Return sText
    End Function

    ''' <summary>
    ''' A support note of debtor D01: number 000042, "Fix report", reported by Jo, 2.5 hours to charge, in a category (the
    ''' row's ID) whose code names the board's code ABC, with the priority and status given.
    ''' </summary>
    Friend Shared Function AddNote(ByVal typConnection As clsConnectionVars, Optional ByVal lPriorityID As Long = 0, Optional ByVal lStatusID As Long = 0) As Long
        Dim lDebtorID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D01', 'Acme')")
        ' The category code holds an en dash built with ChrW(&H2013) and is sent as the first
        ' extra argument (@p0), so the non-ASCII character reaches the database as a parameter
        ' value and not inside the SQL text.
        Dim lCategoryID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('SUPPORT_CATEGORY', @p0, 'Extras')", "Support " & ChrW(&H2013) & " ABC Extra")
        ' The trailing arguments fill @p0 to @p3 in order (debtor, priority, status, category),
        ' which is why the placeholders appear out of order in VALUES; the default 0 for priority
        ' or status points the note at no Param row.
        Return TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Support_Notes] ([TxnNo], [DebtorID], [NoteDescription], [ReportedBy], [CategoryID], [PriorityID], [StatusID], [ChargeHrs]) VALUES ('000042', @p0, 'Fix report', 'Jo', @p3, @p1, @p2, 2.5)",
                                          lDebtorID, lPriorityID, lStatusID, lCategoryID)
    End Function

    ''' <summary>
    ''' Reads one column of one note by splicing the column name and ID into the SQL, taking the
    ''' first cell of the first row; the tests pass only fixed column names.
    ''' </summary>
    Private Shared Function Flag(ByVal typConnection As clsConnectionVars, ByVal lNoteID As Long, ByVal sColumn As String) As Integer
        Return CInt(typConnection.dbcConnector.GetDataSet("SELECT [" & sColumn & "] FROM [Support_Notes] WHERE [ID] = " & lNoteID).Tables(0).Rows(0)(0))
    End Function

    <Fact>
    Public Sub SupportCallDraftCopiesTheSupportDeskWithTheNotesNumberAndPriority()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The priority row has code HIGH and number 2, and both of these values appear at the end
        ' of the draft's body.
        Dim lPriorityID As Long = TestDatabase.AddParam(typConnection, "SUPPORT_PRIORITY", "HIGH", 2)
        Dim lNoteID As Long = AddNote(typConnection, lPriorityID)

        ' The note's number '000042' appears as 42 in the subject, so the job writes the number
        ' without its leading zeros.
        Dim sDraft As String = DraftOf(Sub() clsSupport_Notes.GenerateSupportOrModEmail(lNoteID, False, typConnection))

        Assert.StartsWith("To: " & vbCrLf & "CC: support@helpdesk.example" & vbCrLf & "Subject: Support Call 42: Fix report" & vbCrLf, sDraft)
        ' The body's message is given the priority's text and number.
        Assert.EndsWith("Jo, Support Call, support call, 42, Fix report, HIGH, 2", sDraft)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PlannerTaskDraftGoesToThePlannersInboxAndMarksTheNoteSent()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lNoteID As Long = AddNote(typConnection)

        Dim sDraft As String = DraftOf(Sub() clsSupport_Notes.GenerateLiquidPlannerTask(lNoteID, typConnection))

        ' The subject joins 42, the debtor's number D01 and the description with " - ", then adds
        ' the board code ABC from the category and the 2.5 charge hours after commas.
        Assert.Equal("To: LIQUIDPLANNER_INBOX_ID@in.liquidplanner.com" & vbCrLf & "CC: " & vbCrLf & "Subject: 42 - D01 - Fix report,ABC,2.5" & vbCrLf & vbCrLf &
                     "***Liquid Planner Task generated from ICS***", sDraft)
        ' The job marks the note as sent to the planner by setting EmailedToLP to 1 once the draft
        ' is written.
        Assert.Equal(1, Flag(typConnection, lNoteID, "EmailedToLP"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BoardTaskDraftGoesToTheBoardWithTheEstimatedHoursAndStatusAndMarksTheNoteSent()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The note holds its status as the row's ID.
        Dim lNoteID As Long = AddNote(typConnection, lStatusID:=clsParamVar.GetID(typConnection, "SUPPORT_STATUS", ICS_Enums.eSupportStatus.Specification, ManageParameters.ReturnTypes.NumField1))
        ' The estimated hours are those of the lines of type 0.
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [SupportLine] ([SupportNoteID], [LineType], [Hours]) VALUES (@p0, 0, 1), (@p0, 0, 2), (@p0, 1, 5)", lNoteID)

        Dim sDraft As String = DraftOf(Sub() clsSupport_Notes.GenerateTrelloTask(lNoteID, typConnection))

        ' The body's "3hrs." is 1 + 2 from the two type-0 lines, leaving out the type-1 line's 5
        ' hours; the status shows by name and the board code follows "@".
        Assert.Equal("To: TRELLO_BOARD_EMAIL@boards.trello.com" & vbCrLf & "CC: " & vbCrLf & "Subject: 42 - D01 - Fix report" & vbCrLf & vbCrLf &
                     "Fix report, , 3hrs. , Specification @ABC", sDraft)
        Assert.Equal(1, Flag(typConnection, lNoteID, "EmailedToTRL"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Loads the file into an IMS product import through the template and checks its rows, as the import screen does.</summary>
    Private Shared Sub LoadAndProcess(ByVal objImport As clsImport, ByVal sFile As String, ByVal lRows As Long)
        ' The steps run in the screen's order: the file is loaded, shown in a grid, and then
        ' checked through that grid's main view, so processing works on the rows the grid was
        ' filled with.
        Assert.True(objImport.LoadInputFile(sFile))
        Dim grdImported As New ICSGrid.XtraDBGrid
        objImport.DisplayInGrid(grdImported)
        Assert.True(objImport.ProcessImportedTable(CType(grdImported.MainView, ICSGrid.XtraDBGridView)))
        ' The header row is not counted, so a file with one data row expects 1.
        Assert.Equal(lRows, objImport.ImportValidRows)
    End Sub

    <Fact>
    Public Sub ImportsSampleTemplateIsSavedAsAWorkbookOfTheSampleHeadersAndTheColumnDefinitions()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A folder named with a fresh GUID keeps repeated or parallel runs from sharing files; the
        ' Finally block removes it with all its contents.
        Dim sFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "template-" & Guid.NewGuid().ToString("N"))).FullName
        Try
            File.WriteAllText(Path.Combine(sFolder, "in.csv"), "Code,Name" & vbCrLf & "BOLT10,Bolt 10 mm" & vbCrLf)
            Using objImport As New clsImport(clsImport.enumImportGenDestinationType.IMS_Product, typConnection)
                objImport.TemplateID = CommunicationTests.AddProductImportTemplate(typConnection)
                LoadAndProcess(objImport, Path.Combine(sFolder, "in.csv"), 1)

                Dim sSaved As String = ""
                ' The helper answers the save dialog with sample.xls, and the method returns the
                ' chosen path through sSaved.
                Assert.True(TransportScreenJobsTests.RunAnsweringSaveDialog(Function() objImport.SaveSampleTemplateFormat(sSaved), Path.Combine(sFolder, "sample.xls")))
                Assert.Equal(Path.Combine(sFolder, "sample.xls"), sSaved)
            End Using

            Using fstSaved As FileStream = File.OpenRead(Path.Combine(sFolder, "sample.xls"))
                ' HSSFWorkbook reads the binary .xls format that the sample template is saved in.
                Dim iwbSaved As IWorkbook = New NPOI.HSSF.UserModel.HSSFWorkbook(fstSaved)
                ' Turns each row of a named sheet into its string cells joined by "|"; LastRowNum
                ' is zero-based, so adding 1 covers the last row.
                Dim fncRows = Function(sSheet As String) Enumerable.Range(0, iwbSaved.GetSheet(sSheet).LastRowNum + 1).Select(Function(r) String.Join("|", iwbSaved.GetSheet(sSheet).GetRow(r).Cells.Select(Function(c) c.StringCellValue))).ToArray()
                Assert.Equal({"Sample template", "Column definitions"}, Enumerable.Range(0, iwbSaved.NumberOfSheets).Select(Function(i) iwbSaved.GetSheetName(i)).ToArray())
                Assert.Equal({"Code|Name"}, fncRows("Sample template"))
                ' The definitions sheet has a header row and then one row per template column: the
                ' file's heading, the product field it fills, and its code.
                Assert.Equal({"Column name|Column Type Description|Column ICS Description", "Code|ProductCode|CODE", "Name|ProductShortDesc|NAME"}, fncRows("Column definitions"))
                ' The headers are bold.
                Assert.True(iwbSaved.GetSheet("Sample template").GetRow(0).GetCell(1).CellStyle.GetFont(iwbSaved).IsBold)
            End Using
        Finally
            ' Deleting in Finally removes the folder even when an assertion above fails.
            Directory.Delete(sFolder, True)
        End Try
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProductsAreImportedFromASpreadsheetThroughATemplate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The .xlsx extension matches the XSSF (Open XML) workbook written below.
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "OfficeProgramTests-" & Guid.NewGuid().ToString("N") & ".xlsx")
        Dim iwbFile As IWorkbook = New NPOI.XSSF.UserModel.XSSFWorkbook()
        Dim shtFile As ISheet = iwbFile.CreateSheet("Products")
        ' "Nut, 10 mm" holds a comma, so the check below shows the cell text reaches the product
        ' whole.
        For Each sRow In {"Code|Name", "BOLT10|Bolt 10 mm", "NUT10|Nut, 10 mm"}
            ' PhysicalNumberOfRows starts at 0 on the new sheet and grows by one per row created,
            ' so rows are placed at 0, 1 and 2.
            Dim rowFile As IRow = shtFile.CreateRow(shtFile.PhysicalNumberOfRows)
            For Each sCell In sRow.Split("|"c)
                ' LastCellNum is -1 on a row with no cells, so Math.Max gives index 0 for the
                ' first cell; after that, LastCellNum is the count of cells so far, which is the
                ' next free index (Code goes to 0, Name to 1).
                rowFile.CreateCell(Math.Max(rowFile.LastCellNum, 0)).SetCellValue(sCell)
            Next
        Next
        Using fstFile As New FileStream(sFile, FileMode.Create)
            iwbFile.Write(fstFile)
        End Using

        Using objImport As New clsImport(clsImport.enumImportGenDestinationType.IMS_Product, typConnection)
            objImport.TemplateID = CommunicationTests.AddProductImportTemplate(typConnection)
            ' Two data rows under the header row pass the template, so 2 valid rows are expected.
            LoadAndProcess(objImport, sFile, 2)
            Assert.True(objImport.SaveImportedTable(True))
        End Using
        File.Delete(sFile)

        Dim tblProducts As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [Code], [ShortDescription] FROM [Product] ORDER BY [Code]").Tables(0)
        ' Ordering by Code puts BOLT10 before NUT10; the file's Name column lands in
        ' ShortDescription.
        Assert.Equal({"BOLT10|Bolt 10 mm", "NUT10|Nut, 10 mm"}, tblProducts.Rows.Cast(Of DataRow).Select(Function(r) r("Code").ToString & "|" & r("ShortDescription").ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
