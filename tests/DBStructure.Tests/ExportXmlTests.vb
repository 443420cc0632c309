Imports System.Xml.Serialization

Public Class ExportXmlTests

    <Fact>
    Public Sub ConsignmentExportWritesLinesUnderTheirDeclaredNames()
        Dim cns As New clsXMLConsignment With {.ConsignmentNo = "CN1", .Customer = New clsXMLConsignmentCustomer With {.Code = "C1"}}
        cns.ConsignmentLinesList.Add(New clsXMLConsignmentLine With {.LineNo = 1, .Quantity_Item = 3})

        Dim sw As New StringWriter
        Call New XmlSerializer(GetType(clsXMLConsignment)).Serialize(sw, cns)
        Dim doc = XDocument.Parse(sw.ToString)

        Assert.Equal("Consignment", doc.Root.Name.LocalName)
        Assert.Equal("3", doc.Root.Element("Consignment_Lines").Element("Line").Element("Quantity_Item").Value)
        ' Empty-string defaults are written; Nothing is left out.
        Assert.NotNull(doc.Root.Element("DeliveryTimeFrom"))
        Assert.Null(doc.Root.Element("Notes"))
    End Sub

End Class
