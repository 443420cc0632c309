' Tests the lookup box against pickup-delivery area rows. Each test opens a newly connected
' database, inserts rows directly with SQL and builds a box whose details object turns a typed
' code or a given ID into a record. It then checks the box's ID, Code, Description and Text.
' AddArea returns the inserted row's identity so a test can compare it with the ID the box settles
' on. Every test ends by asserting that the handler recorded no messages, so a lookup that reports
' an error instead of just returning False also fails the test.
Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Lookups: a src class (clsPickupDeliveryArea) answering a lookup box (AdvancedTextBox) through
''' iGetDetails, on a fresh stand-in database.
''' </summary>
Public Class LookupDetailsTests

    Private Shared Function AddArea(dbc As iDatabaseInterface, sCode As String, sDescription As String) As Long
        ' Str2SQL's results go into VALUES with no quotes added, so they supply the SQL literals.
        ' Identity is read straight after the insert, so it is this row's ID only while nothing
        ' else inserts on the connection in between.
        Assert.True(dbc.ExecSQL("INSERT INTO [PickupDeliveryArea] ([Code], [Description]) VALUES (" & dbc.Str2SQL(sCode) & ", " & dbc.Str2SQL(sDescription) & ")"))
        Return dbc.Identity
    End Function

    Private Shared Function LookupBox(chlHandler As Handler) As AdvancedTextBox.AdvancedTextBox
        ' Each call builds a new box with a new details object, so no lookup state carries over
        ' from one box to the next.
        Return New AdvancedTextBox.AdvancedTextBox With {.CentralHandler = chlHandler, .DetailsObject = New clsPickupDeliveryArea}
    End Function

    <Fact>
    Public Sub TypedCodeFindsTheAreaThroughItsDetailsObject()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        ' SOUTH goes in first so the row matched by NORTH is not the first row, and a box that
        ' took the first row would fail the ID check.
        AddArea(dbc, "SOUTH", "Southern suburbs")
        Dim lNorth = AddArea(dbc, "NORTH", "Northern suburbs")
        Using box = LookupBox(chlHandler)
            box.Text = "NORTH"
            Assert.True(box.LookupCode())
            Assert.Equal(lNorth, box.ID)
            Assert.Equal("NORTH", box.Code)
            Assert.Equal("Northern suburbs", box.Description)
            Assert.True(box.IsExactMatch())
        End Using
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PopulateDetailsShowsTheTranslationOfTheCurrentLanguage()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        Dim lID = AddArea(dbc, "EAST", "Eastern suburbs")
        ' Adds language 2's code and description for the new area. The box is expected to show
        ' these instead of the base row's values once CurrentLanguageID is 2.
        Assert.True(dbc.ExecSQL("INSERT INTO [PickupDeliveryArea_ML] ([PickupDeliveryAreaID], [LanguageID], [Code], [Description]) VALUES (" & lID & ", 2, 'OST', 'Ostliche Vororte')"))
        chlHandler.Language.CurrentLanguageID = 2
        Using box = LookupBox(chlHandler)
            box.Mode = AdvancedTextBox.DisplayMode.CodeAndDescription
            box.ID = lID
            ' In CodeAndDescription mode, Text is expected to read "[Code] Description" built from
            ' the translated row, here "[OST] Ostliche Vororte" rather than the base "[EAST]
            ' Eastern suburbs".
            box.PopulateDetails()
            Assert.Equal(lID, box.ID)
            Assert.Equal("[OST] Ostliche Vororte", box.Text)
        End Using
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CodeOfTwoAreasOrOfNoneLeavesTheBoxWithoutARecord()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        AddArea(dbc, "WEST", "Western suburbs")
        ' A second row with the same code makes WEST ambiguous. LookupCode is expected to return
        ' False and leave ID at 0 rather than pick either row.
        AddArea(dbc, "WEST", "Western farms")
        Using box = LookupBox(chlHandler)
            box.Text = "WEST"
            Assert.False(box.LookupCode())
            Assert.Equal(0L, box.ID)
            Assert.False(box.IsExactMatch())
            ' A code that no row has also gives False and ID 0, and the final check shows it
            ' raises no message.
            box.Text = "NOWHERE"
            Assert.False(box.LookupCode())
            Assert.Equal(0L, box.ID)
        End Using
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PopulateDetailsOfAMissingIDClearsTheBox()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        Dim lID = AddArea(dbc, "CITY", "City centre")
        Using box = LookupBox(chlHandler)
            box.PopulateDetails(lID)
            Assert.Equal("CITY", box.Text)
            ' lID + 100 is an ID that no row has, since only one area was inserted. Text and Code
            ' are expected to be cleared while ID keeps the requested value.
            box.PopulateDetails(lID + 100)
            ' The box keeps the ID, so its caller can tell a saved record that has gone.
            Assert.Equal(lID + 100, box.ID)
            Assert.Equal("", box.Text)
            Assert.Equal("", box.Code)
        End Using
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

End Class
