''' <summary>
''' Documents on the stand-in database: documentation entries, third-party documents and the like.
''' </summary>
Public Class DocumentTests

    <Fact>
    Public Sub DocumentationIsNumberedSavedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typDoc As New cls_Documentation With {.Name = "Month end", .Notes = "Closing the ledgers", .Documentation = "monthend.rtf",
                                                 .ModuleID = 3, .VersionStart = 1.5, .EnteredByID = 7, .EnteredDate = #2026-02-01#, .LastUpdatedDate = #2026-02-01#}

        Assert.True(clsDocumentation.InsertDocumentation(typDoc, typConnection))
        Dim typRead As cls_Documentation = clsDocumentation.GetDocumentation(typDoc.ID, typConnection)
        Assert.Equal("DOC0001", typRead.DocumentationNo)
        Assert.Equal("Month end", typRead.Name)
        Assert.Equal(1.5, typRead.VersionStart)

        typRead.Notes = "Closing and reopening the ledgers"
        Assert.True(clsDocumentation.UpdateDocumentation(typRead, typConnection))
        Assert.Equal("Closing and reopening the ledgers", clsDocumentation.GetDocumentation(typDoc.ID, typConnection).Notes)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
