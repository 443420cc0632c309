' These tests cover two warehouse screen jobs: asking whether to take a product onto a warehouse,
' and listing what a raw material's cost change reaches. The first test drives a real question.
' While messages are suppressed the question takes its default answer; once they are shown, an
' Application.Idle handler finds the open form, records its button captions and closes it with No.
' The second test builds a customer, products and formulas, then has clsUpdateProductCosts fill
' two identically built views: one for standard products and one for customer copies. Form,
' Button, Application and DialogResult come from this import.
Imports System.Windows.Forms

Partial Public Class WarehouseScreenJobsTests

    <Fact>
    Public Sub AProductNewToAWarehouseIsTakenOnByDefaultAndRefusedWhenTheUserSaysNo()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The hinge is kept in warehouse 1 only.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty]) VALUES (7, 1, 5)"))

        ' Without a user the question takes its default button, Yes.
        Assert.True(clsProductWarehouse.IsValidProductInProdWH(7, 2, typConnection))
        ' The suppressed question is still recorded as one history entry: two tokens followed by
        ' the message key frmStockReceipt_15.
        Assert.Matches("^\S+ \S+ frmStockReceipt_15$", typConnection.chlHandler.GetMessageHistory().Trim())

        ' The user answers No.
        Dim sAsked As String = Nothing
        ' Idle fires while the modal question waits for input, so the handler runs with the form
        ' open. sAsked answers only the first form found, and later Idle events leave it alone.
        ' Setting DialogResult closes a modal form with that answer.
        Dim hdlUser As EventHandler = Sub()
                                          For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToList()
                                              If sAsked Is Nothing Then
                                                  sAsked = String.Join("/", frmOpen.Controls.OfType(Of Button).Select(Function(b) b.Text))
                                                  frmOpen.DialogResult = DialogResult.No
                                              End If
                                          Next
                                      End Sub
        AddHandler Application.Idle, hdlUser
        ' Showing messages makes the real question appear. The Finally restores suppression and
        ' removes the handler, so later tests stay unattended.
        typConnection.chlHandler.SuppressMessages = False
        Dim bTakenOn As Boolean
        Try
            bTakenOn = clsProductWarehouse.IsValidProductInProdWH(7, 2, typConnection)
        Finally
            typConnection.chlHandler.SuppressMessages = True
            RemoveHandler Application.Idle, hdlUser
        End Try

        Assert.False(bTakenOn)
        Assert.Contains("No", sAsked)
        ' Two history lines are expected: one from the first, defaulted question and one from this
        ' answered question.
        Assert.Equal(2, typConnection.chlHandler.GetMessageHistory().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
        ' After both calls, warehouse 2 has no WMS_ProdWH row.
        Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [WMS_ProdWH] WHERE [WarehouseID] = 2").Rows.Count)
    End Sub

    <Fact>
    Public Sub ARawMaterialsCostChangeListsWhatIsMadeFromItAndItsCustomersCopy()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs As New Dictionary(Of String, Long)
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [User] ([Username], [Name], [SuperUser]) VALUES ('ANNA', 'Anna Lee', 1)"))
            ' The handler gets a security object for the super user just inserted before the cost
            ' job runs.
            typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, .Identity)
            Assert.True(.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('ACME', 'Acme Bakeries')"))
            Dim lAcmeID As Long = .Identity
            For Each sCode As String In {"FLOUR", "DOUGH", "BREAD", "OLD"}
                ' BREAD alone gets Acme's ID as its customer; the others get 0.
                Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [PrincipalID], [CustomerID]) VALUES (@Code, @Code, 4, @CustomerID)",
                                     New Hashtable From {{"@Code", sCode}, {"@CustomerID", If(sCode = "BREAD", lAcmeID, 0)}}))
                lIDs(sCode) = .Identity
            Next
            ' Flour makes dough, dough makes Acme's own bread; a retired formula's product stays out.
            For Each oFormula As Object() In {New Object() {"FLOUR", "DOUGH", 1}, New Object() {"DOUGH", "BREAD", 1}, New Object() {"FLOUR", "OLD", 0}}
                ' Each formula is coded after the product it makes. OLD's formula is inserted with
                ' Active 0.
                Assert.True(.ExecSQL("INSERT INTO [FML_Formula] ([Code], [Active], [ProductID]) VALUES (@Code, @Active, @ProductID)", New Hashtable From {{"@Code", oFormula(1)}, {"@Active", oFormula(2)}, {"@ProductID", lIDs(oFormula(1))}}))
                Dim lFormulaID As Long = .Identity
                ' The formula's single line is the ingredient, one unit of it.
                Assert.True(.ExecSQL("INSERT INTO [FML_FormulaLine] ([FormulaID], [ProductID], [Quantity]) VALUES (@FormulaID, @ProductID, 1)", New Hashtable From {{"@FormulaID", lFormulaID}, {"@ProductID", lIDs(oFormula(0))}}))
                ' The made product is linked to its formula as the default.
                Assert.True(.ExecSQL("INSERT INTO [FML_FormulaProduct] ([ProductID], [FormulaID], [IsDefault]) VALUES (@ProductID, @FormulaID, 1)", New Hashtable From {{"@FormulaID", lFormulaID}, {"@ProductID", lIDs(oFormula(1))}}))
            Next
        End With
        ' The lists the cost update prompt starts with.
        Dim fnList = Function()
                         Dim dtbProducts As New DataTable("Table")
                         For Each sColumn As String In {"ProductID", "CustomerID", "CustomerCode", "CustomerDesc", "ProductCode", "ProductDesc", "RawMaterial", "Selected"}
                             ' Columns ending in ID are Long, Customer and Product text columns
                             ' are String, and RawMaterial and Selected are Integer. The ID test
                             ' comes first, so ProductID and CustomerID are Long.
                             dtbProducts.Columns.Add(sColumn, If(sColumn.EndsWith("ID"), GetType(Long), If(sColumn.StartsWith("Customer") OrElse sColumn.StartsWith("Product"), GetType(String), GetType(Integer))))
                         Next
                         Dim dtsProducts As New DataSet
                         dtsProducts.Tables.Add(dtbProducts)
                         Call New CommonLibrary.CommonFunctions().SetDefault(dtsProducts, "")
                         Return New DataView(dtbProducts)
                     End Function
        ' Each call to fnList builds a separate table, so the standard and customer results never
        ' share rows.
        Dim dtvStd As DataView = fnList(), dtvCust As DataView = fnList()

        ' Only FLOUR's cost is marked as changed; everything listed is reached from it.
        Call New clsUpdateProductCosts().GetAffectedProducts(New List(Of Long) From {lIDs("FLOUR")}, eUpdateDocumentType.ProductCost, dtvStd, dtvCust, False, typConnection)

        ' Code, customer, raw material, selected.
        Dim fnRows = Function(dtv As DataView) dtv.Table.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r("ProductCode"), r("CustomerCode"), r("RawMaterial"), r("Selected"))).ToArray()
        ' DOUGH is made straight from flour, and BREAD is made from dough, two levels down. Both
        ' are selected and neither is a raw material. DOUGH has no customer, which gives the
        ' double space.
        Assert.Equal({"DOUGH  0 1", "BREAD ACME 0 1"}, fnRows(dtvStd))
        ' Acme's bread is costed for Acme, from the flour at Acme's price (offered, not chosen).
        Assert.Equal({"BREAD ACME 0 1", "FLOUR ACME 1 0"}, fnRows(dtvCust))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
