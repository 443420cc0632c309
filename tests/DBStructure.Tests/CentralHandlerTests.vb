''' <summary>
''' The rules the jobs rest on in CentralHandlerLibrary.Handler: a reported error is kept and, with
''' SuppressMessages, no box is shown; messages come in the current language; a multilingual column
''' ends with the separator its callers cut.
''' </summary>
Public Class CentralHandlerTests

    <Fact>
    Public Sub ReportedErrorIsKeptWithoutABox()
        Dim chlHandler = TestDatabase.Connect().chlHandler

        chlHandler.Err_Handler("SaveAddress", New InvalidOperationException("The connection to the database is not open."), MsgBoxStyle.Critical)
        chlHandler.Err_Handler("GetAddress", "No address has this ID.", MsgBoxStyle.Critical)
        ' Named arguments, as some method bodies call it.
        chlHandler.Err_Handler("PrintTallySheet", ref_exException:=New InvalidOperationException("no manifest"), ref_enmMessageStyle:=MsgBoxStyle.Critical)

        Dim sLines() As String = chlHandler.GetMessageHistory().Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal(3, sLines.Length)
        Assert.EndsWith("SaveAddress: The connection to the database is not open.", sLines(0))
        Assert.EndsWith("GetAddress: No address has this ID.", sLines(1))
        Assert.Contains("PrintTallySheet: no manifest", sLines(2))
    End Sub

    <Fact>
    Public Sub SuppressedQuestionTakesItsDefaultButton()
        Dim chlHandler = TestDatabase.Connect().chlHandler

        Assert.Equal(MsgBoxResult.Yes, chlHandler.MLMsg_Handler("RecordLock_2", MsgBoxStyle.YesNo Or MsgBoxStyle.Question))
        Assert.Equal(MsgBoxResult.No, chlHandler.MLMsg_Handler("clsModifyTraceabilityFunction_2", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "A", "B"))
        Assert.Equal(MsgBoxResult.Cancel, chlHandler.MLMsg_Handler("clsBinUsage_1", MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2))
    End Sub

    <Fact>
    Public Sub MessageTextComesFromTheCurrentLanguage()
        Dim typConnection = TestDatabase.Connect()
        Dim chlHandler = typConnection.chlHandler
        typConnection.dbcConnector.ExecSQL("INSERT INTO [ML_Messages] ([LanguageID], [Code], [Message]) VALUES (1, 'stdLockedBy', 'Locked by {0} since {1}.'), (2, 'stdLockedBy', 'Bloccato da {0} dal {1}.')")

        Assert.Equal("Locked by ANNA since 9:00.", chlHandler.GetMLMessage("stdLockedBy", {"ANNA", "9:00"}))
        chlHandler.Language.CurrentLanguageID = 2
        Assert.Equal("Bloccato da ANNA dal 9:00.", chlHandler.GetMLMessage("stdLockedBy", "ANNA", "9:00"))
        ' A code with no text still says what it was given.
        Assert.Equal("EmailTemplate_41: 17", chlHandler.GetMLMessage("EmailTemplate_41", 17))
    End Sub

    <Fact>
    Public Sub MultilingualColumnEndsWithTheFourCharactersCallersCut()
        Dim chlHandler = TestDatabase.Connect().chlHandler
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
