' Maps rows of the RMS_PickPutaway table into cls_RMS_PickPutaway objects and builds SQL text that
' inserts, updates, deletes and selects them, including INSERT…SELECT statements that queue one
' task per descendant record of a reservation, putaway or transfer. Most members only return SQL
' strings, which callers join into one batch. PickPutawayProcess, PickPutawayComplete and
' PickPutawayCancel join several of those fragments and run them through
' clsCommonFunctions.CompleteTransaction, so the task status, the record status, any linked
' transfer and the storage-unit lock change together. Each task keeps the record's earlier status
' in RecStatusID, and cancelling restores it. Failures go to typConnection.chlHandler.Err_Handler,
' and a SQL builder that fails returns an EXEC LogCriticalError call naming itself instead of its
' statement.
Imports System.Reflection
Imports CentralHandlerLibrary.Handler
Imports DBConnector.TrueFalseErrorType
Imports ICS_Enums
Imports ICS_Enums.Enums

''' <summary>
''' Every member is Shared and the class holds no state. All database access and error reporting go
''' through the clsConnectionVars passed in, using its dbcConnector and chlHandler.
''' </summary>
Public Class clsRMS_PickPutaway

   ''' <summary>
   ''' Reads row lRow of the first table (row 0 by default) into a new object. DatasetIsEmpty
   ''' returns True, False or Error. Only False reads data. On True or any other value the caller
   ''' gets the object as constructed, with no fields filled. If lRow is past the last row, indexing
   ''' throws, the handler is called, and the unfilled object is still returned.
   ''' </summary>
   Public Shared Function Populate_RMS_PickPutaway(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_RMS_PickPutaway
		Dim typRMS_PickPutaway As New cls_RMS_PickPutaway
		Dim dtrDataRow As DataRow

		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

				' An empty result is not treated as an error. A lookup that matches nothing
				' returns normally, so callers must inspect the fields to tell a miss from a hit.
				Case DBConnector.TrueFalseErrorType.True
					'do Nothing
				Case DBConnector.TrueFalseErrorType.False
					dtrDataRow = dtsDataset.Tables(0).Rows(lRow)
					With typRMS_PickPutaway
						.ID = dtrDataRow.Item("ID")
						.RecordID = dtrDataRow.Item("RecordID")
						.PickPutAwayType = dtrDataRow.Item("PickPutAwayType")
						.PickTypeID = dtrDataRow.Item("PickTypeID")
						.Status = dtrDataRow.Item("Status")
             .RecStatusID = dtrDataRow.Item("RecStatusID")
           End With
           dtrDataRow = Nothing
         Case Else

       End Select

     Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typRMS_PickPutaway
	End Function

	''' <summary>
	''' Runs the statement from GetSQL_Update_RMS_PickPutaway on its own through ExecSQL, outside
	''' any transaction. It returns False and reports the connector's last exception when execution
	''' fails. If the builder had failed, the LogCriticalError call it returned is what gets
	''' executed.
	''' </summary>
	Public Shared Function UpdateRMS_PickPutaway(typRMS_PickPutaway As cls_RMS_PickPutaway, typConnection As clsConnectionVars) As Boolean
		Dim bRVal As Boolean = False
		Dim sSQL As String = ""

		Try
			sSQL = GetSQL_Update_RMS_PickPutaway(typRMS_PickPutaway, typConnection)

			bRVal = typConnection.dbcConnector.ExecSQL(sSQL)
			If bRVal = False Then
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bRVal
	End Function

	''' <summary>
	''' Works the same way as UpdateRMS_PickPutaway, but runs the single-row INSERT from
	''' GetSQL_Insert_RMS_PickPutaway. Only the success flag comes back, and the new row's ID is not
	''' read back.
	''' </summary>
	Public Shared Function InsertRMS_PickPutaway(typRMS_PickPutaway As cls_RMS_PickPutaway, typConnection As clsConnectionVars) As Boolean
		Dim bRVal As Boolean = False
		Dim sSQL As String = ""

		Try
			sSQL = GetSQL_Insert_RMS_PickPutaway(typRMS_PickPutaway, typConnection)

			''Set cls Function return value to executes Insert SQL
			bRVal = typConnection.dbcConnector.ExecSQL(sSQL)
			If bRVal = False Then
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bRVal
	End Function

	''' <summary>
	''' Values are concatenated without quotes, so every field must render as a numeric literal. ID
	''' is not in the column list. For example, RecordID 15, PickPutAwayType 2, PickTypeID 7, Status
	''' 0 and RecStatusID 3 give "VALUES (  15, 2, 7, 0, 3 )".
	''' </summary>
	Public Shared Function GetSQL_Insert_RMS_PickPutaway(typRMS_PickPutaway As cls_RMS_PickPutaway, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typRMS_PickPutaway
				sSQL = " INSERT INTO [RMS_PickPutaway] "
				sSQL += " ( "
				sSQL += "  [RecordID] "
				sSQL += ", [PickPutAwayType] "
				sSQL += ", [PickTypeID] "
				sSQL += ", [Status] "
         sSQL += ", [RecStatusID] "
         sSQL += " ) "
				sSQL += " VALUES "
				sSQL += " ( "
				sSQL += "  " & .RecordID
				sSQL += ", " & .PickPutAwayType
				sSQL += ", " & .PickTypeID
				sSQL += ", " & .Status
         sSQL += ", " & .RecStatusID
         sSQL += " ) "
			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Builds a task from a status update. ParentResID becomes PickTypeID, Status is always Open,
	''' and PrevRecStatusID is stored as RecStatusID so that a later cancel can put the record back
	''' to the status it had before.
	''' </summary>
	Public Shared Function GetSQL_Insert_RMS_PickPutaway(typStatusUpdate As cls_RMS_StatusUpdate, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typStatusUpdate
				sSQL = " INSERT INTO [RMS_PickPutaway] "
				sSQL += " ( "
				sSQL += "  [RecordID] "
				sSQL += ", [PickPutAwayType] "
				sSQL += ", [PickTypeID] "
				sSQL += ", [Status] "
         sSQL += ", [RecStatusID] "
         sSQL += " ) "
				sSQL += " VALUES "
				sSQL += " ( "
				sSQL += "  " & .RecordID
				sSQL += ", " & .PickPutawayType
				sSQL += ", " & .ParentResID
				' Concatenating an enum writes its underlying integer, not its name.
				sSQL += ", " & eRMS_PickPutawayStatus.Open
         sSQL += ", " & .PrevRecStatusID
         sSQL += " ) "
			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
   End Function

   ''' <summary>
   ''' INSERT…SELECT that queues one Open task for each reservation row that passes four tests. The
   ''' record must be returned by RMS_GetDescendants for the given RecordID. The row must belong to
   ''' ParentResID. The record must be in the same warehouse. Its current status must be Receipted
   ''' or InStorage. Each task's RecStatusID is the record's CurStatusID at the moment of insertion.
   ''' </summary>
   Public Shared Function GetSQL_Insert_Reservation_Descendants(typStatusUpdate As cls_RMS_StatusUpdate, typConnection As clsConnectionVars) As String
     Dim sSQL As String = ""

     Try
       With typStatusUpdate
         sSQL = " INSERT INTO [RMS_PickPutaway] "
         sSQL += " ( "
         sSQL += "  [RecordID] "
         sSQL += ", [PickPutAwayType] "
         sSQL += ", [PickTypeID] "
         sSQL += ", [Status] "
         sSQL += ", [RecStatusID] "
         sSQL += " ) " & vbNewLine
         sSQL += "  SELECT " & vbNewLine
         sSQL += "      RMS_Reservations.RecordID " & vbNewLine
         sSQL += "    , " & .PickPutawayType & vbNewLine
         sSQL += "    , " & .ParentResID & vbNewLine
         sSQL += "    , " & eRMS_PickPutawayStatus.Open & vbNewLine
         ' Some fragments have no vbNewLine, but the next fragment starts with spaces, so SQL
         ' tokens never run together.
         sSQL += "    , RMS_Records.CurStatusID "
         sSQL += "  FROM RMS_Reservations " & vbNewLine
         sSQL += "  INNER JOIN dbo.RMS_GetDescendants(" & .RecordID & ", 0) AS Descendants "
         sSQL += "      ON Descendants.RecordID = RMS_Reservations.RecordID " & vbNewLine
         sSQL += "  INNER JOIN RMS_Records ON RMS_Records.ID = Descendants.RecordID " & vbNewLine
         sSQL += "  WHERE ParentResID = " & .ParentResID & vbNewLine
         sSQL += "  AND RMS_Records.WarehouseID = " & .WarehouseID
         ' The parentheses are needed because AND binds tighter than OR. Without them, any
         ' InStorage record would match regardless of parent reservation or warehouse.
         sSQL += "  AND ( " & vbNewLine
         ' GetCurStatusID turns the enum into the status ID compared with CurStatusID. It runs
         ' every time the SQL is built.
         sSQL += "          CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Receipted, typConnection) & vbNewLine
         sSQL += "     OR   CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.InStorage, typConnection) & vbNewLine
         sSQL += "         ) " & vbNewLine
       End With

     Catch ex As Exception
       sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
       typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
     End Try

     Return sSQL
   End Function


	''' <summary>
	''' The transfer variant. sSQL_TransferID is inserted as raw text for PickTypeID, so the caller
	''' must pass something valid inside a VALUES list. The type is fixed to Transfer, and the
	''' transfer's PrevStatusID is saved as RecStatusID.
	''' </summary>
	Public Shared Function GetSQL_Insert_RMS_PickPutaway(typRMS_Transfers As cls_RMS_Transfers, sSQL_TransferID As String, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typRMS_Transfers
				sSQL = " INSERT INTO [RMS_PickPutaway] "
				sSQL += " ( "
				sSQL += "  [RecordID] "
				sSQL += ", [PickPutAwayType] "
				sSQL += ", [PickTypeID] "
				sSQL += ", [Status] "
         sSQL += ", [RecStatusID] "
         sSQL += " ) "
				sSQL += " VALUES "
				sSQL += " ( "
				sSQL += "  " & .RecordID
				sSQL += ", " & eRMS_PickPutawayType.Transfer
				sSQL += ", " & sSQL_TransferID
				sSQL += ", " & eRMS_PickPutawayStatus.Open
         sSQL += ", " & .PrevStatusID
         sSQL += " ) "
			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Queues one Open Transfer task for each child transfer whose ParentTfrID equals
	''' sSQL_TransferID. Each task's PickTypeID is the child transfer's own ID, and its RecStatusID
	''' is the record's current status. There is no status or warehouse filter here.
	''' </summary>
	Public Shared Function GetSQL_Insert_Transfer_Descendants(typRMS_Transfers As cls_RMS_Transfers, sSQL_TransferID As String, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = " INSERT INTO [RMS_PickPutaway] "
			sSQL += " ( "
			sSQL += "  [RecordID] "
			sSQL += ", [PickPutAwayType] "
			sSQL += ", [PickTypeID] "
			sSQL += ", [Status] "
       sSQL += ", [RecStatusID] "
       sSQL += " ) " & vbNewLine
			sSQL += "  SELECT " & vbNewLine
			sSQL += "      RMS_Transfers.RecordID " & vbNewLine
			sSQL += "    , " & eRMS_PickPutawayType.Transfer & vbNewLine
			sSQL += "    , RMS_Transfers.ID " & vbNewLine
			sSQL += "    , " & eRMS_PickPutawayStatus.Open & vbNewLine
       sSQL += "    , RMS_Records.CurStatusID "
       sSQL += " FROM  RMS_Transfers " & vbNewLine
       sSQL += " INNER JOIN RMS_Records ON RMS_Records.ID = RMS_Transfers.RecordID " & vbNewLine
       sSQL += " WHERE RMS_Transfers.ParentTfrID = " & sSQL_TransferID & vbNewLine
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Queues one task per descendant record that is currently Receipted. When
	''' IncludePickedForPutaway is set it also queues Picked ones. PickTypeID is taken from
	''' ParentResID. The single OR needs no parentheses because it is the only other condition in
	''' the WHERE clause.
	''' </summary>
	Public Shared Function GetSQL_Insert_Putaway_Descendants(typStatusUpdate As cls_RMS_StatusUpdate, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typStatusUpdate
				sSQL = " INSERT INTO [RMS_PickPutaway] "
				sSQL += " ( "
				sSQL += "  [RecordID] "
				sSQL += ", [PickPutAwayType] "
				sSQL += ", [PickTypeID] "
				sSQL += ", [Status] "
         sSQL += ", [RecStatusID] "
         sSQL += " ) " & vbNewLine
         sSQL += " SELECT " & vbNewLine
				sSQL += "     Descendants.RecordID " & vbNewLine
				sSQL += "    , " & .PickPutawayType & vbNewLine
				sSQL += "    , " & .ParentResID & vbNewLine
				sSQL += "    , " & eRMS_PickPutawayStatus.Open & vbNewLine
				sSQL += "    , Records.CurStatusID " & vbNewLine
				sSQL += " FROM dbo.RMS_GetDescendants(" & .RecordID & ",0) AS Descendants " & vbNewLine
				sSQL += " INNER JOIN RMS_Records AS Records ON Records.ID = Descendants.RecordID " & vbNewLine
				sSQL += " WHERE Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Receipted, typConnection) & vbNewLine
				If typStatusUpdate.IncludePickedForPutaway Then
           sSQL += " OR Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picked, typConnection) & vbNewLine
         End If
       End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Overwrites every column of the row whose ID matches .ID. No other rows are touched.
	''' </summary>
	Public Shared Function GetSQL_Update_RMS_PickPutaway(typRMS_PickPutaway As cls_RMS_PickPutaway, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typRMS_PickPutaway
				sSQL = " UPDATE [RMS_PickPutaway] "
				sSQL += " SET "
				sSQL += "  [RecordID] = " & .RecordID
				sSQL += ", [PickPutAwayType] = " & .PickPutAwayType
				sSQL += ", [PickTypeID] = " & .PickTypeID
				sSQL += ", [Status] = " & .Status
         sSQL += ", [RecStatusID] = " & .RecStatusID
         sSQL += " WHERE "
				sSQL += " [ID] "
				sSQL += " = "
				sSQL += CStr(.ID)
			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Deletes only the row whose ID matches. The returned text is not executed here.
	''' </summary>
	Public Shared Function GetSQL_Delete_RMS_PickPutaway(typRMS_PickPutaway As cls_RMS_PickPutaway, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [RMS_PickPutaway] "
			sSQL += " WHERE "
			sSQL += " [ID] = " & typRMS_PickPutaway.ID
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' sCondition is appended verbatim, so it must start with a space and its own keyword, for
	''' example " WHERE [ID] = 12" as GetRMS_PickPutaway builds it. An empty condition selects every
	''' row.
	''' </summary>
	Public Shared Function GetSQL_RMS_PickPutaway(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
		Dim sSQL As String = ""

		Try
			sSQL = " SELECT "
			sSQL += "  [ID] "
			sSQL += ", [RecordID] "
			sSQL += ", [PickPutAwayType] "
			sSQL += ", [PickTypeID] "
       sSQL += ", [Status] "
       sSQL += ", [RecStatusID] "
       sSQL += " FROM [RMS_PickPutaway] "
			sSQL += sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Wraps the ID in a WHERE clause and hands it to the string overload.
	''' </summary>
	Public Shared Function GetRMS_PickPutaway(lRMS_PickPutawayID As Long, typConnection As clsConnectionVars) As cls_RMS_PickPutaway
		Dim typRMS_PickPutaway As New cls_RMS_PickPutaway
		Try
			typRMS_PickPutaway = GetRMS_PickPutaway(" WHERE [ID] = " & lRMS_PickPutawayID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typRMS_PickPutaway
	End Function

	''' <summary>
	''' Only row 0 of the result is read. If the clause matches several rows and has no ORDER BY,
	''' SQL does not define which one comes first.
	''' </summary>
	Public Shared Function GetRMS_PickPutaway(sSearchClause As String, typConnection As clsConnectionVars) As cls_RMS_PickPutaway
		Dim typRMS_PickPutaway As New cls_RMS_PickPutaway
		Dim sSQL As String = ""
		Try
			sSQL = GetSQL_RMS_PickPutaway(typConnection, sSearchClause)
			typRMS_PickPutaway = Populate_RMS_PickPutaway(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typRMS_PickPutaway
   End Function

   ''' <summary>
   ''' Moves a task into Processing and locks its storage unit in one transaction, so neither change
   ''' is committed without the other. The default iCarriageNo of -1 leaves CarriageLocked as it
   ''' was.
   ''' </summary>
   Public Shared Function PickPutawayProcess(lPickPutawayID As Long, lStorageUnitID As Long, iAisleNo As Integer, typConnection As clsConnectionVars, Optional iCarriageNo As Integer = -1) As Boolean
     Dim bRVal As Boolean = False
     Dim sSQL As String = ""

     Try
       ' Each fragment ends with vbNewLine, which keeps the joined statements apart in the batch.
       sSQL += GetSQL_UpdateStatus(lPickPutawayID, eRMS_PickPutawayStatus.Processing, typConnection)
       sSQL += GetSQL_LockStorageUnit(lStorageUnitID, iAisleNo, iCarriageNo, typConnection)

       bRVal = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
       If bRVal = False Then
         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
       End If

     Catch ex As Exception
       typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
     End Try
     Return bRVal
   End Function

   ''' <summary>
   ''' The order matters. The record-status update reads RMS_Transfers.Status in its CASE, and
   ''' GetSQL_UpdateTransfer then changes that status, so the record must be updated from the
   ''' transfer's stage before it advances. GetSQL_UpdateTransfer also reads the database while the
   ''' SQL is being built, which means it sees the state from before this batch.
   ''' </summary>
   Public Shared Function PickPutawayComplete(lPickPutawayID As Long, iPickPutawayType As eRMS_PickPutawayType, lStorageUnitID As Long, bClose As Boolean, typConnection As clsConnectionVars) As Boolean
     Dim bRVal As Boolean = False
     Dim sSQL As String = ""

     Try
       sSQL += GetSQL_UpdateRecordStatus(lPickPutawayID, iPickPutawayType, True, typConnection)
       sSQL += GetSQL_UpdateStatus(lPickPutawayID, eRMS_PickPutawayStatus.Complete, typConnection)
       If iPickPutawayType = eRMS_PickPutawayType.Transfer Then
         sSQL += GetSQL_UpdateTransfer(lPickPutawayID, eRMS_PickPutawayStatus.Complete, typConnection)
       End If

       ' With bClose the unit's lock is cleared completely. Otherwise only this task's share of
       ' LockedCount is removed.
       If lStorageUnitID > 0 Then sSQL += GetSQL_UnlockStorageUnit(lStorageUnitID, bClose, typConnection)

       bRVal = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
       If bRVal = False Then
         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
       End If

     Catch ex As Exception
       typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
     End Try
     Return bRVal
   End Function

   ''' <summary>
   ''' Restores the record's saved status and clears its ReservationID. The task is then marked
   ''' Cancelled, and for a transfer task the transfer and its children are cancelled or detached,
   ''' all in one transaction.
   ''' </summary>
   Public Shared Function PickPutawayCancel(lPickPutawayID As Long, iPickPutawayType As eRMS_PickPutawayType, iStatus As eRMS_PickPutawayStatus, lStorageUnitID As Long, bClose As Boolean, typConnection As clsConnectionVars) As Boolean
     Dim bRVal As Boolean = False
     Dim sSQL As String = ""

     Try
       sSQL += GetSQL_ResetRecordStatus(lPickPutawayID, typConnection)
       sSQL += GetSQL_UpdateStatus(lPickPutawayID, eRMS_PickPutawayStatus.Cancelled, typConnection)
       If iPickPutawayType = eRMS_PickPutawayType.Transfer Then
         sSQL += GetSQL_CancelTransfer(lPickPutawayID, typConnection)
       End If
       ' The unit is unlocked only when a storage unit is given and the task was being processed
       ' (its unit locked) when cancelled. Otherwise the lock count is left untouched.
       If lStorageUnitID > 0 And iStatus = eRMS_PickPutawayStatus.Processing Then sSQL += GetSQL_UnlockStorageUnit(lStorageUnitID, bClose, typConnection)

       bRVal = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
       If bRVal = False Then
         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
       End If

     Catch ex As Exception
       typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
     End Try
     Return bRVal
   End Function

   ''' <summary>
   ''' Changes only the Status column of one task row.
   ''' </summary>
   Public Shared Function GetSQL_UpdateStatus(lPickPutawayID As Long, iPickPutawayStatus As eRMS_PickPutawayStatus, typConnection As clsConnectionVars) As String
     Dim sSQL As String = ""

     Try
       sSQL = " UPDATE [RMS_PickPutaway] " & vbNewLine
       sSQL += " SET "
       sSQL += "  [Status] = " & iPickPutawayStatus & vbNewLine
       sSQL += " WHERE [ID] = " & lPickPutawayID & vbNewLine
     Catch ex As Exception
       sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
       typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
     End Try
     Return sSQL
   End Function

   ''' <summary>
   ''' LockedCount counts the tasks holding the unit. For example, a unit at 1 that is locked again
   ''' goes to 2, and one unlock without bUnlockUnit brings it back to 1. AisleOpen is overwritten
   ''' with the latest aisle.
   ''' </summary>
   Public Shared Function GetSQL_LockStorageUnit(lStorageUnitID As Long, iAisleNo As Integer, iCarriageNo As Integer, typConnection As clsConnectionVars) As String
     Dim sSQL As String = ""

     Try
       sSQL = " UPDATE [RMS_StorageUnit] " & vbNewLine
       sSQL += " SET "
       sSQL += "  [AisleOpen] = " & iAisleNo & vbNewLine
       sSQL += ", [LockedCount] = [LockedCount] + 1 " & vbNewLine
       If iCarriageNo >= 0 Then
         sSQL += ", [CarriageLocked] = " & iCarriageNo & vbNewLine
       End If
       sSQL += " WHERE [ID] = " & lStorageUnitID & vbNewLine
     Catch ex As Exception
       sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
       typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
     End Try
     Return sSQL
   End Function

   ''' <summary>
   ''' With bUnlockUnit the unit is reset whatever its count: AisleOpen becomes -1 and both
   ''' LockedCount and CarriageLocked become 0. Otherwise LockedCount is decremented and AisleOpen
   ''' and CarriageLocked stay as they are.
   ''' </summary>
   Public Shared Function GetSQL_UnlockStorageUnit(lStorageUnitID As Long, bUnlockUnit As Boolean, typConnection As clsConnectionVars) As String
     Dim sSQL As String = ""

     Try
       sSQL = " UPDATE [RMS_StorageUnit] " & vbNewLine
       sSQL += " SET "
       If bUnlockUnit Then
         sSQL += "  [AisleOpen] = -1 " & vbNewLine
         sSQL += ", [LockedCount] = 0 " & vbNewLine
         sSQL += ", [CarriageLocked] = 0 " & vbNewLine
       Else
         sSQL += " [LockedCount] = [LockedCount] - 1 " & vbNewLine
       End If
       sSQL += " WHERE [ID] = " & lStorageUnitID & vbNewLine
     Catch ex As Exception
       sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
       typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
     End Try
     Return sSQL
   End Function

   ''' <summary>
   ''' Uses UPDATE…FROM to reach the record through its task row. When completing, a Reservation
   ''' sets Picked and a Putaway sets InStorage. A Transfer sets Transfer while its transfer is
   ''' still at PickTransfer, and Movement otherwise. When not completing, the record returns to the
   ''' task's RecStatusID.
   ''' </summary>
   Public Shared Function GetSQL_UpdateRecordStatus(lPickPutawayID As Long, iPickPutawayType As eRMS_PickPutawayType, bComplete As Boolean, typConnection As clsConnectionVars) As String
     Dim sSQL As String = ""

     Try
       sSQL = " UPDATE [RMS_Records] " & vbNewLine
       sSQL += "   SET "
       If bComplete Then
         Select Case iPickPutawayType
           Case eRMS_PickPutawayType.Reservation
             sSQL += " [CurStatusID] = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picked, typConnection)
           Case eRMS_PickPutawayType.Putaway
             sSQL += " [CurStatusID] = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.InStorage, typConnection)
           Case eRMS_PickPutawayType.Transfer
             sSQL += " [CurStatusID] = "
             sSQL += " CASE WHEN RMS_Transfers.Status = " & eRMS_TransferStatus.PickTransfer & " THEN "
             sSQL += CStr(clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Transfer, typConnection))
             sSQL += " ELSE "
             sSQL += CStr(clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Movement, typConnection))
             sSQL += " END " & vbNewLine
         End Select
       Else
         sSQL += " [CurStatusID] = RMS_PickPutaway.RecStatusID "
       End If
       sSQL += " FROM [RMS_Records] " & vbNewLine
       sSQL += " INNER JOIN RMS_PickPutaway ON RMS_PickPutaway.RecordID = RMS_Records.ID " & vbNewLine
       ' The RMS_Transfers join is added only in the case whose CASE expression refers to it. It
       ' links through PickTypeID, which holds the transfer ID on transfer tasks.
       If bComplete And iPickPutawayType = eRMS_PickPutawayType.Transfer Then
         sSQL += " INNER JOIN RMS_Transfers ON RMS_Transfers.ID = RMS_PickPutaway.PickTypeID " & vbNewLine
       End If
       sSQL += " WHERE RMS_PickPutaway.ID = " & lPickPutawayID & vbNewLine
     Catch ex As Exception
       sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
       typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
     End Try
     Return sSQL
   End Function

   ''' <summary>
   ''' Sets CurStatusID from RecStatusID, the status saved when the task was queued, and sets
   ''' ReservationID to 0. Unlike the non-complete branch of GetSQL_UpdateRecordStatus, it also
   ''' clears the reservation link.
   ''' </summary>
   Public Shared Function GetSQL_ResetRecordStatus(lPickPutawayID As Long, typConnection As clsConnectionVars) As String
     Dim sSQL As String = ""

     Try
       sSQL = " UPDATE [RMS_Records] " & vbNewLine
       sSQL += "   SET CurStatusID = RecStatusID " & vbNewLine
       sSQL += "     , ReservationID = 0 " & vbNewLine
       sSQL += " FROM RMS_Records " & vbNewLine
       sSQL += " INNER JOIN RMS_PickPutaway ON RMS_PickPutaway.RecordID = RMS_Records.ID " & vbNewLine
       sSQL += " WHERE RMS_PickPutaway.ID = " & lPickPutawayID & vbNewLine

     Catch ex As Exception
       sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
       typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
     End Try
     Return sSQL
   End Function

   ''' <summary>
   ''' Reads the task and its transfer from the database while building, so it branches on the
   ''' transfer status stored before the batch runs. At the PickTransfer stage the transfer simply
   ''' moves to PutawayTransfer, so the next completion takes the other branch.
   ''' </summary>
   Public Shared Function GetSQL_UpdateTransfer(lPickPutawayID As Long, iPickPutawayStatus As eRMS_PickPutawayStatus, typConnection As clsConnectionVars) As String
     Dim sSQL As String = ""
     Try
       Dim typPickPutaway As cls_RMS_PickPutaway = GetRMS_PickPutaway(lPickPutawayID, typConnection)
       Dim typTransfer As cls_RMS_Transfers = clsRMS_Transfers.GetRMS_Transfers(typPickPutaway.PickTypeID, typConnection)
       If typTransfer.Status = eRMS_TransferStatus.PickTransfer Then
         sSQL += " UPDATE [RMS_Transfers] " & vbNewLine
         sSQL += " SET " & vbNewLine
         sSQL += "  [Status] = " & eRMS_TransferStatus.PutawayTransfer & vbNewLine
         sSQL += " WHERE [ID] = " & typTransfer.ID & vbNewLine
       Else
         sSQL += " UPDATE [RMS_Transfers] " & vbNewLine
         sSQL += " SET " & vbNewLine
         sSQL += "  [Status] = " & eRMS_TransferStatus.Completed & vbNewLine
         sSQL += ", [UserID] = " & typConnection.chlHandler.UserID & vbNewLine
         sSQL += ", [CompletionDate] = " & typConnection.dbcConnector.Date2SQL(Now) & vbNewLine
         ' Clearing ParentTfrID and setting Descendants to -1 detaches this transfer from any
         ' parent grouping.
         sSQL += ", [ParentTfrID] = 0 " & vbNewLine
         sSQL += ", [Descendants] = " & -1 & vbNewLine
         sSQL += " WHERE [ID] = " & typTransfer.ID & vbNewLine
         sSQL += clsRMS_Transactions.GetSQL_Insert_Transfer_Transactions(eRMS_TransactionType.TfrComplete, CStr(typTransfer.ID), typConnection)

         With typTransfer
           sSQL += " UPDATE [RMS_Records] " & vbNewLine
           sSQL += " SET " & vbNewLine
           sSQL += "    [CurStatusID] = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.PutAway, typConnection) & vbNewLine
           sSQL += "  , [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(Now) & vbNewLine
           sSQL += "  , [WarehouseID] = " & .NewWarehouseID & vbNewLine
           sSQL += "  , [LocationID] = " & .NewLocationID & vbNewLine
           sSQL += " WHERE [ID] = " & .RecordID & vbNewLine
         End With

         ' The new task is written with type 0 and PickTypeID 0. Its RecStatusID is Receipted, so
         ' a later cancel of that task would set the record to Receipted.
         sSQL += " INSERT INTO [RMS_PickPutaway] "
         sSQL += " ( "
         sSQL += "  [RecordID] "
         sSQL += ", [PickPutAwayType] "
         sSQL += ", [PickTypeID] "
         sSQL += ", [Status] "
         sSQL += ", [RecStatusID] "
         sSQL += " ) " & vbNewLine
         sSQL += " VALUES "
         sSQL += " ( "
         With typPickPutaway
           sSQL += "  " & .RecordID
           sSQL += ", " & 0
           sSQL += ", 0 "
           sSQL += ", " & eRMS_PickPutawayStatus.Open
           sSQL += ", " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Receipted, typConnection)
         End With
         sSQL += " ) " & vbNewLine
       End If
     Catch ex As Exception
       sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
       typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
     End Try
     Return sSQL
   End Function

   ''' <summary>
   ''' Cancels the transfer named by the task's PickTypeID. Its child transfers are detached by
   ''' clearing ParentTfrID and setting Descendants to -1, but their own Status is left unchanged.
   ''' </summary>
   Public Shared Function GetSQL_CancelTransfer(lPickPutawayID As Long, typConnection As clsConnectionVars) As String
     Dim sSQL As String = ""
     Try
       Dim typPickPutaway As cls_RMS_PickPutaway = GetRMS_PickPutaway(lPickPutawayID, typConnection)

       sSQL += " UPDATE [RMS_Transfers] " & vbNewLine
       sSQL += " SET " & vbNewLine
       sSQL += "  [Status] = " & eRMS_TransferStatus.Cancelled & vbNewLine
       sSQL += " WHERE [ID] = " & typPickPutaway.PickTypeID & vbNewLine

       sSQL += " UPDATE [RMS_Transfers] " & vbNewLine
       sSQL += " SET " & vbNewLine
       sSQL += "   [ParentTfrID] = 0 " & vbNewLine
       sSQL += " , [Descendants] = -1 " & vbNewLine
       sSQL += " WHERE [ParentTfrID] = " & typPickPutaway.PickTypeID & vbNewLine

     Catch ex As Exception
       sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
       typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
     End Try
     Return sSQL
   End Function

 End Class
