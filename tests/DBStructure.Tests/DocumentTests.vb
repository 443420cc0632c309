''' <summary>
''' Documents on the stand-in database: documentation entries, third-party documents and the like.
''' </summary>
Public Class DocumentTests

    <Fact>
    Public Sub DocumentationIsNumberedSavedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typDoc As New cls_Documentation With {.Name = "Month end", .Notes = "Closing the ledgers", .Documentation = "monthend.rtf",
                                                 .ModuleID = 3, .VersionStart = 1.5, .EnteredByID = 7, .EnteredDate = #2026-02-01#, .LastUpdatedDate = #2026-02-01#}

        ' The read-back on the next line uses typDoc.ID, so the insert has to fill in the new
        ' row's ID on the object it was given.
        Assert.True(clsDocumentation.InsertDocumentation(typDoc, typConnection))
        Dim typRead As cls_Documentation = clsDocumentation.GetDocumentation(typDoc.ID, typConnection)
        ' The insert assigns the documentation number. This expected value assumes that no
        ' documentation row exists before this insert.
        Assert.Equal("DOC0001", typRead.DocumentationNo)
        Assert.Equal("Month end", typRead.Name)
        Assert.Equal(1.5, typRead.VersionStart)

        ' Only Notes changes here, so the update is checked on its own without touching the other
        ' saved fields.
        typRead.Notes = "Closing and reopening the ledgers"
        Assert.True(clsDocumentation.UpdateDocumentation(typRead, typConnection))
        Assert.Equal("Closing and reopening the ledgers", clsDocumentation.GetDocumentation(typDoc.ID, typConnection).Notes)
        ' The handler's message history stays empty only if no step above reported a message
        ' through the connection.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DocumentationWithAFractionalVersionIsSavedWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The thread's culture is saved here so the Finally block can restore it. Otherwise tests
        ' that run later on the same thread would see a German culture.
        Dim ciBefore As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' In de-DE the decimal separator is a comma, so any culture-dependent text form of 1.5
        ' becomes "1,5" rather than "1.5".
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim typDoc As New cls_Documentation With {.Name = "Month end", .ModuleID = 3, .VersionStart = 1.5, .EnteredDate = #2026-02-01#, .LastUpdatedDate = #2026-02-01#}
            Assert.True(clsDocumentation.InsertDocumentation(typDoc, typConnection))
            Dim typRead As cls_Documentation = clsDocumentation.GetDocumentation(typDoc.ID, typConnection)
            Assert.Equal(1.5, typRead.VersionStart)

            ' Two decimal places check that the update path also keeps the fraction under the
            ' comma culture, not just the insert path.
            typRead.VersionEnd = 2.25
            Assert.True(clsDocumentation.UpdateDocumentation(typRead, typConnection))
            Assert.Equal(2.25, clsDocumentation.GetDocumentation(typDoc.ID, typConnection).VersionEnd)
        Finally
            ' The culture is restored even when an assertion above throws.
            Threading.Thread.CurrentThread.CurrentCulture = ciBefore
        End Try
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
