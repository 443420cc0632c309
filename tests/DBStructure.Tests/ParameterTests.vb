' Reads rows of the [Param] table through clsParamVar.GetValue, the same way the jobs do. Each
' test first inserts a row with plain SQL. It then looks the row up by one column, named by the
' first ReturnTypes argument and its search value, and asks for the value of another column. A
' code that matches no row gives an empty string, not an error. A search value of the wrong kind
' for its column throws, and a message naming GetValue is left in the connection's history.
Imports ManageParameters

''' <summary>Reading a parameter list through clsParamVar, as the jobs do, on the stand-in database.</summary>
Public Class ParameterTests

    <Fact>
    Public Sub AParameterIsFoundByCodeAndByIDAndAMissingCodeGivesNothing()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PARAMTEST_COLOUR', 'RED', 'Red', 7)"))
        ' Identity must be read straight after the insert, because it holds the ID of the last row
        ' added on this connector.
        Dim lID As Long = typConnection.dbcConnector.Identity

        Assert.Equal("Red", clsParamVar.GetValue(typConnection, "PARAMTEST_COLOUR", ReturnTypes.Code, "RED", ReturnTypes.Description))
        Assert.Equal("RED", clsParamVar.GetValue(typConnection, "PARAMTEST_COLOUR", ReturnTypes.ID, lID, ReturnTypes.Code))
        ' No row has code BLUE, so the lookup gives an empty string and logs no message; the empty
        ' history check below proves that no message was logged.
        Assert.Equal("", clsParamVar.GetValue(typConnection, "PARAMTEST_COLOUR", ReturnTypes.Code, "BLUE", ReturnTypes.Description))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASearchValueOfTheWrongKindIsReportedAndRethrown()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [NumField1]) VALUES ('PARAMTEST_SIZE', 'L', 3)"))

        ' The text "large" is searched against NumField1, which the insert filled with a number.
        ' GetValue logs its message before the exception reaches the test, so the history check
        ' after the throw finds it.
        Assert.ThrowsAny(Of Exception)(Function() clsParamVar.GetValue(typConnection, "PARAMTEST_SIZE", ReturnTypes.NumField1, "large"))
        Assert.Contains("GetValue", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
