' Maps rows of the [SYN_JobLog] table to cls_SYN_JobLog objects and back by building SQL text for
' the connector carried in a clsConnectionVars. A fetch builds a SELECT with GetSQL_SYN_JobLog,
' runs it with GetDataSet and copies the first row into an object with Populate_SYN_JobLog.
' Inserts and updates pass the object to a GetSQL_ builder and run the text with ExecSQL.
' Exceptions are reported through the handler rather than thrown, and each result falls back to a
' default object, False or an empty string.
Imports CentralHandlerLibrary
Imports DBConnector


Public Class clsSYN_JobLog

#Region "Populate"

  ''' <summary>
  ''' Fills a new object from the row at lRow (default 0) when DatasetIsEmpty gives 0, reports the
  ''' connector's error on -1, and always returns the object.
  ''' </summary>
  Public Shared Function Populate_SYN_JobLog(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SYN_JobLog
    Dim typSYN_JobLog As New cls_SYN_JobLog
    Try

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case 0
          ' CInt requires lRow to fit an Integer and index an existing row; a bad index is
          ' reported by the Catch.
          With dtsDataset.Tables(0).Rows(CInt(lRow))
            typSYN_JobLog.ID = CType(.Item("ID"), Long)
            typSYN_JobLog.JobID = CType(.Item("JobID"), Long)
            typSYN_JobLog.ScheduleID = CType(.Item("ScheduleID"), Long)
            typSYN_JobLog.DatabaseID = CType(.Item("DatabaseID"), Long)
            ' Only the two dates are null-checked; a null leaves the field at the default
            ' DateTime, and writing the object back later passes that value to Date2SQL.
            If Not IsDBNull(.Item("StartDateTime")) Then typSYN_JobLog.StartDateTime = CType(.Item("StartDateTime"), Date)
            If Not IsDBNull(.Item("EndDateTime")) Then typSYN_JobLog.EndDateTime = CType(.Item("EndDateTime"), Date)
            ' RecordCount and the ID casts throw on DBNull, leaving a partly filled object after
            ' the Catch reports it.
            typSYN_JobLog.RecordCount = CType(.Item("RecordCount"), Integer)
            typSYN_JobLog.Successful = CType(.Item("Successful"), YesNoType)
          End With
        Case -1
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End Select
    Catch Exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return typSYN_JobLog
  End Function

  ''' <summary>
  ''' Returns ExecSQL's result for the UPDATE text and reports the connector's error when it is
  ''' False.
  ''' </summary>
  Public Shared Function UpdateSYN_JobLog(ByVal typSYN_JobLog As cls_SYN_JobLog, ByVal typConnection As clsConnectionVars) As Boolean
    Dim blnUpdateSYN_JobLog As Boolean = False
    Try
      Dim strSQL As String = ""

      strSQL = GetSQL_Update_SYN_JobLog(typSYN_JobLog, typConnection)
      blnUpdateSYN_JobLog = typConnection.dbcConnector.ExecSQL(strSQL)
      If blnUpdateSYN_JobLog = False Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
      End If
    Catch Exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return blnUpdateSYN_JobLog
  End Function

  ''' <summary>
  ''' Same steps as the update, using the INSERT text.
  ''' </summary>
  Public Shared Function InsertSYN_JobLog(ByVal typSYN_JobLog As cls_SYN_JobLog, ByVal typConnection As clsConnectionVars) As Boolean
    Dim blnUpdateSYN_JobLog As Boolean = False
    Try
      Dim strSQL As String = ""

      strSQL = GetSQL_Insert_SYN_JobLog(typSYN_JobLog, typConnection)
      blnUpdateSYN_JobLog = typConnection.dbcConnector.ExecSQL(strSQL)
      If blnUpdateSYN_JobLog = False Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
      End If
    Catch Exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return blnUpdateSYN_JobLog
  End Function

  ''' <summary>
  ''' Unlike the job builders, no field is validated, so any object yields an INSERT. An exception
  ''' makes it return a LogCriticalError call naming this method.
  ''' </summary>
  Public Shared Function GetSQL_Insert_SYN_JobLog(ByVal typSYN_JobLog As cls_SYN_JobLog, _
                                            ByVal typConnection As clsConnectionVars) As String
    GetSQL_Insert_SYN_JobLog = ""
    Try
      Dim SQL As String = ""
      With typSYN_JobLog

        SQL = " INSERT INTO [SYN_JobLog] "
        SQL &= " ( "

        SQL &= "  [JobID] "
        SQL &= ", [ScheduleID] "
        SQL &= ", [DatabaseID] "
        SQL &= ", [StartDateTime] "
        SQL &= ", [EndDateTime] "
        SQL &= ", [RecordCount] "
        SQL &= ", [Successful] "
        SQL &= " ) "
        SQL &= " VALUES "
        SQL &= " ( "

        SQL &= "  " & .JobID
        SQL &= ", " & .ScheduleID
        SQL &= ", " & .DatabaseID
        ' Dates go through Date2SQL, while the IDs, RecordCount and Successful are joined in
        ' unquoted.
        SQL &= ", " & typConnection.dbcConnector.Date2SQL(.StartDateTime)
        SQL &= ", " & typConnection.dbcConnector.Date2SQL(.EndDateTime)
        SQL &= ", " & .RecordCount
        SQL &= ", " & .Successful
        SQL &= " ) "
      End With

      GetSQL_Insert_SYN_JobLog = SQL
    Catch Exc As Exception
      GetSQL_Insert_SYN_JobLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
  End Function
  ''' <summary>
  ''' Rewrites every column except ID for the row whose [ID] equals the object's ID; an ID with no
  ''' row changes nothing.
  ''' </summary>
  Public Shared Function GetSQL_Update_SYN_JobLog(ByVal typSYN_JobLog As cls_SYN_JobLog, _
                                            ByVal typConnection As clsConnectionVars) As String
    GetSQL_Update_SYN_JobLog = ""
    Try
      Dim SQL As String = ""
      With typSYN_JobLog

        SQL = " UPDATE [SYN_JobLog] "
        SQL &= " SET "

        SQL &= "  [JobID] = " & .JobID
        SQL &= ", [ScheduleID] = " & .ScheduleID
        SQL &= ", [DatabaseID] = " & .DatabaseID
        SQL &= ", [StartDateTime] = " & typConnection.dbcConnector.Date2SQL(.StartDateTime)
        SQL &= ", [EndDateTime] = " & typConnection.dbcConnector.Date2SQL(.EndDateTime)
        SQL &= ", [RecordCount] = " & .RecordCount
        SQL &= ", [Successful] = " & .Successful
        SQL &= " WHERE "

        SQL &= " [ID] "
        SQL &= " = "
        SQL &= .ID
      End With

      GetSQL_Update_SYN_JobLog = SQL
    Catch Exc As Exception
      GetSQL_Update_SYN_JobLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Keys the DELETE on ID only and returns the text without running it.
  ''' </summary>
  Public Shared Function GetSQL_Delete_SYN_JobLog(ByVal typSYN_JobLog As cls_SYN_JobLog, _
                                           ByVal typConnection As clsConnectionVars) As String
    GetSQL_Delete_SYN_JobLog = ""
    Try
      Dim SQL As String = ""
      SQL = " DELETE [SYN_JobLog] "
      SQL &= " WHERE "
      SQL &= " [ID] = " & typSYN_JobLog.ID

      GetSQL_Delete_SYN_JobLog = SQL
    Catch Exc As Exception
      GetSQL_Delete_SYN_JobLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
  End Function

#End Region

  ''' <summary>
  ''' The condition is appended verbatim and needs its own leading space and keyword, such as "
  ''' WHERE [JobID] = 3".
  ''' </summary>
  Public Shared Function GetSQL_SYN_JobLog(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
    GetSQL_SYN_JobLog = ""
    Try
      Dim SQL As String = ""

      SQL = " SELECT "
      SQL &= "  [ID] "
      SQL &= ", [JobID] "
      SQL &= ", [ScheduleID] "
      SQL &= ", [DatabaseID] "
      SQL &= ", [StartDateTime] "
      SQL &= ", [EndDateTime] "
      SQL &= ", [RecordCount] "
      SQL &= ", [Successful] "
      SQL &= " FROM [SYN_JobLog] "
      SQL &= sCondition

      GetSQL_SYN_JobLog = SQL
    Catch Exc As Exception
      GetSQL_SYN_JobLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Wraps the ID as " WHERE [ID] = n" for the string overload; an unmatched ID yields a default
  ''' object.
  ''' </summary>
  Public Shared Function GetSYN_JobLog(ByVal lSYN_JobLogID As Long, typConnection As clsConnectionVars) As cls_SYN_JobLog
    GetSYN_JobLog = New cls_SYN_JobLog
    Try
      GetSYN_JobLog = GetSYN_JobLog(" WHERE [ID] = " & lSYN_JobLogID, typConnection)
    Catch Exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Reads row 0 only, so a clause matching several log rows returns the first the server lists.
  ''' </summary>
  Public Shared Function GetSYN_JobLog(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SYN_JobLog
    GetSYN_JobLog = New cls_SYN_JobLog
    Try
      Dim strSQL As String = ""

      strSQL = GetSQL_SYN_JobLog(typConnection, sSearchClause)
      GetSYN_JobLog = Populate_SYN_JobLog(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
    Catch Exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
  End Function

End Class
