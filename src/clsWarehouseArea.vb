' Reads, checks, inserts and updates rows of the WMS_WHArea table by building SQL text and running
' it through the connector held on the clsConnectionVars argument. GetSQL_WMS_WHArea supplies the
' column list for both the lookup and the existence check. Populate_WMS_WHArea maps one result row
' into a cls_WMS_WHArea, and the Populate helpers then fill its code and description fields from
' the warehouse, parameter and principal lookups. Errors go to the connection's handler instead of
' being raised, so callers receive a default object, False or a substitute SQL string. The class
' also answers iGetDetails lookups and creates and finds the per-warehouse area coded DEFAULT.
Imports DBConnector
Imports AdvancedTextBox

''' <summary>
''' Keeps no state of its own; every member except the interface method GetDetails is Shared and
''' takes its connection as an argument.
''' </summary>
Public Class clsWarehouseArea 

	Implements iGetDetails

	' Get the details of a WMSWHArea.
	Public Shared Function GetWMS_WHArea(ByVal lWMS_WHAreaID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_WHArea

		' Created up front so that a failed lookup still returns an object, with its fields at
		' their defaults.
		Dim typWMS_WHArea As New cls_WMS_WHArea

		Try

			' The ID is turned into a WHERE clause and handed to the String overload; for example,
			' 42 gives " WHERE [ID] = 42".
			typWMS_WHArea = GetWMS_WHArea(" WHERE [ID] = " & lWMS_WHAreaID, typConnection)

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return typWMS_WHArea

	End Function

	' Get the details of a WMSWHArea.
	Public Shared Function GetWMS_WHArea(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_WHArea

		Dim typWMS_WHArea As New cls_WMS_WHArea

		Try

			' Only row 0 of the result is mapped, so if the clause matches several rows the rest
			' are ignored.
			Dim sSQL As String = ""

			' Generate SQL
			sSQL = GetSQL_WMS_WHArea(typConnection, sSearchClause)

			' Populate from dataset.
			typWMS_WHArea = Populate_WMS_WHArea(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

			' These lookups run after the row is mapped because they read WarehouseID,
			' TemperatureZoneID, PrincipalID and DGClassID from it. Each catches its own errors,
			' so one failed lookup does not stop the ones after it.
			PopulateWarehouse(typWMS_WHArea, typConnection)
			PopulateTemperatureZone(typWMS_WHArea, typConnection)
			PopulatePrincipal(typWMS_WHArea, typConnection)
			PopulateDGClass(typWMS_WHArea, typConnection)

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return typWMS_WHArea

	End Function

	' Check to see if exists.
	Public Shared Function IsExist_WarehouseArea(ByVal sAreaCode As String, ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

		Try

			Dim sSQL As String = ""
			Dim sSearchClause As String = ""

			' Matches the area code within one warehouse and leaves out the row whose ID is
			' lExceptID. Passing the edited row's own ID keeps an unchanged code from counting as
			' a duplicate of itself, while the default 0 leaves out only a row with ID 0.
			sSearchClause = " WHERE AreaCode = " & typConnection.dbcConnector.Str2SQL(sAreaCode)
			sSearchClause = sSearchClause & " AND ID <> " & lExceptID
			sSearchClause = sSearchClause & " AND WarehouseID = " & lWarehouseID

			' Generate SQL
			sSQL = GetSQL_WMS_WHArea(typConnection, sSearchClause)

			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			' DatasetIsEmpty reports True for no rows, False when rows exist and Error when the
			' query failed. The Error case logs the problem and falls through to the final Return
			' False.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

				Case TrueFalseErrorType.Error
					' Error - Get Dataset
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

				Case TrueFalseErrorType.True
					' Doesn't Exist.
					Return False

				Case TrueFalseErrorType.False
					' Exists
					Return True

			End Select

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		' Reached after any error, so a failed query reads the same as an area that does not
		' exist.
		Return False

	End Function

	' Populate the Structure from a dataset
	Public Shared Function Populate_WMS_WHArea(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_WHArea

		' Returned unchanged, with default fields, when the dataset is empty, fails, or lRow is
		' past the last row (that indexer throws before any field is set).
		Dim typWMS_WHArea As New cls_WMS_WHArea

		Try

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

				Case TrueFalseErrorType.Error
					' Error - Get Dataset
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

				Case TrueFalseErrorType.True
					' Doesn't Exist.

				Case TrueFalseErrorType.False
					' Exists

					' Return the values in the fields.
					With dtsDataset.Tables(0).Rows(lRow)
						' AreaCode and Description go through ToString, so a DBNull becomes an
						' empty string. LastUpdated is set only when it is not null and otherwise
						' keeps the object's default.
						typWMS_WHArea.ID = .Item("ID")
						typWMS_WHArea.WarehouseID = .Item("WarehouseID")
						typWMS_WHArea.AreaCode = .Item("AreaCode").ToString()
						typWMS_WHArea.Description = .Item("Description").ToString()
						typWMS_WHArea.TemperatureZoneID = .Item("TemperatureZoneID")
						typWMS_WHArea.PrincipalID = .Item("PrincipalID")
						typWMS_WHArea.DGClassID = .Item("DGClassID")
						typWMS_WHArea.Active = .Item("Active")
						If Not IsDBNull(.Item("LastUpdated")) Then typWMS_WHArea.LastUpdated = CDate(.Item("LastUpdated"))
					End With

			End Select

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return typWMS_WHArea

	End Function

	Public Shared Sub PopulateWarehouse(ByVal typWMS_WHArea As cls_WMS_WHArea, ByVal typConnection As clsConnectionVars)

		Try

			' Only the warehouse's code and description are copied onto the area's _Warehouse
			' fields.
			Dim typWarehouse As cls_WMS_Warehouse = clsWarehouse.GetWarehouse(typConnection, " WHERE ID = " & typWMS_WHArea.WarehouseID, False, False)
			typWMS_WHArea._WarehouseCode = typWarehouse.Code
			typWMS_WHArea._WarehouseDescription = typWarehouse.Description

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

	End Sub

	Public Shared Sub PopulateTemperatureZone(ByVal typWMS_WHArea As cls_WMS_WHArea, ByVal typConnection As clsConnectionVars)

		Try

			' The zone comes from the parameter list, keyed by the TEMPERATURE_ZONE group and the
			' area's TemperatureZoneID, with no table query here.
			Dim typTemperatureZone As ManageParameters.cls_Param = typConnection.prmParameters.GetParamClass("TEMPERATURE_ZONE", typWMS_WHArea.TemperatureZoneID)
			typWMS_WHArea._TemperatureZoneCode = typTemperatureZone.Code
			typWMS_WHArea._TemperatureZoneDescription = typTemperatureZone.Description

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

	End Sub

	Public Shared Sub PopulatePrincipal(ByVal typWMS_WHArea As cls_WMS_WHArea, ByVal typConnection As clsConnectionVars)

		Try

			Dim sSQL As String = ""
			' Two queries run in sequence: the principal row by PrincipalID, then the debtor row
			' by that principal's CustomerID. The area takes the debtor's number and name as its
			' principal code and description.
			sSQL = clsPrincipal.GetSQL_WMS_Principal(typConnection, " WHERE ID = " & typWMS_WHArea.PrincipalID)
			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			Dim typPricipal As cls_WMS_Principal = clsPrincipal.Populate_WMS_Principal(typConnection, dtsDataset, 0)

			sSQL = clsDebtor.GetSQL_Debtor(" WHERE ID = " & typPricipal.CustomerID, typConnection, False)
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
			typPricipal.Customer = clsDebtor.Populate_Debtor(dtsDataset, typConnection, 0, False)

			typWMS_WHArea._PrincipalCode = typPricipal.Customer.DebtorNo
			typWMS_WHArea._PrincipalDescription = typPricipal.Customer.DebtorName

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

	End Sub

	Public Shared Sub PopulateDGClass(ByVal typWMS_WHArea As cls_WMS_WHArea, ByVal typConnection As clsConnectionVars)

		Try

			' Resolved the same way as the temperature zone, but from the DG_CLASS parameter group
			' keyed by DGClassID.
			Dim typDGClass As ManageParameters.cls_Param = typConnection.prmParameters.GetParamClass("DG_CLASS", typWMS_WHArea.DGClassID)
			typWMS_WHArea._DGClassCode = typDGClass.Code
			typWMS_WHArea._DGClassDescription = typDGClass.Description

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

	End Sub

	' Update a record in the WMSWHArea table.
	Public Shared Function UpdateWMS_WHArea(ByVal typWMS_WHArea As cls_WMS_WHArea, ByVal typConnection As clsConnectionVars) As Boolean

		' The result stays False unless ExecSQL reports success. Errors raised while building the
		' statement are logged inside GetSQL_Update_WMS_WHArea.
		UpdateWMS_WHArea = False

		Try

			Dim sSQL As String = ""

			' Generate SQL statement.
			sSQL = GetSQL_Update_WMS_WHArea(typWMS_WHArea, typConnection)

			' Run the SQL.
			If typConnection.dbcConnector.ExecSQL(sSQL) Then
				UpdateWMS_WHArea = True
			Else
				' Error updating the WMSWHArea
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

	End Function

	' Insert a record into the WMSWHArea table.
	Public Shared Function InsertWMS_WHArea(ByVal typWMS_WHArea As cls_WMS_WHArea, ByVal typConnection As clsConnectionVars) As Boolean

		' The new row's ID is not read back, so the object passed in keeps whatever ID it already
		' had.
		InsertWMS_WHArea = False

		Try

			Dim sSQL As String = ""

			' Generate SQL statement.
			sSQL = GetSQL_Insert_WMS_WHArea(typWMS_WHArea, typConnection)

			' Run the SQL.
			If typConnection.dbcConnector.ExecSQL(sSQL) Then
				InsertWMS_WHArea = True
			Else
				' Error inserting the WMSWHArea
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

	End Function

	' Return the SQL to insert a record in the WMSWHArea table.
	Public Shared Function GetSQL_Insert_WMS_WHArea(ByVal typWMS_WHArea As cls_WMS_WHArea, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try

			With typWMS_WHArea

				' A blank AreaCode is reported, and the empty string is returned before any SQL is
				' built.
				If .AreaCode = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, "[AreaCode] cannot be empty.", MsgBoxStyle.Critical)
					Return sSQL
				End If

				' The column list and the VALUES list must stay in the same order, and ID appears
				' in neither. Text values go through Str2SQL, the date through Date2SQL, and the
				' numeric fields and Active are appended in their string form.
				sSQL = " INSERT INTO [WMS_WHArea] "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  [WarehouseID] "
				sSQL = sSQL & ", [AreaCode] "
				sSQL = sSQL & ", [Description] "
				sSQL = sSQL & ", [TemperatureZoneID] "
				sSQL = sSQL & ", [PrincipalID] "
				sSQL = sSQL & ", [DGClassID] "
				sSQL = sSQL & ", [Active] "
				sSQL = sSQL & ", [LastUpdated] "
				sSQL = sSQL & " ) "
				sSQL = sSQL & " VALUES "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  " & .WarehouseID
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.AreaCode)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
				sSQL = sSQL & ", " & .TemperatureZoneID
				sSQL = sSQL & ", " & .PrincipalID
				sSQL = sSQL & ", " & .DGClassID
				sSQL = sSQL & ", " & .Active
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
				sSQL = sSQL & " ) "

			End With

		Catch excError As Exception
			' On an exception the caller receives an EXEC of LogCriticalError naming this method
			' instead of a half-built statement, so whatever runs the result runs that call.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	' Return the SQL to Update a record in the WMSWHArea table.
	Public Shared Function GetSQL_Update_WMS_WHArea(ByVal typWMS_WHArea As cls_WMS_WHArea, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try

			With typWMS_WHArea

				If .AreaCode = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, "[AreaCode] cannot be empty.", MsgBoxStyle.Critical)
					Return sSQL
				End If

				' Overwrites every column except ID and matches on .ID; for example, an area with
				' ID 7 ends with " WHERE  [ID]  = 7".
				sSQL = " UPDATE [WMS_WHArea] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & " [WarehouseID] = " & .WarehouseID & ", "
				sSQL = sSQL & " [AreaCode] = " & typConnection.dbcConnector.Str2SQL(.AreaCode) & ", "
				sSQL = sSQL & " [Description] = " & typConnection.dbcConnector.Str2SQL(.Description) & ", "
				sSQL = sSQL & " [TemperatureZoneID] = " & .TemperatureZoneID & ", "
				sSQL = sSQL & " [PrincipalID] = " & .PrincipalID & ", "
				sSQL = sSQL & " [DGClassID] = " & .DGClassID & ", "
				sSQL = sSQL & " [Active] = " & .Active & ", "
				sSQL = sSQL & " [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated) & " "
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = "
				sSQL = sSQL & .ID

			End With

		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	' Return the SQL to Update a record in the WMS_WHArea table.
	Public Shared Function GetSQL_Update_WMS_WHArea_NonML(ByVal typWMS_WHArea As cls_WMS_WHArea, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try

			With typWMS_WHArea

				If .AreaCode = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, "[AreaCode] cannot be empty.", MsgBoxStyle.Critical)
					Return sSQL
				End If

				' Unlike GetSQL_Update_WMS_WHArea, this version leaves AreaCode and Description
				' unchanged. It still rejects a blank AreaCode even though that value is not
				' written.
				sSQL = " UPDATE [WMS_WHArea] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & " [WarehouseID] = " & .WarehouseID & ", "
				sSQL = sSQL & " [TemperatureZoneID] = " & .TemperatureZoneID & ", "
				sSQL = sSQL & " [PrincipalID] = " & .PrincipalID & ", "
				sSQL = sSQL & " [DGClassID] = " & .DGClassID & ", "
				sSQL = sSQL & " [Active] = " & .Active & ", "
				sSQL = sSQL & " [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated) & " "
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = "
				sSQL = sSQL & .ID

			End With

		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	' Returns the SQL to get a WMS_WHArea.
	Public Shared Function GetSQL_WMS_WHArea(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

		Dim sSQL As String = ""

		Try

			' These column names must match those read in Populate_WMS_WHArea. sCondition is
			' appended unchanged, so it needs its own leading space and WHERE, or it can be empty
			' to select every row.
			sSQL = " SELECT "
			sSQL = sSQL & "  [ID] "
			sSQL = sSQL & ", [WarehouseID] "
			sSQL = sSQL & ", [AreaCode] "
			sSQL = sSQL & ", [Description] "
			sSQL = sSQL & ", [TemperatureZoneID] "
			sSQL = sSQL & ", [PrincipalID] "
			sSQL = sSQL & ", [DGClassID] "
			sSQL = sSQL & ", [Active] "
			sSQL = sSQL & ", [LastUpdated] "
			sSQL = sSQL & " FROM [WMS_WHArea] "
			sSQL = sSQL & sCondition

		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	' Interface functions
	Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

		' Returns True and fills the ByRef values only when exactly one area matches. Zero rows,
		' two or more rows, or any error return False.
		Try

			Dim sSQL As String = ""

			' Code and description searches wrap the joined select in a derived table capped at
			' TOP 2. The outer WHERE then filters on the columns the inner select produces, and
			' two rows are enough to tell a unique match from an ambiguous one.
			If eSearch <> AdvancedTextBox.eSearchField.ID Then
				sSQL = sSQL & " SELECT TOP 2 * FROM ("
			End If

			sSQL = sSQL & " SELECT "
			' [ID] follows with no leading comma, so these two fragments are appended directly in
			' front of it.
			sSQL &= chlHandler.GenerateMLFieldStatement("AreaCode", "WMS_WHArea", "WMS_WHArea_ML", "")
			sSQL &= chlHandler.GenerateMLFieldStatement("Description", "WMS_WHArea", "WMS_WHArea_ML", "")
			sSQL = sSQL & "  [WMS_WHArea].[ID] "
			sSQL = sSQL & ", [WMS_WHArea].[WarehouseID] "
			sSQL = sSQL & " FROM [WMS_WHArea] "
			sSQL = sSQL & " LEFT JOIN [WMS_WHArea_ML] ON [WMS_WHArea_ML].[WMS_WHAreaID] = [WMS_WHArea].[ID]"
			' The LEFT JOIN keeps areas that have no row for the current language.
			sSQL = sSQL & " AND [WMS_WHArea_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & " " & vbNewLine

			If eSearch = AdvancedTextBox.eSearchField.ID Then
				sSQL = sSQL & " WHERE [WMS_WHArea].[ID] = " & lID & ""
			Else
				sSQL = sSQL & " ) As [WMS_WHArea] "
				' sSearch1 is read with Val. A positive number limits the search to that
				' warehouse, for example "3" gives " WHERE WarehouseID = 3 AND  AreaCode = ...",
				' while blank, zero or text searches every warehouse.
				If Val(sSearch1) > 0 Then
					sSQL = sSQL & " WHERE WarehouseID = " & Val(sSearch1) & " AND "
				Else
					sSQL = sSQL & " WHERE "
				End If
				' Only Code and Description add a condition after the WHERE built above.
				Select Case eSearch
					Case AdvancedTextBox.eSearchField.Code
						sSQL = sSQL & " AreaCode = " & chlHandler.DatabaseObject.Str2SQL(sCode)
					Case AdvancedTextBox.eSearchField.Description
						sSQL = sSQL & " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
				End Select
			End If

			Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

			Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)

				Case TrueFalseErrorType.Error
					' Error - Get Dataset
					chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
					Return False

				Case TrueFalseErrorType.True
					' Doesn't Exist.
					Return False

				' A second row means the code or description is not unique, so False is returned
				' before any ByRef value is touched.
				Case TrueFalseErrorType.False
					' Exists
					If dtsDataset.Tables(0).Rows.Count > 1 Then Return False

					' On a unique match all three ByRef arguments are overwritten from the row, so
					' a search by code also replaces sCode with the stored value.
					sCode = dtsDataset.Tables(0).Rows(0).Item("AreaCode")
					sDescription = dtsDataset.Tables(0).Rows(0).Item("Description")
					lID = dtsDataset.Tables(0).Rows(0).Item("ID")
					Return True

			End Select

		Catch excError As Exception
			' Reported with Exclamation, whereas the other methods here use Critical.
			chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Exclamation)
		End Try

		Return False

	End Function

	Public Shared Function SaveDefaultWHArea(ByVal typWarehouse As cls_WMS_Warehouse, ByVal typConnection As clsConnectionVars) As Boolean

		SaveDefaultWHArea = False

		Try

			Dim typWHArea As New cls_WMS_WHArea
			' The warehouse is reloaded by Code so that the new area gets its database ID and
			' description. Because the parameter is ByVal, this reassignment does not change the
			' caller's reference.
			typWarehouse = clsWarehouse.GetWarehouse(typConnection, " WHERE Code = " & typConnection.dbcConnector.Str2SQL(typWarehouse.Code), True, False)
			' DEFAULT is the code GetDefaultWHArea searches for. No existence check is made before
			' the insert here.
			typWHArea.AreaCode = "DEFAULT"
			typWHArea.Description = typWarehouse.Description
			typWHArea.WarehouseID = typWarehouse.ID
			typWHArea.Active = 1
			typWHArea.LastUpdated = Now

			SaveDefaultWHArea = InsertWMS_WHArea(typWHArea, typConnection)

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

	End Function

	Public Shared Function GetDefaultWHArea(ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars) As Long

		' Nothing for a Long is 0, so 0 comes back when the lookup throws. When no DEFAULT row
		' exists, the ID of the default object from GetWMS_WHArea is returned.
		GetDefaultWHArea = Nothing

		Try

			GetDefaultWHArea = (GetWMS_WHArea(" WHERE WarehouseID = " & lWarehouseID & " AND AreaCode = 'DEFAULT' ", typConnection)).ID

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

	End Function

End Class
