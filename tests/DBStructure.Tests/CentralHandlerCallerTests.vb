' Tests clsAddress.GetAddress on a fresh TestDatabase to check how the handler's language settings
' decide where the state code and description come from, and that a failed read is recorded in the
' message history. The first test changes the LANGCOMBO preference row and CurrentLanguageID
' between reads. It uses a new cls_Address for each read so that no value from an earlier read
' carries over. The second test closes the database first and then checks the history text.
Imports CentralHandlerLibrary

''' <summary>The handler's rules as clsAddress meets them: the multilingual state columns, and a failure kept.</summary>
Public Class CentralHandlerCallerTests

    <Fact>
    Public Sub GetAddressReadsTheStateInTheUsersLanguageOnlyWithLangCombo()
        Dim typConnection = TestDatabase.Connect()
        Dim lAddressID As Long
        With typConnection.dbcConnector
            .ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('STATE', 'NSW', 'New South Wales')")
            Dim lStateID As Long = .Identity
            ' The translation exists only for language 2, so the later read in language 3 has
            ' nothing in Param_ML to use.
            .ExecSQL("INSERT INTO [Param_ML] ([ParamID], [LanguageID], [Code], [Description]) VALUES (" & lStateID & ", 2, 'NGS', 'Nueva Gales del Sur')")
            .ExecSQL("INSERT INTO [Address] ([Address], [Postcode], [Suburb], [StateID], [CountryID], [AddressHash], [Latitude], [Longitude]) VALUES ('1 Main St', '2000', 'Sydney', " & lStateID & ", 0, 'H', 0, 0)")
            lAddressID = .Identity
        End With
        ' No LANGCOMBO row exists yet, so even in language 2 this read must return the base code
        ' NSW.
        typConnection.chlHandler.Language.CurrentLanguageID = 2

        Dim typAddress As New cls_Address
        clsAddress.GetAddress(typConnection, lAddressID, typAddress)
        Assert.Equal("NSW", typAddress._StateCode)

        ' Adding the LANGCOMBO row with FlagField1 set to 1 turns the multilingual columns on for
        ' the reads that follow.
        typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [FlagField1]) VALUES ('SYS_PREFERENCES', 'LANGCOMBO', 1)")
        typAddress = New cls_Address
        clsAddress.GetAddress(typConnection, lAddressID, typAddress)
        Assert.Equal("NGS", typAddress._StateCode)
        Assert.Equal("Nueva Gales del Sur", typAddress._StateDescription)

        ' On, but no translation in the current language: the base table's value.
        typConnection.chlHandler.Language.CurrentLanguageID = 3
        typAddress = New cls_Address
        clsAddress.GetAddress(typConnection, lAddressID, typAddress)
        Assert.Equal("New South Wales", typAddress._StateDescription)

        ' Setting the flag back to 0 must restore the base values, even though the row itself
        ' stays.
        typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [FlagField1] = 0 WHERE [Code] = 'LANGCOMBO'")
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        typAddress = New cls_Address
        clsAddress.GetAddress(typConnection, lAddressID, typAddress)
        Assert.Equal("NSW", typAddress._StateCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GetAddressFailureIsKeptWithoutABox()
        Dim typConnection = TestDatabase.Connect()
        ' With the connection closed, the read fails inside GetAddress, so its error goes through
        ' the handler.
        typConnection.dbcConnector.CloseDatabase()

        clsAddress.GetAddress(typConnection, 1, New cls_Address)

        Dim sHistory As String = typConnection.chlHandler.GetMessageHistory()
        Assert.Contains("GetAddress: ", sHistory)
        ' The error should be recorded in the history but must not be shown as a message box.
        Assert.DoesNotContain("ShowMessage", sHistory)
    End Sub

End Class
