''' <summary>Transport's invoice registers (WELNEVIK): the file of a debtor's invoices and their consignments, kept and cancelled, on the stand-in database.</summary>
Public Class RegisterTests

    ''' <summary>
    ''' Answers the file dialog that a job opens with Cancel, as a user who keeps no copy does: a
    ''' timer on the test's thread closes each open form while the dialog waits.
    ''' </summary>
    Private Shared Function CancelDialogs() As Windows.Forms.Timer
        Dim tmrCancel As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler tmrCancel.Tick, Sub()
                                       For Each frmOpen As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().ToList()
                                           frmOpen.DialogResult = Windows.Forms.DialogResult.Cancel
                                       Next
                                   End Sub
        tmrCancel.Start()
        Return tmrCancel
    End Function

    <Fact>
    Public Sub RegisterOfInvoicesKeepsTheirFileAndCancellingReleasesThem()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "WELNEVIK_REGISTER_STATUS", eWELNEVIKRegisterStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [FlagField3]) VALUES ('INV001', 0)"))
        Dim lInvoiceID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [InvoiceID], [SubTotal], [ExtraCharges], [Tax], [Total]) VALUES ('CN000001', @InvoiceID, 100, 15, 11.5, 126.5)", New Hashtable From {{"@InvoiceID", lInvoiceID}}))
        ' The invoice picked for the register, as its screen lists it.
        Dim typRegister As New cls_WELNEVIKRegisterHeader With {.DebtorID = 3, .DateFrom = #3/1/2026#, .DateTo = #3/31/2026#, .TotalAmount = 126.5}
        typRegister.Detail = {New cls_WELNEVIKRegisterDetail With {.InvoiceID = lInvoiceID}}
        typRegister.WELNEVIK.Header = {New cls_WELNEVIK_Header With {.InvoiceNo = "INV001", .InvoiceDate = #3/5/2026#, .TotalNetAmount = 115, .TotalTaxAmount = 11.5, .TotalGrossAmount = 126.5, ._InvoiceID = lInvoiceID}}

        Dim tmrCancel As Windows.Forms.Timer = CancelDialogs()
        Dim bSaved As Boolean = clsWELNEVIKRegister.Insert_WELNEVIKRegister(typRegister, typConnection)
        tmrCancel.Stop()

        Assert.True(bSaved, typConnection.chlHandler.GetMessageHistory())
        Dim typRead As cls_WELNEVIKRegisterHeader = clsWELNEVIKRegisterHeader.GetWELNEVIKRegisterHeader(typRegister.ID, typConnection)
        Assert.Equal("W0001", typRead.RegisterNo)
        Assert.Equal("WELNEVIK_W0001.txt", typRead.WELNEVIK_Filename)
        ' The invoice's header record, then its consignment's line.
        Dim sLines() As String = typRead.WELNEVIK_File.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, sLines.Length)
        Assert.StartsWith("NTAU01INV001    20260305", sLines(0))
        Assert.StartsWith("NPAU01INV001    20260305CN000001   Z000", sLines(1))
        Assert.Equal(1, CInt(dbc.GetDataSet("SELECT [FlagField3] FROM [FMS_InvoiceHeader] WHERE [ID] = @ID", New Hashtable From {{"@ID", lInvoiceID}}).Tables(0).Rows(0)(0)))

        ' Cancelling the register makes its invoice free to export again.
        Assert.True(clsWELNEVIKRegister.CancelWELNEVIKFile(typRegister.ID, typConnection))
        Assert.Equal(lCancelledID, clsWELNEVIKRegisterHeader.GetWELNEVIKRegisterHeader(typRegister.ID, typConnection).StatusID)
        Assert.Equal(0, CInt(dbc.GetDataSet("SELECT [FlagField3] FROM [FMS_InvoiceHeader] WHERE [ID] = @ID", New Hashtable From {{"@ID", lInvoiceID}}).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
