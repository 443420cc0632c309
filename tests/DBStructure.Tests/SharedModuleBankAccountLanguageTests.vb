''' <summary>
''' The data classes, forms and shared modules of src/: a bank account's text in a second language saved onto its own
''' language row.
''' </summary>
Public Class SharedModuleBankAccountLanguageTests

    <Fact>
    Public Sub ABankAccountsTextIsEditedInItsOwnLanguageRowOnly()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typAccount As cls_FMS_BankAccount = BankingTests.AddBankAccount(typConnection, "OPS")
        Try
            ' Named in two further languages, then renamed in the third.
            typConnection.chlHandler.Language.CurrentLanguageID = 2
            typAccount.Description = "Betriebskonto"
            Assert.True(clsBankAccount.UpdateFMS_BankAccount(typAccount, typConnection))
            typConnection.chlHandler.Language.CurrentLanguageID = 3
            typAccount.Description = "Compte courant"
            Assert.True(clsBankAccount.UpdateFMS_BankAccount(typAccount, typConnection))
            typAccount.Description = "Compte d'exploitation"
            Assert.True(clsBankAccount.UpdateFMS_BankAccount(typAccount, typConnection))
        Finally
            typConnection.chlHandler.Language.CurrentLanguageID = 1
        End Try

        Dim tblRows As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [LanguageID], [Description] FROM [FMS_BankAccount_ML] ORDER BY [LanguageID]")
        Assert.Equal({"2 Betriebskonto", "3 Compte d'exploitation"}, tblRows.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & " " & r(1).ToString).ToArray)
        Assert.Equal("Operating account", clsBankAccount.GetFMS_BankAccount(typAccount.ID, typConnection).Description)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
