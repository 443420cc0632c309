' Loads and saves a user's preference row together with the printer preferences attached to it.
' The public GetUserPreferences, GetColourRGBCode and GetMenuHoverDelay all go through the Friend
' overload that takes a clause string. That overload builds the SELECT and gives the DataSet to
' Populate_UserPreferences. Insert and Update open a transaction on the shared connector, run the
' generated statement, save the printer preferences and then commit. They roll back if any step
' returns False or throws. The menu hover delay is read through the
' cls_UserPreferences.MenuHoverDelay property, which can substitute a system parameter value.
Imports System.Runtime.CompilerServices

Public Class clsUserPreferences

  ''' <summary>
  ''' Fills an object from row lRow of the first table. When DatasetIsEmpty returns True, the
  ''' defaults are returned untouched. An Error result reports the connector's last error. An lRow
  ''' beyond the table raises an exception that the Catch reports.
  ''' </summary>
  Public Shared Function Populate_UserPreferences(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_UserPreferences

    Dim typUserPreferences As New cls_UserPreferences
    Dim dtrRow As DataRow

    Try

      'Check Data Returned
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

        Case DBConnector.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Case DBConnector.TrueFalseErrorType.False
          dtrRow = dtsDataset.Tables(0).Rows(CInt(lRow))

          'Populate
          With typUserPreferences
            .ID = dtrRow.Item("ID")
            .UserID = dtrRow.Item("UserID")
            .ColourString = dtrRow.Item("ColourString").ToString
            ' Goes through the property setter, which stores the raw column value. The parameter
            ' fallback applies only later, when the value is read.
            .MenuHoverDelay(typConnection) = dtrRow.Item("MenuHoverDelay")
            ' The SELECT maps NULL to 0, so a missing flag becomes No and any nonzero value
            ' becomes Yes.
            If CBool(dtrRow.Item("UseMenuHoverDelay")) Then
              .UseMenuHoverDelay = DBConnector.YesNoType.Yes
            Else
              .UseMenuHoverDelay = DBConnector.YesNoType.No
            End If
          End With
      End Select


    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try


    'Return data
    Return typUserPreferences

  End Function


  ''' <summary>
  ''' Each step runs only if the previous one returned True, so one check at the end decides between
  ''' commit and rollback. For example, if the printer preferences fail, CommitTransaction is
  ''' skipped and the UPDATE is rolled back.
  ''' </summary>
  Public Shared Function UpdateUserPreferences(ByVal typUserPreferences As cls_UserPreferences, ByVal typConnection As clsConnectionVars) As Boolean
    Try
      Dim strSQL As String = ""

      Call typConnection.dbcConnector.BeginTransaction()
      'Load SQL
      strSQL = GetSQL_Update_UserPreferences(typUserPreferences, typConnection)

      'Run statement
      UpdateUserPreferences = typConnection.dbcConnector.ExecTransaction(strSQL)

      ' Save the User Printer Preferences
      If UpdateUserPreferences = True Then
        ' Called before the commit, so its result decides whether the commit happens at all.
        UpdateUserPreferences = clsUserPrinterPreferences.SaveUserPrinterPreferences(typUserPreferences, True, typConnection)
      End If

      If UpdateUserPreferences = True Then
        UpdateUserPreferences = typConnection.dbcConnector.CommitTransaction()
      End If

      If UpdateUserPreferences = False Then
        Call typConnection.dbcConnector.RollbackTransaction()
        ' The connector's stored error is reported and then cleared from the connector.
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        typConnection.dbcConnector.ClearErrorException()
      End If
    Catch ex As Exception
      ' An exception at any point after BeginTransaction also rolls back, so a half-applied save
      ' is not left open.
      Call typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  Public Shared Function InsertUserPreferences(ByVal typUserPreferences As cls_UserPreferences, ByVal typConnection As clsConnectionVars) As Boolean
    Try
      Dim strSQL As String = ""

      Call typConnection.dbcConnector.BeginTransaction()
      'Load SQL
      strSQL = GetSQL_Insert_UserPreferences(typUserPreferences, typConnection)

      'Run statement
      InsertUserPreferences = typConnection.dbcConnector.ExecTransaction(strSQL)
      ' The identity is read straight after the INSERT and before the printer preferences are
      ' saved, so that call receives the object with its new ID. It is read even when the INSERT
      ' returned False; in that case the transaction is rolled back below.
      typUserPreferences.ID = typConnection.dbcConnector.Identity()

      ' Save the User Printer Preferences
      If InsertUserPreferences = True Then
        InsertUserPreferences = clsUserPrinterPreferences.SaveUserPrinterPreferences(typUserPreferences, True, typConnection)
      End If

      If InsertUserPreferences = True Then
        InsertUserPreferences = typConnection.dbcConnector.CommitTransaction()
      End If

      If InsertUserPreferences = False Then
        Call typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        typConnection.dbcConnector.ClearErrorException()
      End If
    Catch ex As Exception
      Call typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Leaves out the ID column. ColourString is quoted by Str2SQL, and the other values are appended
  ''' as they are.
  ''' </summary>
  Friend Shared Function GetSQL_Insert_UserPreferences(ByVal typUserPreferences As cls_UserPreferences, ByVal typConnection As clsConnectionVars) As String

    GetSQL_Insert_UserPreferences = ""

    Try

      With typUserPreferences

        'SQL Statement
        GetSQL_Insert_UserPreferences = " INSERT INTO [UserPreferences] "
        GetSQL_Insert_UserPreferences += " ( "
        GetSQL_Insert_UserPreferences += "  [UserID] "
        GetSQL_Insert_UserPreferences += ", [ColourString] "
        GetSQL_Insert_UserPreferences += ", [MenuHoverDelay] "
        GetSQL_Insert_UserPreferences += ", [UseMenuHoverDelay] "
        GetSQL_Insert_UserPreferences += " ) "
        GetSQL_Insert_UserPreferences += " VALUES "
        GetSQL_Insert_UserPreferences += " ( "
        GetSQL_Insert_UserPreferences += "  " & .UserID
        GetSQL_Insert_UserPreferences += ", " & typConnection.dbcConnector.Str2SQL(.ColourString)
        ' Read through the property getter, so a stored 0 with UseMenuHoverDelay Yes writes the
        ' MENU_HOVER_DELAY system parameter instead. For example, 0 and Yes with a parameter of
        ' 400 inserts 400.
        GetSQL_Insert_UserPreferences += ", " & .MenuHoverDelay(typConnection)
        GetSQL_Insert_UserPreferences += ", " & .UseMenuHoverDelay
        GetSQL_Insert_UserPreferences += " ) "

      End With

    Catch ex As Exception
      GetSQL_Insert_UserPreferences = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Rewrites every column except ID of the row whose ID equals the object's ID. The delay goes
  ''' through the same getter fallback as the INSERT.
  ''' </summary>
  Friend Shared Function GetSQL_Update_UserPreferences(ByVal typUserPreferences As cls_UserPreferences, ByVal typConnection As clsConnectionVars) As String

    GetSQL_Update_UserPreferences = ""

    Try

      With typUserPreferences

        'SQL Statement
        GetSQL_Update_UserPreferences = " UPDATE [UserPreferences] "
        GetSQL_Update_UserPreferences += " SET "
        GetSQL_Update_UserPreferences += "  [UserID] = " & .UserID
        GetSQL_Update_UserPreferences += ", [ColourString] = " & typConnection.dbcConnector.Str2SQL(.ColourString)
        GetSQL_Update_UserPreferences += ", [MenuHoverDelay] = " & .MenuHoverDelay(typConnection)
        GetSQL_Update_UserPreferences += ", [UseMenuHoverDelay] = " & .UseMenuHoverDelay
        GetSQL_Update_UserPreferences += " WHERE "
        GetSQL_Update_UserPreferences += " [ID] "
        GetSQL_Update_UserPreferences += " = "
        GetSQL_Update_UserPreferences &= .ID

      End With


    Catch ex As Exception
      GetSQL_Update_UserPreferences = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Deletes by the preference row's own ID, whereas the lookups below search by UserID.
  ''' </summary>
  Friend Shared Function GetSQL_Delete_UserPreferences(ByVal typUserPreferences As cls_UserPreferences, ByVal typConnection As clsConnectionVars) As String

    GetSQL_Delete_UserPreferences = ""

    Try

      'SQL Statement
      GetSQL_Delete_UserPreferences = " DELETE [UserPreferences] "
      GetSQL_Delete_UserPreferences += " WHERE "
      GetSQL_Delete_UserPreferences += " [ID] = " & typUserPreferences.ID

    Catch ex As Exception
      GetSQL_Delete_UserPreferences = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' ISNULL turns missing delay values into 0, so Populate_UserPreferences can assign and CBool
  ''' them without a DBNull error. sCondition is appended as given after the FROM clause.
  ''' </summary>
  Friend Shared Function GetSQL_UserPreferences(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

    'Initialise
    GetSQL_UserPreferences = ""

    Try

      'SQL Statement
      GetSQL_UserPreferences = " SELECT "
      GetSQL_UserPreferences += "  [ID] "
      GetSQL_UserPreferences += ", [UserID] "
      GetSQL_UserPreferences += ", [ColourString] "
      GetSQL_UserPreferences += ", ISNULL([MenuHoverDelay],0) AS MenuHoverDelay  "
      GetSQL_UserPreferences += ", ISNULL([UseMenuHoverDelay],0) AS UseMenuHoverDelay "
      GetSQL_UserPreferences += " FROM [UserPreferences] "
      GetSQL_UserPreferences += sCondition

    Catch ex As Exception
      GetSQL_UserPreferences = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Searches by UserID, not by the row's ID. If several rows share the user, only the first is
  ''' returned.
  ''' </summary>
  Public Shared Function GetUserPreferences(ByVal lUserID As Long, ByVal typConnection As clsConnectionVars) As cls_UserPreferences

    Dim typUserPreferences As New cls_UserPreferences

    Try

      'Get Data
      typUserPreferences = GetUserPreferences(" WHERE [UserID] = " & lUserID, typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typUserPreferences

  End Function


  ''' <summary>
  ''' Returns the stored colour string. With no row it returns an empty string, because a blank
  ''' object keeps ColourString at its empty default.
  ''' </summary>
  Public Shared Function GetColourRGBCode(ByVal lUserID As Long, ByVal typConnection As clsConnectionVars) As String

    Dim typUserPreferences As New cls_UserPreferences
    GetColourRGBCode = ""
    Try

      'Get Data
      typUserPreferences = GetUserPreferences(" WHERE [UserID] = " & lUserID, typConnection)

      GetColourRGBCode = typUserPreferences.ColourString
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Returns the effective delay. With no row, the blank object has 0 and UseMenuHoverDelay No, so
  ''' the result is 0. A stored 0 with Yes gives the system parameter.
  ''' </summary>
  Public Shared Function GetMenuHoverDelay(ByVal lUserID As Long, ByVal typConnection As clsConnectionVars) As Integer

    Dim typUserPreferences As New cls_UserPreferences

    Try

      'Get Data
      typUserPreferences = GetUserPreferences(" WHERE [UserID] = " & lUserID, typConnection)

      GetMenuHoverDelay = typUserPreferences.MenuHoverDelay(typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Used by all the lookups above. It runs the SELECT with the given clause and keeps only row 0.
  ''' </summary>
  Friend Shared Function GetUserPreferences(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_UserPreferences

    'Initialise
    Dim CurrentUserPreferences As New cls_UserPreferences

    Try

      ' Outside testing mode, the query is skipped and a blank object returned when Val of
      ' SystemCurrentVersion is below 1.65. For example, 1.6 or a non-numeric value (Val gives 0)
      ' exits, while 1.65 runs the SELECT.
      If Not typConnection.chlHandler.TestingMode Then
        If Val(sysInfo.SystemCurrentVersion) < 1.65 Then Exit Try
      End If

      'Initialise
      Dim strSQL As String = ""

      'Get SQL
      strSQL = GetSQL_UserPreferences(typConnection, sSearchClause)

      'Populate Field
      CurrentUserPreferences = Populate_UserPreferences(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    'Output
    Return CurrentUserPreferences

  End Function

End Class
