' Exercises the formula, bill of materials, work centre, QA property and master batch code that
' screens call, building the screens' data by hand: formula lines, wastage views, WinForms trees,
' radio buttons, panels, and grids whose tables copy the screens' columns. FormulaLinesByID keys
' saved formula lines the way the trees do. PickingHost and PickingListing play the program's main
' window and a lookup listing, so a pick needs no user. CheckNewPaintMasterCapacity builds a
' two-level paint formula and runs the capacity check for the last test. Controls are created in
' Using blocks so they are disposed, and every test ends by checking the handler's message
' history.
Imports DBConnector
Imports System.Windows.Forms

''' <summary>Manufacturing's planning and record lines: a formula's wastage and tree, the screens' trees and grids, and a master batch's capacity check, on the stand-in database.</summary>
Partial Public Class ManufacturingPlanningAndLineTests

    ''' <summary>The lines of a saved formula as the formula screen reads them, keyed by their IDs as its tree keeps them.</summary>
    Private Shared Function FormulaLinesByID(typConnection As clsConnectionVars, lFormulaID As Long) As Hashtable
        Dim hstLines As New Hashtable
        ' The keys are Long IDs boxed in a Hashtable. A lookup must use a Long, because a boxed
        ' Integer of the same value is a different key.
        For Each typLine As cls_FML_FormulaLine In clsFormula.GetFormulaData(lFormulaID, 0, 0, typConnection)
            hstLines(typLine.ID) = typLine
        Next
        Return hstLines
    End Function

    <Fact>
    Public Sub FormulaWastageKeepsTheSavedRowAndAddsTheOtherLineAtTheDefault()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN"), lSolvent As Long = FormulaTests.SeedProduct(typConnection, "SOLVENT")
        ' The final argument, 5, becomes the resin's saved wastage, as the checks below show.
        Dim lFormulaID As Long = FormulaTests.SavePaintFormula(typConnection, lPaint, lResin, lSolvent, 5D).ID
        ' The screen holds the formula with its one product, paint, chosen.
        Dim typFormula As cls_FML_Formula = clsFormula.GetFML_Formula(lFormulaID, typConnection)
        typFormula.ProductID = lPaint
        typFormula.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lPaint, .IsDefault = 1})
        ' At this point the view holds the rows saved for the formula, which is just the resin's
        ' 5.
        Dim dtvWastage As DataView = clsFML_Wastage.GetFML_WastageLinesForFormula(lFormulaID, typConnection)

        ' The 2 is the wastage given to lines the view lacks. The call both adds rows to
        ' dtvWastage and fills typFormula.FormulaWastage, and the checks below read each.
        clsFormula.EnsureAllProductsAreInWastage(typFormula, FormulaLinesByID(typConnection, lFormulaID), dtvWastage, typConnection, 2D)

        ' The resin keeps its saved 5 per cent; the solvent comes in at the default 2, not yet saved.
        Assert.Equal({"RESIN 5 " & lPaint, "SOLVENT 2 " & lPaint}, dtvWastage.Cast(Of DataRowView).Select(Function(r) clsProduct.GetProduct(typConnection, CLng(r("ProductID"))).Code & " " & CDec(r("Wastage")).ToString("0") & " " & r("FinishedProductID").ToString).OrderBy(Function(s) s).ToArray)
        ' The added solvent row has ID -1, while the resin row keeps the ID it was saved with.
        Assert.Equal(-1L, CLng(dtvWastage.Cast(Of DataRowView).Single(Function(r) CLng(r("ProductID")) = lSolvent)("ID")))
        ' FormulaWastage is expected to hold both lines by product ID, the saved one included.
        Assert.Equal({lResin & " 5", lSolvent & " 2"}, typFormula.FormulaWastage.Select(Function(w) w.ProductID & " " & w.Wastage.ToString("0")).OrderBy(Function(s) s).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProcedureWastageHasARowForEachLineAndFinishedProduct()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN"), lSolvent As Long = FormulaTests.SeedProduct(typConnection, "SOLVENT")
        Dim lGloss As Long = FormulaTests.SeedProduct(typConnection, "GLOSS")
        Dim lFormulaID As Long = FormulaTests.SavePaintFormula(typConnection, lPaint, lResin, lSolvent, 5D).ID
        ' The procedure makes paint and gloss from the formula.
        Dim dtProducts As New DataTable
        ' The products view needs just a ProductID column, with one row per finished product the
        ' procedure makes.
        dtProducts.Columns.Add("ProductID", GetType(Long))
        dtProducts.Rows.Add(lPaint)
        dtProducts.Rows.Add(lGloss)

        ' This call builds a new view with a default of 1, crossing each formula line with each
        ' finished product. Two lines by two products gives the four ingredient rows checked
        ' below.
        Dim dtvWastage As DataView = clsProcedure.PopulateWastageDataView(FormulaLinesByID(typConnection, lFormulaID), lFormulaID, New DataView(dtProducts), typConnection, 1D)

        ' Its ingredient rows: the saved resin row of paint, the others at the default.
        Assert.Equal({"GLOSS RESIN 1", "GLOSS SOLVENT 1", "PAINT RESIN 5", "PAINT SOLVENT 1"},
                     dtvWastage.Cast(Of DataRowView).Where(Function(r) CLng(r("ProductID")) > 0).Select(Function(r) clsProduct.GetProduct(typConnection, CLng(r("FinishedProductID"))).Code & " " & clsProduct.GetProduct(typConnection, CLng(r("ProductID"))).Code & " " & CDec(r("Wastage")).ToString("0")).OrderBy(Function(s) s).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FormulaTreeShowsItsMixWithItsLinesAndThePackagingOfTheProduct()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN"), lTin As Long = FormulaTests.SeedProduct(typConnection, "TIN")
        ' The paint's stock unit is used for the formula and every line, and shows as KG in the
        ' node texts.
        Dim lKG As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [SOH_UOMID] FROM [Product] WHERE [ID] = " & lPaint).Tables(0).Rows(0)(0))
        ' 100 of paint: 60 resin in one mix, packed in a tin.
        Dim typFormula As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100, .UOMID = lKG}
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .MixHeading = YesNoType.Yes, .MixName = "Mix"})
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 2, .ParentID = 1, .SortingPosition = 2, .ProductID = lResin, .Quantity = 60, .UOMID = lKG})
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 3, .SortingPosition = 3, .ProductID = lTin, .ParentProductID = lPaint, .Quantity = 1, .UOMID = lKG, .IsPackaging = YesNoType.Yes})
        typFormula.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lPaint, .IsDefault = 1})
        Assert.True(clsFormula.InsertFML_Formula(typFormula, False, typConnection))
        ' The lines are read back as saved, the way the screen loads them, rather than taken from
        ' the objects built above.
        Dim lstLines As List(Of cls_FML_FormulaLine) = clsFormula.GetFormulaData(typFormula.ID, 0, 0, typConnection)
        Dim hstNodes As New Hashtable

        Using trvFormula As New TreeView
            ' hstNodes is shared by these three calls and by RefreshTreeText below. The calls run
            ' in the screen's order: the lines, then the packaging node, then the packaging lines.
            clsFormula.LoadNodesToForm(trvFormula, lstLines, hstNodes, lKG, "KG", AdvancedTextBox.DisplayMode.CodeAndDescription, typConnection)
            clsFormula.AddPackagingLine(trvFormula, hstNodes, typConnection)
            clsFormula.LoadPackagingLines(trvFormula, lstLines, lPaint, hstNodes, AdvancedTextBox.DisplayMode.CodeAndDescription, typConnection)
            Dim ndeMix As TreeNode = Assert.Single(trvFormula.Nodes.Cast(Of TreeNode))
            Assert.Equal("Mix", ndeMix.Text)
            ' A node's text is the code in brackets, the description, two spaces, then the
            ' quantity and unit in parentheses.
            Assert.Equal("[RESIN] RESIN  (60 KG)", ndeMix.Nodes(0).Text)
            ' The one packaging node (-1) under the mix holds the tin.
            Assert.Equal(2, ndeMix.Nodes.Count)
            Assert.Equal(-1L, CLng(ndeMix.Nodes(1).Tag))
            ' Although the tin has no ParentID, it ends up under the packaging node inside the
            ' mix.
            Assert.Equal("[TIN] TIN  (1 KG)", Assert.Single(ndeMix.Nodes(1).Nodes.Cast(Of TreeNode)).Text)

            ' Shown by description, the lines lose their codes.
            clsFormula.RefreshTreeText(trvFormula, lKG, "KG", hstNodes, AdvancedTextBox.DisplayMode.DescriptionOnly, typConnection)
            ' RefreshTreeText rewrites the existing nodes' text, so ndeMix and its children still
            ' refer to the live nodes.
            Assert.Equal("RESIN  (60 KG)", ndeMix.Nodes(0).Text)
            Assert.Equal("TIN  (1 KG)", ndeMix.Nodes(1).Nodes(0).Text)
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ScreenPreferencesSetTheTreeDisplayButtonsAndHideTheDrawing()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Formula trees show descriptions (1) and bill of materials trees codes with descriptions (2).
        Dim lDescID As Long = clsParamVar.GetID(typConnection, "DEF_DISPLAY_IN_TREE", 1, ManageParameters.ReturnTypes.NumField1)
        Dim lBothID As Long = clsParamVar.GetID(typConnection, "DEF_DISPLAY_IN_TREE", 2, ManageParameters.ReturnTypes.NumField1)
        clsParamVar.Reset(typConnection, "DEF_DISPLAY_IN_TREE")
        ' A BOM preference group is added, and the three preference fields below belong to it.
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "BOM", 0)
        clsParamVar.Reset(typConnection, "CLIENT_PREFERENCES_GROUPNAME")
        ' The drawing is hidden in favour of document storage.
        For Each oPreference In {New With {.Field = "DESCRIPTION_IN_TREE", .ID = lDescID, .Hide = YesNoType.No}, New With {.Field = "DESCRIPTION_IN_TREE_MANUFACTURING", .ID = lBothID, .Hide = YesNoType.No},
                                 New With {.Field = "HIDE_BOM_DRAWING", .ID = 0L, .Hide = YesNoType.Yes}}
            ' Add runs the insert with the field name as @p0 and the group ID as @p1. This
            ' registers each field as a CLIENT_PREFERENCES_FIELDS parameter of the group before
            ' its preference row goes in.
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Active]) VALUES ('CLIENT_PREFERENCES_FIELDS', @p0, @p0, @p1, 1)", oPreference.Field, lGroupID)
            ' The two tree preferences point at the display rows found above. HIDE_BOM_DRAWING
            ' carries DefaultID 0 and Hide set to Yes.
            Assert.True(clsClientPreferences.InsertClientPreferences(New cls_ClientPreferences With {.GroupNameID = lGroupID, .FieldName = oPreference.Field, .DefaultID = oPreference.ID, .Hide = oPreference.Hide}, typConnection))
        Next
        ' The preferences are read for the BOM group only after all three rows exist.
        Dim typPreferences As New clsDefaultValueVar(typConnection, "BOM")

        Using rdoCode As New RadioButton, rdoDesc As New RadioButton, rdoBoth As New RadioButton
            ' The formula screen follows DESCRIPTION_IN_TREE, so only the description button ends
            ' up checked.
            clsFormula.SetTreeDisplayRadioButtons(rdoCode, rdoDesc, rdoBoth, typPreferences, typConnection)
            Assert.Equal({False, True, False}, {rdoCode.Checked, rdoDesc.Checked, rdoBoth.Checked})
            ' The description button is cleared first so the check below sees clsBOM's own choice,
            ' taken from DESCRIPTION_IN_TREE_MANUFACTURING.
            rdoDesc.Checked = False
            clsBOM.SetTreeDisplayRadioButtons(rdoCode, rdoDesc, rdoBoth, typConnection, typPreferences)
            Assert.Equal(AdvancedTextBox.DisplayMode.CodeAndDescription, clsBOM.GetDisplayMode(rdoCode, rdoDesc, rdoBoth, typConnection))
        End Using
        Using pnlDrawing As New Panel, pnlDocuments As New Panel
            ' The test expects the drawing panel hidden and the documents panel visible.
            clsBOM.ShowOrHideBOMDrawingPanel(pnlDrawing, pnlDocuments, typConnection)
            Assert.Equal({False, True}, {pnlDrawing.Visible, pnlDocuments.Visible})
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WorkBillOfMaterialsTreeIsRecountedForThreeTables()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTable As Long = FormulaTests.SeedProduct(typConnection, "TABLE"), lLeg As Long = FormulaTests.SeedProduct(typConnection, "LEG")
        Dim typBOM As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        ' Process 1 is the table at the top. Process 2, four legs in the leg's stock unit, hangs
        ' under it through ParentID 1.
        typBOM.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lTable, .Quantity = 1, ._IsNew = True},
                            New cls_MFG_BOMProcess With {.ID = 2, .ParentID = 1, .SortingPosition = 2, .ProductID = lLeg, .Quantity = 4, ._IsNew = True,
                                                         .UOMID = CLng(typConnection.dbcConnector.GetDataSet("SELECT [SOH_UOMID] FROM [Product] WHERE [ID] = " & lLeg).Tables(0).Rows(0)(0))}}
        Assert.True(clsBOM.InsertMFG_BOM(typBOM, typConnection))
        ' The screen's tree: the BOM's top row with the legs under it, each node tagged with its row's ID.
        Dim typProcesses() As cls_MFG_BOMProcess = clsBOM.GetMFG_BOM(" WHERE [MFG_BOM].[ID] = " & typBOM.ID, False, typConnection).Processes
        ' The keys are Long IDs, the same type as the nodes' tags, so each tag finds its process.
        Dim hstNodes As New Hashtable From {{typProcesses(0).ID, typProcesses(0)}, {typProcesses(1).ID, typProcesses(1)}}

        Using trvBOM As New TreeView
            Dim ndeTop As New TreeNode With {.Tag = typProcesses(0).ID}
            ndeTop.Nodes.Add(New TreeNode With {.Tag = typProcesses(1).ID})
            trvBOM.Nodes.Add(ndeTop)
            ' This overload walks the whole tree and sets each child's text from its process in
            ' hstNodes, with quantities shown to two decimals.
            clsBOM.RefreshChildNodes(trvBOM, hstNodes, AdvancedTextBox.DisplayMode.CodeAndDescription, typConnection)
            Assert.Equal("[LEG] LEG  (4.00 KG)", trvBOM.Nodes(0).Nodes(0).Text)

            ' Made three times over, the legs' stock quantity and text follow.
            clsBOM.RefreshChildNodes(trvBOM.Nodes(0), 3, hstNodes, AdvancedTextBox.DisplayMode.CodeOnly, typConnection, True)
            Assert.Equal("LEG  (4.00 KG) x 3.00", trvBOM.Nodes(0).Nodes(0).Text)
            Assert.Equal(12D, typProcesses(1).SOHQuantity)
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The calling program's main window as a lookup box asks it for a listing: the listing answers with the row the user picks (0 for none).</summary>
    Public Class PickingHost
        ''' <summary>
        ''' The test sets this before each lookup; 0 plays the user closing the listing without a
        ''' pick.
        ''' </summary>
        Public PickedID As Long
        ''' <summary>
        ''' Every menu key requested is recorded, so the test can tell which listing was opened.
        ''' </summary>
        Public ReadOnly MenuKeys As New List(Of String)
        ''' <summary>
        ''' This is reached through the handler's ApplicationObject, which the test sets. Each call
        ''' returns a new listing carrying the PickedID of that moment.
        ''' </summary>
        Public Function GetMenuForm(ByVal sMenuKey As String, ByVal bModal As Boolean) As Object
            MenuKeys.Add(sMenuKey)
            Return New PickingListing With {.ID = PickedID}
        End Function
    End Class

    ''' <summary>A listing whose user has already picked ID; with none picked it is shown and closed.</summary>
    Public Class PickingListing
        ''' <summary>
        ''' These are the members the lookup code reaches on the listing it is handed.
        ''' </summary>
        Public ReadOnly dgListing As New ICSGrid.XtraDBGrid
        Public Property SearchText As String
        Public Property ExactMatch As Boolean
        Public Property ID As Long
        Public Sub ListData()
        End Sub
        Public Function ShowDialog(owner As IWin32Window) As DialogResult
            ' ShowDialog answers Cancel every time; the choice is carried by ID, which was set
            ' before the dialog was shown.
            Return DialogResult.Cancel
        End Function
    End Class

    <Fact>
    Public Sub WorkCentrePickedForAFormulaRowFillsTheRowAndIsListedFromTheGrid()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        ' NewMasterBatch, from MasterBatchTests, supplies the formula of the batch's first card.
        ' The FML_FMWorkCentre row read next is taken to be that formula's MIX1 centre, as the
        ' checks expect.
        Dim lFormulaID As Long = MasterBatchTests.NewMasterBatch(typConnection, lResin).BatchLines(0).FormulaID
        Dim lFMWorkCentreID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [FML_FMWorkCentre]").Tables(0).Rows(0)(0))
        ' The master batch screen's row for the card's formula, no work centre chosen yet.
        Dim dtCentres As New DataTable
        ' These columns copy the master batch screen's grid. Numeric columns are Decimal and text
        ' columns String, and the one row holds the formula with zeros and blanks elsewhere.
        For Each sColumn As String In {"FormulaID", "FMWorkCentreID", "WorkCentreID", "MinQuantity", "MaxQuantity", "DefaultQuantity"}
            dtCentres.Columns.Add(sColumn, GetType(Decimal))
        Next
        For Each sColumn As String In {"WorkCentreCode", "WorkCentreDesc", "DefaultDesc"}
            dtCentres.Columns.Add(sColumn, GetType(String))
        Next
        dtCentres.Rows.Add(lFormulaID, 0, 0, 0, 0, 0, "", "", "")
        Dim objHost As New PickingHost With {.PickedID = lFMWorkCentreID}
        ' The lookup asks the handler's ApplicationObject for its listing, so the host set here
        ' answers it.
        typConnection.chlHandler.ApplicationObject = objHost

        Using frmMaster As New Form, grdCentres As New ICSGrid.XtraDBGrid With {.DataSource = New DataView(dtCentres)}
            frmMaster.Controls.Add(grdCentres)
            frmMaster.Show()
            Dim gdvCentres As ICSGrid.XtraDBGridView = CType(grdCentres.MainView, ICSGrid.XtraDBGridView)

            ' The call opens the listing under mnuFMWorkCentre_Listbox and copies the picked
            ' centre's code, description and default flag into the grid row.
            clsFMWorkCentre.LoadFormWorkCentreDetails(gdvCentres, False, True, typConnection)

            Assert.Equal({"mnuFMWorkCentre_Listbox"}, objHost.MenuKeys.ToArray)
            Assert.Equal("MIX1 Mixing Yes", dtCentres.Rows(0)("WorkCentreCode").ToString & " " & dtCentres.Rows(0)("WorkCentreDesc").ToString & " " & dtCentres.Rows(0)("DefaultDesc").ToString)
            ' The grid is then read two ways: as a list of its rows' work centres, and as the item
            ' for one formula ID.
            Assert.Equal(lFMWorkCentreID, Assert.Single(clsFMWorkCentre.GetFMWCListFromGrid(gdvCentres, typConnection)).ID)
            Assert.Equal("MIX1", clsFMWorkCentre.GetFMWCGridItem(lFormulaID, gdvCentres, typConnection)._WorkCentre.Code)

            ' The user closes the listing without a pick: the row is emptied.
            objHost.PickedID = 0
            clsFMWorkCentre.LoadFormWorkCentreDetails(gdvCentres, True, True, typConnection)
            ' FMWorkCentreID is a Decimal column, so it is formatted before being compared with 0.
            Assert.Equal("0 ", CDec(dtCentres.Rows(0)("FMWorkCentreID")).ToString("0") & " " & dtCentres.Rows(0)("WorkCentreCode").ToString)
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PropertyTypedIntoASetLineFillsItOnceAndAddsTheNextLine()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' SaveMasterProperty, from QATests, saves Viscosity with 1 as its last argument. The
        ' category, description and display order checked below come from what it saved.
        Dim lViscosityID As Long = QATests.SaveMasterProperty(typConnection, "Viscosity", 1)
        ' The property set screen's lines, as its grid holds them.
        Dim dtLines As New DataTable
        ' These are the columns the property set screen's grid binds to. ValueNumber and
        ' DisplayOrder are Double, as the screen holds them.
        For Each oColumn In {New With {.Name = "ID", .Type = GetType(Long)}, New With {.Name = "LineNo", .Type = GetType(Integer)}, New With {.Name = "MasterPropertyID", .Type = GetType(Long)},
                             New With {.Name = "ValueText", .Type = GetType(String)}, New With {.Name = "ValueNumber", .Type = GetType(Double)}, New With {.Name = "PropertyValueID", .Type = GetType(Long)},
                             New With {.Name = "CategoryText", .Type = GetType(String)}, New With {.Name = "Property", .Type = GetType(String)}, New With {.Name = "Description", .Type = GetType(String)},
                             New With {.Name = "DisplayOrder", .Type = GetType(Double)}}
            dtLines.Columns.Add(oColumn.Name, oColumn.Type)
        Next

        Using frmSet As New Form, grdLines As New ICSGrid.XtraDBGrid With {.DataSource = New DataView(dtLines)}
            frmSet.Controls.Add(grdLines)
            frmSet.Show()
            Dim gdvLines As ICSGrid.XtraDBGridView = CType(grdLines.MainView, ICSGrid.XtraDBGridView)
            ' The focused column is Property, the cell the user types the property's name into.
            gdvLines.FocusedColumn = New DevExpress.XtraGrid.Columns.GridColumn With {.FieldName = "Property"}
            ' This adds the first blank line, row 0, which the typed name then goes into.
            clsQAMasterProperties.AddNewPropertyLine(gdvLines, typConnection)
            dtLines.Rows(0)("Property") = "Viscosity"

            ' The lookup fills the master property, category, description and display order, and
            ' adds a next line numbered 2.
            clsQAMasterProperties.LoadPropertyDetails(gdvLines, False, typConnection)

            Assert.Equal(lViscosityID & " Liquid Viscosity at 25C 1", dtLines.Rows(0)("MasterPropertyID").ToString & " " & dtLines.Rows(0)("CategoryText").ToString & " " & dtLines.Rows(0)("Description").ToString & " " & dtLines.Rows(0)("DisplayOrder").ToString)
            Assert.Equal(2, CInt(dtLines.Rows(1)("LineNo")))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

            ' Typed again on the new line, the property is refused and the line stays blank.
            gdvLines.FocusedRowHandle = 1
            dtLines.Rows(1)("Property") = "Viscosity"
            ' The refusal is reported through the handler. The final check expects it as
            ' frmQA_PropertySet_4 naming Viscosity, while the empty history just before shows the
            ' first lookup raised nothing.
            clsQAMasterProperties.LoadPropertyDetails(gdvLines, False, typConnection)
            Assert.True(IsDBNull(dtLines.Rows(1)("MasterPropertyID")))
            Assert.Equal(2, dtLines.Rows.Count)
            ' A line of values is added to the grid as it stands.
            clsQAMasterProperties.AddNewPropertyDataLine(gdvLines, New cls_QA_PropertyValueLine With {.ID = 9, .LineNo = 3, .MasterPropertyID = lViscosityID, .ValueNumber = 120, ._Property = "Viscosity"}, typConnection)
            ' The value line lands on a third row with its own ID and LineNo, unchanged.
            Assert.Equal("9 3 120 Viscosity", String.Join(" ", {"ID", "LineNo", "ValueNumber", "Property"}.Select(Function(c) dtLines.Rows(2)(c).ToString)))
        End Using
        ' The whole history must be this single message: a date, a time, the key, then the
        ' property's name.
        Assert.Matches("^\S+ \S+ frmQA_PropertySet_4: Viscosity$", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Paint made from a base (50 of base to 100 of paint) that its own formula makes on MIX2, at no less than 150 a batch;
    ''' a new master batch of decPaintQty paint goes through the capacity check, the user taking the higher quantity (the
    ''' box's default answer). Returns the quantities forced up; lBase is the base product.
    ''' </summary>
    Friend Shared Function CheckNewPaintMasterCapacity(ByVal typConnection As clsConnectionVars, ByVal decPaintQty As Decimal, ByRef lBase As Long) As List(Of clsBatchCard.clsForceBatchQty)
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long
        lBase = FormulaTests.SeedProduct(typConnection, "BASE")
        lResin = FormulaTests.SeedProduct(typConnection, "RESIN")
        Dim lKG As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [SOH_UOMID] FROM [Product] WHERE [ID] = " & lPaint).Tables(0).Rows(0)(0))
        Dim typBase As New cls_FML_Formula With {.Code = "BASE", .Description = "Base", .DefaultEntry = 1, .BaseQty = 100, .UOMID = lKG}
        typBase.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .SortingPosition = 1, .ProductID = lResin, .Quantity = 100, .UOMID = lKG})
        typBase.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lBase, .IsDefault = 1})
        Assert.True(clsFormula.InsertFML_Formula(typBase, False, typConnection))
        Assert.True(clsProcedure.InsertFML_Procedure(New cls_FML_Procedure With {.FormulaID = typBase.ID, .Hours = 1}, typConnection))
        Dim typPaint As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100, .UOMID = lKG}
        ' OtherFormulaID ties paint's base line to the base formula, making base a sub batch at 50
        ' of base per 100 of paint.
        typPaint.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .SortingPosition = 1, .ProductID = lBase, .Quantity = 50, .UOMID = lKG, .OtherFormulaID = typBase.ID})
        typPaint.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lPaint, .IsDefault = 1})
        Assert.True(clsFormula.InsertFML_Formula(typPaint, False, typConnection))
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX2", .Description = "Base mixing", .NoShifts = 1, .HoursDay = 8}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        ' The base formula's default work centre is MIX2, and its MinQuantity of 150 is the floor
        ' the check enforces.
        Assert.True(clsFMWorkCentre.InsertFML_FMWorkCentre(New cls_FML_FMWorkCentre With {.FormulaID = typBase.ID, .WorkCentreID = typCentre.ID, .IsDefault = YesNoType.Yes, .MinQuantity = 150}, typConnection))
        ' The centre is read back with True as its last argument; it is the row just inserted,
        ' taken as the first in FML_FMWorkCentre.
        Dim lstCentres As New List(Of cls_FML_FMWorkCentre) From {clsFMWorkCentre.GetFML_FMWorkCentre(CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [FML_FMWorkCentre]").Tables(0).Rows(0)(0)), typConnection, True)}
        Dim typMaster As New cls_FML_MasterBatch With {.ProductID = lPaint, .Quantity = decPaintQty, .UOMID = lKG}
        ' A single card carries the whole quantity, with the paint formula loaded so the check can
        ' follow the base line down.
        typMaster.BatchLines = {New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = decPaintQty, .FormulaQty = decPaintQty, .UOMID = lKG, .WarehouseID = 3, .FormulaID = typPaint.ID,
                                                              .Formula = clsFormula.GetFML_Formula(typPaint.ID, typConnection)}}
        Dim lstForced As List(Of clsBatchCard.clsForceBatchQty) = Nothing
        ' Procedures and wastage are cached a formula ID at a time for the process, and stock units a product ID at a time.
        clsProcedure.ClearProcedureCache(typConnection)
        clsFML_Wastage.ClearWastageCache(typConnection)
        clsProdAltUOM.ClearProdAltUOMCache(typConnection)
        Try
            ' For 100 of paint the base sub batch is 50, below MIX2's 150. The check asks whether
            ' to take 150, the default answer takes the higher, and the raised quantity goes into
            ' lstForced.
            Assert.True(clsMasterBatch.CapacityCheckForNewMaster(typMaster, lstCentres, typConnection, 0D, 1, lstForced))
        Finally
            ' The caches are cleared again so a later test in the process does not reuse this
            ' database's procedures or wastage, even when the check fails.
            clsProcedure.ClearProcedureCache(typConnection)
            clsFML_Wastage.ClearWastageCache(typConnection)
        End Try
        ' lstForced is filled through the ByRef argument and stays Nothing if the check never sets
        ' it.
        Return lstForced
    End Function

    <Fact>
    Public Sub NewMasterBatchWhoseSubBatchFallsBelowItsWorkCentresMinimumIsForcedToTheMinimum()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lBase As Long
        ' 100 of paint takes 50 of base.
        Dim lstForced As List(Of clsBatchCard.clsForceBatchQty) = CheckNewPaintMasterCapacity(typConnection, 100, lBase)

        ' A single forced entry is expected: the base product, raised to 150.
        Assert.Equal(lBase & " 150", String.Join(";", lstForced.Select(Function(f) f.ProductID & " " & f.NewQTY.ToString("0"))))
        ' The one message asked: 150 or 0 kilograms of base.
        Dim sHistory As String = typConnection.chlHandler.GetMessageHistory()
        ' Each logged message starts a line with a date and time, so counting those line starts
        ' counts the messages, and the test expects one.
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(sHistory, "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d ", Text.RegularExpressions.RegexOptions.Multiline).Count)
        ' The message carries the base code, the forced and zero quantities to three decimals, and
        ' the unit. The failure text shows the whole history if the match fails.
        Assert.True(sHistory.Contains("clsMasterBatch_13: BASE, 150.000, 0.000, KG"), sHistory)
    End Sub

End Class
