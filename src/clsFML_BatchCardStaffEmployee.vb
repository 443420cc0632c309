''' <summary>
''' Shared data access for FML_BatchCardStaffEmployee. Errors go to typConnection.chlHandler and are
''' never rethrown, so callers see defaults, False or a LogCriticalError statement instead of an
''' exception.
''' </summary>
Public Class clsFML_BatchCardStaffEmployee
	
	#Region "Populate Typ from DB Functions"
	
	''' <summary>
	''' Populates class cls_FML_BatchCardStaffEmployee from a supplied dataview
	''' </summary>
	''' <param name="dtvView">dataview to populate cls_FML_BatchCardStaffEmployee from</param>
	''' <returns>Populated cls_FML_BatchCardStaffEmployee class</returns>
	Public Shared Function Populate_FML_BatchCardStaffEmployee(ByVal dtvView As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_BatchCardStaffEmployee
		Dim typFML_BatchCardStaffEmployee As New cls_FML_BatchCardStaffEmployee
		
		Try
			
			If Not (dtvView Is Nothing) Then
				
				If dtvView.Count > 0 Then
					' An lRow past the end throws, and the catch reports it and returns the
					' default object.
					With dtvView.Item(lRow)
						
						' Val on ToString turns a DBNull into 0 instead of throwing, because
						' DBNull converts to an empty string.
						typFML_BatchCardStaffEmployee.ID = Val(.Item("ID").ToString)
						typFML_BatchCardStaffEmployee.BatchCardStaffID = Val(.Item("BatchCardStaffID").ToString)
						' EmployeeID is cast directly rather than through Val, so a NULL here
						' throws. The catch then returns the object with only ID and
						' BatchCardStaffID filled, so rows passed in need a non-null EmployeeID.
						typFML_BatchCardStaffEmployee.EmployeeID = .Item("EmployeeID")
						' NULL dates are skipped, which leaves the field at the Date default of 1
						' January 0001.
						If Not IsDBNull(.Item("StartDateTime")) Then typFML_BatchCardStaffEmployee.StartDateTime = .Item("StartDateTime")
						If Not IsDBNull(.Item("EndDateTime")) Then typFML_BatchCardStaffEmployee.EndDateTime = .Item("EndDateTime")
						If Not IsDBNull(.Item("DateCreated")) Then typFML_BatchCardStaffEmployee.DateCreated = .Item("DateCreated")
						typFML_BatchCardStaffEmployee.CreatedByID = Val(.Item("CreatedByID").ToString)
						If Not IsDBNull(.Item("DateUpdated")) Then typFML_BatchCardStaffEmployee.DateUpdated = .Item("DateUpdated")
						typFML_BatchCardStaffEmployee.UpdatedByID = Val(.Item("UpdatedByID").ToString)
						
					End With
				End If
				
			End If
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try
		
		' Always returns an object and never Nothing. When no row is found, its ID stays 0.
		Return typFML_BatchCardStaffEmployee
		
	End Function
	
	''' <summary>
	''' Populates class cls_FML_BatchCardStaffEmployee from a supplied dataset
	''' </summary>
	''' <param name="dtsDataset">dataset to populate cls_FML_BatchCardStaffEmployee from</param>
	''' <returns>Populated cls_FML_BatchCardStaffEmployee class</returns>
	Public Shared Function Populate_FML_BatchCardStaffEmployee(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_BatchCardStaffEmployee
		Dim typFML_BatchCardStaffEmployee As New cls_FML_BatchCardStaffEmployee
		
		Try
			
			' DatasetIsEmpty is called twice. Error reports the connector's last exception, False
			' populates from the first table, and any other result leaves the object at its
			' defaults.
			If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) <> DBConnector.TrueFalseErrorType.Error Then
				If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.False Then
					typFML_BatchCardStaffEmployee = Populate_FML_BatchCardStaffEmployee(dtsDataset.Tables(0).DefaultView, typConnection, lRow)
				End If
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
			End If
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try
		
		Return typFML_BatchCardStaffEmployee
		
	End Function
	
	''' <summary>
	''' Updates a cls_FML_BatchCardStaffEmployee record in the database
	''' </summary>
	''' <param name="typFML_BatchCardStaffEmployee">Populated cls_FML_BatchCardStaffEmployee class to update</param>
	''' <returns>T/F for the update success of the cls_FML_BatchCardStaffEmployee object in the DB as a T/F value</returns>
	Public Shared Function UpdateFML_BatchCardStaffEmployee(ByVal typFML_BatchCardStaffEmployee As cls_FML_BatchCardStaffEmployee, ByVal typConnection As clsConnectionVars) As Boolean
		Dim sSQL As String = ""
		Dim blnReturn As Boolean = False
		
		Try
			
			sSQL = GetSQL_Update_FML_BatchCardStaffEmployee(typFML_BatchCardStaffEmployee, typConnection)
			blnReturn = typConnection.dbcConnector.ExecSQL(sSQL)
			
			' ExecSQL reports failure by returning False, and the error is then taken from the
			' connector. An exception also leaves the result False.
			If blnReturn = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
			End If
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try
		
		Return blnReturn
		
	End Function
	
	''' <summary>
	''' Inserts a cls_FML_BatchCardStaffEmployee record in the database
	''' </summary>
	''' <param name="typFML_BatchCardStaffEmployee">Populated cls_FML_BatchCardStaffEmployee class to be inserted</param>
	''' <returns>T/F for the insertion success of the cls_FML_BatchCardStaffEmployee object into the DB as a T/F value</returns>
	Public Shared Function InsertFML_BatchCardStaffEmployee(ByVal typFML_BatchCardStaffEmployee As cls_FML_BatchCardStaffEmployee, ByVal typConnection As clsConnectionVars) As Boolean
		Dim sSQL As String = ""
		Dim blnReturn As Boolean = False
		
		Try
			
			sSQL = GetSQL_Insert_FML_BatchCardStaffEmployee(typFML_BatchCardStaffEmployee, typConnection)
			blnReturn = typConnection.dbcConnector.ExecSQL(sSQL)
			
			If blnReturn = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
			End If
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try
		
		Return blnReturn
		
	End Function
	
	''' <summary>
	''' requires a fully complete cls_FML_BatchCardStaffEmployee object and will delete this record from the database
	''' </summary>
	''' <param name="typFML_BatchCardStaffEmployee">Populated cls_FML_BatchCardStaffEmployee class representing the record to delete</param>
	Public Shared Function DeleteFML_BatchCardStaffEmployee(ByVal typFML_BatchCardStaffEmployee As cls_FML_BatchCardStaffEmployee, ByVal typConnection As clsConnectionVars) As Boolean
		Dim sSQL As String = ""
		Dim blnReturn As Boolean = False
		
		Try
			
			sSQL = GetSQL_Delete_FML_BatchCardStaffEmployee(typFML_BatchCardStaffEmployee, typConnection)
			blnReturn = typConnection.dbcConnector.ExecSQL(sSQL)
			
			If blnReturn = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
			End If
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try
		
		Return blnReturn
		
	End Function
	
	#End Region
	
	#Region "SQL Builder Functions"
	
	''' <summary>
	''' Creates the SQL statement to Insert cls_FML_BatchCardStaffEmployee into the database
	''' </summary>
	''' <param name="typFML_BatchCardStaffEmployee">Populated cls_FML_BatchCardStaffEmployee class to build the Insert SQL for</param>
	''' <returns>SQL statement as a string</returns>
	Public Shared Function GetSQL_Insert_FML_BatchCardStaffEmployee(ByVal typFML_BatchCardStaffEmployee As cls_FML_BatchCardStaffEmployee, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		
		Try
			
			With typFML_BatchCardStaffEmployee
				
				' ID is not in the column list, so the table must generate it. ExecSQL returns
				' only a Boolean, so the new ID is not written back to the object.
				sSQL = " INSERT INTO [FML_BatchCardStaffEmployee] "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  [BatchCardStaffID] "
				sSQL = sSQL & ", [EmployeeID] "
				sSQL = sSQL & ", [StartDateTime] "
				sSQL = sSQL & ", [EndDateTime] "
				sSQL = sSQL & ", [DateCreated] "
				sSQL = sSQL & ", [CreatedByID] "
				sSQL = sSQL & ", [DateUpdated] "
				sSQL = sSQL & ", [UpdatedByID] "
				sSQL = sSQL & " ) "
				sSQL = sSQL & " VALUES "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  " & .BatchCardStaffID
				sSQL = sSQL & ", " & .EmployeeID
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.StartDateTime)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.EndDateTime)
				' DateCreated and DateUpdated both use the server clock, and both user columns
				' take the current UserID. The object's own values for these fields are ignored.
				sSQL = sSQL & ", GETDATE() "
				sSQL = sSQL & ", " & typConnection.chlHandler.UserID
				sSQL = sSQL & ", GETDATE()"
				sSQL = sSQL & ", " & typConnection.chlHandler.UserID
				sSQL = sSQL & " ) "
				
			End With
			
		Catch ex As Exception
			' On failure the returned text is a LogCriticalError call, so the caller's ExecSQL
			' runs that procedure instead of the insert.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try
		
		Return sSQL
		
	End Function
	
	''' <summary>
	''' Creates the SQL statement to update cls_FML_BatchCardStaffEmployee in the database
	''' </summary>
	''' <param name="typFML_BatchCardStaffEmployee">Populated cls_FML_BatchCardStaffEmployee class to build the Update SQL for</param>
	''' <returns>SQL statement as string</returns>
	Public Shared Function GetSQL_Update_FML_BatchCardStaffEmployee(ByVal typFML_BatchCardStaffEmployee As cls_FML_BatchCardStaffEmployee, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		
		Try
			
			With typFML_BatchCardStaffEmployee
				
				sSQL = " UPDATE [FML_BatchCardStaffEmployee] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & "  [BatchCardStaffID] = " & .BatchCardStaffID
				sSQL = sSQL & ", [EmployeeID] = " & .EmployeeID
				sSQL = sSQL & ", [StartDateTime] = " & typConnection.dbcConnector.Date2SQL(.StartDateTime)
				sSQL = sSQL & ", [EndDateTime] = " & typConnection.dbcConnector.Date2SQL(.EndDateTime)
				' The created values are written back from the object, so it should hold what was
				' loaded from the row. UpdatedByID and DateUpdated come from the current user and
				' the server clock instead.
				sSQL = sSQL & ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
				sSQL = sSQL & ", [CreatedByID] = " & .CreatedByID
				sSQL = sSQL & ", [DateUpdated] = GETDATE() "
				sSQL = sSQL & ", [UpdatedByID] = " & typConnection.chlHandler.UserID
				' The row is picked by ID alone, so ID must be that of an existing record.
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = "
				sSQL = sSQL & .ID
				
			End With
			
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try
		
		Return sSQL
		
	End Function
	
	''' <summary>
	''' Creates the SQL statement to Delete cls_FML_BatchCardStaffEmployee in the database
	''' </summary>
	''' <param name="typFML_BatchCardStaffEmployee">Populated cls_FML_BatchCardStaffEmployee class to build the Delete SQL for</param>
	''' <returns>SQL statement as string</returns>
	Public Shared Function GetSQL_Delete_FML_BatchCardStaffEmployee(ByVal typFML_BatchCardStaffEmployee As cls_FML_BatchCardStaffEmployee, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		
		Try
			
			' Only ID picks the row; the other fields of the object are not read.
			sSQL = " DELETE [FML_BatchCardStaffEmployee] "
			sSQL = sSQL & " WHERE "
			sSQL = sSQL & " [ID] = " & typFML_BatchCardStaffEmployee.ID
			
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try
		
		Return sSQL
		
	End Function
	
	''' <summary>
	''' gets SQL to get cls_FML_BatchCardStaffEmployee's from database
	''' </summary>
    ''' <returns>sql string to get cls_FML_BatchCardStaffEmployee</returns>
	Public Shared Function GetSQL_FML_BatchCardStaffEmployee(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""
          
		Try
			
			sSQL = " SELECT "
			sSQL = sSQL & "  [ID] "
			sSQL = sSQL & ", [BatchCardStaffID] "
			sSQL = sSQL & ", [EmployeeID] "
			sSQL = sSQL & ", [StartDateTime] "
			sSQL = sSQL & ", [EndDateTime] "
			sSQL = sSQL & ", [DateCreated] "
			sSQL = sSQL & ", [CreatedByID] "
			sSQL = sSQL & ", [DateUpdated] "
			sSQL = sSQL & ", [UpdatedByID] "
			sSQL = sSQL & " FROM [FML_BatchCardStaffEmployee] "
			' sCondition is appended as it stands, so it must begin with a space, e.g. " WHERE
			' [ID] = 5". An empty condition returns every row.
			sSQL = sSQL & sCondition
			
		Catch ex As Exception
			' On failure this returns the LogCriticalError call, so GetDataSet runs that procedure
			' instead of the select.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try
		
		Return sSQL
		
	End Function

        #End Region

	#Region "DB Accessors"

	''' <summary>
	''' Gets a populated cls_FML_BatchCardStaffEmployee for a given ID
	''' </summary>
	''' <param name="lFML_BatchCardStaffEmployeeID">ID of cls_FML_BatchCardStaffEmployee to Return</param>
	''' <returns>Populated cls_FML_BatchCardStaffEmployee class</returns>
	Public Shared Function GetFML_BatchCardStaffEmployee(ByVal lFML_BatchCardStaffEmployeeID As Long, ByVal typConnection As clsConnectionVars) As cls_FML_BatchCardStaffEmployee
		
		Dim typFML_BatchCardStaffEmployee As New cls_FML_BatchCardStaffEmployee
		
		Try
			
			' Looks up the record by ID through the search-clause overload; an ID with no row
			' returns the default object.
			typFML_BatchCardStaffEmployee = GetFML_BatchCardStaffEmployee(" WHERE [ID] = " & lFML_BatchCardStaffEmployeeID, typConnection)
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try
		
		Return typFML_BatchCardStaffEmployee
		
	End Function
	''' <summary>
	''' Get FML_BatchCardStaffEmployees for given details
	''' </summary>
	''' <param name="dtShiftStartDateTime">Shift Start Datetime</param>
	''' <param name="lWorkCentreID">Work Centre ID</param>
	''' <param name="lShiftID">Shift ID</param>
	Public Shared Function GetFML_BatchCardStaffEmployees(dtShiftStartDateTime As Date, lWorkCentreID As Long, lShiftID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_FML_BatchCardStaffEmployee)

		Dim typStaffEmps As New List(Of cls_FML_BatchCardStaffEmployee)

		Try

			Dim typStaff As cls_FML_BatchCardStaffEmployee
			Dim dtsDS As DataSet
			Dim sSql As String = ""

			' BCS.ID is aliased to BatchCardStaffID and BCSE.ID stays as ID, so the names match
			' the columns Populate_FML_BatchCardStaffEmployee reads. WarehouseID, WorkCentreID and
			' the other staff columns are not read into the result.
			sSql = " SELECT BCS.[ID] AS BatchCardStaffID"
			sSql &= " ,[WarehouseID]"
			sSql &= " ,[WorkCentreID]"
			sSql &= " ,[ShiftID]"
			sSql &= " ,[BatchCardID]"
			sSql &= " ,[ShiftStartDate]"
			sSql &= " ,BCSE.ID"
			sSql &= " ,BCSE.EmployeeID "
			sSql &= " ,BCSE.StartDateTime "
			sSql &= " ,BCSE.EndDateTime "
			sSql &= " ,BCSE.DateCreated "
			sSql &= " ,BCSE.CreatedByID "
			sSql &= " ,BCSE.DateUpdated "
			sSql &= " ,BCSE.UpdatedByID "
			sSql &= " FROM [FML_BatchCardStaff] BCS"
			sSql &= " LEFT JOIN FML_BatchCardStaffEmployee BCSE ON BCSE.BatchCardStaffID = BCS.ID"
			' This is an equality match, so the shift start must equal the stored ShiftStartDate
			' exactly.
			sSql &= " WHERE ShiftStartDate = " & typConnection.dbcConnector.Date2SQL(dtShiftStartDateTime)
			sSql &= " AND WorkCentreID = " & lWorkCentreID.ToString
			sSql &= " AND ShiftID = " & lShiftID.ToString
			' Drops joined rows with no employee or an EmployeeID of 0. This also keeps NULLs away
			' from the direct EmployeeID read in Populate_FML_BatchCardStaffEmployee.
			sSql &= " AND ISNULL(BCSE.EmployeeID,0) > 0 "

			Dim iRow As Integer
			dtsDS = typConnection.dbcConnector.GetDataSet(sSql)
			typStaffEmps.Clear()

			' Each call re-checks the whole dataset and reads row iRow from Tables(0). No rows
			' gives an empty list, and an exception part way through returns the rows added so
			' far.
			For iRow = 0 To dtsDS.Tables(0).Rows.Count - 1
				typStaff = Populate_FML_BatchCardStaffEmployee(dtsDS, typConnection, iRow)
				typStaffEmps.Add(typStaff)
			Next

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return typStaffEmps
	End Function
	''' <summary>
	''' Populate cls_FML_BatchCardStaffEmployee object from DB row
	''' </summary>
	''' <param name="sSearchClause">Condition to return only the desired cls_FML_BatchCardStaffEmployee</param>
	''' <returns>Populated cls_FML_BatchCardStaffEmployee class</returns>
	''' <remarks>can be any valid SearchCondition which will return a single cls_FML_BatchCardStaffEmployee</remarks>
	Public Shared Function GetFML_BatchCardStaffEmployee(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FML_BatchCardStaffEmployee
		
		Dim typFML_BatchCardStaffEmployee As New cls_FML_BatchCardStaffEmployee
		
		Try
			
			Dim sSQL As String = ""
			sSQL = GetSQL_FML_BatchCardStaffEmployee(typConnection, sSearchClause)
			' Only row 0 is used. Extra matches are ignored, and no match gives the default object
			' with ID 0.
			typFML_BatchCardStaffEmployee = Populate_FML_BatchCardStaffEmployee(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try
		
		Return typFML_BatchCardStaffEmployee
		
	End Function
	
	#End Region
	
End Class
