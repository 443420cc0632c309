' Tests that drive the client preference dialog, its listings and several shared classes through
' their public calls, with forms shown and clicked as a user would. The dialog tests set up a
' preference group through AddField or take one the schema already holds, and open it with
' OpenPreferences. They reach controls by name with Find and BrowseButton, and read the saved row
' back with Saved. ListHandsBack is hung on the handler's ApplicationObject, so a browse over a
' reference table gets its listing from the test and receives a chosen ID. Each test ends on the
' handler's message history: empty, or a single entry ending in stdSaved after a Save.
Imports System.Windows.Forms

''' <summary>
''' The dialogs and their libraries and the shared classes, each run from its public call
''' (the dialogs under Xvfb, driven as a user would) on the stand-in database.
''' </summary>
Public Class DialogAndSharedClassTests

    ''' <summary>The calling program, as far as a box's browse asks it for the list of a menu: the list hands back PickedID.</summary>
    Public Class ListHandsBack
        ''' <summary>
        ''' The ID the returned listing reports as picked; the test sets it before clicking the
        ''' browse button.
        ''' </summary>
        Public PickedID As Long
        ''' <summary>
        ''' Records the menu key the form asked for, so the test can check it against the reference
        ''' table's list menu.
        ''' </summary>
        Public MenuAsked As String = ""
        ''' <summary>
        ''' Hands back an AdvancedSearch.Listing whose ID is already PickedID, so the form reads
        ''' that ID as the user's choice.
        ''' </summary>
        Public Function GetMenuForm(ByVal sMenuKey As String, ByVal bModal As Boolean) As Object
            MenuAsked = sMenuKey
            Return New AdvancedSearch.Listing With {.ID = PickedID}
        End Function
    End Class

    ''' <summary>A preference group with one field whose default comes from sList (a parameter list), as a site sets it up.</summary>
    Private Shared Function AddField(typConnection As clsConnectionVars, sField As String, sList As String, Optional lReferenceTableID As Long = 0) As Long
        ' The field row keeps the group's ID in NumField1, the reference table's ID in NumField2
        ' and the parameter list name in TextField1; each test fills one of the last two and
        ' leaves the other 0 or empty; @p0 fills both Code and Description.
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "DELIVERY", 0)
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [Active], [LastUpdated]) VALUES ('CLIENT_PREFERENCES_FIELDS', @p0, @p0, @p1, @p2, @p3, 1, @p4)", sField, lGroupID, lReferenceTableID, sList, Now)
        Return lGroupID
    End Function

    Private Shared Function OpenPreferences(typConnection As clsConnectionVars, lGroupID As Long) As frmClientPreferences
        ' Opens the group in edit mode; the tests look up the per-field controls only after Show.
        Dim frmPreferences As New frmClientPreferences(typConnection) With {.Mode = ICS_Enums.enumFormOpeningMode.FormMode_EDIT, .GroupNameID = lGroupID, .GroupName = "Delivery"}
        frmPreferences.Show()
        Return frmPreferences
    End Function

    Private Shared Function Find(Of T As Control)(frmForm As Form, sName As String) As T
        ' Searches the whole control tree; Single throws unless exactly one control has the name,
        ' and CType throws if it is of another type, so a missing or renamed control fails the
        ' test at once.
        Return CType(frmForm.Controls.Find(sName, True).Single(), T)
    End Function

    ''' <summary>The "..." button of a field's default.</summary>
    Private Shared Function BrowseButton(frmPreferences As frmClientPreferences, sField As String) As Button
        ' Browse buttons are told apart by their Tag, BROWSE_ followed by the field name, among
        ' the Button children of pnlControls.
        Return frmPreferences.Controls.Find("pnlControls", True).Single().Controls.OfType(Of Button)().Single(Function(b) b.Tag.ToString = "BROWSE_" & sField)
    End Function

    Private Shared Function Saved(typConnection As clsConnectionVars, sField As String) As DataRow
        ' Reads the first ClientPreferences row saved for the field; Rows(0) throws if the dialog
        ' saved nothing for it.
        Return typConnection.dbcConnector.GetDataTable("SELECT [DefaultID], [DefaultCode], [Hide] FROM [ClientPreferences] WHERE [FieldName] = '" & sField & "'").Rows(0)
    End Function

    <Fact>
    Public Sub AReferenceTableDefaultShowsItsCustomerAndTakesTheOneTheProgramsListHandsBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lAcmeID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('ACME', 'Acme Bakeries')")
        Dim lBoltID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('BOLT', 'Bolt Freight')")
        ' The reference table row: Description names the Debtor table, TextField3 the column whose
        ' value the box shows (DebtorNo, a code rather than the name in TextField4), and
        ' TextField5 the menu key the browse asks the program for.
        Dim lTableID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField3], [TextField4], [TextField5]) VALUES ('REFERENCE_TABLE', 'CUSTOMER', 'Debtor', 'DebtorNo', 'DebtorName', 'mnuDebtor_Listbox')")
        Dim lGroupID As Long = AddField(typConnection, "DEFAULT_CUSTOMER", "", lTableID)
        ' The stored default is the first debtor's ID, so the form must turn that ID into its
        ' DebtorNo to show it.
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@p0, 'DEFAULT_CUSTOMER', @p1)", lGroupID, lAcmeID)
        Dim objProgram As New ListHandsBack With {.PickedID = lBoltID}
        ' The browse reaches the calling program through the handler's ApplicationObject, so
        ' hanging ListHandsBack here answers the browse from the test.
        typConnection.chlHandler.ApplicationObject = objProgram

        Using frmPreferences As frmClientPreferences = OpenPreferences(typConnection, lGroupID)
            Dim txtDefault As AdvancedTextBox.AdvancedTextBox = Find(Of AdvancedTextBox.AdvancedTextBox)(frmPreferences, "txtDefault_DEFAULT_CUSTOMER")
            Assert.Equal("ACME", txtDefault.Text)
            ' As the user does: "...", the customer list hands back Bolt, then Save.
            BrowseButton(frmPreferences, "DEFAULT_CUSTOMER").PerformClick()
            ' The browse asked for the table's menu key, took the ID the listing returned and
            ' looked up that debtor's code for the text.
            Assert.Equal("mnuDebtor_Listbox", objProgram.MenuAsked)
            Assert.Equal(lBoltID, txtDefault.ID)
            Assert.Equal("BOLT", txtDefault.Text)
            Find(Of Button)(frmPreferences, "btnSave").PerformClick()
        End Using

        ' Save wrote both the picked ID and its code, not only the ID.
        Assert.Equal({lBoltID.ToString, "BOLT"}, {Saved(typConnection, "DEFAULT_CUSTOMER")("DefaultID").ToString, Saved(typConnection, "DEFAULT_CUSTOMER")("DefaultCode").ToString})
        Assert.Matches("^\S+ \S+ stdSaved$", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADefaultWhoseParameterIsGoneIsShownSalmonAndKeptOnSave()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Adding 100 to a freshly inserted Param ID gives an ID that, by the asserts below,
        ' matches no parameter, so the stored default points at a missing row.
        Dim lGoneID As Long = TestDatabase.AddParam(typConnection, "STATE", "TAS", 0) + 100
        Dim lGroupID As Long = AddField(typConnection, "DEFAULT_STATE", "STATE")
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID], [Hide]) VALUES (@p0, 'DEFAULT_STATE', @p1, 0)", lGroupID, lGoneID)

        Using frmPreferences As frmClientPreferences = OpenPreferences(typConnection, lGroupID)
            Dim txtDefault As AdvancedTextBox.AdvancedTextBox = Find(Of AdvancedTextBox.AdvancedTextBox)(frmPreferences, "txtDefault_DEFAULT_STATE")
            ' The box keeps the dangling ID but shows no text and turns Salmon to mark it.
            Assert.Equal(lGoneID, txtDefault.ID)
            Assert.Equal("", txtDefault.Text)
            Assert.Equal(Drawing.Color.Salmon, txtDefault.BackColor)
            ' The user hides the field and saves: the default stays as it was.
            Find(Of CheckBox)(frmPreferences, "chkHide_DEFAULT_STATE").Checked = True
            Find(Of Button)(frmPreferences, "btnSave").PerformClick()
        End Using

        ' With the field hidden, Save keeps the dangling ID as it was rather than clearing it, and
        ' stores Hide as 1.
        Assert.Equal({lGoneID, 1L}, {CLng(Saved(typConnection, "DEFAULT_STATE")("DefaultID")), CLng(Saved(typConnection, "DEFAULT_STATE")("Hide"))})
        Assert.Matches("^\S+ \S+ stdSaved$", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheBrowseOfAParameterDefaultListsTheParametersAndTakesThePickedOne()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        TestDatabase.AddParam(typConnection, "STATE", "NSW", 0)
        Dim lVicID As Long = TestDatabase.AddParam(typConnection, "STATE", "VIC", 0)
        Dim lGroupID As Long = AddField(typConnection, "DEFAULT_STATE", "STATE")
        Dim sListed As String = ""
        ' As the user does: once the list is up, read it, pick the second row and Select.
        Dim tmrUser As New Timer With {.Interval = 100}
        AddHandler tmrUser.Tick, Sub()
                                     Dim frmList As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = "frmParamListbox")
                                     ' Ticks before the list form is open do nothing; once it is
                                     ' found the timer stops, so the handler acts only once.
                                     If frmList Is Nothing Then Return
                                     tmrUser.Stop()
                                     Dim dgvRows As DataGridView = frmList.Controls.OfType(Of DataGridView)().Single()
                                     ' Records the listed codes in grid order, which the assert
                                     ' expects to be NSW then VIC.
                                     sListed = String.Join("/", dgvRows.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(0).Value.ToString))
                                     ' Row 1 is the second row, VIC; making it the current cell
                                     ' makes it the row that btnSelect hands back.
                                     dgvRows.CurrentCell = dgvRows.Rows(1).Cells(0)
                                     Find(Of Button)(frmList, "btnSelect").PerformClick()
                                 End Sub

        Using frmPreferences As frmClientPreferences = OpenPreferences(typConnection, lGroupID)
            tmrUser.Start()
            ' PerformClick returns only when the modal list closes, which the timer's Select click
            ' brings about; the timer is stopped afterwards in case it was still running.
            BrowseButton(frmPreferences, "DEFAULT_STATE").PerformClick()
            tmrUser.Stop()
            Dim txtDefault As AdvancedTextBox.AdvancedTextBox = Find(Of AdvancedTextBox.AdvancedTextBox)(frmPreferences, "txtDefault_DEFAULT_STATE")
            Assert.Equal("NSW/VIC", sListed)
            Assert.Equal(lVicID, txtDefault.ID)
            Assert.Equal("VIC", txtDefault.Text)
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheSchemasOwnPreferenceGroupsListTheirFieldsAndOpenAsListBoxes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Uses a preference group and a parameter the schema already holds, both found by code
        ' rather than inserted, and stores the ACTUAL entry's ID as the field's default.
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "MFG_COST_UPDATE").ID
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@p0, 'DEFAULT_METHOD', @p1)", lGroupID,
                                   clsParamVar.GetClass(typConnection, "MFG_COST_UPDATE_GROUPS", ManageParameters.ReturnTypes.Code, "ACTUAL").ID)

        Using frmPreferences As frmClientPreferences = OpenPreferences(typConnection, lGroupID)
            Assert.Equal("ACTUAL", Find(Of AdvancedTextBox.AdvancedTextBox)(frmPreferences, "txtDefault_DEFAULT_METHOD").Text)
        End Using
        ' The groups' list box counts each group's fields; the values' list box lists the saved default.
        Using frmGroups As New frmClientPreferencesListing(typConnection) With {.Mode = ICS_Enums.enumFormOpeningMode.SelectMode}
            frmGroups.Show()
            ' The listing's data source is a DataView whose Fields column counts each group's
            ' fields.
            Dim dtvGroups As DataView = CType(frmGroups.dgListing.DataSource, DataView)
            Dim sGroups As String() = {"ADDRESS", "BATCH_CARD", "MFG_COST_UPDATE", "SALES_JOURNAL_EXPORT"}
            ' Only the four groups named here are compared, each expected to have one field, and
            ' the results are sorted by code so the listing's own order does not matter.
            Assert.Equal(sGroups.Select(Function(s) s & " 1").ToArray(), dtvGroups.Cast(Of DataRowView).Where(Function(r) sGroups.Contains(r("Code").ToString)).
                         Select(Function(r) r("Code").ToString & " " & r("Fields").ToString).OrderBy(Function(s) s).ToArray())
        End Using
        Using frmValues As New frmClientPrefValuesListing(typConnection) With {.Mode = ICS_Enums.enumFormOpeningMode.Listbox}
            frmValues.Show()
            ' Only one ClientPreferences row exists, so the values listing has a single row,
            ' showing ACTUAL as its code.
            Assert.Equal("ACTUAL", CType(frmValues.dgListing.DataSource, DataView).Cast(Of DataRowView).Single()("DefaultCode").ToString)
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACostChangeOfAnUnusedRawMaterialOffersItToNoCustomer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs As New Dictionary(Of String, Long)
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [User] ([Username], [Name], [SuperUser]) VALUES ('ANNA', 'Anna Lee', 1)")
        ' The inserted superuser's Identity is passed to clsSecurity, so the cost update runs with
        ' a security object for that user.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, typConnection.dbcConnector.Identity)
        Dim lCakeCoID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('CAKECO', 'Cake Co')")
        For Each sCode As String In {"FLOUR", "SALT", "CAKE"}
            ' Only CAKE is given the customer's ID; FLOUR and SALT get CustomerID 0.
            lIDs(sCode) = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Product] ([Code], [LongDescription], [PrincipalID], [CustomerID]) VALUES (@p0, @p0, 4, @p1)", sCode, If(sCode = "CAKE", lCakeCoID, 0))
        Next
        ' Flour makes Cake Co's cake; salt goes into nothing.
        Dim lFormulaID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FML_Formula] ([Code], [Active], [ProductID]) VALUES ('CAKE', 1, @p0)", lIDs("CAKE"))
        ' The formula line puts FLOUR into the CAKE formula, and the FML_FormulaProduct row makes
        ' that formula CAKE's default.
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FML_FormulaLine] ([FormulaID], [ProductID], [Quantity]) VALUES (@p0, @p1, 1)", lFormulaID, lIDs("FLOUR"))
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [FML_FormulaProduct] ([ProductID], [FormulaID], [IsDefault]) VALUES (@p0, @p1, 1)", lIDs("CAKE"), lFormulaID)
        ' The lists the cost update prompt starts with (frmCostUpdatePrompt.GetEmptyProductTable's columns).
        Dim fnList = Function()
                         Dim dtbProducts As New DataTable("Table")
                         For Each sColumn As String In {"ProductID", "CustomerID", "CustomerCode", "CustomerDesc", "ProductCode", "ProductDesc", "RawMaterial", "Selected"}
                             ' The type follows the name: names ending in ID are Long, other names
                             ' starting with Customer or Product are String, and RawMaterial and
                             ' Selected are Integer; ProductID is caught by the first test.
                             dtbProducts.Columns.Add(sColumn, If(sColumn.EndsWith("ID"), GetType(Long), If(sColumn.StartsWith("Customer") OrElse sColumn.StartsWith("Product"), GetType(String), GetType(Integer))))
                         Next
                         ' The table is placed in a DataSet because SetDefault is given the
                         ' table's DataSet.
                         Call New DataSet().Tables.Add(dtbProducts)
                         Call New CommonLibrary.CommonFunctions().SetDefault(dtbProducts.DataSet, "")
                         Return New DataView(dtbProducts)
                     End Function
        ' Two separate empty lists, one for the standard results and one for the per-customer
        ' results.
        Dim dtvStd As DataView = fnList(), dtvCust As DataView = fnList()

        Call New clsUpdateProductCosts().GetAffectedProducts(New List(Of Long) From {lIDs("FLOUR"), lIDs("SALT")}, eUpdateDocumentType.ProductCost, dtvStd, dtvCust, False, typConnection)

        ' SALT is in no formula, so nothing is offered for it; the cake's customer gets CAKE as a
        ' selected finished product and FLOUR as an unselected raw material.
        Assert.Equal({"CAKE CAKECO 0 1", "FLOUR CAKECO 1 0"}, dtvCust.Table.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r("ProductCode"), r("CustomerCode"), r("RawMaterial"), r("Selected"))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnEditedTyreKeepsItsSerialNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' SaveTyre saves a tyre whose serial number is SN1; only Notes changes before the update.
        Dim typTyre As cls_TMS_Tyre = FleetJobsTests.SaveTyre(typConnection, Nothing)
        typTyre.Notes = "Spare"

        Assert.True(clsTyre.UpdateTMS_Tyre(typTyre, typConnection))
        ' Reading the tyre back shows the update left its serial number as saved.
        Assert.Equal("SN1", clsTyre.GetTMS_Tyre(typTyre.ID, typConnection).SerialNumber)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AListingWithoutASubgroupGetsItsGroupsSubtotals()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dtbListing As New DataTable
        For Each sColumn In {"Sort", "IsSubTotal", "IsGrandTotal", "ColourCode"}
            dtbListing.Columns.Add(sColumn, GetType(Integer))
        Next
        dtbListing.Columns.Add("Debtor", GetType(String))
        dtbListing.Columns.Add("Amount", GetType(Decimal))
        ' Rows arrive unsorted, BOLT before the two ACME rows, and every flag column starts at 0,
        ' so only the rows the class adds carry a 1.
        For Each oRow In {({"BOLT", 7D}), ({"ACME", 5D}), ({"ACME", 10D})}
            dtbListing.Rows.Add(0, 0, 0, 0, oRow(0), oRow(1))
        Next
        Dim dtvListing As New DataView(dtbListing)

        ' Subtotals Amount below each Debtor group; the two empty strings leave out a subgroup.
        Call New clsAddSubtotalsToDataView(New List(Of String) From {"Amount"}, clsAddSubtotalsToDataView.eSubTotalLocation.BelowRows, "Debtor", "", "", typConnection).AddSubTotalsToDataView(dtvListing)

        ' Val reads an empty or DBNull flag as 0, which CInt of the raw value would not.
        Dim fnFlag = Function(r As DataRowView, sColumn As String) CInt(Val(r(sColumn).ToString))
        ' ACME 5 + 10 gives 15, BOLT gives 7 and the grand total 22; ACME comes out first although
        ' BOLT was added first.
        Assert.Equal({"ACME 15", "BOLT 7", "Total 22"}, dtvListing.Cast(Of DataRowView).Where(Function(r) fnFlag(r, "IsSubTotal") + fnFlag(r, "IsGrandTotal") > 0).
                     Select(Function(r) If(fnFlag(r, "IsGrandTotal") = 1, "Total", r("Debtor").ToString) & " " & CDec(r("Amount")).ToString("0")).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AHelpTextIsNoDuplicateOfItself()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typHelp As New cls_HelpText With {.ControlName = "frmInvoice.txtDueDate", .icsDefault = "The date payment is due."}
        Assert.True(clsHelpText.InsertHelpText(typHelp, typConnection))
        Dim lID As Long = clsHelpText.GetHelpText(" WHERE [ControlName] = 'frmInvoice.txtDueDate'", typConnection).ID

        ' Passing the row's own ID excludes it, so an edit of the same control is no duplicate;
        ' without an ID the saved row counts.
        Assert.False(clsHelpText.IsExist_HelpText("frmInvoice.txtDueDate", typConnection, lID))
        Assert.True(clsHelpText.IsExist_HelpText("frmInvoice.txtDueDate", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A fuel card file imported (clsImport's fuel transactions) is saved as transactions of the shipped imported status (FUEL_TRANSACTION_STATUS NumField1 2), checked against the shipped cancelled one (-1).</summary>
    <Fact>
    Public Sub AFuelCardFileIsImportedAsTransactionsOfTheShippedStatus()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The client's ledger has no creditor tax account, so the import raises no creditor invoice: the transactions alone are saved.
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New PayablesTests.ClientLedger}, typConnection)
        ' The inner call's returned GST tax ID is passed into the BAS_DEFAULT_TAX row.
        TestDatabase.AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", TestDatabase.AddParam(typConnection, "TAX", "GST", 10), enumParameterStatus.psACTIVE)
        ' Looks up the ID of the odometer read type whose NumField1 holds the OdometerInstall
        ' value.
        Dim lManualID As Long = clsParamVar.GetID(typConnection, "ODOMETER_READ_TYPE", eOdomReadingType.OdometerInstall, ManageParameters.ReturnTypes.NumField1)
        ' The registration matches the file's vehicle column, and the opening odometer of 1000 is
        ' below the file's 1500.
        Dim typFleet As New cls_Fleet With {._AutoNumber = True, .RegistrationNo = "ABC123", .OpeningIndicatedOdometer = 1000, .OpeningActualOdometer = 1000, .OdometerIndicated = 1000, .OdometerActual = 1000, .OdometerReadingTypeID = lManualID,
                                            .FleetStatusID = CLng(clsVehicleStatusVar.GetValue(eFleetStatus.Available, typConnection)), .GL_AccountID = 1, .GL_CostCentreID = 1, .GL_Location = 1}
        Assert.True(clsFleet.InsertFleet(typFleet, typConnection))
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "FuelCard-" & Guid.NewGuid().ToString("N") & ".csv")
        ' A header row and one transaction of 40 litres for that vehicle.
        IO.File.WriteAllText(sFile, "Vehicle Registration,Transaction Date,Transaction Time,Product Code,Odometer,CPL Price,Litres,Amount $ Incl. GST,Product GST,Site Name,Transaction Fee Incl. GST" & vbCrLf &
                                    "ABC123,260301,930,DSL,1500,150,40,60,5.45,Depot,0" & vbCrLf)

        Using objImport As New clsImport(clsImport.enumImportGenDestinationType.TMS_FuelTransactions, typConnection)
            Assert.True(objImport.LoadInputFile(sFile))
            Dim grdImported As New ICSGrid.XtraDBGrid
            ' The order is load, show in a grid, process, then save, because ProcessImportedTable
            ' works from the grid's main view that DisplayInGrid fills.
            objImport.DisplayInGrid(grdImported)
            Assert.True(objImport.ProcessImportedTable(CType(grdImported.MainView, ICSGrid.XtraDBGridView)))
            Assert.True(objImport.SaveImportedTable(True))
        End Using
        IO.File.Delete(sFile)

        Dim typRead As cls_TMS_FuelTransaction = clsFuelTransaction.GetTMS_FuelTransaction(" WHERE [FleetID] = " & typFleet.ID, typConnection)
        ' The saved transaction reads back with status code RECONCILED and the file's 40 litres.
        Assert.Equal("RECONCILED 40", typRead._StatusCode & " " & typRead.Litres)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASystemPreferenceIsReadFromItsValue()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        sysInfo.SystemCurrentVersion = "1.65"
        ' Each entry is Code, Description and Value: a menu hover delay of 600, the number
        ' translation with YY in Description, and LIVE_MODE 0.
        For Each sSetting In {({"MENU_HOVER_DELAY", "", "600"}), ({"ALTNUMBERTRANSLATION", "YY", "1"}), ({"LIVE_MODE", "", "0"})}
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [Value]) VALUES ('SYS_PREFERENCES', @p0, @p1, @p2)", sSetting(0), sSetting(1), sSetting(2))
        Next
        ' A user whose own delay is 0 takes the system's.
        Assert.True(clsUserPreferences.InsertUserPreferences(New cls_UserPreferences With {.UserID = 7, .UseMenuHoverDelay = DBConnector.YesNoType.Yes}, typConnection))

        ' User 7 has UseMenuHoverDelay set but no delay of its own, so the system's 600 is
        ' returned.
        Assert.Equal(600, clsUserPreferences.GetMenuHoverDelay(7, typConnection))
        ' The alternative translation "YY": "and" and spaces, no comma.
        Assert.Equal("One Thousand Two Hundred", clsNumberInWords.Words_Integer(1200, typConnection, True))
        ' A LIVE_MODE of 0 keeps testing mode on.
        Dim bTestingMode As Boolean = clsTestingMode.TestingMode
        clsTestingMode.TestingMode = True
        Mod_GlobalVariables.SetTestingModeInfo(typConnection)
        Assert.True(clsTestingMode.TestingMode)
        clsTestingMode.TestingMode = bTestingMode
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AValueAskedForUnderAMessageIsEnteredBelowIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Using frmValue As New frmGetValue With {.ConnectionObject = typConnection}
            ' As a caller does: the message, then the value's label, then Show.
            frmValue.Message = "How many pallets came back?"
            frmValue.StandardLabel = "Pallets"
            frmValue.Show()
            Assert.True(Find(Of Control)(frmValue, "txtStandard").Top >= Find(Of Label)(frmValue, "lblMessage").Bottom)
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheShippedImportWorkCentrePreferenceIsPickedFromTheWorkCentres()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [MFG_WorkCentre] ([Code], [Description]) VALUES ('LINE2', 'Packing line 2')")
        ' BATCH_CARD is a group the schema already holds, with an AUTO_IMPORT_WORKCENTRE field
        ' whose browse asks for the work centres' menu.
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "BATCH_CARD").ID
        Dim objProgram As New ListHandsBack With {.PickedID = lLineID}
        typConnection.chlHandler.ApplicationObject = objProgram

        Using frmPreferences As frmClientPreferences = OpenPreferences(typConnection, lGroupID)
            ' As the user does: "...", the work centres' list hands back line 2, then Save.
            BrowseButton(frmPreferences, "AUTO_IMPORT_WORKCENTRE").PerformClick()
            Assert.Equal("mnuWorkCentre_Listbox", objProgram.MenuAsked)
            ' The picked work centre's ID is shown as its code, LINE2.
            Assert.Equal("LINE2", Find(Of AdvancedTextBox.AdvancedTextBox)(frmPreferences, "txtDefault_AUTO_IMPORT_WORKCENTRE").Text)
            Find(Of Button)(frmPreferences, "btnSave").PerformClick()
        End Using
        ' The values listing shows the saved work centre with its code, so not as invalid.
        Using frmValues As New frmClientPrefValuesListing(typConnection) With {.Mode = ICS_Enums.enumFormOpeningMode.Listbox}
            frmValues.Show()
            Dim rowSaved As DataRowView = CType(frmValues.dgListing.DataSource, DataView).Cast(Of DataRowView).Single()
            ' The saved row carries both the work centre's ID and its code.
            Assert.Equal(lLineID & " LINE2", rowSaved("DefaultID").ToString & " " & rowSaved("DefaultCode").ToString)
        End Using
        Assert.Matches("^\S+ \S+ stdSaved$", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
