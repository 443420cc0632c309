''' <summary>
''' Reads and writes rows of the RMS_Reservations table by building SQL Server text and running it
''' through typConnection.dbcConnector, passing failures to typConnection.chlHandler.Err_Handler. A
''' reservation can act as a parent: its descendant records, supplied by the database function
''' RMS_GetDescendants, get their own reservation rows that point back through ParentResID and copy
''' the parent row's fields. InsertRMS_Reservations and UpdateRMS_Reservations first save the
''' receiver address. They then join the parent statement, transaction-log inserts and descendant
''' statements into one batch, which is executed and then committed or rolled back as a unit. The
''' Check, Count and ID lookups share the active/signed-out status and date-overlap filter built by
''' GetSQL_SearchCriteria. When a GetSQL_ builder throws, it returns an EXEC LogCriticalError call
''' in place of its statement, so a batch built from it calls that procedure instead.
''' </summary>
Public Class clsRMS_Reservations

	''' <summary>
	''' Builds one reservation object from row lRow (default 0) of the first table in dtsDataset.
	''' The result is always the object created on the next line, never Nothing. When the dataset is
	''' empty it comes back unfilled. When DatasetIsEmpty reports an error, or a read throws, the
	''' handler is called and whatever was filled up to that point is returned.
	''' </summary>
	Public Shared Function Populate_RMS_Reservations(ByVal dtsDataset As DataSet, _
															ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_RMS_Reservations
		Dim typRMS_Reservations As New cls_RMS_Reservations

		Try 
			' DatasetIsEmpty answers with three states, so the empty, filled and failed cases are
			' handled separately rather than as a Boolean.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.True
					'
				Case DBConnector.TrueFalseErrorType.False
					With dtsDataset.Tables(0).Rows(lRow)
						' Columns read without an IsDBNull test must hold values: assigning a
						' DBNull to these properties throws, lands in the Catch below and leaves
						' the object partly filled.
						typRMS_Reservations.ID = .Item("ID")
						typRMS_Reservations.RecordID = .Item("RecordID")
						' The four date columns are tested for DBNull first; a null leaves the
						' property at whatever the new object already holds.
						If Not IsDBNull(.Item("FromDate")) Then typRMS_Reservations.FromDate = .Item("FromDate")
						If Not IsDBNull(.Item("ToDate")) Then typRMS_Reservations.ToDate = .Item("ToDate")
						typRMS_Reservations.ReservedByID = .Item("ReservedByID")
						typRMS_Reservations.EnteredByID = .Item("EnteredByID")
						typRMS_Reservations.StatusID = .Item("StatusID")
						If Not IsDBNull(.Item("Created")) Then typRMS_Reservations.Created = .Item("Created")
						If Not IsDBNull(.Item("LastUpdated")) Then typRMS_Reservations.LastUpdated = .Item("LastUpdated")
						typRMS_Reservations.UserID = .Item("UserID")
						typRMS_Reservations.ParentResID = .Item("ParentResID")
						typRMS_Reservations.ReceiverID = .Item("ReceiverID")
						typRMS_Reservations.ReceiverAddressID = .Item("ReceiverAddressID")
						typRMS_Reservations.ReceiverManAddress = .Item("ReceiverManAddress")
						' ToString lets a DBNull in the three text columns come through as text
						' instead of throwing.
						typRMS_Reservations.ReceiverName = .Item("ReceiverName").ToString
						typRMS_Reservations.ReceiverContactName = .Item("ReceiverContactName").ToString
						typRMS_Reservations.ReceiverTelephoneNo = .Item("ReceiverTelephoneNo").ToString
						typRMS_Reservations.ReceiverAreaID = .Item("ReceiverAreaID")
					End With

				Case DBConnector.TrueFalseErrorType.Error
					' In the error state there is no caught exception, so the connector's stored
					' exception is handed to the handler instead.
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return typRMS_Reservations
	End Function

#Region "SQLs for RMS_Reservations Table"

	''' <summary>
	''' Saves an edited reservation and keeps its descendant rows in step inside one database
	''' transaction. The steps run in this order: begin, save the address (its ID must be above -1
	''' to go on), build the batch, execute, commit. If any step yields False, the transaction is
	''' rolled back, the handler is called and False is returned.
	''' </summary>
	Public Shared Function UpdateRMS_Reservations(ByVal typRMS_Reservations As cls_RMS_Reservations, _
																 ByVal typSearchCriteria As cls_RMS_ReservationSearchCriteria, _
																 ByVal iTransactionType As eRMS_TransactionType, _
																 ByVal typConnection As clsConnectionVars) As Boolean
		Dim bRes As Boolean = False

		Try
			Dim sSQL As String = ""

			typConnection.dbcConnector.BeginTransaction()
			' The saved address ID is written back onto the reservation before the UPDATE text is
			' built, so the row points at the address just saved; a result of -1 or lower stops
			' the update.
			typRMS_Reservations.ReceiverAddressID = clsAddress.SaveAddress(typRMS_Reservations.ReceiverAddress, typConnection)
			If (typRMS_Reservations.ReceiverAddressID > -1) Then
				bRes = True
			End If

			If bRes Then
				' Statements run in the order they are appended: the parent row is updated first,
				' so the descendant insert that later reads the parent through its LEFT JOIN sees
				' the new values.
				sSQL += GetSQL_Update_RMS_Reservations(typRMS_Reservations, typConnection)
				' The first transaction row is logged with the caller's transaction type against
				' the reservation ID.
				sSQL += clsRMS_Transactions.GetSQL_Insert_Reservation_Transactions(iTransactionType, typRMS_Reservations.ID, typConnection)
				' The second transaction row, logged after the descendant statements, uses the
				' caller's type plus 100; a passed value of 5 would be recorded as 105.
				iTransactionType += 100
				' When the dates changed, existing descendant rows are deleted and rebuilt against
				' the new period, because which descendant records are free depends on the period;
				' otherwise the existing rows only take over the parent's new field values.
				If typRMS_Reservations._DatesChanged Then
					' Delete (any) Descendant Reservations
					sSQL += GetSQL_Delete_DescendantReservations(typRMS_Reservations.ID, typConnection)
					' Insert (new) Descendant Reservations
					sSQL += GetSQL_Insert_DescendantReservations(typSearchCriteria, typRMS_Reservations.ID, typConnection)
				Else
					' Update (existing) Descendant Reservations
					sSQL += GetSQL_Update_DescendantReservations(typRMS_Reservations, typConnection)
				End If
				sSQL += clsRMS_Transactions.GetSQL_Insert_Reservation_Transactions(iTransactionType, typRMS_Reservations.ID, typConnection)
				' ExecTransaction receives the whole concatenated batch, and its Boolean decides
				' whether a commit is attempted.
				bRes = typConnection.dbcConnector.ExecTransaction(sSQL)
			End If

			If bRes Then
				' The commit result overwrites bRes, so a failed commit also reaches the rollback
				' below.
				bRes = typConnection.dbcConnector.CommitTransaction
			End If

			' This one branch covers a failed address save, a failed execution and a failed commit
			' alike.
			If Not bRes Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
				Return False
			End If
		Catch ex As Exception
			' On an exception the handler is called and bRes is returned as it stood when the
			' exception was raised.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return bRes
	End Function

	''' <summary>
	''' Creates a new reservation and, when the object is flagged as a parent, rows for its free
	''' descendant records, all in one transaction. The new ID is not known on the VB side, so the
	''' batch captures it in a T-SQL variable and passes that variable's name to the builders in
	''' place of a number.
	''' </summary>
	Public Shared Function InsertRMS_Reservations(ByVal typRMS_Reservations As cls_RMS_Reservations, _
																 ByVal typSearchCriteria As cls_RMS_ReservationSearchCriteria, _
																 ByVal typConnection As clsConnectionVars) As Boolean
		Dim bRes As Boolean = False

		Try
			Dim sSQL As String = ""

			' This text is spliced in wherever an ID literal would otherwise go, for example as
			' the ParentResID value and the Parent.ID join target in the descendant insert.
			Dim sSQL_ReservationID As String = " @ReservationID " & vbCrLf

			typConnection.dbcConnector.BeginTransaction()
			typRMS_Reservations.ReceiverAddressID = clsAddress.SaveAddress(typRMS_Reservations.ReceiverAddress, typConnection)
			If (typRMS_Reservations.ReceiverAddressID > -1) Then
				bRes = True
			End If

			If bRes Then
				' A T-SQL variable exists only within its batch, so the DECLARE has to travel in
				' the same string as every statement that reads it.
				sSQL += " DECLARE " & sSQL_ReservationID & " AS BIGINT " & vbCrLf
				sSQL += GetSQL_Insert_RMS_Reservations(typRMS_Reservations, typConnection)
				' @@IDENTITY is read straight after the parent INSERT, since any later insert into
				' a table with an identity column would replace its value.
				sSQL += " SET " & sSQL_ReservationID & " = @@IDENTITY " & vbCrLf
				' Create new 'Reservation Entry' transaction
				sSQL += clsRMS_Transactions.GetSQL_Insert_Reservation_Transactions(eRMS_TransactionType.ResEntry, sSQL_ReservationID, typConnection)
				' Descendants are added only when the caller set _IsParentReservation; the parent
				' row is already earlier in the batch, so the descendant SELECT can copy its
				' fields.
				If typRMS_Reservations._IsParentReservation Then
					' Insert (new) Descendant Reservations
					sSQL += GetSQL_Insert_DescendantReservations(typSearchCriteria, sSQL_ReservationID, typConnection)
					' Create new (parent) 'Reservation (descendant) entry' transaction
					sSQL += clsRMS_Transactions.GetSQL_Insert_Reservation_Transactions(eRMS_TransactionType.ResEntryDescendant, sSQL_ReservationID, typConnection)
				End If
				' Nothing has run on the server until this call; every statement above is only
				' text until the whole batch is executed here.
				bRes = typConnection.dbcConnector.ExecTransaction(sSQL)
			End If

			If bRes Then
				bRes = typConnection.dbcConnector.CommitTransaction
			End If

			If Not bRes Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
				Return False
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return bRes
	End Function

	''' <summary>
	''' Builds the INSERT for one reservation. ID is left to the database, and Created and
	''' LastUpdated both take getdate() rather than the object's values. Numbers go through CStr,
	''' dates through Date2SQL and text through Str2SQL. The column list and the VALUES list pair up
	''' by position, so they must change together.
	''' </summary>
	Public Shared Function GetSQL_Insert_RMS_Reservations(ByVal typRMS_Reservations As cls_RMS_Reservations, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typRMS_Reservations
				sSQL = " INSERT INTO [RMS_Reservations] " & vbCrLf
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  [RecordID] "
				sSQL = sSQL & ", [FromDate] "
				sSQL = sSQL & ", [ToDate] "
				sSQL = sSQL & ", [ReservedByID] "
				sSQL = sSQL & ", [EnteredByID] "
				sSQL = sSQL & ", [StatusID] "
				sSQL = sSQL & ", [Created] "
				sSQL = sSQL & ", [LastUpdated] "
				sSQL = sSQL & ", [UserID] "
				sSQL = sSQL & ", [ParentResID] "
				sSQL = sSQL & ", [ReceiverID] "
				sSQL = sSQL & ", [ReceiverAddressID] "
				sSQL = sSQL & ", [ReceiverManAddress] "
				sSQL = sSQL & ", [ReceiverName] "
				sSQL = sSQL & ", [ReceiverContactName] "
				sSQL = sSQL & ", [ReceiverTelephoneNo] "
				sSQL = sSQL & ", [ReceiverAreaID] "
				sSQL = sSQL & " ) " & vbCrLf
				sSQL = sSQL & " VALUES "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  " & CStr(.RecordID)
				' The two reservation dates are written through the connector's date formatter.
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.FromDate)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ToDate)
				sSQL = sSQL & ", " & CStr(.ReservedByID)
				sSQL = sSQL & ", " & CStr(.EnteredByID)
				sSQL = sSQL & ", " & CStr(.StatusID)
				sSQL = sSQL & ", getdate() "
				sSQL = sSQL & ", getdate() "
				sSQL = sSQL & ", " & CStr(.UserID)
				sSQL = sSQL & ", " & CStr(.ParentResID)
				sSQL = sSQL & ", " & CStr(.ReceiverID)
				sSQL = sSQL & ", " & CStr(.ReceiverAddressID)
				sSQL = sSQL & ", " & CStr(.ReceiverManAddress)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverContactName)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephoneNo)
				sSQL = sSQL & ", " & CStr(.ReceiverAreaID)
				sSQL = sSQL & " ) " & vbCrLf
			End With
		Catch ex As Exception
			' On failure the returned text becomes a call to LogCriticalError carrying this
			' method's name, so the batch that includes it calls that procedure in place of the
			' INSERT.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Builds an UPDATE that rewrites every column of the row with the object's ID and stamps
	''' LastUpdated with server time.
	''' </summary>
	Public Shared Function GetSQL_Update_RMS_Reservations(ByVal typRMS_Reservations As cls_RMS_Reservations, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typRMS_Reservations
				sSQL = " UPDATE [RMS_Reservations] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & "  [RecordID] = " & CStr(.RecordID)
				sSQL = sSQL & ", [FromDate] = " & typConnection.dbcConnector.Date2SQL(.FromDate)
				sSQL = sSQL & ", [ToDate] = " & typConnection.dbcConnector.Date2SQL(.ToDate)
				sSQL = sSQL & ", [ReservedByID] = " & CStr(.ReservedByID)
				sSQL = sSQL & ", [EnteredByID] = " & CStr(.EnteredByID)
				sSQL = sSQL & ", [StatusID] = " & CStr(.StatusID)
				' Created comes from the object, not the server, so the object must carry the
				' stored creation date, as one loaded through GetRMS_Reservations does, or that
				' date is replaced.
				sSQL = sSQL & ", [Created] = " & typConnection.dbcConnector.Date2SQL(.Created)
				sSQL = sSQL & ", [LastUpdated] = getdate() "
				sSQL = sSQL & ", [UserID] = " & CStr(.UserID)
				sSQL = sSQL & ", [ParentResID] = " & CStr(.ParentResID)
				sSQL = sSQL & ", [ReceiverID] = " & CStr(.ReceiverID)
				sSQL = sSQL & ", [ReceiverAddressID] = " & CStr(.ReceiverAddressID)
				sSQL = sSQL & ", [ReceiverManAddress] = " & CStr(.ReceiverManAddress)
				sSQL = sSQL & ", [ReceiverName] = " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
				sSQL = sSQL & ", [ReceiverContactName] = " & typConnection.dbcConnector.Str2SQL(.ReceiverContactName)
				sSQL = sSQL & ", [ReceiverTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephoneNo)
				sSQL = sSQL & ", [ReceiverAreaID] = " & CStr(.ReceiverAreaID)
				' Only the row with this ID is changed; descendant rows are handled by the
				' DescendantReservations builders.
				sSQL = sSQL & " WHERE [ID] = " & CStr(.ID)
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' This statement removes only the row with the given ID; rows pointing at it through
	''' ParentResID are removed only if GetSQL_Delete_DescendantReservations is also run.
	''' </summary>
	Public Shared Function GetSQL_Delete_RMS_Reservations(ByVal typRMS_Reservations As cls_RMS_Reservations, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [RMS_Reservations] "
			sSQL = sSQL & " WHERE "
			sSQL = sSQL & " [ID] = " & CStr(typRMS_Reservations.ID)
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Selects all reservation columns under the names Populate_RMS_Reservations reads. sCondition
	''' is appended exactly as given, so it must bring its own leading WHERE, as the by-ID lookup
	''' does with " WHERE [ID] = n". An empty condition selects every row.
	''' </summary>
	Public Shared Function GetSQL_RMS_Reservations(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""

		Try
			sSQL = " SELECT "
			sSQL = sSQL & "  [ID] "
			sSQL = sSQL & ", [RecordID] "
			sSQL = sSQL & ", [FromDate] "
			sSQL = sSQL & ", [ToDate] "
			sSQL = sSQL & ", [ReservedByID] "
			sSQL = sSQL & ", [EnteredByID] "
			sSQL = sSQL & ", [StatusID] "
			sSQL = sSQL & ", [Created] "
			sSQL = sSQL & ", [LastUpdated] "
			sSQL = sSQL & ", [UserID] "
			sSQL = sSQL & ", [ParentResID] "
			sSQL = sSQL & ", [ReceiverID] "
			sSQL = sSQL & ", [ReceiverManAddress] "
			sSQL = sSQL & ", [ReceiverAddressID] "
			sSQL = sSQL & ", [ReceiverName] "
			sSQL = sSQL & ", [ReceiverContactName] "
			sSQL = sSQL & ", [ReceiverTelephoneNo] "
			sSQL = sSQL & ", [ReceiverAreaID] "
			sSQL = sSQL & " FROM [RMS_Reservations] "
			sSQL = sSQL & sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Finds another reservation on the same record that is active or signed out and whose dates
	''' overlap the criteria. The ID &lt;&gt; lReservationID test keeps the reservation being edited
	''' from matching itself. TOP 1 is used because callers only need existence or the first ID.
	''' </summary>
	Public Shared Function GetSQL_CheckRMS_Reservations(ByVal typSearchCriteria As cls_RMS_ReservationSearchCriteria, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typSearchCriteria
				sSQL = "  SELECT TOP 1 ID FROM RMS_Reservations "
				sSQL = sSQL & " WHERE RecordID = " & CStr(.lRecordID)
				sSQL = sSQL & " AND ID <> " & CStr(.lReservationID)
				sSQL = sSQL & " AND " & GetSQL_SearchCriteria(typSearchCriteria, typConnection)
			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Uses the same record and search filter as the check query but does not exclude
	''' lReservationID, and returns a single count column named ResCount.
	''' </summary>
	Public Shared Function GetSQL_CountRMS_Reservations(ByVal typSearchCriteria As cls_RMS_ReservationSearchCriteria, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typSearchCriteria
				sSQL += " SELECT Count(*) AS ResCount "
				sSQL += " FROM RMS_Reservations "
				sSQL = sSQL & " WHERE RecordID = " & CStr(.lRecordID)
				sSQL = sSQL & " AND " & GetSQL_SearchCriteria(typSearchCriteria, typConnection)
			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Looks up one reservation by ID through the string overload, which also loads its address and
	''' parent flag.
	''' </summary>
	Public Shared Function GetRMS_Reservations(ByVal lRMS_ReservationsID As Long, ByVal typConnection As clsConnectionVars) As cls_RMS_Reservations
		Dim typRMS_Reservations As New cls_RMS_Reservations
		Try
			typRMS_Reservations = GetRMS_Reservations(" WHERE [ID] = " & CStr(lRMS_ReservationsID), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return typRMS_Reservations
	End Function

	''' <summary>
	''' Fills the object from the first row only, so a clause matching several rows ignores the
	''' rest. It then loads the receiver address into ReceiverAddress and sets _IsParentReservation
	''' by asking whether any row names this ID as its parent.
	''' </summary>
	Public Shared Function GetRMS_Reservations(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_RMS_Reservations
		Dim typRMS_Reservations As New cls_RMS_Reservations()

		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_RMS_Reservations(typConnection, sSearchClause)
			typRMS_Reservations = Populate_RMS_Reservations(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
			With typRMS_Reservations
				clsAddress.GetAddress(typConnection, .ReceiverAddressID, .ReceiverAddress)
				' IsParentReservation returns False without a query when the ID is 0.
				._IsParentReservation = IsParentReservation(.ID, typConnection)
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return typRMS_Reservations
	End Function

	''' <summary>
	''' Returns the ID of the first other overlapping active or signed-out reservation on the same
	''' record, or 0 when there is none or the query fails.
	''' </summary>
	Public Shared Function GetRMS_ReservationsID(ByVal typSearchCriteria As cls_RMS_ReservationSearchCriteria, _
																  ByVal typConnection As clsConnectionVars) As Long
		Dim lRetVal As Long = 0
		Try
			Dim sSQL As String = ""
			Dim dtsList As DataSet

			sSQL = GetSQL_CheckRMS_Reservations(typSearchCriteria, typConnection)
			dtsList = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsList)
				Case DBConnector.TrueFalseErrorType.True
					'
				Case DBConnector.TrueFalseErrorType.False
					' Item returns an Object that VB converts to the Long return value on
					' assignment.
					lRetVal = dtsList.Tables(0).Rows(0).Item("ID")
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return lRetVal
	End Function

	''' <summary>
	''' Runs the same query as GetRMS_ReservationsID but reports only whether a row came back; a
	''' failed query also gives False.
	''' </summary>
	Public Shared Function CheckRMS_Reservations(ByVal typSearchCriteria As cls_RMS_ReservationSearchCriteria, _
																ByVal typConnection As clsConnectionVars) As Boolean
		Dim bRetVal As Boolean = False
		Try
			Dim sSQL As String = ""
			Dim dtsList As DataSet

			sSQL = GetSQL_CheckRMS_Reservations(typSearchCriteria, typConnection)
			dtsList = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsList)
				Case DBConnector.TrueFalseErrorType.True
					'
				Case DBConnector.TrueFalseErrorType.False
					bRetVal = True
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return bRetVal
	End Function

	''' <summary>
	''' Counts overlapping active or signed-out reservations on the record; an empty result or a
	''' failure gives 0.
	''' </summary>
	Public Shared Function CountRMS_Reservations(ByVal typSearchCriteria As cls_RMS_ReservationSearchCriteria, _
																ByVal typConnection As clsConnectionVars) As Integer
		Dim iRetVal As Integer = 0
		Try
			Dim sSQL As String = ""
			Dim dtsList As DataSet

			sSQL = GetSQL_CountRMS_Reservations(typSearchCriteria, typConnection)
			dtsList = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsList)
				Case DBConnector.TrueFalseErrorType.True
					'
				Case DBConnector.TrueFalseErrorType.False
					iRetVal = dtsList.Tables(0).Rows(0).Item("ResCount")
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return iRetVal
	End Function
#End Region

#Region "SQLs for (Ancestor/Descendant) Reservations"

	''' <summary>
	''' Returns True when at least one descendant record of the criteria's lParentID holds an active
	''' or signed-out reservation overlapping the criteria period.
	''' </summary>
	Public Shared Function CheckDescendantReservations(ByVal typSearchCriteria As cls_RMS_ReservationSearchCriteria, _
																				ByVal typConnection As clsConnectionVars) As Boolean
		Dim bRetVal As Boolean = False
		Try
			Dim sSQL As String = ""
			Dim dtsList As DataSet

			sSQL = GetSQL_DescendantReservations(typSearchCriteria, True, typConnection)
			dtsList = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsList)
				Case DBConnector.TrueFalseErrorType.True
					'
				Case DBConnector.TrueFalseErrorType.False
					bRetVal = True
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return bRetVal
	End Function

	''' <summary>
	''' Returns how many distinct records below typStatusUpdate.RecordID carry a reservation whose
	''' ParentResID equals typStatusUpdate.ParentResID.
	''' </summary>
	Public Shared Function CountDescendantsReservations(ByVal typStatusUpdate As cls_RMS_StatusUpdate, _
																		  ByVal typConnection As clsConnectionVars) As Integer
		Dim iRetVal As Integer = 0
		Try
			Dim sSQL As String = ""
			Dim dtsList As DataSet

			sSQL = GetSQL_CountDescendantsReservations(typStatusUpdate, typConnection)
			dtsList = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsList)
				Case DBConnector.TrueFalseErrorType.True
					'
				Case DBConnector.TrueFalseErrorType.False
					iRetVal = dtsList.Tables(0).Rows(0).Item("Descendants")
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return iRetVal
	End Function

	''' <summary>
	''' Copies the parent's editable fields onto every row whose ParentResID is the parent's ID.
	''' RecordID, EnteredByID, Created and ParentResID of those rows are left as they are. The
	''' update path uses this when the dates are unchanged, so the set of descendant rows stays the
	''' same.
	''' </summary>
	Public Shared Function GetSQL_Update_DescendantReservations(ByVal typRMS_Reservations As cls_RMS_Reservations, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typRMS_Reservations
				sSQL = " UPDATE [RMS_Reservations] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & "  [FromDate] = " & typConnection.dbcConnector.Date2SQL(.FromDate)
				sSQL = sSQL & ", [ToDate] = " & typConnection.dbcConnector.Date2SQL(.ToDate)
				sSQL = sSQL & ", [ReservedByID] = " & CStr(.ReservedByID)
				sSQL = sSQL & ", [StatusID] = " & CStr(.StatusID)
				sSQL = sSQL & ", [LastUpdated] = getdate() "
				sSQL = sSQL & ", [UserID] = " & CStr(.UserID)
				sSQL = sSQL & ", [ReceiverID] = " & CStr(.ReceiverID)
				sSQL = sSQL & ", [ReceiverAddressID] = " & CStr(.ReceiverAddressID)
				sSQL = sSQL & ", [ReceiverManAddress] = " & CStr(.ReceiverManAddress)
				sSQL = sSQL & ", [ReceiverName] = " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
				sSQL = sSQL & ", [ReceiverContactName] = " & typConnection.dbcConnector.Str2SQL(.ReceiverContactName)
				sSQL = sSQL & ", [ReceiverTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephoneNo)
				sSQL = sSQL & ", [ReceiverAreaID] = " & CStr(.ReceiverAreaID)
				sSQL = sSQL & " WHERE  [ParentResID] = " & CStr(.ID)
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function
	''' <summary>
	''' Builds an INSERT ... SELECT that adds one row for each descendant record of lParentID not
	''' already reserved in the criteria period. All other fields are copied from the parent row
	''' identified by sSQL_ReservationID. That ID arrives as text, so it can be a number or a T-SQL
	''' variable name.
	''' </summary>
	Public Shared Function GetSQL_Insert_DescendantReservations(ByVal typSearchCriteria As cls_RMS_ReservationSearchCriteria, ByVal sSQL_ReservationID As String, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = sSQL & " INSERT INTO RMS_Reservations " & vbCrLf
			sSQL = sSQL & "   ( RecordID " & vbCrLf
			sSQL = sSQL & "   , FromDate " & vbCrLf
			sSQL = sSQL & "   , ToDate " & vbCrLf
			sSQL = sSQL & "   , ReservedByID " & vbCrLf
			sSQL = sSQL & "   , EnteredByID " & vbCrLf
			sSQL = sSQL & "   , StatusID " & vbCrLf
			sSQL = sSQL & "   , Created " & vbCrLf
			sSQL = sSQL & "   , LastUpdated " & vbCrLf
			sSQL = sSQL & "   , UserID " & vbCrLf
			sSQL = sSQL & "   , ParentResID " & vbCrLf
			sSQL = sSQL & "   , ReceiverID " & vbCrLf
			sSQL = sSQL & "   , ReceiverAddressID " & vbCrLf
			sSQL = sSQL & "   , ReceiverManAddress " & vbCrLf
			sSQL = sSQL & "   , ReceiverName " & vbCrLf
			sSQL = sSQL & "   , ReceiverContactName " & vbCrLf
			' ReceiverAreaID comes before ReceiverTelephoneNo here and in the SELECT below; the
			' two lists pair up by position, so they must change together.
			sSQL = sSQL & "   , ReceiverAreaID " & vbCrLf
			sSQL = sSQL & "   , ReceiverTelephoneNo ) " & vbCrLf
			sSQL = sSQL & " SELECT " & vbCrLf
			sSQL = sSQL & " 	  Descendants.[RecordID] " & vbCrLf
			sSQL = sSQL & " 	, Parent.[FromDate] " & vbCrLf
			sSQL = sSQL & " 	, Parent.[ToDate] " & vbCrLf
			sSQL = sSQL & " 	, Parent.[ReservedByID] " & vbCrLf
			sSQL = sSQL & " 	, Parent.[EnteredByID] " & vbCrLf
			sSQL = sSQL & " 	, Parent.[StatusID] " & vbCrLf
			sSQL = sSQL & " 	, Parent.[Created] " & vbCrLf
			sSQL = sSQL & " 	, Parent.[LastUpdated] " & vbCrLf
			sSQL = sSQL & " 	, Parent.[UserID] " & vbCrLf
			' ParentResID is filled from the ID argument rather than from the parent row's own
			' ParentResID, which links each new row to this parent.
			sSQL = sSQL & " 	, " & sSQL_ReservationID & " AS [ParentResID] " & vbCrLf
			sSQL = sSQL & " 	, Parent.[ReceiverID] " & vbCrLf
			sSQL = sSQL & " 	, Parent.[ReceiverAddressID] " & vbCrLf
			sSQL = sSQL & " 	, Parent.[ReceiverManAddress] " & vbCrLf
			sSQL = sSQL & " 	, Parent.[ReceiverName] " & vbCrLf
			sSQL = sSQL & " 	, Parent.[ReceiverContactName] " & vbCrLf
			sSQL = sSQL & " 	, Parent.[ReceiverAreaID] " & vbCrLf
			sSQL = sSQL & " 	, Parent.[ReceiverTelephoneNo] " & vbCrLf
			sSQL = sSQL & " FROM	( " & vbCrLf
			sSQL = sSQL & " 	SELECT RecordID " & vbCrLf
			sSQL = sSQL & " 	FROM dbo.RMS_GetDescendants(" & CStr(typSearchCriteria.lParentID) & ",0) " & vbCrLf
			' NOT IN drops descendant records that already have an active or signed-out
			' reservation overlapping the period. For example, with descendants 11, 12 and 13 and
			' record 12 already reserved in that range, rows are inserted for 11 and 13 only.
			sSQL = sSQL & " 	WHERE RecordID NOT IN ( " & vbCrLf
			sSQL = sSQL & "       SELECT RecordID " & vbCrLf
			sSQL = sSQL & "       FROM  RMS_Reservations " & vbCrLf
			sSQL = sSQL & "       WHERE " & GetSQL_SearchCriteria(typSearchCriteria, typConnection)
			sSQL = sSQL & "   ) " & vbCrLf
			sSQL = sSQL & " ) AS Descendants" & vbCrLf
			' The join condition does not mention Descendants, so the one parent row is paired
			' with every descendant record. The parent must therefore already exist earlier in the
			' batch; if no row has that ID, the parent columns come out null.
			sSQL = sSQL & " LEFT JOIN RMS_Reservations AS Parent ON Parent.ID = " & sSQL_ReservationID & vbCrLf

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Removes every row whose ParentResID is the given ID; the update path runs it before the
	''' descendant insert so rebuilt rows are not added next to the old ones.
	''' </summary>
	Public Shared Function GetSQL_Delete_DescendantReservations(ByVal lParentResID As Long, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [RMS_Reservations] "
			sSQL = sSQL & " WHERE [ParentResID] = " & CStr(lParentResID)
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function


	''' <summary>
	''' Lists reservations on descendant records of lParentID that match the criteria, with TOP 1
	''' when bCheck is set. The join is LEFT, but the WHERE tests reservation columns, so descendant
	''' records without a reservation yield nulls that fail those tests and drop out.
	''' </summary>
	Public Shared Function GetSQL_DescendantReservations(ByVal typSearchCriteria As cls_RMS_ReservationSearchCriteria, ByVal bCheck As Boolean, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = sSQL & " SELECT "
			If bCheck Then sSQL = sSQL & " TOP 1 "
			sSQL = sSQL & "  RMS_Reservations.[ID] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[RecordID] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[FromDate] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[ToDate] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[ReservedByID] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[EnteredByID] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[StatusID] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[Created] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[LastUpdated] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[UserID] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[ParentResID] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[ReceiverID] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[ReceiverManAddress] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[ReceiverAddressID] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[ReceiverName] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[ReceiverContactName] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[ReceiverTelephoneNo] " & vbCrLf
			sSQL = sSQL & ", RMS_Reservations.[ReceiverAreaID] " & vbCrLf

			With typSearchCriteria
				sSQL = sSQL & " FROM	dbo.RMS_GetDescendants(" & CStr(.lParentID) & ",0) AS Descendants " & vbCrLf
				sSQL = sSQL & " LEFT JOIN RMS_Reservations ON RMS_Reservations.RecordID = Descendants.RecordID " & vbCrLf
				sSQL = sSQL & " WHERE " & GetSQL_SearchCriteria(typSearchCriteria, typConnection) & vbCrLf
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function
	''' <summary>
	''' Builds the shared filter without a leading WHERE: status is active or signed out, and the
	''' stored period overlaps the criteria period through five alternatives. These cover starting
	''' before and ending inside, starting inside and ending after, a start inside, an end inside,
	''' and an exact match.
	''' </summary>
	Public Shared Function GetSQL_SearchCriteria(ByVal typSearchCriteria As cls_RMS_ReservationSearchCriteria, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typSearchCriteria
				sSQL = sSQL & "      ( StatusID = " & CStr(.lResStatusID_Active)
				sSQL = sSQL & "     OR StatusID = " & CStr(.lResStatusID_SignedOut) & " ) " & vbCrLf
				' Take criteria days 10..20. A stored 5..15 matches the first test; 15..25 matches
				' the second and third; 10..15 matches the fourth; 10..20 matches the fifth.
				' Stored 20..25 and 1..10 match none, so periods that only touch at an end do not
				' count as overlapping.
				sSQL = sSQL & " AND (( FromDate     <  " & typConnection.dbcConnector.Date2SQL(.dteFromDate)
				sSQL = sSQL & "        AND ToDate   >  " & typConnection.dbcConnector.Date2SQL(.dteFromDate) & vbCrLf
				sSQL = sSQL & " ) OR ( FromDate     <  " & typConnection.dbcConnector.Date2SQL(.dteToDate)
				sSQL = sSQL & "        AND ToDate   >  " & typConnection.dbcConnector.Date2SQL(.dteToDate) & vbCrLf
				sSQL = sSQL & " ) OR ( FromDate     >  " & typConnection.dbcConnector.Date2SQL(.dteFromDate)
				sSQL = sSQL & "        AND FromDate <  " & typConnection.dbcConnector.Date2SQL(.dteToDate) & vbCrLf
				sSQL = sSQL & " ) OR ( ToDate       >  " & typConnection.dbcConnector.Date2SQL(.dteFromDate)
				sSQL = sSQL & "        AND ToDate   <  " & typConnection.dbcConnector.Date2SQL(.dteToDate) & vbCrLf
				sSQL = sSQL & " ) OR ( FromDate     =  " & typConnection.dbcConnector.Date2SQL(.dteFromDate)
				sSQL = sSQL & "        AND ToDate   =  " & typConnection.dbcConnector.Date2SQL(.dteToDate) & vbCrLf
				sSQL = sSQL & " )) "
				' For an existing reservation (ID above 0) its own descendant rows are excluded,
				' so a reservation is not counted as conflicting with its own descendants.
				If .lReservationID > 0 Then
					sSQL = sSQL & " AND    ParentResID <>  " & CStr(.lReservationID)
				End If
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Selects IDs of rows whose ParentResID is lReservationID; bCheck trims the result to TOP 1
	''' for existence tests.
	''' </summary>
	Public Shared Function GetSQL_GetDescendantReservations(ByVal lReservationID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bCheck As Boolean = False) As String
		Dim sSQL As String = ""

		Try
			sSQL = sSQL & " SELECT "
			If bCheck Then sSQL = sSQL & " TOP 1 "
			sSQL = sSQL & "   RMS_Reservations.[ID] " & vbCrLf
			sSQL = sSQL & " FROM	RMS_Reservations " & vbCrLf
			sSQL = sSQL & " WHERE ParentResID = " & CStr(lReservationID) & vbCrLf
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Selecting from RMS_Records with IN counts each record once, even when several reservations
	''' with this parent point at the same record.
	''' </summary>
	Public Shared Function GetSQL_CountDescendantsReservations(ByVal typStatusUpdate As cls_RMS_StatusUpdate, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typStatusUpdate
				sSQL = sSQL & " SELECT  "
				sSQL = sSQL & "     COUNT(*) AS [Descendants] "
				sSQL = sSQL & " FROM RMS_Records " & vbCrLf
				sSQL = sSQL & " WHERE ID IN " & vbCrLf
				sSQL = sSQL & "   ( SELECT RMS_Reservations.RecordID " & vbCrLf
				sSQL = sSQL & "     FROM RMS_Reservations " & vbCrLf
				sSQL = sSQL & "     INNER JOIN dbo.RMS_GetDescendants(" & CStr(.RecordID) & ", 0) AS Descendants "
				sSQL = sSQL & "         ON Descendants.RecordID = RMS_Reservations.RecordID " & vbCrLf
				sSQL = sSQL & "     WHERE ParentResID = " & CStr(.ParentResID)
				sSQL = sSQL & "   )" & vbCrLf
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Returns True when any RMS_Records row carries ReservationID equal to lReservationID; an
	''' empty result or a failure gives False.
	''' </summary>
	Public Shared Function CheckProcessedReservations(ByVal lReservationID As Long, _
																		ByVal typConnection As clsConnectionVars) As Boolean
		Dim bRetVal As Boolean = False
		Try
			Dim sSQL As String = ""
			Dim dtsList As DataSet

			sSQL = GetSQL_CheckProcessedReservations(lReservationID, typConnection)
			dtsList = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsList)
				Case DBConnector.TrueFalseErrorType.True
					'
				Case DBConnector.TrueFalseErrorType.False
					bRetVal = True
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return bRetVal
	End Function
	Public Shared Function GetSQL_CheckProcessedReservations(ByVal lReservationID As Long, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = sSQL & " SELECT TOP 1 "
			sSQL = sSQL & "   RMS_Records.[ID] " & vbCrLf
			sSQL = sSQL & " FROM	RMS_Records " & vbCrLf
			sSQL = sSQL & " WHERE ReservationID = " & CStr(lReservationID) & vbCrLf
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Returns True when record lRecordID holds an active or signed-out reservation whose
	''' ParentResID is above 0, that is, a row created under some parent reservation.
	''' </summary>
	Public Shared Function CheckParentReservations(ByVal lRecordID As Long, _
																		ByVal typConnection As clsConnectionVars) As Boolean
		Dim bRetVal As Boolean = False
		Try
			Dim sSQL As String = ""
			Dim dtsList As DataSet

			sSQL = GetSQL_CheckParentReservations(lRecordID, typConnection)
			dtsList = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsList)
				Case DBConnector.TrueFalseErrorType.True
					'
				Case DBConnector.TrueFalseErrorType.False
					bRetVal = True
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return bRetVal
	End Function
	Public Shared Function GetSQL_CheckParentReservations(ByVal lRecordID As Long, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = sSQL & " SELECT TOP 1 "
			sSQL = sSQL & "   RMS_Reservations.[ID] " & vbCrLf
			sSQL = sSQL & " FROM	RMS_Reservations " & vbCrLf
			sSQL = sSQL & " WHERE RecordID = " & CStr(lRecordID) & vbCrLf
			sSQL = sSQL & " AND   ParentResID > 0 " & vbCrLf
			' The active and signed-out status IDs are looked up by enum through
			' clsRMS_ReservationStatusVar each time this text is built, rather than taken from
			' search criteria.
			sSQL = sSQL & " AND ( StatusID = " & CStr(clsRMS_ReservationStatusVar.GetStatusID(eRMS_ReservationStatus.Active, typConnection))
			sSQL = sSQL & "    OR StatusID = " & CStr(clsRMS_ReservationStatusVar.GetStatusID(eRMS_ReservationStatus.SignedOut, typConnection))
			sSQL = sSQL & "    ) " & vbCrLf
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function
	''' <summary>
	''' Returns True when any row names lReservationID as its ParentResID; an ID of 0 returns False
	''' without a query.
	''' </summary>
	Public Shared Function IsParentReservation(ByVal lReservationID As Long, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bRetVal As Boolean = False

		Try
			If lReservationID = 0 Then
				Return False
			End If

			Dim sSQL As String = ""
			Dim dtsList As DataSet

			sSQL = GetSQL_GetDescendantReservations(lReservationID, typConnection, True)
			dtsList = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsList)
				Case DBConnector.TrueFalseErrorType.True
					'
				Case DBConnector.TrueFalseErrorType.False
					bRetVal = True
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return bRetVal
	End Function

#End Region

End Class
