' Maps rows of the POSTerminalGroup table to cls_POSTerminalGroup records and writes single
' records back with INSERT, UPDATE and DELETE statements. Reads build a SELECT through
' GetSQL_POSTerminalGroup, fetch a DataSet through the connector held in clsConnectionVars, and
' pass it to one of the Populate functions. Each write builds its SQL text through the matching
' GetSQL_ function, then runs it inside its own transaction: begin, execute, commit, with a
' rollback if any step fails. Errors go to the shared handler rather than being thrown, so callers
' see only a default record, an empty list or False.
Imports DBConnector

Public Class clsPOSTerminalGroup

#Region "Class (cls_POSTerminalGroup.vb) Generator v2.1"

#Region "Generator Code"

  ''' <summary>
  ''' Turns one row of the first table into a record, row 0 unless iRow is given. DatasetIsEmpty
  ''' reports three states: on Error the connector's stored exception is reported, and on True
  ''' nothing is filled, so in both cases the caller gets a default-constructed record.
  ''' </summary>
  Public Shared Function Populate_POSTerminalGroup(dtsDataset As DataSet, _
                                                   typConnection As clsConnectionVars, _
                                                   Optional iRow As Integer = 0) As cls_POSTerminalGroup

    Dim typNewRecord As New cls_POSTerminalGroup
    Try
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                               typConnection.dbcConnector.GetErrorException, _
                                               MsgBoxStyle.Critical)

        Case TrueFalseErrorType.True
          '#Empty DataSet 

        Case TrueFalseErrorType.False
          ' An iRow past the last row makes the Rows indexer throw. The Catch then reports it and
          ' the default record is still returned.
          With dtsDataset.Tables(0).Rows(iRow)
            ' ID is assigned straight from the column value. Name, Description and Active all go
            ' through ToString first.
            typNewRecord.ID = .Item("ID")
            typNewRecord.Name = .Item("Name").ToString
            typNewRecord.Description = .Item("Description").ToString
            typNewRecord.Active = .Item("Active").ToString
          End With

      End Select
    Catch exErr As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           exErr, _
                                           MsgBoxStyle.Critical)
    End Try
    Return typNewRecord

  End Function

  ''' <summary>
  ''' Same mapping as Populate_POSTerminalGroup, applied to every row of the first table. An empty
  ''' or failed DataSet yields an empty list, never Nothing.
  ''' </summary>
  Public Shared Function Populate_POSTerminalGroups(dtsDataset As DataSet, _
                                                typConnection As clsConnectionVars) As List(Of cls_POSTerminalGroup)

    Dim typNewRecords As List(Of cls_POSTerminalGroup) = New List(Of cls_POSTerminalGroup)
    Try
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                               typConnection.dbcConnector.GetErrorException, _
                                               MsgBoxStyle.Critical)

        Case TrueFalseErrorType.True
          '#Empty DataSet 

        Case TrueFalseErrorType.False
          For Each objRow As DataRow In dtsDataset.Tables(0).Rows
            Dim typNewRecord As New cls_POSTerminalGroup
            With objRow
              typNewRecord.ID = .Item("ID")
              typNewRecord.Name = .Item("Name").ToString
              typNewRecord.Description = .Item("Description").ToString
              typNewRecord.Active = .Item("Active").ToString
            End With
            ' If a later row throws, the Catch returns the list holding only the rows added before
            ' the failure.
            typNewRecords.Add(typNewRecord)
          Next
      End Select
    Catch exErr As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           exErr, _
                                           MsgBoxStyle.Critical)
    End Try
    Return typNewRecords

  End Function

  ''' <summary>
  ''' Returns True only when both ExecTransaction and CommitTransaction succeed.
  ''' </summary>
  Public Shared Function UpdatePOSTerminalGroup(typPOSTerminalGroup As cls_POSTerminalGroup, _
                                                typConnection As clsConnectionVars) As Boolean

    Dim bResult As Boolean = False
    Try

      Dim sSql As String = ""

      typConnection.dbcConnector.BeginTransaction()

      sSql = GetSQL_Update_POSTerminalGroup(typPOSTerminalGroup, typConnection)
      bResult = typConnection.dbcConnector.ExecTransaction(sSql)

      If bResult Then
        ' A failed commit sets bResult back to False, so the rollback below also covers a commit
        ' failure and not only a failed statement.
        bResult = typConnection.dbcConnector.CommitTransaction()
      End If

      If Not bResult Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                             typConnection.dbcConnector.GetErrorException, _
                                             MsgBoxStyle.Critical)
      End If

    Catch exErr As Exception
      ' Rolls back here too, since the exception may come after BeginTransaction has already
      ' opened the transaction.
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           exErr, _
                                           MsgBoxStyle.Critical)
    End Try
    Return bResult

  End Function

  ''' <summary>
  ''' Follows the same begin, execute, commit sequence as UpdatePOSTerminalGroup. The record's ID is
  ''' not used, because the insert statement leaves it out.
  ''' </summary>
  Public Shared Function InsertPOSTerminalGroup(typPOSTerminalGroup As cls_POSTerminalGroup, _
                                                typConnection As clsConnectionVars) As Boolean

    Dim bResult As Boolean = False
    Try

      Dim sSql As String = ""

      typConnection.dbcConnector.BeginTransaction()


      sSql = GetSQL_Insert_POSTerminalGroup(typPOSTerminalGroup, typConnection)
      bResult = typConnection.dbcConnector.ExecTransaction(sSql)

      If bResult Then
        bResult = typConnection.dbcConnector.CommitTransaction()
      End If

      If Not bResult Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                             typConnection.dbcConnector.GetErrorException, _
                                             MsgBoxStyle.Critical)
        ' Clears the connector's stored error after it is reported, so a later GetErrorException
        ' call does not show this failure again.
        typConnection.dbcConnector.ClearErrorException()
      End If

    Catch exErr As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           exErr, _
                                           MsgBoxStyle.Critical)
    End Try
    Return bResult


  End Function

  ''' <summary>
  ''' Deletes the row whose ID matches the record. Only ID is read from the record, and the
  ''' transaction handling matches InsertPOSTerminalGroup.
  ''' </summary>
  Public Shared Function DeletePOSTerminalGroup(typPOSTerminalGroup As cls_POSTerminalGroup, _
                                                typConnection As clsConnectionVars) As Boolean

    Dim bResult As Boolean = False
    Try

      Dim sSql As String = ""

      typConnection.dbcConnector.BeginTransaction()
      sSql = GetSQL_Delete_POSTerminalGroup(typPOSTerminalGroup, typConnection)
      bResult = typConnection.dbcConnector.ExecTransaction(sSql)

      If bResult Then
        bResult = typConnection.dbcConnector.CommitTransaction()
      End If

      If Not bResult Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                             typConnection.dbcConnector.GetErrorException, _
                                             MsgBoxStyle.Critical)
        typConnection.dbcConnector.ClearErrorException()
      End If

    Catch exErr As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           exErr, _
                                           MsgBoxStyle.Critical)
    End Try
    Return bResult

  End Function

  ''' <summary>
  ''' No ID column is written, so the new row's ID is left to the database. Name and Description go
  ''' through Str2SQL and Active is cast to Integer. For an error the text is reset to an empty
  ''' string.
  ''' </summary>
  Public Shared Function GetSQL_Insert_POSTerminalGroup(typPOSTerminalGroup As cls_POSTerminalGroup, _
                                                        typConnection As clsConnectionVars) As String

    Dim sSql As String = ""
    Try

      With typPOSTerminalGroup
        sSql = " INSERT INTO [POSTerminalGroup] "
        sSql &= " ( "
        sSql &= "  [Name] "
        sSql &= ", [Description] "
        sSql &= ", [Active] "
        sSql &= " ) "
        sSql &= " VALUES "
        sSql &= " ( "
        sSql &= typConnection.dbcConnector.Str2SQL(.Name)
        sSql &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
        ' The cast happens while the string is built, so an Active value that cannot become an
        ' Integer raises an error here and the function returns an empty string.
        sSql &= ", " & CType(.Active, Integer)
        sSql &= " ) "

      End With

    Catch exErr As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           exErr, _
                                           MsgBoxStyle.Critical)
      sSql = ""
    End Try
    Return sSql

  End Function

  ''' <summary>
  ''' Sets all three data columns and matches on ID. For ID 7 the statement ends in " WHERE  [ID]  =
  ''' 7", and the extra spaces do no harm to the SQL.
  ''' </summary>
  Public Shared Function GetSQL_Update_POSTerminalGroup(typPOSTerminalGroup As cls_POSTerminalGroup, _
                                                        typConnection As clsConnectionVars) As String

    Dim sSql As String = ""
    Try

      With typPOSTerminalGroup

        sSql = " UPDATE [POSTerminalGroup] "
        sSql &= " SET "
        sSql &= "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
        sSql &= " ,[Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
        sSql &= " ,[Active] = " & CType(.Active, Integer)
        sSql &= " WHERE "
        sSql &= " [ID] "
        sSql &= " = "
        ' The numeric ID is concatenated directly, without Str2SQL.
        sSql &= .ID

      End With
    Catch exErr As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           exErr, _
                                           MsgBoxStyle.Critical)
      sSql = ""
    End Try
    Return sSql

  End Function

  ''' <summary>
  ''' Produces " DELETE [POSTerminalGroup]  WHERE  [ID] = 7" for ID 7. This form omits FROM.
  ''' </summary>
  Public Shared Function GetSQL_Delete_POSTerminalGroup(typPOSTerminalGroup As cls_POSTerminalGroup, _
                                                        typConnection As clsConnectionVars) As String

    Dim sSql As String = ""
    Try

      sSql = " DELETE [POSTerminalGroup] "
      sSql &= " WHERE "
      sSql &= " [ID] = " & typPOSTerminalGroup.ID

    Catch exErr As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           exErr, _
                                           MsgBoxStyle.Critical)
      sSql = ""
    End Try
    Return sSql

  End Function

  ''' <summary>
  ''' Appends sCondition exactly as given. The caller must supply its own leading space and keyword,
  ''' for example " WHERE [Active] = 1" or " ORDER BY [Name]". The default empty condition selects
  ''' every row.
  ''' </summary>
  Public Shared Function GetSQL_POSTerminalGroup(typConnection As clsConnectionVars, Optional sCondition As String = "") As String

    Dim sSql As String = ""
    Try

      sSql = " SELECT "
      sSql &= "  [ID] "
      sSql &= ", [Name] "
      sSql &= ", [Description] "
      sSql &= ", [Active] "
      sSql &= " FROM [POSTerminalGroup] "
      ' The column order ID, Name, Description, Active does not matter to the Populate functions,
      ' because they read columns by name.
      sSql &= sCondition

    Catch exErr As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           exErr, _
                                           MsgBoxStyle.Critical)
      sSql = ""
    End Try
    Return sSql

  End Function

  ''' <summary>
  ''' Overload taking an ID. For 12 it passes " WHERE [ID] = 12" to the string overload below, so
  ''' both lookups share one read path.
  ''' </summary>
  Public Shared Function GetPOSTerminalGroup(lPOSTerminalGroupID As Long, _
                                             typConnection As clsConnectionVars) As cls_POSTerminalGroup

    Dim typNewRecord As New cls_POSTerminalGroup
    Try

      typNewRecord = GetPOSTerminalGroup(" WHERE [ID] = " & lPOSTerminalGroupID, typConnection)

    Catch exErr As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           exErr, _
                                           MsgBoxStyle.Critical)
    End Try

    Return typNewRecord

  End Function

  ''' <summary>
  ''' Maps only row 0 of the result. When the clause matches several rows, the first row the
  ''' database returns is used, and when it matches none, a default record comes back.
  ''' </summary>
  Public Shared Function GetPOSTerminalGroup(sSearchClause As String, _
                                             typConnection As clsConnectionVars) As cls_POSTerminalGroup

    Dim typNewRecord As New cls_POSTerminalGroup
    Try

      Dim sSql As String = ""
      sSql = GetSQL_POSTerminalGroup(typConnection, sSearchClause)
      ' The DataSet goes straight from GetDataSet into Populate_POSTerminalGroup. Any empty result
      ' or connector error is therefore sorted out by that function's DatasetIsEmpty check.
      typNewRecord = Populate_POSTerminalGroup(typConnection.dbcConnector.GetDataSet(sSql), typConnection, 0)

    Catch exErr As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           exErr, _
                                           MsgBoxStyle.Critical)
    End Try

    Return typNewRecord

  End Function

  ''' <summary>
  ''' List form of the string lookup. Passing an empty clause returns every group in the table.
  ''' </summary>
  Public Shared Function GetPOSTerminalGroups(sSearchClause As String, _
                                              typConnection As clsConnectionVars) As List(Of cls_POSTerminalGroup)

    Dim typNewRecord As New List(Of cls_POSTerminalGroup)
    Try

      Dim sSql As String = ""
      sSql = GetSQL_POSTerminalGroup(typConnection, sSearchClause)
      ' On failure the list created above is returned, so callers receive an empty list, not
      ' Nothing.
      typNewRecord = Populate_POSTerminalGroups(typConnection.dbcConnector.GetDataSet(sSql), typConnection)

    Catch exErr As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           exErr, _
                                           MsgBoxStyle.Critical)
    End Try

    Return typNewRecord

  End Function

#End Region

#End Region

End Class
