' Tests transport jobs that fill StdGrid controls from rows seeded into the test database, and the
' invoice register jobs that write a file through a SaveFileDialog which code answers. Each test
' connects with TestDatabase.Connect and seeds rows through TransportManifestJobsTests.Add or
' TestDatabase.AddParam. It then runs one job and reads the result back, either from the grid
' through GridRows or from the saved file in a temporary folder. RunAnsweringSaveDialog wraps any
' job that shows a save dialog, and keeps its Application.Idle hook only while that job runs.
' Every test ends by checking that the connection's message handler recorded nothing.
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Transport's screen-side jobs: grids filled from the database, and the invoice register's file saved through its
''' SaveFileDialog, answered from Application.Idle under Xvfb.
''' </summary>
Public Class TransportScreenJobsTests

    ''' <summary>The grid's rows, one "a|b|c" string a row, in the named columns.</summary>
    Private Shared Function GridRows(ByVal grdGrid As ICSGrid.StdGrid, ParamArray sColumns() As String) As String()
        ' CType assumes the grid is bound to a DataView, so a grid bound any other way throws
        ' here. Rows come back in the view's order, so the expected arrays also pin the job's
        ' sorting. Each cell goes through ToString, so expected values follow the column's type
        ' and the current formatting.
        Return CType(grdGrid.DataSource, DataView).Cast(Of DataRowView).Select(Function(r) String.Join("|", sColumns.Select(Function(c) r(c).ToString()))).ToArray()
    End Function

    <Fact>
    Public Sub DebtorsInvoicesForTheRegisterAreListedInTheGridWithinTheDatesAndNotYetExported()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The job keeps the invoice record type's ID for the process once looked up; this database's one is looked up afresh.
        clsWELNEVIKRegister.lInvCredType_Invoice = 0
        ' Every header inserted below gets this ID as Type_InvCred, so the rows carry the invoice
        ' type that the job looks up again after its cache reset.
        Dim lInvoiceTypeID As Long = clsParamVar.GetID(typConnection, "INVOICE_RECORD_TYPE", 1, ManageParameters.ReturnTypes.NumField1)
        ' The inner AddParam returns the new GST row's ID, and that ID becomes the value of the
        ' outer default-tax parameter.
        TestDatabase.AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", TestDatabase.AddParam(typConnection, "TAX", "GST", 10), enumParameterStatus.psACTIVE)
        ' The consignment run type (a list of the schema) the job filters on, as the process has it cached.
        clsDebtorBAS_Variables.LoadData(typConnection)
        Dim lRunTypeID As Long = clsDebtorBAS_Variables.lInvoiceTypeID_Consignment
        ' Add returns the new row's ID, which each invoice below uses as CustID.
        Dim lDebtorID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D1', 'Acme')")
        Dim lEnteredID As Long = clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, typConnection)
        ' Each tuple holds the number, date, FlagField3 and StatusID, and 9999 is simply a status
        ' other than lEnteredID. Only INV001 and INV002 should pass: INV003 has FlagField3 set,
        ' INV004 falls after the range, and INV005 is still entered.
        For Each oInvoice As Object() In {New Object() {"INV002", #3/20/2026#, 0, 9999}, New Object() {"INV001", #3/5/2026#, 0, 9999}, New Object() {"INV003", #3/6/2026#, 1, 9999},
                                          New Object() {"INV004", #4/2/2026#, 0, 9999}, New Object() {"INV005", #3/7/2026#, 0, lEnteredID}}
            ' The grid's expected net of 115 matches SubTotal 100 plus TotalExtras 15, while 11.5
            ' and 126.5 come back as the tax and gross amounts.
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [CustID], [DateField1], [SubTotal], [TotalExtras], [TotalTax], [TotalAmount], [Type_InvCred], [Numfield10], [FlagField3], [StatusID]) " &
                                       "VALUES (@p0, @p1, @p2, 100, 15, 11.5, 126.5, @p3, @p4, @p5, @p6)", oInvoice(0), lDebtorID, oInvoice(1), lInvoiceTypeID, lRunTypeID, oInvoice(2), oInvoice(3))
        Next
        Dim grdInvoices As New ICSGrid.StdGrid

        ' The debtor ID and the two range ends choose the rows, and the Boolean result reports
        ' whether the load succeeded.
        Assert.True(clsWELNEVIKRegister.LoadWELNEVIKTxnToGrid(clsWELNEVIKRegister.eSearchWELNEVIKTxnType.Debtor_Invoice_Txn, grdInvoices, 0, lDebtorID, #3/1/2026#, #3/31/2026#, typConnection))

        ' March's invoices of the debtor, not exported and not still entered, by number, none selected.
        Assert.Equal({"INV001|D1|Acme|115|11.5|126.5|0", "INV002|D1|Acme|115|11.5|126.5|0"},
                     GridRows(grdInvoices, "InvoiceNo", "DebtorNo", "DebtorName", "TotalNetAmount", "TotalTaxAmount", "TotalGrossAmount", "Select"))
        ' An empty history means the job logged no message or error while loading.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SubcontractorPaymentsLinesAreLoadedIntoTheGridWithTheirType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddParam returns the ID stored as each line's TypeID, and the grid's Type column should
        ' show the parameter's code, PICKUP, for that ID.
        Dim lTypeID As Long = TestDatabase.AddParam(typConnection, "SUBCONTRACTOR_PAYMENT_TYPE", "PICKUP", 1)
        ' Two lines belong to header 5 and one belongs to header 6, so only the first two should
        ' load. WorkingHours surfaces as the grid's HoursWorked column.
        For Each oLine As Object() In {New Object() {5, "Pickups", 2}, New Object() {5, "Returns", 1.5}, New Object() {6, "Other payment", 8}}
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [SubcontractorPaymentDetail] ([SubcontractorPaymentHeaderID], [WorkingDate], [HourlyRate], [WorkingHours], [TypeID], [LineNotes], [LineTotalCost], [Override]) " &
                                       "VALUES (@p0, @p1, 45, @p2, @p3, @p4, 0, 0)", oLine(0), #3/2/2026#, oLine(2), lTypeID, oLine(1))
        Next
        Dim grdLines As New ICSGrid.StdGrid

        Assert.True(clsSubcontractorPayment.LoadSubcontractorPaymentDetailToGrid(grdLines, 5, typConnection))

        Assert.Equal({"Pickups|2|PICKUP", "Returns|1.5|PICKUP"}, GridRows(grdLines, "LineNotes", "HoursWorked", "Type"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DriverPaymentsLinesAreLoadedIntoTheGridWithTheirType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTypeID As Long = TestDatabase.AddParam(typConnection, "DRIVER_PAYMT_TYPE", "DELIVERY", 1)
        ' Lines under header 8 act as a control: they must not appear when header 7 is loaded.
        For Each oLine As Object() In {New Object() {7, "Monday", 5}, New Object() {7, "Tuesday", 3}, New Object() {8, "Other driver", 8}}
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_DriverPaymtDetail] ([DriverPaymtHeaderID], [WorkingDate], [HourlyRate], [WorkingHours], [TypeID], [LineNotes], [LineTotalCost], [Override]) " &
                                       "VALUES (@p0, @p1, 30, @p2, @p3, @p4, 0, 0)", oLine(0), #3/2/2026#, oLine(2), lTypeID, oLine(1))
        Next
        Dim grdLines As New ICSGrid.StdGrid

        Assert.True(clsDriverPaymt.LoadDriverPaymtDetailToGrid(grdLines, 7, typConnection))

        Assert.Equal({"Monday|5|DELIVERY", "Tuesday|3|DELIVERY"}, GridRows(grdLines, "LineNotes", "HoursWorked", "Type"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Runs a job that opens a SaveFileDialog and answers it with sFileName and Save, as a user would. The answer is
    ''' given from Application.Idle once the dialog's folder listing has come in from Mono's worker thread (closing the
    ''' dialog before that lets the worker post to a destroyed window). A timer keeps the loop waking meanwhile.
    ''' </summary>
    Friend Shared Function RunAnsweringSaveDialog(Of T)(ByVal fncJob As Func(Of T), ByVal sFileName As String) As T
        ' These are the private instance fields of Mono's WinForms dialog classes, which the
        ' handler below reads by name.
        Const eFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        ' MaxValue means no visible save dialog has been seen yet. The value is set once, at the
        ' first sighting.
        Dim dtSeen As Date = Date.MaxValue
        Dim hdlUser As EventHandler = Sub()
                                          ' ToList takes a copy, because clicking Save closes a
                                          ' form and would change OpenForms in the middle of the
                                          ' loop.
                                          For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToList()
                                              ' The form that shows a dialog keeps its FileDialog
                                              ' in the private "owner" field. Forms that lack the
                                              ' field, or that hold another kind of dialog, are
                                              ' skipped.
                                              Dim fldOwner As FieldInfo = frmOpen.GetType().GetField("owner", eFlags)
                                              Dim dlgSave As SaveFileDialog = If(fldOwner Is Nothing, Nothing, TryCast(fldOwner.GetValue(frmOpen), SaveFileDialog))
                                              If dlgSave Is Nothing OrElse Not frmOpen.Visible Then Continue For
                                              ' The chain goes from the dialog's file view to its
                                              ' file system object, and from there to the worker
                                              ' thread that fills the folder listing.
                                              Dim objView As Object = GetType(FileDialog).GetField("mwfFileView", eFlags).GetValue(dlgSave)
                                              Dim objFileSystem As Object = objView.GetType().GetField("vfs", eFlags).GetValue(objView)
                                              Dim thrWorker As Threading.Thread = CType(objFileSystem.GetType().GetField("worker", eFlags).GetValue(objFileSystem), Threading.Thread)
                                              If dtSeen = Date.MaxValue Then dtSeen = Now
                                              ' The handler waits while the worker is alive and
                                              ' for at least 500 ms after the first sighting. For
                                              ' example, if the worker ends 200 ms in, the click
                                              ' still waits for the first Idle after the 500 ms
                                              ' mark.
                                              If (thrWorker IsNot Nothing AndAlso thrWorker.IsAlive) OrElse Now < dtSeen.AddMilliseconds(500) Then Continue For
                                              ' Setting the combo's text and then clicking Save
                                              ' mirrors a user typing the path and pressing the
                                              ' button.
                                              CType(GetType(FileDialog).GetField("fileNameComboBox", eFlags).GetValue(dlgSave), ComboBox).Text = sFileName
                                              CType(GetType(FileDialog).GetField("openSaveButton", eFlags).GetValue(dlgSave), Button).PerformClick()
                                          Next
                                      End Sub
        ' A WinForms Timer ticks on this thread every 100 ms, so Idle keeps firing during the wait
        ' even when no input arrives.
        Dim tmrWake As New Timer With {.Interval = 100}
        ' The handler is hooked before the job runs, so it is in place when the job's modal dialog
        ' starts pumping messages.
        AddHandler Application.Idle, hdlUser
        tmrWake.Start()
        Try
            Return fncJob()
        Finally
            tmrWake.Stop()
            tmrWake.Dispose()
            RemoveHandler Application.Idle, hdlUser
        End Try
    End Function

    <Fact>
    Public Sub RegistersFileIsSavedWhereTheUserChoosesInTheDialog()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lInvoiceID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [FlagField3]) VALUES ('INV001', 0)")
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [InvoiceID], [SubTotal], [ExtraCharges], [Tax], [Total]) VALUES ('CN000001', @p0, 100, 15, 11.5, 126.5)", lInvoiceID)
        Dim typRegister As New cls_WELNEVIKRegisterHeader With {.DebtorID = 3, .DateFrom = #3/1/2026#, .DateTo = #3/31/2026#, .TotalAmount = 126.5}
        typRegister.Detail = {New cls_WELNEVIKRegisterDetail With {.InvoiceID = lInvoiceID}}
        ' The header's invoice number and amounts are what the job writes into the file.
        typRegister.WELNEVIK.Header = {New cls_WELNEVIK_Header With {.InvoiceNo = "INV001", .InvoiceDate = #3/5/2026#, .TotalNetAmount = 115, .TotalTaxAmount = 11.5, .TotalGrossAmount = 126.5, ._InvoiceID = lInvoiceID}}
        ' A GUID in "N" form gives each run its own folder, so runs never read each other's files.
        Dim sFolder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "welnevik-" & Guid.NewGuid().ToString("N"))).FullName
        Try
            ' The dialog receives the full path, so the job writes to the chosen folder and not to
            ' a default location.
            Assert.True(RunAnsweringSaveDialog(Function() clsWELNEVIKRegister.Insert_WELNEVIKRegister(typRegister, typConnection), IO.Path.Combine(sFolder, "W0001.ABA")))

            ' The file on disk is the one kept with the register.
            Dim sStored As String = clsWELNEVIKRegisterHeader.GetWELNEVIKRegisterHeader(typRegister.ID, typConnection).WELNEVIK_File
            ' Only the start of the stored text is pinned. The next assertion then requires the
            ' file to match it character for character.
            Assert.StartsWith("NTAU01INV001    20260305", sStored)
            Assert.Equal(sStored, IO.File.ReadAllText(IO.Path.Combine(sFolder, "W0001.ABA")))
        Finally
            ' The recursive delete runs even when an assertion fails, so no temporary folder is
            ' left behind.
            IO.Directory.Delete(sFolder, True)
        End Try
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RegistersStoredFileIsExportedWhereTheUserChoosesInTheDialog()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The extra argument binds to @p0 and becomes the stored file text, including its trailing
        ' line break.
        Dim lRegisterID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [WELNEVIKRegisterHeader] ([RegisterNo], [WELNEVIK_File], [WELNEVIK_Filename]) VALUES ('W0001', @p0, 'WELNEVIK_W0001.txt')",
                                                             "NTAU01INV001    20260305" & vbCrLf & "NPAU01INV001    20260305CN000001" & vbCrLf)
        Dim sFolder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "welnevik-" & Guid.NewGuid().ToString("N"))).FullName
        Try
            ' The job's result is ignored, and success is judged only by the file it writes.
            RunAnsweringSaveDialog(Function() clsWELNEVIKRegister.ExportWELNEVIKFile(lRegisterID, typConnection), IO.Path.Combine(sFolder, "again.WELNEVIK"))

            ' The file lands under the name chosen in the dialog rather than the stored
            ' WELNEVIK_Filename, with the stored text unchanged.
            Assert.Equal("NTAU01INV001    20260305" & vbCrLf & "NPAU01INV001    20260305CN000001" & vbCrLf, IO.File.ReadAllText(IO.Path.Combine(sFolder, "again.WELNEVIK")))
        Finally
            IO.Directory.Delete(sFolder, True)
        End Try
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
