''' <summary>
''' Data mapping: a CSV-like source dataset mapped through a data-map definition read from Param
''' (cls_DataMap.GetDataMapDefinition) into the destination dataset of its XSD.
''' </summary>
Public Class DataMapTests

    ''' <summary>
    ''' Destination schema for all three tests: a DataSet named Orders with an Order table and a
    ''' nested, repeatable Line table, which gives the output an Order-to-Line relation that the
    ''' tests reach as Relations(0).
    ''' </summary>
    Friend Const OrdersXsd As String =
        "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
        "<xs:schema id=""Orders"" xmlns="""" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:msdata=""urn:schemas-microsoft-com:xml-msdata"">" & vbCrLf &
        "  <xs:element name=""Orders"" msdata:IsDataSet=""true"">" & vbCrLf &
        "    <xs:complexType><xs:choice minOccurs=""0"" maxOccurs=""unbounded"">" & vbCrLf &
        "      <xs:element name=""Order""><xs:complexType><xs:sequence>" & vbCrLf &
        "        <xs:element name=""OrderNo"" type=""xs:string"" minOccurs=""0"" />" & vbCrLf &
        "        <xs:element name=""Customer"" type=""xs:string"" minOccurs=""0"" />" & vbCrLf &
        "        <xs:element name=""Urgent"" type=""xs:string"" minOccurs=""0"" />" & vbCrLf &
        "        <xs:element name=""OrderDate"" type=""xs:string"" minOccurs=""0"" />" & vbCrLf &
        "        <xs:element name=""Line"" minOccurs=""0"" maxOccurs=""unbounded""><xs:complexType><xs:sequence>" & vbCrLf &
        "          <xs:element name=""LineNo"" type=""xs:int"" minOccurs=""0"" />" & vbCrLf &
        "          <xs:element name=""Product"" type=""xs:string"" minOccurs=""0"" />" & vbCrLf &
        "          <xs:element name=""Qty"" type=""xs:decimal"" minOccurs=""0"" />" & vbCrLf &
        "        </xs:sequence></xs:complexType></xs:element>" & vbCrLf &
        "      </xs:sequence></xs:complexType></xs:element>" & vbCrLf &
        "    </xs:choice></xs:complexType>" & vbCrLf &
        "  </xs:element>" & vbCrLf &
        "</xs:schema>"

    ''' <summary>
    ''' Inserts one Param row with SQL built by concatenation. sColumns and sValues must each start
    ''' with a comma and list matching columns and already-quoted values, or both be empty. Asserts
    ''' the insert succeeded and returns the connector's Identity, which callers use as the new
    ''' row's ID.
    ''' </summary>
    Friend Shared Function AddParam(typConnection As clsConnectionVars, sParam As String, sCode As String, sColumns As String, sValues As String) As Long
        Dim dbc = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code]" & sColumns & ") VALUES (" & dbc.Str2SQL(sParam) & ", " & dbc.Str2SQL(sCode) & sValues & ")"))
        Return dbc.Identity
    End Function

    <Fact>
    Public Sub CsvRowsMapIntoOrdersWithTheirLines()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector
        ' The two file-type rows. Their IDs go into NumField1 of the schema row (XML) and of the
        ' map row (CSV).
        Dim lCsv = AddParam(typConnection, "ICSDataMap_FileType", "CSV", "", "")
        Dim lXml = AddParam(typConnection, "ICSDataMap_FileType", "XML", "", "")
        ' Schema row: NumField1 is the XML type, TextField1 the key field Order.OrderNo and
        ' TextField2 the XSD, matching what Definition sets directly in the other tests.
        Dim lSchema = AddParam(typConnection, "ICSDataMap_Schema", "ORDERS_XSD",
                               ", [NumField1], [TextField1], [TextField2], [TextField3], [TextField4]",
                               ", " & lXml & ", 'Order.OrderNo', " & dbc.Str2SQL(OrdersXsd) & ", ',', ''")
        Dim sMapping = String.Join(vbCrLf, {"-- orders from the order-line CSV",
                                            "Order.OrderNo = Orders.OrderNo",
                                            "Order.Customer = @concatdata(Orders.Customer,'/',Orders.Branch)",
                                            "Order.Urgent = @YNFlag(Orders.Rush)",
                                            "Line.LineNo = @Count(Orders.OrderNo)",
                                            "Line.Product = @Substring(Orders.Product,0,3)",
                                            "Line.Qty = @GetNumber(Orders.Qty)"})
        ' The map row found by code ORDERS_IN: NumField1 is the CSV source type, NumField2 the
        ' schema row, TextField2 the mapping text and FlagField1 0.
        AddParam(typConnection, "ICSDataMap_Select", "ORDERS_IN",
                 ", [NumField1], [NumField2], [TextField1], [TextField2], [TextField4], [FlagField1]",
                 ", " & lCsv & ", " & lSchema & ", '', " & dbc.Str2SQL(sMapping) & ", '', 0")

        Dim dsSource As New DataSet("SourceDataSet")
        Dim tbl = dsSource.Tables.Add("Orders")
        For Each sColumn In {"OrderNo", "Customer", "Branch", "Rush", "Product", "Qty"}
            tbl.Columns.Add(sColumn)
        Next
        ' Two rows share SO1, so with Order.OrderNo as key they make one order with two lines; SO2
        ' makes the second, for 2 orders and 3 lines.
        tbl.Rows.Add("SO1", "ACME", "North", "1", "ABC-1", "2")
        tbl.Rows.Add("SO1", "ACME", "North", "1", "DEF-2", "3.5")
        tbl.Rows.Add("SO2", "BOLT", "South", "0", "ABC-9", "1")

        Dim clsDataMap As New cls_DataMap
        ' The definition is read back from Param, so the rows above are tested along with the map,
        ' which returns a DataSet built from the XSD.
        Dim typDataMapDef = clsDataMap.GetDataMapDefinition("ORDERS_IN", typConnection)
        Dim dsOut = clsDataMap.MapFromDatasetToDataset(typDataMapDef, dsSource, typConnection)

        Dim orders = dsOut.Tables("Order").Rows
        Assert.Equal(2, orders.Count)
        Assert.Equal({"SO1", "ACME/North", "Y"}, {orders(0)("OrderNo"), orders(0)("Customer"), orders(0)("Urgent")})
        Assert.Equal({"SO2", "BOLT/South", "N"}, {orders(1)("OrderNo"), orders(1)("Customer"), orders(1)("Urgent")})
        Dim rel = dsOut.Relations(0)
        Dim lines1 = orders(0).GetChildRows(rel)
        Dim lines2 = orders(1).GetChildRows(rel)
        ' Qty is formatted with the invariant culture so 3.5 reads the same under any locale, and
        ' lines are expected in source-row order.
        Assert.Equal({"1 ABC 2", "2 DEF 3.5"}, lines1.Select(Function(r) r("LineNo") & " " & r("Product") & " " & CDec(r("Qty")).ToString(Globalization.CultureInfo.InvariantCulture)).ToArray)
        Assert.Equal({"1 ABC 1"}, lines2.Select(Function(r) r("LineNo") & " " & r("Product") & " " & CDec(r("Qty")).ToString(Globalization.CultureInfo.InvariantCulture)).ToArray)
        Assert.Equal(3, dsOut.Tables("Line").Rows.Count)
        ' An empty history means the map raised no message on the handler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A hand-built definition over a nested source: header rows feed orders, their child rows feed lines.</summary>
    Private Shared Function NestedSource() As DataSet
        ' Hdr and Item are joined on Hdr_Id by the Hdr_Item relation. The first Item row belongs
        ' to header 2, so lines must be grouped and numbered by parent, not by row order.
        Dim ds As New DataSet("SourceDataSet")
        Dim hdr = ds.Tables.Add("Hdr")
        hdr.Columns.Add("Hdr_Id", GetType(Integer))
        hdr.Columns.Add("Ref")
        hdr.Columns.Add("Date")
        Dim lin = ds.Tables.Add("Item")
        lin.Columns.Add("Hdr_Id", GetType(Integer))
        lin.Columns.Add("Sku")
        lin.Columns.Add("Qty1")
        lin.Columns.Add("Qty2")
        ds.Relations.Add("Hdr_Item", hdr.Columns("Hdr_Id"), lin.Columns("Hdr_Id"))
        hdr.Rows.Add(1, "PO7", "2024-03-05")
        hdr.Rows.Add(2, "PO8", "2024-12-31")
        lin.Rows.Add(2, "S3", "1", "1")
        lin.Rows.Add(1, "S1", "2", "0.5")
        ' Qty2 is empty here, yet the line's Qty comes out 4, so @AddData counts an empty value as
        ' nothing.
        lin.Rows.Add(1, "S2", "4", "")
        Return ds
    End Function

    ''' <summary>
    ''' Builds the definition in memory instead of reading Param: XML destination, the shared XSD,
    ''' Order.OrderNo as key and the given mapping; every other member keeps its default.
    ''' </summary>
    Private Shared Function Definition(sMapping As String) As clsDataMapDefinition
        Return New clsDataMapDefinition With {.DestFileType = "XML", .DestFileSchema = OrdersXsd,
                                              .DestFileSchemaKeyFieldNames = "Order.OrderNo",
                                              .DataMapInstructionText = sMapping}
    End Function

    <Fact>
    Public Sub ChildRowsReadTheirParentAndHangUnderTheirOrder()
        Dim typConnection = TestDatabase.Connect()
        ' @Value sets the constant WEB, and @FormatDate rewrites Hdr.Date as yyyyMMdd. Line fields
        ' read the item and its parent header: PO7-S1, and Qty 2 + 0.5 = 2.5. @LINCount numbers
        ' lines within each order, 1 and 2 for PO7 and 1 for PO8.
        Dim sMapping = String.Join(vbCrLf, {"Order.OrderNo = Hdr.Ref",
                                            "Order.Customer = @Value(WEB)",
                                            "Order.OrderDate = @FormatDate(Hdr.Date,yyyyMMdd)",
                                            "Line.Product = @ConcatData(Hdr.Ref,'-',Item.Sku)",
                                            "Line.Qty = @AddData(Item.Qty1,Item.Qty2)",
                                            "Line.LineNo = @LINCount"})
        Dim dsOut = New cls_DataMap().MapFromDatasetToDataset(Definition(sMapping), NestedSource(), typConnection)

        Dim orders = dsOut.Tables("Order").Rows
        Assert.Equal({"PO7 WEB 20240305", "PO8 WEB 20241231"}, orders.Cast(Of DataRow).Select(Function(r) r("OrderNo") & " " & r("Customer") & " " & r("OrderDate")).ToArray)
        Dim sLines = Function(o As DataRow) o.GetChildRows(dsOut.Relations(0)).Select(Function(r) r("LineNo") & " " & r("Product") & " " & CDec(r("Qty")).ToString(Globalization.CultureInfo.InvariantCulture)).ToArray
        Assert.Equal({"1 PO7-S1 2.5", "2 PO7-S2 4"}, sLines(orders(0)))
        Assert.Equal({"1 PO8-S3 2"}, sLines(orders(1)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AMappingToAColumnTheSchemaLacksStopsTheMap()
        Dim typConnection = TestDatabase.Connect()
        ' The second line targets a column Order lacks: the map reports it on the handler and
        ' leaves the Order table empty, so one bad line stops the whole map rather than being
        ' skipped.
        Dim dsOut = New cls_DataMap().MapFromDatasetToDataset(Definition("Order.OrderNo = Hdr.Ref" & vbCrLf & "Order.Missing = Hdr.Ref"), NestedSource(), typConnection)

        Assert.Equal(0, dsOut.Tables("Order").Rows.Count)
        Assert.Contains("Missing not found in table Order", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
