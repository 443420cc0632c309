' Records and reads user-update audit rows in the UserUpdateLog table for one reference type,
' which is fixed when the object is built. The constructor resolves the enum to a Param ID through
' USER_UPDATE_LOG_REF_TYPE and stores it in the shared _typUserUpdateLog record. Every later query
' filters on that ID, and every later stamp writes it. Reads wrap a joined SELECT from
' GetSQL_UserUpdateLog so callers can append their own WHERE and ORDER BY text, and single rows
' are mapped by Populate_UserUpdateLog. Writes build literal SQL and run it through dbcConnector,
' and caught errors go to chlHandler.Err_Handler while the method returns its default value.
Imports CentralHandlerLibrary
Imports ManageParameters

Public Class clsUserUpdateLog

	Implements IDisposable

	''' <summary>
	''' Holds the enum passed to the constructor; LoadUpdateLogDataview switches on it to decide
	''' whether line entries join the header's entries.
	''' </summary>
	Private _eRefType As eUserUpdateReferenceType
	''' <summary>
	''' A single record reused by every StampUserUpdate call. Its ReferenceTypeID is set once in the
	''' constructor, and the other written fields are overwritten on each stamp.
	''' </summary>
	Private _typUserUpdateLog As New cls_UserUpdateLog
	''' <summary>
	''' Supplies the parameter lookups, the database connector and the error handler. It is also
	''' used inside every Catch block, so it must be set.
	''' </summary>
	Private _typConnection As clsConnectionVars

	Public ReadOnly Property ReferenceType() As eUserUpdateReferenceType
		Get
			Return _eRefType
		End Get
	End Property

	Public Sub New(RefType As eUserUpdateReferenceType, typConnection As clsConnectionVars)

		Try
			'cache variables
			_typConnection = typConnection

			' Looks up the Param row whose NumField1 equals the enum value. A result of 0 makes
			' StampUserUpdate and ReplaceIDValues exit without writing.
			Dim lRefType As Long = _typConnection.prmParameters.GetParamID("USER_UPDATE_LOG_REF_TYPE", SearchParam_Types.NumField1, RefType, SearchParam_SortByTypes.ID)

			' These assignments come after the lookup, so if the lookup throws, ReferenceTypeID
			' stays 0 and the object cannot stamp.
			_eRefType = RefType
			_typUserUpdateLog.ReferenceTypeID = lRefType

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Returns log rows for ReferenceID, newest first. For header types that have lines, it also
	''' returns rows for the given line IDs. On error it returns an empty DataView.
	''' </summary>
	Public Function LoadUpdateLogDataview(ReferenceID As Long, glLineIDs As List(Of Long), SubRefID As Long) As DataView

		Dim Result As New DataView
		Try
			Dim sSQL As String = ""
			Dim sSearch As String = ""

			Dim dtsUserLog As DataSet
			Dim sMostRecentUpdatedLines As String = String.Empty
			Dim lLineLogRefTypeID As Long
			Dim bReloadMostRecent As Boolean = False

			' Each of the three header types is paired with the line reference type whose entries
			' are listed together with it. Any other type queries only its own rows.
			Select Case _eRefType
				Case eUserUpdateReferenceType.FML_QA_AnswersHeader
					' GetParamID's result is turned into text and parsed back with VAL to fill the
					' Long.
					lLineLogRefTypeID = VAL(_typConnection.prmParameters.GetParamID("USER_UPDATE_LOG_REF_TYPE", SearchParam_Types.NumField1, eUserUpdateReferenceType.FML_QA_AnswersLine, SearchParam_SortByTypes.ID).ToString)
					bReloadMostRecent = True
				Case eUserUpdateReferenceType.FML_QC_IntervalHeader
					lLineLogRefTypeID = VAL(_typConnection.prmParameters.GetParamID("USER_UPDATE_LOG_REF_TYPE", SearchParam_Types.NumField1, eUserUpdateReferenceType.FML_QC_IntervalLine, SearchParam_SortByTypes.ID).ToString)
					bReloadMostRecent = True
				Case eUserUpdateReferenceType.TMS_QA_AnswersHeader
					lLineLogRefTypeID = VAL(_typConnection.prmParameters.GetParamID("USER_UPDATE_LOG_REF_TYPE", SearchParam_Types.NumField1, eUserUpdateReferenceType.ADT_QA_AnswersLine, SearchParam_SortByTypes.ID).ToString)
					bReloadMostRecent = True
				Case Else
					' all other types will have no lines.
					bReloadMostRecent = False
			End Select

			If bReloadMostRecent Then
				' A Nothing or empty list leaves sMostRecentUpdatedLines empty, so only the header
				' condition is built.
				If Not glLineIDs Is Nothing AndAlso glLineIDs.Count > 0 Then
					' For example, line IDs {12, 15} become "12,15" for the IN list.
					sMostRecentUpdatedLines = String.Join(",", glLineIDs.Select(Function(x) x.ToString).ToArray())
				End If

				sSearch = " WHERE "
				sSearch &= " (ReferenceTypeID = " & _typUserUpdateLog.ReferenceTypeID
				sSearch &= " AND ReferenceID = " & ReferenceID & ")"
				If sMostRecentUpdatedLines <> "" Then
					sSearch &= " OR "
					sSearch &= " (ReferenceTypeID = " & lLineLogRefTypeID
					sSearch &= " AND ReferenceID IN (" & sMostRecentUpdatedLines & "))"
				End If
			Else
				sSearch = " WHERE "
				sSearch &= " ReferenceTypeID = " & _typUserUpdateLog.ReferenceTypeID
				sSearch &= " AND ReferenceID = " & ReferenceID
			End If
			' The outer query can sort on UserUpdateTypeEnum because GetSQL_UserUpdateLog exposes
			' it as a column of the derived table. It breaks ties between entries with the same
			' UpdateDate.
			sSearch &= " ORDER BY UpdateDate DESC, UserUpdateTypeEnum DESC "

			sSQL = GetSQL_UserUpdateLog(sSearch)

			dtsUserLog = _typConnection.dbcConnector.GetDataSet(sSQL)

			' Only the Error outcome stops here. An empty result falls through and is read from
			' Tables(0).
			Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsUserLog)
				Case DBConnector.TrueFalseErrorType.Error
					_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					' Leaving the Try returns the empty DataView created at the start.
					Exit Try
				Case Else
					' do nothing
			End Select

			Result = dtsUserLog.Tables(0).DefaultView
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return Result
	End Function

	''' <summary>
	''' The overloads without these arguments pass 0 as SubRefID and the handler's current UserID.
	''' </summary>
	Public Function StampUserUpdate(UpdateType As eUserUpdateType, ReferenceID As Long, dtUpdated As DateTime?) As Boolean
		Return StampUserUpdate(UpdateType, ReferenceID, 0, CLng(_typConnection.chlHandler.UserID), dtUpdated)
	End Function
	Public Function StampUserUpdate(UpdateType As eUserUpdateType, ReferenceID As Long) As Boolean
		Return StampUserUpdate(UpdateType, ReferenceID, 0, CLng(_typConnection.chlHandler.UserID), Nothing)
	End Function

	Public Function StampUserUpdate(UpdateType As eUserUpdateType, ReferenceID As Long, SubRefID As Long) As Boolean
		Return StampUserUpdate(UpdateType, ReferenceID, SubRefID, CLng(_typConnection.chlHandler.UserID), Nothing)
	End Function

	''' <summary>
	''' Returns False without writing when UpdateType is Undefined or when either Param lookup resolved
	''' to 0.
	''' </summary>
	Public Function StampUserUpdate(UpdateType As eUserUpdateType, ReferenceID As Long, SubRefID As Long, UserID As Long, Optional dtUpdated As DateTime? = Nothing) As Boolean

		' Stays False on every early exit, so callers cannot tell a skipped stamp from a failed
		' insert.
		Dim bResult As Boolean = False
		Try

			If UpdateType = eUserUpdateType.Undefined Then Exit Try
			' A 0 here means the constructor's reference-type lookup found nothing or failed.
			If _typUserUpdateLog.ReferenceTypeID = 0 Then Exit Try

			' Resolves UpdateType to the Param row whose NumField1 equals the enum value, within
			' USER_UPDATE_LOG_TYPE.
			Dim lUpdateTypeID As Long = _typConnection.prmParameters.GetParamID("USER_UPDATE_LOG_TYPE", SearchParam_Types.NumField1, UpdateType, SearchParam_SortByTypes.ID)
			If lUpdateTypeID = 0 Then Exit Try

			' The shared record is overwritten field by field. ID is left as it is because the
			' insert statement does not write it.
			_typUserUpdateLog.UpdateUserID = UserID
			_typUserUpdateLog.ReferenceID = ReferenceID
			_typUserUpdateLog.ReferenceSubID = SubRefID
			_typUserUpdateLog.UserUpdateTypeID = lUpdateTypeID
			' With no date supplied, the entry takes the server's date from
			' clsCommonFunctions.GetServerDate, not the local clock.
			If Not dtUpdated.HasValue Then
				dtUpdated = clsCommonFunctions.GetServerDate(_typConnection)
			End If
			_typUserUpdateLog.UpdateDate = dtUpdated.Value

			bResult = InsertUserUpdateLog(_typUserUpdateLog)

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function

	''' <summary>
	''' Moves log entries of this reference type from old ReferenceIDs (the keys) to new ones (the
	''' values). All statements run in one ExecSQL call. Nothing returns False, and an empty table
	''' returns True without touching the database.
	''' </summary>
	Public Function ReplaceIDValues(hstOldVSNewIDValues As Hashtable) As Boolean
		Dim bResult As Boolean = False
		Try
			Dim sSQL As String = String.Empty
			If hstOldVSNewIDValues Is Nothing Then Exit Try
			If _typUserUpdateLog.ReferenceTypeID = 0 Then Exit Try

			If hstOldVSNewIDValues.Count = 0 Then
				bResult = True
				Exit Try
			End If

			' An unchanged Hashtable enumerates Keys and Values in matching order, so the i-th key
			' pairs with the i-th value. For example, {100 → 205} gives UPDATE [UserUpdateLog] SET
			' [ReferenceID] = 205 WHERE [ReferenceTypeID] = 7 AND [ReferenceID] = 100.
			For i As Integer = 0 To hstOldVSNewIDValues.Count - 1
				sSQL &= "UPDATE [UserUpdateLog] SET [ReferenceID] = " & hstOldVSNewIDValues.Values(i)
				sSQL &= " WHERE [ReferenceTypeID] = " & _typUserUpdateLog.ReferenceTypeID
				sSQL &= " AND [ReferenceID] = " & hstOldVSNewIDValues.Keys(i) & vbNewLine
			Next

			bResult = _typConnection.dbcConnector.ExecSQL(sSQL)

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function

	''' <summary>
	''' Maps row lRow of the first table into a new record. An empty or failed dataset yields a
	''' blank record with ID 0, which callers receive instead of Nothing.
	''' </summary>
	Private Function Populate_UserUpdateLog(dtsDataset As DataSet, Optional lRow As Long = 0) As cls_UserUpdateLog

		Dim typUserUpdateLog As New cls_UserUpdateLog
		Try

			Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.Error
					_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Exit Try
				Case DBConnector.TrueFalseErrorType.True
					Exit Try
			End Select

			With dtsDataset.Tables(0).Rows(lRow)
				typUserUpdateLog.ID = .Item("ID")
				typUserUpdateLog.ReferenceTypeID = .Item("ReferenceTypeID")
				typUserUpdateLog.ReferenceID = .Item("ReferenceID")
				typUserUpdateLog.ReferenceSubID = .Item("ReferenceSubID")
				typUserUpdateLog.UserUpdateTypeID = .Item("UserUpdateTypeID")
				' A null UpdateDate leaves the field at DateTime's default value.
				If Not IsDBNull(.Item("UpdateDate")) Then
					typUserUpdateLog.UpdateDate = .Item("UpdateDate")
				End If
				typUserUpdateLog.UpdateUserID = .Item("UpdateUserID")
				' Username and Name exist only in rows from GetSQL_UserUpdateLog's join, so plain
				' table reads leave both as empty strings.
				If dtsDataset.Tables(0).Columns.Contains("Username") Then _
				typUserUpdateLog._Username = .Item("Username")
				If dtsDataset.Tables(0).Columns.Contains("Name") Then _
				typUserUpdateLog._Name = .Item("Name")
			End With
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typUserUpdateLog
	End Function

	''' <summary>
	''' Rewrites the row identified by the record's ID. On failure it reports the connector's stored
	''' exception and returns False.
	''' </summary>
	Private Function UpdateUserUpdateLog(typUserUpdateLog As cls_UserUpdateLog) As Boolean

		Dim bResult As Boolean = False

		Try

			Dim sSQL As String = ""

			sSQL = GetSQL_Update_UserUpdateLog(typUserUpdateLog)
			bResult = _typConnection.dbcConnector.ExecSQL(sSQL)

			If bResult = False Then
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Exit Try
			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

	End Function

	''' <summary>
	''' Inserts the record as a new row. On failure it reports the connector's stored exception and
	''' returns False.
	''' </summary>
	Private Function InsertUserUpdateLog(typUserUpdateLog As cls_UserUpdateLog) As Boolean

		Dim bResult As Boolean = False

		Try

			Dim sSQL As String = ""

			sSQL = GetSQL_Insert_UserUpdateLog(typUserUpdateLog)
			bResult = _typConnection.dbcConnector.ExecSQL(sSQL)

			If bResult = False Then
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Exit Try
			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

	End Function

	''' <summary>
	''' Numeric fields are concatenated straight into the statement, and the date is formatted by
	''' the connector's Date2SQL.
	''' </summary>
	Private Function GetSQL_Insert_UserUpdateLog(typUserUpdateLog As cls_UserUpdateLog) As String

		Dim Result As String = ""

		Try

			With typUserUpdateLog

				Result = " INSERT INTO [UserUpdateLog] "
				Result &= " ( "
				Result &= "  [ReferenceTypeID] "
				Result &= ", [ReferenceID] "
				Result &= ", [ReferenceSubID] "
				Result &= ", [UserUpdateTypeID] "
				Result &= ", [UpdateDate] "
				Result &= ", [UpdateUserID] "
				Result &= " ) "
				Result &= " VALUES "
				Result &= " ( "
				Result &= "  " & .ReferenceTypeID
				Result &= ", " & .ReferenceID
				Result &= ", " & .ReferenceSubID
				Result &= ", " & .UserUpdateTypeID
				Result &= ", " & _typConnection.dbcConnector.Date2SQL(.UpdateDate)
				Result &= ", " & .UpdateUserID
				Result &= " ) "

			End With

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return Result
	End Function

	''' <summary>
	''' Overwrites every column except ID for the row whose ID matches the record's ID.
	''' </summary>
	Private Function GetSQL_Update_UserUpdateLog(typUserUpdateLog As cls_UserUpdateLog) As String

		Dim Result As String = ""

		Try

			With typUserUpdateLog

				Result = " UPDATE [UserUpdateLog] "
				Result &= " SET "
				Result &= "  [ReferenceTypeID] = " & .ReferenceTypeID
				Result &= ", [ReferenceID] = " & .ReferenceID
				Result &= ", [ReferenceSubID] = " & .ReferenceSubID
				Result &= ", [UserUpdateTypeID] = " & .UserUpdateTypeID
				Result &= ", [UpdateDate] = " & _typConnection.dbcConnector.Date2SQL(.UpdateDate)
				Result &= ", [UpdateUserID] = " & .UpdateUserID
				Result &= " WHERE "
				Result &= " [ID] "
				Result &= " = "
				Result &= .ID

			End With

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return Result
	End Function

	''' <summary>
	''' Builds a delete for the single row whose ID matches the record's ID.
	''' </summary>
	Private Function GetSQL_Delete_UserUpdateLog(typUserUpdateLog As cls_UserUpdateLog) As String

		Dim Result As String = ""

		Try

			Result = " DELETE [UserUpdateLog] "
			Result &= " WHERE "
			Result &= " [ID] = " & typUserUpdateLog.ID

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return Result
	End Function

	''' <summary>
	''' The joined SELECT is wrapped as a derived table named UserUpdateLog, so appended conditions
	''' can use aliases such as UserUpdateTypeEnum. The LEFT JOINs keep log rows whose user or Param
	''' row is missing.
	''' </summary>
	Private Function GetSQL_UserUpdateLog(Optional sCondition As String = "") As String

		Dim Result As String = ""

		Try
			Result = "SELECT * FROM " & vbCrLf
			Result &= "(" & vbCrLf
			Result &= vbTab & "SELECT" & vbCrLf
			Result &= vbTab & vbTab & "UUL.[ID]" & vbCrLf
			Result &= vbTab & vbTab & ",[ReferenceTypeID]" & vbCrLf
			Result &= vbTab & vbTab & ",[ReferenceID]" & vbCrLf
			Result &= vbTab & vbTab & ",[ReferenceSubID]" & vbCrLf
			Result &= vbTab & vbTab & ",[UserUpdateTypeID]" & vbCrLf
			Result &= vbTab & vbTab & ",[UpdateDate]" & vbCrLf
			Result &= vbTab & vbTab & ",[UpdateUserID]" & vbCrLf
			Result &= vbTab & vbTab & ",U.Username" & vbCrLf
			Result &= vbTab & vbTab & ",U.Name" & vbCrLf
			' Param_ML text for the current language is used when present, and otherwise the base
			' Param code and description.
			Result &= vbTab & vbTab & ",ISNULL(PREF_ML.Code,PREF.Code) AS ReferenceTypeCode" & vbCrLf
			Result &= vbTab & vbTab & ",ISNULL(PREF_ML.Description,PREF.Description) AS ReferenceTypeDesc" & vbCrLf
			' NumField1 holds the enum value that GetParamID searched on, so this column maps the
			' stored Param ID back to the enum. A missing Param gives 0.
			Result &= vbTab & vbTab & ",CAST(ISNULL(PREF.NumField1,0) AS INT) AS ReferenceTypeEnum" & vbCrLf
			Result &= vbTab & vbTab & ",ISNULL(PTYPE_ML.Code,PTYPE.Code) AS UserUpdateTypeCode" & vbCrLf
			Result &= vbTab & vbTab & ",ISNULL(PTYPE_ML.Description,PTYPE.Description) AS UserUpdateTypeDesc" & vbCrLf
			Result &= vbTab & vbTab & ",CAST(ISNULL(PTYPE.NumField1,0) AS INT) AS UserUpdateTypeEnum" & vbCrLf
			Result &= vbTab & vbTab & ",ISNULL(PTYPE.Textfield1,'') AS UserUpdateTypeLabel" & vbCrLf
			Result &= vbTab & "FROM [UserUpdateLog] UUL" & vbCrLf
			Result &= vbTab & "LEFT JOIN [User] U ON U.ID = UUL.UpdateUserID" & vbCrLf
			Result &= vbTab & "LEFT JOIN Param PREF ON PREF.ID = UUL.ReferenceTypeID AND PREF.Param = 'USER_UPDATE_LOG_REF_TYPE'" & vbCrLf
			' The language ID is read from sysInfo when the SQL is built, so each query follows
			' the current language.
			Result &= vbTab & "LEFT JOIN Param_ML PREF_ML ON PREF_ML.ParamID = PREF.ID AND PREF_ML.LanguageID = " & sysInfo.CurrentLanguageID.ToString & vbCrLf
			Result &= vbTab & "LEFT JOIN Param PTYPE ON PTYPE.ID = UUL.UserUpdateTypeID AND PTYPE.Param = 'USER_UPDATE_LOG_TYPE'" & vbCrLf
			Result &= vbTab & "LEFT JOIN Param_ML PTYPE_ML ON PTYPE_ML.ParamID = PTYPE.ID AND PTYPE_ML.LanguageID = " & sysInfo.CurrentLanguageID.ToString & vbCrLf
			Result &= ") AS [UserUpdateLog]" & vbCrLf
			Result &= sCondition

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return Result
	End Function

	''' <summary>
	''' Returns the newest entry of the given update type for ReferenceID. Populate_UserUpdateLog
	''' takes row 0 of the date-descending result, and no match gives a blank record.
	''' </summary>
	Public Function GetRecentLogEntry(ReferenceID As Long, UpdateType As eUserUpdateType) As cls_UserUpdateLog

		Dim Result As New cls_UserUpdateLog
		Try

			Dim lTypeID As Long = _typConnection.prmParameters.GetParamID("USER_UPDATE_LOG_TYPE", SearchParam_Types.NumField1, UpdateType, SearchParam_SortByTypes.ID)

			Dim sSearch As String = " WHERE "
			sSearch &= " ReferenceTypeID = " & _typUserUpdateLog.ReferenceTypeID
			sSearch &= " AND ReferenceID = " & ReferenceID
			sSearch &= " AND UserUpdateTypeID = " & lTypeID
			sSearch &= " ORDER BY UpdateDate DESC"

			Dim sSQL As String = GetSQL_UserUpdateLog(sSearch)
			Dim dtsUserLog As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
			Result = Populate_UserUpdateLog(dtsUserLog)

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return Result
	End Function
	''' <summary>
	''' Looks up one entry by its log ID through the clause-based overload.
	''' </summary>
	Private Function GetUserUpdateLog(lUserUpdateLogID As Long) As cls_UserUpdateLog

		Dim typUserUpdateLog As New cls_UserUpdateLog
		Try

			typUserUpdateLog = GetUserUpdateLog(" WHERE [ID] = " & lUserUpdateLogID)

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typUserUpdateLog
	End Function

	''' <summary>
	''' The clause is appended verbatim after the derived table, so it must be empty or start with
	''' WHERE or ORDER BY. Only the first returned row is mapped.
	''' </summary>
	Public Function GetUserUpdateLog(sSearchClause As String) As cls_UserUpdateLog

		Dim typUserUpdateLog As New cls_UserUpdateLog
		Try

			Dim sSQL As String = ""
			sSQL = GetSQL_UserUpdateLog(sSearchClause)
			Dim dtsUserUpdateLog As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
			typUserUpdateLog = Populate_UserUpdateLog(dtsUserUpdateLog)

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typUserUpdateLog
	End Function

#Region " IDisposable Support "
	''' <summary>
	''' Only records that Dispose ran; the Dispose path releases no resources.
	''' </summary>
	Private disposedValue As Boolean = False        ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
		End If
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		' Tells the garbage collector to skip finalization for this instance.
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
