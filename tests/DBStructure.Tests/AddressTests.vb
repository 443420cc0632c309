''' <summary>Saving, finding and printing an address (clsAddress), on the stand-in database.</summary>
Public Class AddressTests

    ''' <summary>A connection whose ADDRESS preferences switch automatic geocoding off, so no test calls the geocoder.</summary>
    Private Shared Function ConnectWithoutGeocoding() As clsConnectionVars
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        Dim colParameters As New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DO_NOT_AUTOMATICALLY_GEOCODE', @YesID)", colParameters))
        Return typConnection
    End Function

    <Fact>
    Public Sub SavedAddressIsFoundAgainAndPrinted()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim typAddress As New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}

        Dim lAddressID As Long = clsAddress.SaveAddress(typAddress, typConnection)
        Dim typRead As New cls_Address
        clsAddress.GetAddress(typConnection, lAddressID, typRead)

        Assert.True(lAddressID > 0)
        Assert.Equal("Springfield", typRead.Suburb)
        Assert.Equal("1 Main Street" & vbCrLf & "Springfield  2000", clsAddress.GetAddressPrintFormat(typRead, typConnection))
        ' The same address again is the same row, found by its hash.
        Assert.Equal(lAddressID, clsAddress.SaveAddress(New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
