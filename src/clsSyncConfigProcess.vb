' Reads and writes rows of the SyncConfigProcess table, each naming a method to run for a sync
' configuration, with its host, run mode and sequence number. Reads go from
' GetSyncConfigProcessList or the string overload of GetSyncConfigProcess, through
' GetSQL_SyncConfigProcess to build a SELECT joined twice to Param, then through the connector's
' dataset to Populate_SyncConfigProcessList, which maps each row to an object. The overload taking
' a cls_SyncConfig also uses reflection to create an object from each row's assembly and class
' names. Inserts and updates run the generated SQL inside a transaction on the shared connector
' and commit only when execution succeeds. Caught exceptions go to the connection's handler, so
' callers get a value back rather than an exception.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums

''' <summary>
''' Every member is Shared and takes a clsConnectionVars, which carries both the database connector
''' and the error handler, so the class keeps no state between calls.
''' </summary>
Public Class clsSyncConfigProcess

  ''' <summary>
  ''' Loads the process rows for one sync configuration, then creates a live object for each so
  ''' callers can invoke it through MethodObject and MethodType. If an exception stops the loop
  ''' partway, the list is still returned, and later entries keep MethodObject unset.
  ''' </summary>
  Public Shared Function GetSyncConfigProcess(syncConfig As cls_SyncConfig,
                                              typConnection As clsConnectionVars) As List(Of cls_SyncConfigProcess)

    Dim methods As New List(Of cls_SyncConfigProcess)

    Try
      '** Grab list of applicable methods from database.
      methods = GetSyncConfigProcessList("WHERE SyncConfigId = " & syncConfig.ID, typConnection)

      For Each method In methods
        Dim methodObjectHandle As Runtime.Remoting.ObjectHandle

        ' Activator.CreateInstance with an assembly name and a type name loads that assembly and
        ' runs the type's parameterless constructor. A load or construction failure throws into
        ' the catch below, which ends the loop for all remaining entries.
        methodObjectHandle = Activator.CreateInstance(method.MethodAssemblyName, method.MethodClassName)
        If methodObjectHandle IsNot Nothing Then
          method.MethodObject = methodObjectHandle.Unwrap
          method.MethodType = methodObjectHandle.Unwrap.GetType()
        End If

      Next

    Catch ex As Exception
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                ex,
                                                MsgBoxStyle.Critical)
    End Try

    Return methods

  End Function
  ''' <summary>
  ''' Maps every row of the dataset's first table into a cls_SyncConfigProcess. The column names
  ''' read here must match the aliases produced by GetSQL_SyncConfigProcess.
  ''' </summary>
  Public Shared Function Populate_SyncConfigProcessList(dtsDataset As DataSet,
                                                        typConnection As clsConnectionVars,
                                                        Optional iRow As Integer = 0) As List(Of cls_SyncConfigProcess)

    Dim typErrorType As TrueFalseErrorType
    Dim typList As New List(Of cls_SyncConfigProcess)
    Dim typSyncConfigProcess As cls_SyncConfigProcess

    Try
      '** Check we have a dataset to work with, and that it has some data in.
      '** If not then don't do anything else.
      typErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

      ' DatasetIsEmpty gives three outcomes. Error is reported with the connector's stored
      ' exception. False means there are rows to read. Any other value means there is nothing to
      ' read.
      If typErrorType = TrueFalseErrorType.Error Then
        '** Error.
        Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                  typConnection.dbcConnector.GetErrorException(),
                                                  MsgBoxStyle.Critical)
        Return typList
      End If

      ' An empty dataset is not an error, so the caller simply gets an empty list.
      If typErrorType <> TrueFalseErrorType.False Then
        '** Nothing to do.
        Return typList
      End If

      '** Loop through each row of the dataset and put into a list.
      For Each row As DataRow In dtsDataset.Tables(0).Rows
        typSyncConfigProcess = New cls_SyncConfigProcess

        '** Pull out the fields from the DB into the program data structure.
        With typSyncConfigProcess
          ' CLng and CInt throw on DBNull. A null in ID, SyncConfigId, HostId, RunModeId or
          ' SequenceNo therefore jumps to the catch, and the list returned holds only the rows
          ' mapped before that point.
          .ID = CLng(row.Item("ID"))
          .SyncConfigId = CLng(row.Item("SyncConfigId"))
          .HostId = CLng(row.Item("HostId"))
          ' Host and RunMode come from LEFT JOINed Param rows. A missing row gives DBNull, which
          ' leaves the property at its default.
          If Not IsDBNull(row.Item("Host")) Then .Host = CType(CInt(row.Item("Host")), cls_SyncConfigProcess.SyncHost)
          ' A missing Param row for the host leaves the description as an empty string rather than
          ' DBNull.
          .HostDescription = If(row.Item("HostDescription") Is DBNull.Value, "", row.Item("HostDescription"))
          .RunModeId = CLng(row.Item("RunModeId"))
          If Not IsDBNull(row.Item("RunMode")) Then .RunMode = CType(CInt(row.Item("RunMode")), cls_SyncConfigProcess.SyncRunMode)
          .RunModeDescription = If(row.Item("RunModeDescription") Is DBNull.Value, "", row.Item("RunModeDescription"))
          .SequenceNo = CInt(row.Item("SequenceNo"))
          ' DBNull.ToString returns an empty string, so a null MethodName becomes "". The insert
          ' and update SQL builders refuse to produce a statement for that value.
          .FullMethodName = row.Item("MethodName").ToString()
          If Not IsDBNull(row.Item("LastUpdated")) Then .LastUpdated = row.Item("LastUpdated")
          ' Unlike LastUpdated, GUID is assigned without a DBNull check.
          .GUID = row.Item("GUID")
        End With

        Call typList.Add(typSyncConfigProcess)

        typSyncConfigProcess = Nothing
      Next row

    Catch ex As Exception
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                ex,
                                                MsgBoxStyle.Critical)
    End Try

    Return typList

  End Function
  ''' <summary>
  ''' Writes every editable column of one existing row, matched by ID. Returns True only when both
  ''' the statement and the commit succeed.
  ''' </summary>
  Public Shared Function UpdateSyncConfigProcess(typSyncConfigProcess As cls_SyncConfigProcess,
                                                 typConnection As clsConnectionVars) As Boolean

    Dim bReturn As Boolean = False
    Dim sSQL As String

    Try
      '** Begin transaction.
      Call typConnection.dbcConnector.BeginTransaction()

      '** Get the SQL to execute.
      sSQL = GetSQL_Update_SyncConfigProcess(typSyncConfigProcess, typConnection)
      bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
      ' The commit is attempted only after a successful execute. A failed commit also counts as
      ' failure and leads to the rollback below.
      If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()

      ' Any False result rolls back the open transaction and reports the connector's stored error,
      ' so no partial write is left pending.
      If Not bReturn Then
        Call typConnection.dbcConnector.RollbackTransaction()
        Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                  typConnection.dbcConnector.GetErrorException(),
                                                  MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      ' The rollback here also covers exceptions thrown after BeginTransaction, so the connector
      ' is not left with an open transaction.
      Call typConnection.dbcConnector.RollbackTransaction()
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                ex,
                                                MsgBoxStyle.Critical)
    End Try

    Return bReturn

  End Function
  ''' <summary>
  ''' Adds one row using the same transaction pattern as UpdateSyncConfigProcess. Returns True only
  ''' on a successful commit.
  ''' </summary>
  Public Shared Function InsertSyncConfigProcess(typSyncConfigProcess As cls_SyncConfigProcess,
                                                 typConnection As clsConnectionVars) As Boolean

    Dim bReturn As Boolean = False
    Dim sSQL As String

    Try
      '** Begin transaction.
      Call typConnection.dbcConnector.BeginTransaction()

      '** Get the SQL to execute.
      sSQL = GetSQL_Insert_SyncConfigProcess(typSyncConfigProcess, typConnection)
      bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
      If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()

      If Not bReturn Then
        Call typConnection.dbcConnector.RollbackTransaction()
        Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                  typConnection.dbcConnector.GetErrorException(),
                                                  MsgBoxStyle.Critical)
        ' After reporting, the connector's stored error is cleared, so a later failure check does
        ' not pick up this one. The update path does not do this.
        Call typConnection.dbcConnector.ClearErrorException()
      End If

    Catch ex As Exception
      Call typConnection.dbcConnector.RollbackTransaction()
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                ex,
                                                MsgBoxStyle.Critical)
    End Try

    Return bReturn

  End Function
  ''' <summary>
  ''' ID and GUID are not supplied, so the database sets them. LastUpdated comes from the server's
  ''' getdate(). For example, SyncConfigId 3, HostId 10, RunModeId 12 and SequenceNo 1 produce
  ''' VALUES ( 3, 10, 12, 1, followed by the Str2SQL form of the method name and getdate() ).
  ''' </summary>
  Public Shared Function GetSQL_Insert_SyncConfigProcess(typSyncConfigProcess As cls_SyncConfigProcess,
                                                         typConnection As clsConnectionVars) As String

    Dim sSQL As String = ""

    Try
      With typSyncConfigProcess

        ' An empty method name is reported, and an empty string is returned instead of an INSERT.
        If .FullMethodName = "" Then
          Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                    "[MethodName] cannot be empty.",
                                                    MsgBoxStyle.Critical)
          Return sSQL
        End If

        sSQL = " INSERT INTO [SyncConfigProcess] "
        sSQL &= " ( "
        sSQL &= "  [SyncConfigId] "
        sSQL &= ", [HostId] "
        sSQL &= ", [RunModeId] "
        sSQL &= ", [SequenceNo] "
        sSQL &= ", [MethodName] "
        sSQL &= ", [LastUpdated] "
        sSQL &= " ) "
        sSQL &= " VALUES "
        sSQL &= " ( "
        sSQL &= "  " & typSyncConfigProcess.SyncConfigId
        sSQL &= ", " & typSyncConfigProcess.HostId
        sSQL &= ", " & typSyncConfigProcess.RunModeId
        sSQL &= ", " & typSyncConfigProcess.SequenceNo
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSyncConfigProcess.FullMethodName)
        sSQL &= ", getdate() "
        sSQL &= " ) "

      End With

    Catch ex As Exception
      ' On an exception, the caller gets a call to the LogCriticalError procedure naming this
      ' method instead of the INSERT. A caller that executes the result runs that procedure.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                ex,
                                                MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function
  ''' <summary>
  ''' Overwrites all editable columns of the row whose ID matches. For example, ID 42 makes the
  ''' statement end in WHERE [ID] = 42, and LastUpdated is reset to the server time on every update.
  ''' </summary>
  Public Shared Function GetSQL_Update_SyncConfigProcess(typSyncConfigProcess As cls_SyncConfigProcess,
                                                         typConnection As clsConnectionVars) As String

    Dim sSQL As String = ""

    Try
      With typSyncConfigProcess

        If .FullMethodName = "" Then
          Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                    "[MethodName] cannot be empty.",
                                                    MsgBoxStyle.Critical)
          Return sSQL
        End If

        sSQL = " UPDATE [SyncConfigProcess] "
        sSQL &= " SET "
        sSQL &= "  [SyncConfigId] = " & typSyncConfigProcess.SyncConfigId
        sSQL &= ", [HostId] = " & typSyncConfigProcess.HostId
        sSQL &= ", [RunModeId] = " & typSyncConfigProcess.RunModeId
        sSQL &= ", [SequenceNo] = " & typSyncConfigProcess.SequenceNo
        sSQL &= ", [MethodName] = " & typConnection.dbcConnector.Str2SQL(typSyncConfigProcess.FullMethodName)
        sSQL &= ", [LastUpdated] = getdate() "
        sSQL &= " WHERE "
        sSQL &= " [ID] "
        sSQL &= " = "
        sSQL &= typSyncConfigProcess.ID

      End With

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                ex,
                                                MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function
  ''' <summary>
  ''' Only builds the DELETE text. No method here executes it or wraps it in a transaction.
  ''' </summary>
  Public Shared Function GetSQL_Delete_SyncConfigProcess(typSyncConfigProcess As cls_SyncConfigProcess,
                                                         typConnection As clsConnectionVars) As String

    Dim sSQL As String = ""

    Try
      sSQL = " DELETE [SyncConfigProcess] "
      sSQL &= " WHERE "
      sSQL &= " [ID] = " & typSyncConfigProcess.ID
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                ex,
                                                MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function
  ''' <summary>
  ''' Selects process rows with two LEFT JOINs to Param, one for the host and one for the run mode.
  ''' Each join supplies NumField1 as the enum value and Description as the text. A process whose
  ''' HostId or RunModeId has no Param row is still returned, with nulls in those columns.
  ''' </summary>
  Public Shared Function GetSQL_SyncConfigProcess(typConnection As clsConnectionVars,
                                                  Optional sCondition As String = "") As String

    Dim sSQL As String = ""

    Try
      sSQL = " SELECT "
      sSQL &= "  S.ID "
      sSQL &= ", S.SyncConfigId "
      sSQL &= ", S.HostId "
      sSQL &= ", H.NumField1 AS Host "
      sSQL &= ", H.Description AS HostDescription "
      sSQL &= ", S.RunModeId "
      sSQL &= ", R.NumField1 AS RunMode "
      sSQL &= ", R.Description AS RunModeDescription "
      sSQL &= ", S.SequenceNo "
      sSQL &= ", S.MethodName "
      sSQL &= ", S.LastUpdated "
      sSQL &= ", S.GUID "
      sSQL &= " FROM SyncConfigProcess AS S "
      sSQL &= " LEFT JOIN Param AS H "
      sSQL &= " ON S.HostId = H.ID "
      sSQL &= " LEFT JOIN Param AS R "
      sSQL &= " ON S.RunModeId = R.ID "
      ' The condition is appended verbatim after the final join, so it must be a complete clause,
      ' such as "WHERE SyncConfigId = 7". An empty condition returns every row.
      sSQL &= sCondition

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                ex,
                                                MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function
  ''' <summary>
  ''' Looks up a single row by primary key through the string overload. An unknown ID yields a new
  ''' cls_SyncConfigProcess with default values.
  ''' </summary>
  Public Shared Function GetSyncConfigProcess(lSyncConfigProcessID As Long,
                                              typConnection As clsConnectionVars) As cls_SyncConfigProcess

    Dim typSyncConfigProcess As New cls_SyncConfigProcess

    Try
      typSyncConfigProcess = GetSyncConfigProcess(" WHERE [ID] = " & lSyncConfigProcessID, typConnection)
    Catch ex As Exception
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                ex,
                                                MsgBoxStyle.Critical)
    End Try

    Return typSyncConfigProcess

  End Function
  ''' <summary>
  ''' Runs the search and keeps only the first matching row. An empty result gives a new default
  ''' object, so callers must check its fields to detect "not found".
  ''' </summary>
  Public Shared Function GetSyncConfigProcess(sSearchClause As String,
                                              typConnection As clsConnectionVars) As cls_SyncConfigProcess

    Dim sSQL As String
    Dim typList As New List(Of cls_SyncConfigProcess)

    Try
      '** Return an List from the database.
      '** It is up to the parent function to deal with a potentially multi-entry list.
      sSQL = GetSQL_SyncConfigProcess(typConnection, sSearchClause)
      typList = Populate_SyncConfigProcessList(typConnection.dbcConnector.GetDataSet(sSQL),
                                               typConnection)

      '** If we have anything then return the first entry only.
      If typList.Count > 0 Then Return typList(0)

      Return New cls_SyncConfigProcess

    Catch ex As Exception
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                ex,
                                                MsgBoxStyle.Critical)
    End Try

  End Function
  ''' <summary>
  ''' Returns every row matching the clause. A query error or an empty result both give an empty
  ''' list, with errors reported through the handler.
  ''' </summary>
  Public Shared Function GetSyncConfigProcessList(sSearchClause As String,
                                                  typConnection As clsConnectionVars) As List(Of cls_SyncConfigProcess)

    Dim sSQL As String
    Dim typList As New List(Of cls_SyncConfigProcess)

    Try
      '** Return List from the database.
      sSQL = GetSQL_SyncConfigProcess(typConnection, sSearchClause)
      typList = Populate_SyncConfigProcessList(typConnection.dbcConnector.GetDataSet(sSQL),
                                               typConnection)

    Catch ex As Exception
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                ex,
                                                MsgBoxStyle.Critical)
    End Try

    Return typList

  End Function

End Class
