''' <summary>
''' Reads and writes per-language rows of [MFG_WorkCentre_ML] (the work centre's Code,
''' Description and Notes), keyed by work centre ID and the handler's current language ID.
''' </summary>
Public Class clsWorkCentre_ML

    ''' <summary>
    ''' Writes the work centre's text for the current language inside the caller's transaction:
    ''' updates the language's row, or inserts it when there is none. False (reported) on failure.
    ''' </summary>
    Public Shared Function Update_MFG_WorkCentre_ML(ByVal typMFG_WorkCentre As cls_MFG_WorkCentre, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            With typMFG_WorkCentre
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return False
                End If
                Dim lLanguageID As Long = typConnection.chlHandler.Language.CurrentLanguageID
                Dim dsExisting As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [MFG_WorkCentre_ML] WHERE [WorkCentreID] = @WorkCentreID AND [LanguageID] = @LanguageID",
                                                                                   New Hashtable From {{"@WorkCentreID", .ID}, {"@LanguageID", lLanguageID}})
                Dim sSQL As String
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsExisting)
                    Case DBConnector.TrueFalseErrorType.False
                        sSQL = "UPDATE [MFG_WorkCentre_ML] SET [Code] = @Code, [Description] = @Description, [Notes] = @Notes WHERE [WorkCentreID] = @WorkCentreID AND [LanguageID] = @LanguageID"
                    Case DBConnector.TrueFalseErrorType.True
                        sSQL = "INSERT INTO [MFG_WorkCentre_ML] ([Code], [Description], [Notes], [WorkCentreID], [LanguageID]) VALUES (@Code, @Description, @Notes, @WorkCentreID, @LanguageID)"
                    Case Else
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                End Select
                Dim hshParameters As New Hashtable From {
                    {"@Code", .Code}, {"@Description", .Description}, {"@Notes", .Notes},
                    {"@WorkCentreID", .ID}, {"@LanguageID", lLanguageID}}
                If typConnection.dbcConnector.ExecTransaction(sSQL, hshParameters) Then Return True
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
