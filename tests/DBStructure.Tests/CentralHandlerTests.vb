Imports CentralHandlerLibrary

''' <summary>
''' The rules the jobs rest on in CentralHandlerLibrary.Handler: a reported error is kept and, with
''' SuppressMessages, no box is shown; a multilingual column takes the translation only while the
''' SYS_PREFERENCES flag LANGCOMBO is on.
''' </summary>
Public Class CentralHandlerTests

    Private Shared Function NewHandler() As Handler
        Return New Handler("DBStructure.Tests", True, 15000, False, "Log.dat", "1.0")
    End Function

    Private Shared Function OpenDatabase(ByVal chlHandler As Handler) As DBConnector.SQLServer
        Dim dbcConnector As New DBConnector.SQLServer
        Assert.True(dbcConnector.OpenConnection("localhost", "", TestDatabase.CreateDatabase(), "", ""))
        chlHandler.DatabaseObject = dbcConnector
        Return dbcConnector
    End Function

    <Fact>
    Public Sub ReportedErrorIsKeptWithoutABox()
        Dim chlHandler = NewHandler()

        chlHandler.Err_Handler("SaveAddress", New InvalidOperationException("The connection to the database is not open."), MsgBoxStyle.Critical)
        chlHandler.Err_Handler("GetAddress", "No address has this ID.", MsgBoxStyle.Critical)

        Dim sLines() As String = chlHandler.GetMessageHistory().Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal(2, sLines.Length)
        Assert.EndsWith("SaveAddress: The connection to the database is not open.", sLines(0))
        Assert.EndsWith("GetAddress: No address has this ID.", sLines(1))
    End Sub

    <Fact>
    Public Sub SuppressedQuestionTakesItsDefaultButton()
        Dim chlHandler = NewHandler()

        Assert.Equal(MsgBoxResult.Yes, chlHandler.MLMsg_Handler("RecordLock_2", MsgBoxStyle.YesNo Or MsgBoxStyle.Question))
        Assert.Equal(MsgBoxResult.No, chlHandler.MLMsg_Handler("clsModifyTraceabilityFunction_2", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "A", "B"))
        Assert.Equal(MsgBoxResult.Cancel, chlHandler.MLMsg_Handler("clsBinUsage_1", MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2))
    End Sub

    <Fact>
    Public Sub MessageTextComesFromTheCurrentLanguage()
        Dim chlHandler = NewHandler()
        Dim dbcConnector = OpenDatabase(chlHandler)
        dbcConnector.ExecSQL("INSERT INTO [ML_Messages] ([LanguageID], [Code], [Message]) VALUES (1, 'stdLockedBy', 'Locked by {0} since {1}.'), (2, 'stdLockedBy', 'Bloccato da {0} dal {1}.')")

        Assert.Equal("Locked by ANNA since 9:00.", chlHandler.GetMLMessage("stdLockedBy", {"ANNA", "9:00"}))
        chlHandler.Language.CurrentLanguageID = 2
        Assert.Equal("Bloccato da ANNA dal 9:00.", chlHandler.GetMLMessage("stdLockedBy", "ANNA", "9:00"))
        ' A code with no text still says what it was given.
        Assert.Equal("EmailTemplate_41: 17", chlHandler.GetMLMessage("EmailTemplate_41", 17))
    End Sub

    ''' <summary>The state columns of an address, selected as clsAddress selects them.</summary>
    Private Shared Function StateColumns(ByVal chlHandler As Handler) As DataRow
        Dim sSQL As String = "SELECT [Address].[ID], " &
            chlHandler.GenerateMLFieldStatement("Code", "StateParam", "StateParam_ML", "StateCode") &
            chlHandler.GenerateMLFieldStatement("Description", "StateParam", "StateParam_ML", "StateDescription") &
            " [CountryID] FROM [Address] " &
            " LEFT JOIN Param AS StateParam ON [Address].StateID = StateParam.ID " &
            " LEFT JOIN Param_ML AS StateParam_ML ON StateParam_ML.ParamID = StateParam.ID AND StateParam_ML.LanguageID = " & chlHandler.Language.CurrentLanguageID
        Dim dtaResult As DataTable = chlHandler.DatabaseObject.GetDataTable(sSQL)
        Assert.True(dtaResult IsNot Nothing, sSQL)
        Return dtaResult.Rows(0)
    End Function

    <Fact>
    Public Sub MultilingualColumnTakesTheTranslationOnlyWithLangCombo()
        Dim chlHandler = NewHandler()
        Dim dbcConnector = OpenDatabase(chlHandler)
        dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('STATE', 'NSW', 'New South Wales')")
        Dim lStateID As Long = dbcConnector.Identity
        dbcConnector.ExecSQL("INSERT INTO [Param_ML] ([ParamID], [LanguageID], [Code], [Description]) VALUES (" & lStateID & ", 2, 'NGS', 'Nueva Gales del Sur')")
        dbcConnector.ExecSQL("INSERT INTO [Address] ([Address], [StateID], [CountryID], [Latitude], [Longitude]) VALUES ('1 Main St', " & lStateID & ", 0, 0, 0)")
        chlHandler.Language.CurrentLanguageID = 2

        ' No LANGCOMBO row: the base table's value.
        Assert.Equal("NSW", StateColumns(chlHandler)("StateCode"))

        dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [FlagField1]) VALUES ('SYS_PREFERENCES', 'LANGCOMBO', 1)")
        Assert.Equal("NGS", StateColumns(chlHandler)("StateCode"))
        Assert.Equal("Nueva Gales del Sur", StateColumns(chlHandler)("StateDescription"))

        ' On, but no translation in the current language: the base table's value.
        chlHandler.Language.CurrentLanguageID = 3
        Assert.Equal("New South Wales", StateColumns(chlHandler)("StateDescription"))

        dbcConnector.ExecSQL("UPDATE [Param] SET [FlagField1] = 0 WHERE [Code] = 'LANGCOMBO'")
        chlHandler.Language.CurrentLanguageID = 2
        Assert.Equal("NSW", StateColumns(chlHandler)("StateCode"))
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub MultilingualColumnEndsWithTheFourCharactersCallersCut()
        Dim chlHandler = NewHandler()
        OpenDatabase(chlHandler)
        ' clsBranch builds its list this way and cuts the last four characters.
        Dim sSQL As String = " SELECT [Param].[ID], " &
            chlHandler.GenerateMLFieldStatement("Code", "Param", "Param_ML") &
            chlHandler.GenerateMLFieldStatement("Description", "Param", "Param_ML")
        sSQL = sSQL.Substring(0, sSQL.Length - 4) & " FROM [Param] LEFT JOIN [Param_ML] ON [Param_ML].[ParamID] = [Param].[ID]"

        Dim dtaResult As DataTable = chlHandler.DatabaseObject.GetDataTable(sSQL)
        Assert.True(dtaResult IsNot Nothing, sSQL)
        Assert.Equal({"ID", "Code", "Description"}, dtaResult.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray)
    End Sub

End Class
