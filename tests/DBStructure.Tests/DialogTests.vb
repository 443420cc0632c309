' Opens four dialogs the way their callers do, seeds their data straight into the test database,
' and then drives them through their own controls: ticking grid cells, typing into lookup boxes,
' and clicking buttons and context-menu items. Each test checks what the dialog shows, what it
' writes back or hands back to its caller, and whether the connection's message handler recorded
' anything. MenuHost is set as the handler's application object, so the listing's Edit command
' opens its preferences screen through it and the test can reach that screen afterwards.
Imports System.Windows.Forms

''' <summary>
''' The dialogs (src/frm*.vb), opened as their callers open them, under Xvfb.
''' </summary>
Public Class DialogTests

    <Fact>
    Public Sub CostUpdateProductSelectionOpensOnACopyAndHandsBackTheTicks()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dtbProducts As New DataTable
        ' Selected is an Integer column, and 1 means ticked; the grid shows that value as True.
        dtbProducts.Columns.Add("Selected", GetType(Integer))
        dtbProducts.Columns.Add("ProductCode", GetType(String))
        dtbProducts.Columns.Add("CustomerCode", GetType(String))
        ' WIDGET is added before BOLT, so the BOLT-first order in the later assertions can only
        ' come from the dialog's own sort.
        dtbProducts.Rows.Add(1, "WIDGET", "ACME")
        dtbProducts.Rows.Add(1, "BOLT", "ACME")
        Dim dtvProducts As New DataView(dtbProducts)

        Using frmProducts As New frmCostUpdatePromptProd
            frmProducts.ConnectionObject = typConnection
            ' The caller's view goes in here, but the assertions below show that the dialog
            ' replaces it with a view over its own copy.
            frmProducts.UpdateProducts = dtvProducts
            frmProducts.Show()
            ' The products are shown, each with its tick; as the user does: clear the first tick, then Save.
            Dim dgvShown As DataGridView = frmProducts.Controls("grdProducts").Controls.OfType(Of DataGridView)().Single()
            ' Each grid row is rendered as its cells' formatted values joined by spaces. BOLT
            ' comes first even though it was added second, and the Integer 1 displays as True.
            Assert.Equal({"True BOLT ACME", "True WIDGET ACME"}, dgvShown.Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join(" ", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.FormattedValue))).ToArray())
            ' The cell is made current first, as a user's click would do, so the edit applies to
            ' the current row.
            dgvShown.CurrentCell = dgvShown.Rows(0).Cells("Selected")
            ' The column's own FalseValue is used instead of a literal, so the value matches
            ' whatever that checkbox column treats as unticked.
            dgvShown.Rows(0).Cells("Selected").Value = CType(dgvShown.Columns("Selected"), DataGridViewCheckBoxColumn).FalseValue
            CType(frmProducts.Controls("btnSave"), Button).PerformClick()

            ' The caller's rows stay as they were; the dialog hands back its sorted copy.
            Assert.Equal(Windows.Forms.DialogResult.OK, frmProducts.DialogResult)
            Assert.Equal({"BOLT", "WIDGET"}, frmProducts.UpdateProducts.Cast(Of DataRowView).Select(Function(r) r("ProductCode").ToString).ToArray())
            ' Only the first grid row, BOLT, was unticked, so it comes back as 0 and WIDGET stays
            ' at 1.
            Assert.Equal({"BOLT 0", "WIDGET 1"}, frmProducts.UpdateProducts.Cast(Of DataRowView).Select(Function(r) r("ProductCode").ToString & " " & r("Selected").ToString).ToArray())
            ' Row 1 of the caller's table is BOLT, which was added second. It still holds 1, which
            ' shows that the untick landed on the dialog's copy.
            Assert.Equal(1, CInt(dtbProducts.Rows(1)("Selected")))
        End Using
        ' This is read after the Using block has disposed the form, so it also covers anything
        ' logged while closing.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ClientPreferencesShowTheSavedDefaultAndSaveANewOne()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "DELIVERY", 0)
        Dim lNswID As Long = TestDatabase.AddParam(typConnection, "STATE", "NSW", 0)
        Dim lVicID As Long = TestDatabase.AddParam(typConnection, "STATE", "VIC", 0)
        ' NumField1 ties the field to the group, and TextField1 names the parameter list, STATE,
        ' in which the field's default is looked up.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1], [Active], [LastUpdated]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'DEFAULT_STATE', 'Default state', @Group, 'STATE', 1, @Now)", New Hashtable From {{"@Group", lGroupID}, {"@Now", Now}}))
        ' The default is stored by ID only, so the code the dialog shows must come from looking
        ' that ID up.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID], [LastUpdated]) VALUES (@Group, 'DEFAULT_STATE', @Nsw, @Now)", New Hashtable From {{"@Group", lGroupID}, {"@Nsw", lNswID}, {"@Now", Now}}))

        Using frmPreferences As New frmClientPreferences(typConnection) With {.Mode = ICS_Enums.enumFormOpeningMode.FormMode_EDIT, .GroupNameID = lGroupID, .GroupName = "Delivery"}
            frmPreferences.Show()
            ' The box is named "txtDefault_" followed by the field code, and Find with True
            ' searches nested containers as well.
            Dim txtDefault As AdvancedTextBox.AdvancedTextBox = CType(frmPreferences.Controls.Find("txtDefault_DEFAULT_STATE", True).Single(), AdvancedTextBox.AdvancedTextBox)

            ' The saved default is looked up in its parameter list.
            Assert.Equal(lNswID, txtDefault.ID)
            Assert.Equal("NSW", txtDefault.Code)
            txtDefault.Text = "VIC"
            ' LookupCode resolves the typed code "VIC" to its parameter row and returns True when
            ' that row is found.
            Assert.True(txtDefault.LookupCode())
            CType(frmPreferences.Controls.Find("btnSave", True).Single(), Button).PerformClick()
        End Using

        ' Only one preference row exists, so Rows(0) is the one the dialog saved.
        Dim drwSaved As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [DefaultID], [DefaultCode] FROM [ClientPreferences] WHERE [FieldName] = 'DEFAULT_STATE'").Tables(0).Rows(0)
        ' Save writes both the looked-up ID and its code back to the row.
        Assert.Equal(lVicID, CLng(drwSaved("DefaultID")))
        Assert.Equal("VIC", drwSaved("DefaultCode").ToString)
        ' The dialog's own "saved" confirmation is no error: the history holds that message alone.
        Assert.Matches("^\S+ \S+ stdSaved$", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ClientPrefValuesListingRefreshesTheDefaultsAndShowsTheInvalidOnes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "DELIVERY", 0)
        Dim lNswID As Long = TestDatabase.AddParam(typConnection, "STATE", "NSW", 0)
        ' Both fields belong to the same group and take their defaults from the STATE list.
        For Each sField In {"DEFAULT_STATE", "RETURN_STATE"}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1], [Active]) VALUES ('CLIENT_PREFERENCES_FIELDS', @Field, @Field, @Group, 'STATE', 1)", New Hashtable From {{"@Field", sField}, {"@Group", lGroupID}}))
        Next
        ' One default saved before its code was kept, one whose state has since gone.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@Group, 'DEFAULT_STATE', @Nsw)", New Hashtable From {{"@Group", lGroupID}, {"@Nsw", lNswID}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID], [DefaultCode]) VALUES (@Group, 'RETURN_STATE', @Gone, 'QLD')", New Hashtable From {{"@Group", lGroupID}, {"@Gone", lNswID + 100}}))

        Using frmValues As New frmClientPrefValuesListing(typConnection) With {.Mode = ICS_Enums.enumFormOpeningMode.Main}
            frmValues.Show()
            Dim dtvShown As DataView = CType(frmValues.dgListing.DataSource, DataView)
            ' DEFAULT_STATE shows NSW, looked up from its ID even though no code was stored.
            ' RETURN_STATE shows nothing despite its stored 'QLD', because its ID matches no
            ' parameter row.
            Assert.Equal({"NSW", ""}, dtvShown.Cast(Of DataRowView).Select(Function(r) r("DefaultCode").ToString).ToArray())

            CType(frmValues.Controls.Find("chkInvalidOnly", True).Single(), CheckBox).Checked = True
            ' The tick takes effect on this explicit ListData call, which rebuilds the grid's
            ' DataSource; that is why the view is read again.
            frmValues.ListData()
            dtvShown = CType(frmValues.dgListing.DataSource, DataView)
            ' Only the field whose default ID no longer resolves remains under the invalid-only
            ' filter.
            Assert.Equal("RETURN_STATE", dtvShown.Cast(Of DataRowView).Single()("FieldName").ToString)
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The calling program's main window, as far as the listing's Edit asks it for a menu's screen.</summary>
    Public Class MenuHost
        ''' <summary>
        ''' Each screen that GetMenuForm creates is recorded here, so the test can find the one the
        ''' listing opened.
        ''' </summary>
        Public ReadOnly Opened As New List(Of Form)
        Public Connection As clsConnectionVars
        ''' <summary>
        ''' Both arguments are ignored. Each call builds a fresh preferences screen in edit mode
        ''' with no group set, and the caller fills in the group, as the assertions on the opened
        ''' screen show.
        ''' </summary>
        Public Function GetMenuForm(ByVal sMenuKey As String, ByVal bModal As Boolean) As Form
            Dim frmScreen As New frmClientPreferences(Connection) With {.Mode = ICS_Enums.enumFormOpeningMode.FormMode_EDIT}
            Opened.Add(frmScreen)
            Return frmScreen
        End Function
    End Class

    <Fact>
    Public Sub ClientPreferencesListingShowsTheGroupsAndEditsOne()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "DELIVERY", 0)
        Dim objHost As New MenuHost With {.Connection = typConnection}
        ' The listing's Edit reaches GetMenuForm through this object.
        typConnection.chlHandler.ApplicationObject = objHost

        Using frmGroups As New frmClientPreferencesListing(typConnection) With {.Mode = ICS_Enums.enumFormOpeningMode.NormalMode}
            frmGroups.Show()
            ' The label's text begins with "DB Server ", followed by whatever the listing reports
            ' about isolation.
            Assert.StartsWith("DB Server ", frmGroups.Controls.Find("lblSQLIsolationInUse", True).Single().Text)
            Dim dtvShown As DataView = CType(frmGroups.dgListing.DataSource, DataView)
            ' The seeded groups (Address, ...) and Delivery.
            Dim lstCodes As List(Of String) = dtvShown.Cast(Of DataRowView).Select(Function(r) r("Code").ToString).ToList()
            Assert.Contains("ADDRESS", lstCodes)

            ' This uses the row's position in the bound view as the grid row index, which assumes
            ' the grid shows the view in the same order.
            frmGroups.dgListing.CurrentRowIndex = lstCodes.IndexOf("DELIVERY")
            CType(frmGroups.dgListing.ContextMenuStrip.Items("mnuClientPreferences_Edit"), ToolStripMenuItem).PerformClick()
            ' Single also asserts that Edit opened exactly one screen.
            Using frmPreferences As frmClientPreferences = CType(objHost.Opened.Single(), frmClientPreferences)
                Assert.Equal(lGroupID, frmPreferences.GroupNameID)
                ' The listing passes the group's Param code, "DELIVERY", not a description.
                Assert.Equal("DELIVERY", frmPreferences.GroupName)
                Assert.True(frmPreferences.Visible)
            End Using
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
