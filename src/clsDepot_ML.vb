''' <summary>
''' Builds and runs SQL for the TMS_Depot_ML table, which keeps one row per depot and language,
''' keyed by DepotID and LanguageID. Update_TMS_Depot_ML is the entry point. It calls
''' IsExist_TMS_Depot_ML, which builds its query through GetSQL_TMS_Depot_ML, to learn whether a row
''' exists for the depot's ID and the handler's current language. It then takes either the UPDATE or
''' the INSERT text and executes it as a transaction. Each SQL builder returns an empty string when
''' Code is empty, or an EXEC LogCriticalError statement naming the method when an exception occurs.
''' </summary>
Public Class clsDepot_ML

#Region " Data Access Methods for [Depot_ML] Table "

  Friend Shared Function GetSQL_Insert_TMS_Depot_ML(ByVal typTMS_Depot As _
  cls_TMS_Depot, ByVal typConnection As clsConnectionVars) As String

    Dim sSQL As String = ""
    Try

      With typTMS_Depot
        ' Empty Code is rejected before any text is built. The error is reported and "" is
        ' returned, and Update_TMS_Depot_ML still passes that string to ExecTransaction.
        If .Code = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase. _
          GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If


        sSQL = " INSERT INTO [TMS_Depot_ML] "

        sSQL &= " ( "
        sSQL &= "  [Code] "
        sSQL &= ", [Name] "
        sSQL &= ", [ContactPerson] "
        sSQL &= ", [Notes] "
        sSQL &= ", [UserDef1] "
        sSQL &= ", [UserDef2] "
        sSQL &= ", [UserDef3] "
        sSQL &= ", [UserDef4] "
        sSQL &= ", [DepotID] "
        sSQL &= ", [LanguageID] "
        sSQL &= " ) "

        sSQL &= " VALUES "

        sSQL &= " ( "

        sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
        ' The depot's own ID fills DepotID, and the language comes from the handler rather than
        ' the depot object, so one depot saved under two languages yields two rows. Example: ID 7
        ' in language 2 gives values ending ", 7, 2 )". The table's ID column is not listed, so
        ' its value is left to the database.
        sSQL &= ", " & .ID
        sSQL &= ", " & typConnection.chlHandler.Language.CurrentLanguageID

        sSQL &= " ) "

      End With

    Catch ex As Exception
      ' On failure the result becomes a procedure call such as EXEC LogCriticalError
      ' 'GetSQL_Insert_TMS_Depot_ML', so executing the returned text logs the failure instead of
      ' writing data.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  Friend Shared Function GetSQL_Update_TMS_Depot_ML(ByVal typTMS_Depot As cls_TMS_Depot _
  , ByVal typConnection As clsConnectionVars) As String

    Dim sSQL As String = ""
    Try

      With typTMS_Depot
        If .Code = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase. _
          GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If

        sSQL = " UPDATE [TMS_Depot_ML] "

        sSQL &= " SET "
        sSQL &= " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
        sSQL &= " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & ", "
        sSQL &= " [ContactPerson] = " & typConnection.dbcConnector.Str2SQL(.ContactPerson) & ", "
        sSQL &= " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
        sSQL &= " [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1) & ", "
        sSQL &= " [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2) & ", "
        sSQL &= " [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3) & ", "
        sSQL &= " [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4) & ", "
        ' DepotID and LanguageID are set to the same values the WHERE clause matches, so the row's
        ' key does not change.
        sSQL &= " [DepotID] = " & .ID & ", "
        sSQL &= " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " "

        ' The WHERE clause targets the same pair that IsExist_TMS_Depot_ML checked. For ID 7 in
        ' language 2 it ends with WHERE [DepotID] = 7 AND [LanguageID] = 2.
        sSQL &= " WHERE "
        sSQL &= " [DepotID] "
        sSQL &= " = "
        sSQL &= .ID
        sSQL &= " AND "
        sSQL &= " [LanguageID] = "
        sSQL &= typConnection.chlHandler.Language.CurrentLanguageID

      End With

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' sCondition is appended verbatim after FROM, so it must carry its own keyword and leading
  ''' space, such as " WHERE ...". An empty string selects every row.
  ''' </summary>
  Friend Shared Function GetSQL_TMS_Depot_ML(ByVal sCondition As String, _
  ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " SELECT "
      sSQL &= "  [ID] "
      sSQL &= ", [Code] "
      sSQL &= ", [Name] "
      sSQL &= ", [ContactPerson] "
      sSQL &= ", [Notes] "
      sSQL &= ", [UserDef1] "
      sSQL &= ", [UserDef2] "
      sSQL &= ", [UserDef3] "
      sSQL &= ", [UserDef4] "
      sSQL &= ", [DepotID] "
      sSQL &= ", [LanguageID] "
      sSQL &= " FROM [TMS_Depot_ML] "
      sSQL &= sCondition

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  Friend Shared Function Update_TMS_Depot_ML(ByVal typTMS_Depot As cls_TMS_Depot, _
  ByVal typConnection As clsConnectionVars) As Boolean
    Dim bResult As Boolean = False
    Try
      Dim sSQL As String = ""
      ' The choice between UPDATE and INSERT depends on the current language, so saving a depot
      ' after switching language adds a new language row instead of overwriting the old one.
      If IsExist_TMS_Depot_ML(typTMS_Depot.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
        sSQL = GetSQL_Update_TMS_Depot_ML(typTMS_Depot, typConnection)
      Else
        sSQL = GetSQL_Insert_TMS_Depot_ML(typTMS_Depot, typConnection)
      End If

      ' A failed transaction is reported with the connector's last exception and leaves the result
      ' False, and a caught exception does the same.
      If typConnection.dbcConnector.ExecTransaction(sSQL) Then
        bResult = True
      Else
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return bResult
  End Function

  Friend Shared Function IsExist_TMS_Depot_ML(ByVal lTMS_DepotID As Long, _
  ByVal iLanguageID As Integer, ByVal typConnection As clsConnectionVars) As Boolean
    Dim bResult As Boolean = False
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_TMS_Depot_ML(" WHERE [DepotID] = " & lTMS_DepotID & " AND [LanguageID] = " & iLanguageID, typConnection)

      Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
      ' DatasetIsEmpty answers in three states. True means no matching row, so the record does not
      ' exist. False means a row was found. Error is reported and treated as not existing, which
      ' makes Update_TMS_Depot_ML choose INSERT.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
        Case DBConnector.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
          typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          Return False
        Case DBConnector.TrueFalseErrorType.True
          Return False
        Case DBConnector.TrueFalseErrorType.False
          Return True
      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    ' Reached after an exception or a result none of the cases match, since each listed branch
    ' returns; the answer is then False.
    Return bResult
  End Function
#End Region

End Class
