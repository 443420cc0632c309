' Reads, inserts and updates rows of the HelpText table by building SQL text and running it
' through the connection's dbcConnector, reporting failures through chlHandler.Err_Handler rather
' than throwing. Reads flow GetHelpText → GetSQL_HelpText → GetDataSet → Populate_HelpText, which
' copies one row onto a cls_HelpText. Writes flow UpdateHelpText or InsertHelpText → the matching
' GetSQL_ builder → a one-statement transaction that is committed or rolled back. IsExist_HelpText
' reuses the SELECT builder to test whether a ControlName is already taken.
Imports CentralHandlerLibrary
Imports DBConnector
Imports icsSync

Public Class clsHelpText
  ''' <summary>
  ''' Copies row iRow of the first table onto a new cls_HelpText, so the dataset must have been
  ''' built with the column list of GetSQL_HelpText.
  ''' </summary>
  Public Shared Function Populate_HelpText(dtsDataset As DataSet, typConnection As clsConnectionVars, _
                                           Optional iRow As Integer = 0) As cls_HelpText
    Dim typHelpText As New cls_HelpText
    Try
      ' DatasetIsEmpty answers in three states, so a query error is told apart from a query that
      ' simply found no rows.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        ' No rows: the object goes back with its defaults, ID 0 and empty strings, which callers
        ' can test to detect "not found".
        Case TrueFalseErrorType.True
        Case TrueFalseErrorType.False
          With dtsDataset.Tables(0).Rows(iRow)
            typHelpText.ID = CLng(.Item("ID"))
            typHelpText.ControlName = .Item("ControlName").ToString()
            typHelpText.icsDefault = .Item("icsDefault").ToString()
            typHelpText.icsClientSpecific = .Item("icsClientSpecific").ToString()
            typHelpText.CustomisedByClient = .Item("CustomisedByClient").ToString()
            typHelpText.LastUpdated = CDate(.Item("LastUpdated"))
            ' The SELECT names the column LastUserID; DataColumnCollection falls back to a
            ' case-insensitive match, so "LastUserId" still finds it.
            typHelpText.LastUserId = CLng(.Item("LastUserId"))
          End With
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                      typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    ' After a caught error this may be a partly filled object, since fields set before the failing
    ' conversion keep their values.
    Return typHelpText
  End Function

  Public Shared Function UpdateHelpText(typHelpText As cls_HelpText, typConnection As clsConnectionVars) As Boolean
    Dim blnIsSuccessful As Boolean = False
    Try
      ' The statement runs inside its own transaction, so a commit or rollback here ends all work
      ' begun by BeginTransaction on this connector.
      typConnection.dbcConnector.BeginTransaction()
      Dim strSQL As String = GetSQL_Update_HelpText(typHelpText, typConnection)
      blnIsSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)
      If blnIsSuccessful Then
        ' Commit is tried only after a successful execute, and its own result replaces the flag,
        ' so a failed commit also counts as failure.
        blnIsSuccessful = typConnection.dbcConnector.CommitTransaction()
      End If
      ' Either a failed execute or a failed commit lands here; the rollback comes before the error
      ' is reported.
      If blnIsSuccessful = False Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
            typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return blnIsSuccessful
  End Function
  Public Shared Function InsertHelpText(typHelpText As cls_HelpText, typConnection As clsConnectionVars) As Boolean
    Dim blnIsSuccessful As Boolean = False
    Try
      typConnection.dbcConnector.BeginTransaction()
      Dim strSQL As String = GetSQL_Insert_HelpText(typHelpText, typConnection)
      blnIsSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)
      If blnIsSuccessful Then
        blnIsSuccessful = typConnection.dbcConnector.CommitTransaction()
      End If
      If blnIsSuccessful = False Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
            typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        ' Unlike UpdateHelpText, the connector's stored error is cleared after reporting, so a
        ' later GetErrorException call will not return this one.
        typConnection.dbcConnector.ClearErrorException()
      End If
    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return blnIsSuccessful
  End Function
  Public Shared Function GetSQL_Insert_HelpText(typHelpText As cls_HelpText, typConnection As clsConnectionVars) As String
    Dim strSQL As String = ""
    Try

      With typHelpText
        ' Both SQL builders refuse an empty ControlName and return an empty string, which the
        ' caller then passes on to ExecTransaction.
        If .ControlName = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[ControlName] cannot be empty.", MsgBoxStyle.Critical)
          Return strSQL
        End If

        ' ID is not in the column list, so the insert never supplies it.
        strSQL = " INSERT INTO [HelpText] "
        strSQL &= " ( "
        strSQL &= "  [ControlName] "
        strSQL &= ", [icsDefault] "
        strSQL &= ", [icsClientSpecific] "
        strSQL &= ", [CustomisedByClient] "
        strSQL &= ", [LastUpdated] "
        strSQL &= ", [LastUserID] "
        strSQL &= " ) "
        strSQL &= " VALUES "
        strSQL &= " ( "
        strSQL &= "  " & typConnection.dbcConnector.Str2SQL(.ControlName)
        strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.icsDefault)
        strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.icsClientSpecific)
        strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CustomisedByClient)
        ' LastUpdated takes the database server's clock, not the client's, and LastUserID comes
        ' from the handler's current user rather than the object's own fields.
        strSQL &= ", GETDATE() "
        strSQL &= ", " & typConnection.chlHandler.UserID
        strSQL &= " ) "

      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      strSQL = ""
    End Try
    Return strSQL
  End Function
  Public Shared Function GetSQL_Update_HelpText(typHelpText As cls_HelpText, typConnection As clsConnectionVars) As String
    Dim strSQL As String = ""
    Try
      With typHelpText
        If .ControlName = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[ControlName] cannot be empty.", MsgBoxStyle.Critical)
          Return strSQL
        End If

        strSQL = " UPDATE [HelpText] "
        strSQL &= " SET "
        strSQL &= "  [ControlName] = " & typConnection.dbcConnector.Str2SQL(.ControlName)
        strSQL &= ", [icsDefault] = " & typConnection.dbcConnector.Str2SQL(.icsDefault)
        strSQL &= ", [icsClientSpecific] = " & typConnection.dbcConnector.Str2SQL(.icsClientSpecific)
        strSQL &= ", [CustomisedByClient] = " & typConnection.dbcConnector.Str2SQL(.CustomisedByClient)
        strSQL &= ", [LastUpdated] = GETDATE() "
        strSQL &= ", [LastUserID] = " & typConnection.chlHandler.UserID
        strSQL &= " WHERE "
        strSQL &= " [ID] "
        strSQL &= " = "
        ' The Long ID is appended as text, so ID 42 gives " WHERE [ID] = 42"; an unsaved object
        ' with ID 0 targets the row with ID 0.
        strSQL &= .ID
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      strSQL = ""
    End Try
    Return strSQL
  End Function
  Public Shared Function GetSQL_HelpText(typConnection As clsConnectionVars, _
                                        Optional ByVal sCondition As String = "") As String
    Dim strSQL As String = ""
    Try

      strSQL = " SELECT "
      strSQL &= "  [ID] "
      strSQL &= ", [ControlName] "
      ' ISNULL turns NULL text columns into empty strings before Populate_HelpText reads them.
      strSQL &= ", ISNULL([icsDefault],'') AS icsDefault "
      strSQL &= ", ISNULL([icsClientSpecific],'') AS icsClientSpecific "
      strSQL &= ", ISNULL([CustomisedByClient],'') AS CustomisedByClient "
      strSQL &= ", [LastUpdated] "
      strSQL &= ", [LastUserID] "
      strSQL &= " FROM [HelpText] "
      ' The condition is appended as given, so it must bring its own leading space and keyword, as
      ' in " WHERE [ID] = 5".
      strSQL &= sCondition
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      strSQL = ""
    End Try
    Return strSQL
  End Function
  Public Shared Function GetHelpText(lHelpTextID As Long, typConnection As clsConnectionVars) As cls_HelpText
    Dim typHelpText As New cls_HelpText
    Try
      ' Builds the clause " WHERE [ID] = " plus the number, e.g. 7 gives " WHERE [ID] = 7", and
      ' hands it to the String overload.
      typHelpText = GetHelpText(" WHERE [ID] = " & lHelpTextID, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typHelpText
  End Function
  Public Shared Function GetHelpText(sSearchClause As String, typConnection As clsConnectionVars) As cls_HelpText
    Dim typHelpText As New cls_HelpText
    Try
      Dim strSQL As String = GetSQL_HelpText(typConnection, sSearchClause)
      ' Only row 0 is read, so when the clause matches several rows the rest are ignored.
      typHelpText = Populate_HelpText(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typHelpText
  End Function

  Public Shared Function IsExist_HelpText(sCode As String, typConnection As clsConnectionVars, Optional lExceptID As Long = 0) As Boolean
    Dim blnIsExist As Boolean = False
    Try
      ' lExceptID leaves out one row: with the default 0 every row counts when checking a new
      ' record, and passing the record's own ID while editing stops it matching itself.
      Dim strSQL As String = GetSQL_HelpText(typConnection, " WHERE [ControlName] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
      Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
        Case TrueFalseErrorType.True
          Return False
        ' A query error returns False, the same answer as "not found", after reporting it.
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
          typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          Return False
        Case TrueFalseErrorType.False
          Return True
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    ' Reached only after a caught exception, since each Select branch returns directly, so it
    ' gives False.
    Return blnIsExist
  End Function
End Class
