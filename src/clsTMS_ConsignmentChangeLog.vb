' Maps rows of the TMS_ConsignmentChangeLog table to and from cls_TMS_ConsignmentChangeLog
' objects, and builds the SQL text for select, insert, update and delete. To read a record,
' GetTMS_ConsignmentChangeLog builds a joined SELECT with GetSQL_TMS_ConsignmentChangeLog and
' hands the dataset to Populate_TMS_ConsignmentChangeLog. When that join yields no reason code,
' Populate falls back to GetDebtorReasonCode, which runs a looser lookup. Insert and Update build
' their statement and then begin, execute and commit or roll back a transaction on the shared
' connector in typConnection. Failures are reported through typConnection.chlHandler.Err_Handler
' and never rethrown, so callers get a default object, False or an empty string instead.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsTMS_ConsignmentChangeLog


  ''' <summary>
  ''' Populates a TMS_ConsignmentChangeLog structure from the given dataset. 
  ''' </summary>
  ''' <param name="dtsDataset">The dataset</param>
  ''' <param name="iRow">Optional row number if several objects are in the set. Defaults to the first</param>
  Public Shared Function Populate_TMS_ConsignmentChangeLog(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TMS_ConsignmentChangeLog
    ' Created before the Try so that a usable object is returned even when the dataset is empty or
    ' reading a column throws; in that case the caller gets defaults or a partly filled object.
    Dim typTMS_ConsignmentChangeLog As New cls_TMS_ConsignmentChangeLog
    Try

      ' DatasetIsEmpty has three outcomes: False means there are rows to read, True means empty
      ' and leaves the object at its defaults, and Error is reported.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.False
          With dtsDataset.Tables(0).Rows(iRow)

            ' Non-date columns are cast without a DBNull check, so a null in any of them throws
            ' and is caught below, leaving the fields after it unset.
            typTMS_ConsignmentChangeLog.ID = CType(.Item("ID"), Long)

            typTMS_ConsignmentChangeLog.ConsignmentID = CType(.Item("ConsignmentID"), Long)

            ' A null date is skipped rather than cast, so DateUpdated keeps the Date default.
            If Not IsDBNull(.Item("DateUpdated")) Then typTMS_ConsignmentChangeLog.DateUpdated = CType(.Item("DateUpdated"), Date)

            typTMS_ConsignmentChangeLog.StatusID = CType(.Item("StatusID"), Long)

            typTMS_ConsignmentChangeLog.UserID = CType(.Item("UserID"), Long)

            typTMS_ConsignmentChangeLog.ReasonID = CType(.Item("ReasonID"), Long)

            If Not IsDBNull(.Item("DateSent")) Then typTMS_ConsignmentChangeLog.DateSent = CType(.Item("DateSent"), Date)

            typTMS_ConsignmentChangeLog.NotSent = CType(.Item("NotSent"), Long)

            typTMS_ConsignmentChangeLog.ManifestID = CType(.Item("ManifestID"), Long)

            typTMS_ConsignmentChangeLog.ConsignmentStatusID = CType(.Item("ConsignmentStatusID"), Long)

            ' The underscore columns exist only as aliases in GetSQL_TMS_ConsignmentChangeLog, so
            ' the dataset must come from that query or Item throws here.
            typTMS_ConsignmentChangeLog._ChangedFieldID = CType(.Item("_ChangedFieldID"), Long)

            typTMS_ConsignmentChangeLog._ChangedFieldName = CType(.Item("_ChangedFieldName"), String)

            typTMS_ConsignmentChangeLog._ChangedFieldValue = CType(.Item("_ChangedFieldValue"), String)

            typTMS_ConsignmentChangeLog._PDAReasonCode = CType(.Item("_PDAReasonCode"), String)

            typTMS_ConsignmentChangeLog._DebtorID = CType(.Item("_DebtorID"), Long)

            typTMS_ConsignmentChangeLog._ReasonCode = CType(.Item("_ReasonCode"), String)
            typTMS_ConsignmentChangeLog._EventCode = CType(.Item("_EventCode"), String)

            ' The joined query returns '' when no Param row matches the exact change field, status
            ' code, PDA reason code and debtor together. The second lookup then also accepts
            ' generic rows and overwrites _ReasonCode and _EventCode if one is found.
            If typTMS_ConsignmentChangeLog._ReasonCode = "" Then
              clsTMS_ConsignmentChangeLog.GetDebtorReasonCode(typTMS_ConsignmentChangeLog, typConnection)
            End If

          End With

        ' Empty result: nothing to read, the default object is returned unchanged.
        Case TrueFalseErrorType.True
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
    End Try
    Populate_TMS_ConsignmentChangeLog = typTMS_ConsignmentChangeLog
  End Function

  ''' <summary>
  ''' Updates a record. 
  ''' </summary>
  ''' <param name="typTMS_ConsignmentChangeLog">The sender type object structure</param>
  ''' <returns>True or false depending on success</returns>
  Public Shared Function UpdateTMS_ConsignmentChangeLog(ByVal typTMS_ConsignmentChangeLog As cls_TMS_ConsignmentChangeLog, ByVal typConnection As clsConnectionVars) As Boolean
    ' Stays False unless both the execute and the commit succeed.
    UpdateTMS_ConsignmentChangeLog = False
    Try
      Dim strSQL As String = ""

      ' The transaction is opened before the SQL is built, so every exit path below must end it
      ' with a commit or a rollback.
      typConnection.dbcConnector.BeginTransaction()

      strSQL = clsTMS_ConsignmentChangeLog.GetSQL_Update_TMS_ConsignmentChangeLog(typTMS_ConsignmentChangeLog, typConnection)
      UpdateTMS_ConsignmentChangeLog = typConnection.dbcConnector.ExecTransaction(strSQL)     'Now Update

      ' The commit runs only after a successful execute, and its own result becomes the return
      ' value, so a failed commit also leads to the rollback below.
      If UpdateTMS_ConsignmentChangeLog Then UpdateTMS_ConsignmentChangeLog = typConnection.dbcConnector.CommitTransaction()

      ' Covers both a failed execute and a failed commit; the connector's stored exception is what
      ' gets reported.
      If UpdateTMS_ConsignmentChangeLog = False Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
      End If

    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
    End Try

  End Function

  ''' <summary>
  ''' Inserts a TMS_ConsignmentChangeLog record. 
  ''' </summary>
  ''' <param name="typTMS_ConsignmentChangeLog">The sender type object structure</param>
  ''' <returns>True or false depending on success</returns>
  Public Shared Function InsertTMS_ConsignmentChangeLog(ByVal typTMS_ConsignmentChangeLog As cls_TMS_ConsignmentChangeLog, ByVal typConnection As clsConnectionVars) As Boolean
    InsertTMS_ConsignmentChangeLog = False
    Try
      Dim strSQL As String = ""

      typConnection.dbcConnector.BeginTransaction()

      ' Same begin, execute, commit or rollback sequence as UpdateTMS_ConsignmentChangeLog.
      strSQL = clsTMS_ConsignmentChangeLog.GetSQL_Insert_TMS_ConsignmentChangeLog(typTMS_ConsignmentChangeLog, typConnection)
      InsertTMS_ConsignmentChangeLog = typConnection.dbcConnector.ExecTransaction(strSQL)

      If InsertTMS_ConsignmentChangeLog Then InsertTMS_ConsignmentChangeLog = typConnection.dbcConnector.CommitTransaction()  'Now started insert to commit.

      If InsertTMS_ConsignmentChangeLog = False Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        ' Unlike the update path, the connector's stored error is cleared after reporting, so a
        ' later check does not see this failure again.
        typConnection.dbcConnector.ClearErrorException()
      End If

    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
    End Try

  End Function


  ''' <summary>
  ''' Gets the fields required for the insert 
  ''' </summary>
  ''' <param name="typTMS_ConsignmentChangeLog">The sender type object structure</param>
  ''' <returns>Sql statement</returns>
  Public Shared Function GetSQL_Insert_TMS_ConsignmentChangeLog(ByVal typTMS_ConsignmentChangeLog As cls_TMS_ConsignmentChangeLog, ByVal typConnection As clsConnectionVars) As String
    GetSQL_Insert_TMS_ConsignmentChangeLog = ""
    Try
      With typTMS_ConsignmentChangeLog

        ' ID is not in the column list, and none of the underscore fields are written; they are
        ' values derived on read.
        GetSQL_Insert_TMS_ConsignmentChangeLog = " INSERT INTO [TMS_ConsignmentChangeLog] "
        GetSQL_Insert_TMS_ConsignmentChangeLog &= " ( "
        GetSQL_Insert_TMS_ConsignmentChangeLog &= "  [ConsignmentID] "
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", [DateUpdated] "
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", [StatusID] "
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", [UserID] "
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", [ReasonID] "
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", [DateSent] "
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", [NotSent] "
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", [ManifestID] "
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", [ConsignmentStatusID] "
        GetSQL_Insert_TMS_ConsignmentChangeLog &= " ) "
        GetSQL_Insert_TMS_ConsignmentChangeLog &= " VALUES "
        GetSQL_Insert_TMS_ConsignmentChangeLog &= " ( "
        ' Numeric fields are concatenated as plain numbers, while dates go through Date2SQL for
        ' formatting.
        GetSQL_Insert_TMS_ConsignmentChangeLog &= "  " & .ConsignmentID
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", " & .StatusID
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", " & .UserID
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", " & .ReasonID
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", " & typConnection.dbcConnector.Date2SQL(.DateSent)
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", " & .NotSent
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", " & .ManifestID
        GetSQL_Insert_TMS_ConsignmentChangeLog &= ", " & .ConsignmentStatusID
        GetSQL_Insert_TMS_ConsignmentChangeLog &= " ) "

      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
      GetSQL_Insert_TMS_ConsignmentChangeLog = ""
    End Try

  End Function

  ''' <summary>
  ''' Gets the fields required for the Update 
  ''' </summary>
  ''' <param name="typTMS_ConsignmentChangeLog">The sender type object structure</param>
  ''' <returns>Sql statement</returns>
  Public Shared Function GetSQL_Update_TMS_ConsignmentChangeLog(ByVal typTMS_ConsignmentChangeLog As cls_TMS_ConsignmentChangeLog, ByVal typConnection As clsConnectionVars) As String
    GetSQL_Update_TMS_ConsignmentChangeLog = ""
    Try
      With typTMS_ConsignmentChangeLog

        ' Every data column is overwritten from the object, so load the record first when changing
        ' only some fields. For example, ID 42 ends the statement with " WHERE  [ID]  = 42".
        GetSQL_Update_TMS_ConsignmentChangeLog = " UPDATE [TMS_ConsignmentChangeLog] "
        GetSQL_Update_TMS_ConsignmentChangeLog &= " SET "
        GetSQL_Update_TMS_ConsignmentChangeLog &= "  [ConsignmentID] = " & .ConsignmentID
        GetSQL_Update_TMS_ConsignmentChangeLog &= ", [DateUpdated] = " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
        GetSQL_Update_TMS_ConsignmentChangeLog &= ", [StatusID] = " & .StatusID
        GetSQL_Update_TMS_ConsignmentChangeLog &= ", [UserID] = " & .UserID
        GetSQL_Update_TMS_ConsignmentChangeLog &= ", [ReasonID]  = " & .ReasonID
        GetSQL_Update_TMS_ConsignmentChangeLog &= ", [DateSent] = " & typConnection.dbcConnector.Date2SQL(.DateSent)
        GetSQL_Update_TMS_ConsignmentChangeLog &= ", [NotSent] = " & .NotSent
        GetSQL_Update_TMS_ConsignmentChangeLog &= ", [ManifestID] = " & .ManifestID
        GetSQL_Update_TMS_ConsignmentChangeLog &= ", [ConsignmentStatusID] = " & .ConsignmentStatusID

        GetSQL_Update_TMS_ConsignmentChangeLog &= " WHERE "
        GetSQL_Update_TMS_ConsignmentChangeLog &= " [ID] "
        GetSQL_Update_TMS_ConsignmentChangeLog &= " = "
        ' A record whose ID was never set keeps the default 0, and the WHERE clause then targets
        ' ID 0.
        GetSQL_Update_TMS_ConsignmentChangeLog &= .ID
      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
      GetSQL_Update_TMS_ConsignmentChangeLog = ""
    End Try

  End Function

  ''' <summary>
  ''' Get the delete sql
  ''' </summary>
  ''' <returns>Sql statement</returns>
  Public Shared Function GetSQL_Delete_TMS_ConsignmentChangeLog(ByVal typTMS_ConsignmentChangeLog As cls_TMS_ConsignmentChangeLog, ByVal typConnection As clsConnectionVars) As String
    GetSQL_Delete_TMS_ConsignmentChangeLog = ""
    Try
      ' Only builds the text and does not execute it. An object with ID 7 gives " DELETE
      ' [TMS_ConsignmentChangeLog]  WHERE  [ID] = 7".
      GetSQL_Delete_TMS_ConsignmentChangeLog = " DELETE [TMS_ConsignmentChangeLog] "
      GetSQL_Delete_TMS_ConsignmentChangeLog &= " WHERE "
      GetSQL_Delete_TMS_ConsignmentChangeLog &= " [ID] = " & typTMS_ConsignmentChangeLog.ID
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
      GetSQL_Delete_TMS_ConsignmentChangeLog = ""
    End Try
  End Function

  ''' <summary>
  ''' sCondition is appended verbatim after the joins, so it must supply its own leading keyword,
  ''' for example " WHERE CLG.ID = 5" as GetTMS_ConsignmentChangeLog passes.
  ''' </summary>
  Public Shared Function GetSQL_TMS_ConsignmentChangeLog(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
    GetSQL_TMS_ConsignmentChangeLog = ""
    Try
      GetSQL_TMS_ConsignmentChangeLog = " SELECT "
      GetSQL_TMS_ConsignmentChangeLog &= "  CLG.[ID] "
      GetSQL_TMS_ConsignmentChangeLog &= ", CLG.[ConsignmentID] "
      GetSQL_TMS_ConsignmentChangeLog &= ", CLG.[DateUpdated] "
      GetSQL_TMS_ConsignmentChangeLog &= ", CLG.[StatusID] "
      GetSQL_TMS_ConsignmentChangeLog &= ", CLG.[UserID] "
      GetSQL_TMS_ConsignmentChangeLog &= ", CLG.[ReasonID]  "
      GetSQL_TMS_ConsignmentChangeLog &= ", CLG.[DateSent] "
      GetSQL_TMS_ConsignmentChangeLog &= ", CLG.[NotSent] "
      GetSQL_TMS_ConsignmentChangeLog &= ", CLG.[ManifestID] "
      GetSQL_TMS_ConsignmentChangeLog &= ", CLG.[ConsignmentStatusID] "
      ' IsNull turns unmatched left joins into 0 or '', so Populate can cast these columns without
      ' DBNull checks.
      GetSQL_TMS_ConsignmentChangeLog &= ", ISNull(PFN.ID, 0) as _ChangedFieldID "
      GetSQL_TMS_ConsignmentChangeLog &= ", ISNull(PFN.Code, '') as _ChangedFieldName "
      GetSQL_TMS_ConsignmentChangeLog &= ", isNull(TRKSTS.Code, '') as _ChangedFieldValue "
      GetSQL_TMS_ConsignmentChangeLog &= ", isnull(PRSN.Code, '') as _PDAReasonCode "
      GetSQL_TMS_ConsignmentChangeLog &= ", isnull(CNS.DebtorID, 0) as _DebtorID "
      GetSQL_TMS_ConsignmentChangeLog &= ", IsNull(PRSF.TextField3,'') as _ReasonCode "
      GetSQL_TMS_ConsignmentChangeLog &= ", IsNull(PRSF.TextField4,'') as _EventCode "
      GetSQL_TMS_ConsignmentChangeLog &= " FROM [TMS_ConsignmentChangeLog] as CLG "
      GetSQL_TMS_ConsignmentChangeLog &= " LEFT JOIN TMS_Consignment as CNS On CNS.ID = CLG.ConsignmentID "
      ' This join has no condition on CLG, so every log row joins the same Param row that defines
      ' the 'Status' change field. If several such rows exist, each log row is repeated once for
      ' each.
      GetSQL_TMS_ConsignmentChangeLog &= " LEFT JOIN Param as PFN On PFN.Code = 'Status' AND PFN.PARAM = 'CONSIGNMENT_CHANGE_LOG_FIELD' "
      GetSQL_TMS_ConsignmentChangeLog &= " LEFT JOIN Param as TRKSTS On TRKSTS.ID = CLG.StatusID "
      GetSQL_TMS_ConsignmentChangeLog &= " LEFT JOIN Param as PRSN On PRSN.ID = CLG.ReasonID "
      ' The reason row must match all four keys exactly, and a missing debtor is compared as 0. A
      ' row whose TextField2 is '' therefore never matches a change that has a PDA reason code;
      ' that case is left to GetDebtorReasonCode.
      GetSQL_TMS_ConsignmentChangeLog &= " LEFT JOIN Param as PRSF On PRSF.Numfield1 = PFN.ID "
      GetSQL_TMS_ConsignmentChangeLog &= " AND PRSF.TextField1 = TRKSTS.Code    "
      GetSQL_TMS_ConsignmentChangeLog &= " AND PRSF.TextField2 = PRSN.Code    "
      GetSQL_TMS_ConsignmentChangeLog &= " AND PRSF.Numfield3 = isnull(CNS.DebtorID,0) "
      GetSQL_TMS_ConsignmentChangeLog &= " AND PRSF.Param = 'CONSIGNMENT_CHANGE_LOG_REASON_FIELD' AND PRSF.Active = 1 "
      GetSQL_TMS_ConsignmentChangeLog &= sCondition
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
      GetSQL_TMS_ConsignmentChangeLog = ""
    End Try
  End Function

  ''' <summary>
  ''' The object is updated in place and only on a match. True means a row was found, and False
  ''' means none was found or an error occurred, with the fields left as they were.
  ''' </summary>
  Public Shared Function GetDebtorReasonCode(ByRef typConsignmentChangeLog As cls_TMS_ConsignmentChangeLog, ByVal typConnection As clsConnectionVars) As Boolean
    Try

      Dim sSQL As String = ""
      sSQL = "SELECT IsNull(PRSF.TextField3,'') as ReasonCode, IsNull(PRSF.TextField4,'') as EventCode " & vbCrLf
      sSQL &= " FROM Param as PRSF WHERE PRSF.Numfield1 = " & typConsignmentChangeLog._ChangedFieldID & vbCrLf
      ' Str2SQL prepares the status code as an SQL string literal; the numeric keys are
      ' concatenated directly.
      sSQL &= " AND PRSF.TextField1 = " & typConnection.dbcConnector.Str2SQL(typConsignmentChangeLog._ChangedFieldValue) & vbCrLf
      sSQL &= " AND (PRSF.TextField2 =  '' "
      ' When the PDA reason code is blank, only generic rows with an empty TextField2 can match.
      If typConsignmentChangeLog._PDAReasonCode.Trim <> "" Then
        sSQL &= " OR TextField2 = " & typConnection.dbcConnector.Str2SQL(typConsignmentChangeLog._PDAReasonCode)
      End If
      sSQL &= ")" & vbCrLf
      sSQL &= " AND (PRSF.Numfield3 = 0 "
      ' A debtor of 0 or less restricts the search to rows with Numfield3 = 0, which apply to all
      ' debtors.
      If typConsignmentChangeLog._DebtorID > 0 Then
        sSQL &= " OR Numfield3 = " & typConsignmentChangeLog._DebtorID
      End If
      sSQL &= ")" & vbCrLf
      sSQL &= " AND PRSF.Param = 'CONSIGNMENT_CHANGE_LOG_REASON_FIELD' AND PRSF.Active = 1 " & vbCrLf
      ' Descending order puts the most specific row first. With reason 'X' and debtor 15,
      ' candidates come back as ('X',15), ('X',0), ('',15), ('',0), so a reason-code match
      ' outranks a debtor match.
      sSQL &= " ORDER BY TextField2 DESC, NumField3 DESC" & vbCrLf
      Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
      ' DatasetIsEmpty is called twice; the first call catches only the error state.
      If typConnection.dbcConnector.DatasetIsEmpty(dst) = TrueFalseErrorType.Error Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        Return False
      End If
      ' Empty result: not an error, just no rule configured, so False is returned without
      ' reporting.
      If typConnection.dbcConnector.DatasetIsEmpty(dst) <> TrueFalseErrorType.False Then
        Return False
      End If
      If dst.Tables(0).Rows.Count >= 1 Then
        ' Only row 0, the most specific match according to the ORDER BY, is used.
        typConsignmentChangeLog._ReasonCode = CStr(dst.Tables(0).Rows(0).Item("ReasonCode"))
        typConsignmentChangeLog._EventCode = CStr(dst.Tables(0).Rows(0).Item("EventCode"))
        Return True
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
    End Try
    Return False
  End Function

  Public Shared Function GetTMS_ConsignmentChangeLog(ByVal lTMS_ConsignmentChangeLogID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_ConsignmentChangeLog
    GetTMS_ConsignmentChangeLog = New cls_TMS_ConsignmentChangeLog
    Try
      ' Passing a String picks the overload below, which appends this text as the WHERE clause of
      ' the joined SELECT.
      GetTMS_ConsignmentChangeLog = GetTMS_ConsignmentChangeLog(" WHERE CLG.ID = " & lTMS_ConsignmentChangeLogID, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
    End Try
  End Function

  ''' <summary>
  ''' Get TMS_ConsignmentChangeLog
  ''' </summary>
  ''' <param name="sSearchClause">Condition</param>
  ''' <returns>The record</returns>
  Public Shared Function GetTMS_ConsignmentChangeLog(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_ConsignmentChangeLog
    GetTMS_ConsignmentChangeLog = New cls_TMS_ConsignmentChangeLog
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_TMS_ConsignmentChangeLog(typConnection, sSearchClause)
      ' Only the first row is read. If the query returns none, the object arrives with its
      ' constructor defaults and ID 0.
      GetTMS_ConsignmentChangeLog = Populate_TMS_ConsignmentChangeLog(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
    End Try
  End Function

End Class


''' <summary>
''' Plain data holder. The fields without an underscore mirror the table's columns and are the ones
''' Insert and Update write. The underscore fields are filled only on read, from the joins and the
''' reason lookup.
''' </summary>
Public Class cls_TMS_ConsignmentChangeLog

  Public ID As Long
  Public ConsignmentID As Long
  Public DateUpdated As Date
  Public StatusID As Long
  Public UserID As Long
  Public ReasonID As Long
  Public DateSent As Date
  Public NotSent As Long
  Public ManifestID As Long
  Public ConsignmentStatusID As Long
  Public _ChangedFieldName As String
  Public _ChangedFieldID As Long
  Public _ChangedFieldValue As String
  Public _PDAReasonCode As String
  Public _DebtorID As Long
  Public _ReasonCode As String
  Public _EventCode As String
  ''' <summary>
  ''' Only _ChangedFieldID and _ReasonCode get explicit values; the other String fields stay Nothing
  ''' until Populate sets them.
  ''' </summary>
  Public Sub New()
    _ChangedFieldID = 0
    _ReasonCode = ""
  End Sub
End Class
