'-----------------------------------------------------------------------------------------------------------

Imports CentralHandlerLibrary.Handler
Imports DBConnector

''' <summary>
''' This class enables the user to carry out functions on table RMS_StorageUnitLines
''' </summary>
''' <remarks>
''' Automatically generated class from template
''' </remarks>
Public Class clsRMS_StorageUnitLines
	Implements AdvancedTextBox.iGetDetails
       ''' <summary>
       ''' Shared across every call of the class, and filled on the first ProcessCommand.
       ''' </summary>
       Private Shared _typRecordsDefaults As clsDefaultValueVar

       '-----------------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Gets the details from the DB Dataset passed in
       ''' </summary>
       ''' <param name="dtsDataset"></param>
       ''' <param name="typConnection"></param>
       ''' <param name="lRow"></param>
       ''' <returns></returns>
       ''' <remarks>
       ''' Automatically generated function from template
       ''' </remarks>
       Public Shared Function Populate_RMS_StorageUnitLines(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_RMS_StorageUnitLines
           Dim typRMS_StorageUnitLines As New cls_RMS_StorageUnitLines 'Copy of type

           Try

               'Initial checks
               Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                   ' An empty dataset gives back a new object with unset fields, not Nothing.
                   ' Callers have to recognise "not found" from those fields.
                   Case TrueFalseErrorType.True

                       'Continue
                   Case TrueFalseErrorType.False

                       ' Only row lRow is read, and any other rows are ignored. The default of 0
                       ' takes the first row when a condition matches several lines.
                       With dtsDataset.Tables(0).Rows(lRow)
                           ' A DBNull in any column throws on assignment. The handler is then
                           ' called, and the object is returned with only the fields set before
                           ' that column.
                           typRMS_StorageUnitLines.ID = .Item("ID")
                           typRMS_StorageUnitLines.StorageUnitID = .Item("StorageUnitID")
                           typRMS_StorageUnitLines.CarriageNo = .Item("CarriageNo")
                           typRMS_StorageUnitLines.CarriageType = .Item("CarriageType")
                           typRMS_StorageUnitLines.AisleNo = .Item("AisleNo")
                           typRMS_StorageUnitLines.Available = .Item("Available")
                       End With

                   Case TrueFalseErrorType.Error
                       typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

               End Select

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

           End Try

           Return typRMS_StorageUnitLines

       End Function

       '-----------------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Gets the details from the DB Datarowview passed in
       ''' </summary>
       ''' <param name="rowLine">Datarowview containing data to be read</param>
       ''' <param name="typConnection">Database connection variable</param>
       ''' <returns>cls_RMS_StorageUnitLines containing the populated data</returns>
       ''' <remarks>Assumes data is in the correct format. This is primarily used when data has been retrieved from the db using GetRMS_StorageUnitLines</remarks>
       Public Shared Function Populate_RMS_StorageUnitLines(ByVal rowLine As DataRowView, ByVal typConnection As clsConnectionVars) As cls_RMS_StorageUnitLines
           Dim typRMS_StorageUnitLines As New cls_RMS_StorageUnitLines 'Copy of type

           Try

               ' If a column is missing or holds DBNull, the fields set before it keep their
               ' values and the rest stay unset.
               With rowLine
                   typRMS_StorageUnitLines.ID = .Item("ID")
                   typRMS_StorageUnitLines.StorageUnitID = .Item("StorageUnitID")
                   typRMS_StorageUnitLines.CarriageNo = .Item("CarriageNo")
                   typRMS_StorageUnitLines.CarriageType = .Item("CarriageType")
                   typRMS_StorageUnitLines.AisleNo = .Item("AisleNo")
                   typRMS_StorageUnitLines.Available = .Item("Available")
               End With

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

           End Try

           Return typRMS_StorageUnitLines

       End Function

       '-----------------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Update the database record
       ''' </summary>
       ''' <param name="typRMS_StorageUnitLines">cls_RMS_StorageUnitLines type containing data</param>
       ''' <param name="typConnection">Database Connection variable</param>
       ''' <returns>True if updated successfully</returns>
       ''' <remarks>
       ''' Automatically generated function from template
       ''' </remarks>
       Public Shared Function UpdateRMS_StorageUnitLines(ByVal typRMS_StorageUnitLines As cls_RMS_StorageUnitLines, ByVal typConnection As clsConnectionVars) As Boolean
           Dim bReturn As Boolean = False

           Try
               Dim strSQL As String = ""

               strSQL = GetSQL_Update_RMS_StorageUnitLines(typRMS_StorageUnitLines, typConnection)

               bReturn = typConnection.dbcConnector.ExecSQL(strSQL)

               If bReturn = False Then
                   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
               End If

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

           End Try

           Return bReturn

       End Function

       '-----------------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Insert a database record
       ''' </summary>
       ''' <param name="typRMS_StorageUnitLines">cls_RMS_StorageUnitLines type containing data</param>
       ''' <param name="typConnection">Database Connection variable</param>
       ''' <returns>True if inserted successfully</returns>
       ''' <remarks>
       ''' Automatically generated function from template
       ''' </remarks>
       Public Shared Function InsertRMS_StorageUnitLines(ByVal typRMS_StorageUnitLines As cls_RMS_StorageUnitLines, ByVal typConnection As clsConnectionVars) As Boolean
           Dim bReturn As Boolean = False

           Try
               Dim strSQL As String = ""

               strSQL = GetSQL_Insert_RMS_StorageUnitLines(typRMS_StorageUnitLines, typConnection)

               bReturn = typConnection.dbcConnector.ExecSQL(strSQL)

               If bReturn = False Then
                   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
               End If

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

           End Try

           Return bReturn

       End Function
       '-----------------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Save StorageUnitLines within a storageunit
       ''' </summary>
       ''' <param name="typRMS_StorageUnit">Storage Unit with SUL List to be saved</param>
       ''' <param name="typConnection">Database Connection variable</param>
       ''' <returns>True if saved successfully</returns>
       ''' <remarks>
       ''' Call in a Transaction
       ''' </remarks>
       Public Shared Function SaveRMS_StorageUnitLines(ByVal typRMS_StorageUnit As cls_RMS_StorageUnit, ByVal typConnection As clsConnectionVars) As Boolean
           Dim bReturn As Boolean

           Try
               Dim strSQL As String = ""
               With typRMS_StorageUnit

                   '#1: Mark all existing records as 'Inactive (Available = -1)
                   ' If any StorageUnitLines remain marked as inactive, we have to 
                   ' update any Bin Location records to point to the new External ID's
                   strSQL = GetSQL_UpdateInactive(.ID, typConnection)
                   ' Step 1 must come before the inserts. Old and new rows share StorageUnitID,
                   ' CarriageNo and CarriageType, so the -1 flag is the only thing that tells the
                   ' old rows apart for the bin re-link and the delete.
                   bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                   If bReturn = False Then
                       ' A failed batch returns False, but the batches before it have already
                       ' been sent. Only the enclosing transaction that the remarks ask for can
                       ' undo them.
                       Return False
                   End If

                   ' No need to do a full save if there's no lines
                   If .StorageUnitLines Is Nothing Then
                       Return True
                   ElseIf .StorageUnitLines.Count = 0 Then
                       Return True
                   End If

                   '#2: Re-create or update all the existing StorageUnitLines
                   strSQL = ""
                   Dim iStorageUnitLine As Int32
                   ' StorageUnitID is overwritten on every line with the unit's ID before its
                   ' insert SQL is built.
                   For iStorageUnitLine = 0 To .StorageUnitLines.Count - 1

                       'Set the StorageUnitID on all lines now, as Ibooks legacy loads lines into memory before the SU record exists in the DB
                       .StorageUnitLines(iStorageUnitLine).StorageUnitID = .ID

                       ' Every line is inserted as a new row, even one that was loaded with an
                       ' ID. Its old row is the -1 copy, and the bins of that copy move over in
                       ' step 3. Available is written as the object holds it. A line holding -1
                       ' is removed again in step 4, and a line holding anything but 1 never
                       ' receives bin locations.
                       strSQL &= GetSQL_Insert_RMS_StorageUnitLines(.StorageUnitLines(iStorageUnitLine), typConnection)

                   Next iStorageUnitLine
                   bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                   If bReturn = False Then
                       Return False
                   End If

                   If bReturn Then
                       ' Steps 3 to 5 go in one batch and in this order. The re-link finds the
                       ' old line through its row in RMS_StorageUnitLines. If the delete ran
                       ' first, that row would be gone, and step 5 would reset its bins to 0
                       ' instead of moving them.
                       strSQL = ""
                       '#3: Sort out Bin Locations
                       strSQL &= GetSQL_UpdateBinLocations(.ID, typConnection)

                       '#4: Delete any records that still have "Available = -1"
                       strSQL &= GetSQL_DeleteInactive(.ID, typConnection)

                       '#5: Remove any Bin-Locations w/ bad StorageUnitLine IDs
                       strSQL &= GetSQL_ClearStrayBinLocations(typConnection)

                       ' Step 5 is not limited to this unit. Any bin location in the whole table
                       ' whose RMS_CarriageID has no matching line is reset to 0.
                       bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                   End If
               End With
               Return bReturn

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
               Return False
           End Try

       End Function

	'-----------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Moves the bin locations from one storage unit line to another
	''' </summary>
	''' <param name="lOldID">ID of Record to be replaced</param>
	''' <param name="lNewID">New Record ID</param>
	''' <param name="typConnection">Database Connection variable</param>
	''' <returns>True if moved successfully</returns>
	''' <remarks>
	''' Automatically generated function from template
	''' </remarks>
	Public Shared Function MoveBinLocations(ByVal lOldID As Long, ByVal lNewID As Long, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bReturn As Boolean = False

		Try
			Dim strSQL As String = ""

			strSQL = GetSQL_MoveBinLocations(lOldID, lNewID, typConnection)
			bReturn = typConnection.dbcConnector.ExecSQL(strSQL)
			If bReturn = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

		End Try

		Return bReturn

	End Function
       '-----------------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Gets the SQL to insert a record into the database
       ''' </summary>
       ''' <param name="typRMS_StorageUnitLines">cls_RMS_StorageUnitLines type containing data</param>
       ''' <param name="typConnection">Database connection variable</param>
       ''' <returns>String containing SQL insert statement</returns>
       ''' <remarks>
       ''' Automatically generated function from template
       ''' </remarks>
       Public Shared Function GetSQL_Insert_RMS_StorageUnitLines(ByVal typRMS_StorageUnitLines As cls_RMS_StorageUnitLines, ByVal typConnection As clsConnectionVars) As String
           Dim strSQL As String = ""

           Try

               With typRMS_StorageUnitLines
                   ' ID is not in the column list. The new row's ID comes from the database, and
                   ' the object's ID is not updated. Values are concatenated unquoted, so each
                   ' one must render as a plain number.
                   strSQL = " INSERT INTO [RMS_StorageUnitLines] "
                   strSQL &= " ( "
                   strSQL &= "  [StorageUnitID] "
                   strSQL &= ", [CarriageNo] "
                   strSQL &= ", [CarriageType] "
                   strSQL &= ", [AisleNo] "
                   strSQL &= ", [Available] "
                   strSQL &= " ) "
                   strSQL &= " VALUES "
                   strSQL &= " ( "
                   strSQL &= "  " & .StorageUnitID
                   strSQL &= ", " & .CarriageNo
                   strSQL &= ", " & .CarriageType
                   strSQL &= ", " & .AisleNo
                   strSQL &= ", " & .Available
                   strSQL &= " ) "
               End With

           Catch ex As Exception
               ' If building the statement fails, a call to LogCriticalError with the method name
               ' is returned in its place. The caller then executes that call instead of a
               ' half-built statement.
               strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
           End Try

           Return strSQL

       End Function

	'-----------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Gets the SQL to update db record
	''' </summary>
	''' <param name="typRMS_StorageUnitLines">cls_RMS_StorageUnitLines type containing data</param>
	''' <param name="typConnection">Database connection variable</param>
	''' <returns>String containing SQL statement</returns>
	''' <remarks>
	''' Automatically generated function from template
	''' </remarks>
	Public Shared Function GetSQL_Update_RMS_StorageUnitLines(ByVal typRMS_StorageUnitLines As cls_RMS_StorageUnitLines, ByVal typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""

		Try

               With typRMS_StorageUnitLines
                   strSQL = " UPDATE [RMS_StorageUnitLines] "
                   strSQL &= " SET "
                   ' Every column is overwritten, StorageUnitID included. The object must
                   ' therefore hold all current values, not only the ones that changed.
                   strSQL &= "  [StorageUnitID] = " & .StorageUnitID
                   strSQL &= ", [CarriageNo] = " & .CarriageNo
                   strSQL &= ", [CarriageType] = " & .CarriageType
                   strSQL &= ", [AisleNo] = " & .AisleNo
                   strSQL &= ", [Available] = " & .Available
                   strSQL &= " WHERE "
                   strSQL &= " [ID] "
                   strSQL &= " = " & .ID
			End With

		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

		End Try

		Return strSQL

	End Function

	'-----------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Get SQL Statement for deleting a record from the database
	''' </summary>
	''' <param name="typRMS_StorageUnitLines">cls_RMS_StorageUnitLines containing data</param>
	''' <param name="typConnection">Database Connection variable</param>
	''' <returns>String containing SQL Delete statement</returns>
	''' <remarks>
	''' Automatically generated function from template
	''' </remarks>
	Public Shared Function GetSQL_Delete_RMS_StorageUnitLines(ByVal typRMS_StorageUnitLines As cls_RMS_StorageUnitLines, ByVal typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""

		Try

               strSQL = " DELETE [RMS_StorageUnitLines] "
               strSQL &= " WHERE "
               strSQL &= " [ID] = " & typRMS_StorageUnitLines.ID

		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return strSQL

	End Function
       '-----------------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Get SQL Statement for deleting records from the database based on StorageUnitID
       ''' </summary>
       ''' <param name="lStorageUnitID">StorageUnitID of records to be deleted</param>
       ''' <param name="typConnection">Database connection variable</param>
       ''' <returns>String containing SQL Delete statement</returns>
       ''' <remarks>
       ''' Automatically generated function from template
       ''' </remarks>
       Public Shared Function GetSQL_Delete_RMS_StorageUnitLines(ByVal lStorageUnitID As Long, ByVal typConnection As clsConnectionVars) As String
           Dim strSQL As String = ""

           Try

               strSQL = " DELETE [RMS_StorageUnitLines] "
               strSQL &= " WHERE "
               ' This removes every line of the unit but leaves WMS_BinLocation alone. Bins that
               ' pointed at those lines keep their IDs until GetSQL_ClearStrayBinLocations runs.
               strSQL &= " [StorageUnitID] = " & lStorageUnitID

           Catch ex As Exception
               strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
           End Try

           Return strSQL

       End Function

	'-----------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Gets the SQL to read the records from the database
	''' </summary>
	''' <param name="typConnection">Database connection variable</param>
	''' <param name="sCondition">SQL Condition Statement</param>
	''' <returns>String containing SQL Select statement</returns>
	''' <remarks>
	''' Automatically generated function from template
	''' </remarks>
	Public Shared Function GetSQL_RMS_StorageUnitLines(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim strSQL As String = ""

		Try

			strSQL = " SELECT "
               strSQL &= "  [ID] "
               strSQL &= ", [StorageUnitID] "
               strSQL &= ", [CarriageNo] "
               strSQL &= ", [CarriageType] "
               strSQL &= ", [AisleNo] "
               strSQL &= ", [Available] "
               strSQL &= " FROM [RMS_StorageUnitLines] "
               ' sCondition is appended as it stands after FROM, so it must bring its own WHERE
               ' or JOIN keyword. An empty condition reads every line in the table.
               strSQL &= sCondition

		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

		End Try

		Return strSQL

	End Function
       '-----------------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Gets the SQL to read a storage unit carriage from the database
       ''' </summary>
       ''' <param name="typConnection">Database connection variable</param>
       ''' <param name="sStorageUnit">Storage Unit code</param>
       ''' <param name="iCarriageNo">Carriage Number</param>
       ''' <param name="eCarriageType">Carriage Type</param>
       ''' <returns>String containing SQL Select statement</returns>
       ''' <remarks>
       ''' Automatically generated function from template
       ''' </remarks>
       Public Shared Function GetSQL_RMS_StorageUnitLines(ByVal typConnection As clsConnectionVars, ByVal sStorageUnit As String, ByVal iCarriageNo As Int32, ByVal eCarriageType As eRMS_CarriageType) As String
           Dim strSQL As String = ""

           Try

               strSQL = " SELECT "
               strSQL &= "  [RMS_StorageUnitLines].[ID] "
               strSQL &= ", [RMS_StorageUnitLines].[StorageUnitID] "
               strSQL &= ", [RMS_StorageUnitLines].[CarriageNo] "
               strSQL &= ", [RMS_StorageUnitLines].[CarriageType] "
               strSQL &= ", [RMS_StorageUnitLines].[AisleNo] "
               strSQL &= ", [RMS_StorageUnitLines].[Available] "
               ' The WHERE test on RMS_StorageUnit.Code drops lines that have no matching unit,
               ' so the LEFT JOIN below behaves as an inner join. The unit code goes through
               ' Str2SQL, while the two numbers are inserted directly.
               strSQL &= " FROM [RMS_StorageUnitLines] "

               'Table joins
               strSQL &= " LEFT JOIN [RMS_StorageUnit] ON [RMS_StorageUnit].ID = [RMS_StorageUnitLines].[StorageUnitID] "

               'Create the Where clause
               strSQL &= " WHERE [RMS_StorageUnit].[Code] = " & typConnection.dbcConnector.Str2SQL(sStorageUnit)
               strSQL &= " AND   [RMS_StorageUnitLines].[CarriageNo] = " & iCarriageNo
               strSQL &= " AND   [RMS_StorageUnitLines].[CarriageType] = " & eCarriageType

		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return strSQL

	End Function

	'-----------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Gets the SQL to clear the availability of Storage Unit Lines
	''' </summary>
	''' <param name="lStorageUnitID">Storage Unit ID</param>
	''' <param name="typConnection">Database Connection Variable</param>
	''' <returns>String to clear the availability of Storage Unit Lines</returns>
	''' <remarks></remarks>
	Public Shared Function GetSQL_UpdateInactive(ByVal lStorageUnitID As Long, ByVal typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""

		Try
               ' Here -1 marks a line as inactive during a save. SaveRMS_StorageUnitLines relies
               ' on it to tell old rows from the rows it is about to insert.
               strSQL = " UPDATE [RMS_StorageUnitLines] "
               strSQL &= " SET "
               strSQL &= "  [Available] = -1 "
               strSQL &= " WHERE [StorageUnitID] = " & lStorageUnitID
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return strSQL

	End Function
       '-----------------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Gets SQL Statement For deleting a Storage Unit Lines With the availability marked as Inactive (-1)
       ''' </summary>
       ''' <param name="lStorageUnitID">Storage Unit ID</param>
       ''' <param name="typConnection">Database Connection Variable</param>
       ''' <returns>SQL Statement For deleting a Storage Unit Lines</returns>
       ''' <remarks></remarks>
       Public Shared Function GetSQL_DeleteInactive(ByVal lStorageUnitID As Long, ByVal typConnection As clsConnectionVars) As String
           Dim strSQL As String = ""

           Try
               ' Only rows holding -1 are deleted. Lines with any other Available value stay.
               strSQL = " DELETE [RMS_StorageUnitLines] "
               strSQL &= " WHERE [StorageUnitID] = " & lStorageUnitID
               strSQL &= " AND   [Available] = -1 "

           Catch ex As Exception
               strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
           End Try

           Return strSQL
       End Function
       '-----------------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Get SQL Statment for updating StorageUnitLine ID's inside the Bin Locations
       ''' </summary>
       ''' <param name="lStorageUnitID">StorageUnit Bin Locations to be repaired</param>
       ''' <param name="typConnection">Database Connection Variable</param>
       ''' <returns>SQL Statement For updating StorageUnitLine ID's inside the Bin Locations</returns>
       ''' <remarks>Finds Bin Locations that point to an Inactive StorageUnit line, and re-points them to the replacement StorageUnitLine
       ''' Therefore, At transaction time, all Inactive records MUST be deleted, otherwise the below SQL will re-point to the wrong place.</remarks>
       Public Shared Function GetSQL_UpdateBinLocations(ByVal lStorageUnitID As Long, ByVal typConnection As clsConnectionVars) As String
           Dim strSQL As String = ""

           Try
               strSQL &= " UPDATE WMS_BinLocation "
               strSQL &= "     SET RMS_CarriageID = New_SUL.ID "
               strSQL &= " FROM WMS_BinLocation AS Bin "
               strSQL &= " INNER JOIN RMS_StorageUnitLines AS Old_SUL ON Old_SUL.ID = Bin.RMS_CarriageID "
               strSQL &= " INNER JOIN RMS_StorageUnitLines AS New_SUL "
               strSQL &= " 	ON  New_SUL.StorageUnitID = Old_SUL.StorageUnitID "
               strSQL &= " 	AND New_SUL.CarriageNo = Old_SUL.CarriageNo "
               strSQL &= " 	AND New_SUL.CarriageType = Old_SUL.CarriageType "
               strSQL &= " 	AND New_SUL.Available = 1 AND Old_SUL.Available = -1 "

           Catch ex As Exception
               strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

           End Try

           Return strSQL
       End Function
       '-----------------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Removes links from the WMS_BinLocation table to non-existent StorageUnitLines
       ''' </summary>
       ''' <param name="typConnection">Database Connection Variable</param>
       ''' <returns>SQL Statement to fix the WMS_BinLocation table, where StorageUnitLines are deleted after SpaceTek Resync</returns>
       ''' <remarks></remarks>
       Public Shared Function GetSQL_ClearStrayBinLocations(ByVal typConnection As clsConnectionVars) As String
           Dim strSQL As String = ""

           Try
               ' 0 means the bin has no carriage. The <> 0 test keeps rows that were already
               ' cleared out of the update.
               strSQL &= " UPDATE WMS_BinLocation "
               strSQL &= " 	SET RMS_CarriageID = 0 "
               strSQL &= " FROM WMS_BinLocation "
               strSQL &= " WHERE RMS_CarriageID NOT IN ( SELECT ID FROM RMS_StorageUnitLines ) "
               strSQL &= " AND RMS_CarriageID <> 0 "

           Catch ex As Exception
               strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
           End Try

           Return strSQL
       End Function

	'-----------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Gets the SQL to move the bin locations from one storage unit line to another
	''' </summary>
	''' <param name="lOldID">ID of Record to be replaced</param>
	''' <param name="lNewID">New Record ID</param>
	''' <param name="typConnection">Database Connection Variable</param>
	''' <returns>String to move the bin locations</returns>
	''' <remarks></remarks>
	Public Shared Function GetSQL_MoveBinLocations(ByVal lOldID As Long, ByVal lNewID As Long, ByVal typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""

		Try
			' Every bin of lOldID is moved. lNewID is written as given, and a value with no
			' line row behind it is reset to 0 by the next stray clear. With lOldID = 0, every
			' bin that has no carriage is given lNewID.
			strSQL &= " UPDATE WMS_BinLocation "
			strSQL &= " 	SET RMS_CarriageID = " & lNewID
			strSQL &= " WHERE RMS_CarriageID = " & lOldID
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return strSQL

	End Function

	'-----------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Gets a record from the database based on the ID
	''' </summary>
	''' <param name="lRMS_StorageUnitLinesID">ID to look up</param>
	''' <param name="typConnection">database connection variable</param>
	''' <returns>cls_RMS_StorageUnitLines containing data</returns>
	''' <remarks>
	''' Automatically generated function from template
	''' </remarks>
	Public Shared Function GetRMS_StorageUnitLines(ByVal lRMS_StorageUnitLinesID As Long, ByVal typConnection As clsConnectionVars) As cls_RMS_StorageUnitLines
		Dim typRMS_StorageUnitLines As New cls_RMS_StorageUnitLines

		Try
			' When no line has this ID, a blank object is returned.
			typRMS_StorageUnitLines = GetRMS_StorageUnitLines(" WHERE [ID] = " & lRMS_StorageUnitLinesID, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

		End Try

		Return typRMS_StorageUnitLines

	End Function
       '-----------------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Gets a record from the database based on the StorageUnitID, Carriage Number and Carriage Type
       ''' </summary>
       ''' <param name="lStorageUnitID">StorageUnitID to look up</param>
       ''' <param name="iCarriageNo">Carriage Number to Look up</param>
       ''' <param name="eCarriageType">Carriage Type To Look Up</param>
       ''' <param name="typConnection">database connection variable</param>
       ''' <returns>cls_RMS_StorageUnitLines containing data</returns>
       ''' <remarks></remarks>
       Public Shared Function GetRMS_StorageUnitLines(ByVal lStorageUnitID As Long, ByVal iCarriageNo As Int32, ByVal eCarriageType As eRMS_CarriageType, ByVal typConnection As clsConnectionVars) As cls_RMS_StorageUnitLines
           Dim typRMS_StorageUnitLines As New cls_RMS_StorageUnitLines

           Try
               typRMS_StorageUnitLines = GetRMS_StorageUnitLines(" WHERE [StorageUnitID] = " & lStorageUnitID & " AND CarriageNo = " & iCarriageNo & " AND CarriageType = " & eCarriageType, typConnection)

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

           End Try

           Return typRMS_StorageUnitLines

       End Function
       '-----------------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Gets a record from the database based on the StorageUnit, Carriage Number and Carriage Type
       ''' </summary>
       ''' <param name="sStorageUnit">StorageUnit Code to look up</param>
       ''' <param name="iCarriageNo">Carriage Number to Look up</param>
       ''' <param name="eCarriageType">Carriage Type To Look Up</param>
       ''' <param name="typConnection">database connection variable</param>
       ''' <returns>cls_RMS_StorageUnitLines containing data</returns>
       ''' <remarks></remarks>
       Public Shared Function GetRMS_StorageUnitLines(ByVal sStorageUnit As String, ByVal iCarriageNo As Int32, ByVal eCarriageType As eRMS_CarriageType, ByVal typConnection As clsConnectionVars) As cls_RMS_StorageUnitLines
           Dim typRMS_StorageUnitLines As New cls_RMS_StorageUnitLines

           Try
               Dim strSQL As String = ""
               strSQL = GetSQL_RMS_StorageUnitLines(typConnection, sStorageUnit, iCarriageNo, eCarriageType)
               typRMS_StorageUnitLines = Populate_RMS_StorageUnitLines(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

           End Try

           Return typRMS_StorageUnitLines

       End Function

	'-----------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Gets a record from the database based on whatever conditions are passed in
	''' </summary>
	''' <param name="sSearchClause">Where or Join conditions for the search</param>
	''' <param name="typConnection">database connection variable</param>
	''' <returns>cls_RMS_StorageUnitLines containing data</returns>
	''' <remarks></remarks>
	Public Shared Function GetRMS_StorageUnitLines(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_RMS_StorageUnitLines
		Dim typRMS_StorageUnitLines As New cls_RMS_StorageUnitLines

		Try
			Dim strSQL As String = ""
			strSQL = GetSQL_RMS_StorageUnitLines(typConnection, sSearchClause)
			typRMS_StorageUnitLines = Populate_RMS_StorageUnitLines(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

		End Try

		Return typRMS_StorageUnitLines

	End Function

	'-----------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Gets the details based on the search criteria
	''' </summary>
	''' <param name="lID"></param>
	''' <param name="sCode"></param>
	''' <param name="sDescription"></param>
	''' <param name="sSearch1"></param>
	''' <param name="sSearch2"></param>
	''' <param name="eSearch"></param>
	''' <param name="chlHandler"></param>
	''' <returns></returns>
	''' <remarks>
	''' Automatically generated function from template
	''' </remarks>
	Public Function GetDetails(ByRef lID As Long, _
	 ByRef sCode As String, _
	 ByRef sDescription As String, _
	 ByVal sSearch1 As String, ByVal sSearch2 As String, _
	 ByVal eSearch As AdvancedTextBox.eSearchField, _
	 ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean _
	 Implements AdvancedTextBox.iGetDetails.GetDetails

		Try

			Dim strSQL As String = ""

			' For every search except ID, the query is wrapped in SELECT TOP 2. A code that
			' matches several lines then returns two rows and is rejected below. Two rows are
			' enough to show the code is not unique, so no more are read.
			If eSearch <> AdvancedTextBox.eSearchField.ID Then
				'Not searching for ID
				'i.e. ID returns only 1 record anyway
				strSQL &= " SELECT TOP 2 * FROM ("
			End If

               strSQL &= " SELECT "
               strSQL &= "  [RMS_StorageUnitLines].[ID] "

               ' Code is built as unit code / carriage number / carriage type code. For example,
               ' unit "A01", carriage 3 and type code "L" give "A01 / 3 / L". The Code search
               ' compares against this built value, so it must be entered in the same format,
               ' spaces included. If the unit or the RMS_CARRIAGETYPE param row is missing, the +
               ' gives NULL under SQL Server's default null handling, and the line cannot be
               ' found by code.
               strSQL &= ", [RMS_StorageUnit].[Code] "
               strSQL &= "    + ' / ' + CAST([RMS_StorageUnitLines].[CarriageNo] AS nvarchar(10)) "
               strSQL &= "    + ' / ' + [P_CT].[Code] AS Code "

               strSQL &= " FROM [RMS_StorageUnitLines] "
               strSQL &= " LEFT JOIN [RMS_StorageUnit] ON [RMS_StorageUnit].[ID] = [RMS_StorageUnitLines].[StorageUnitID]"
               strSQL &= " LEFT JOIN [Param] AS [P_CT] ON [P_CT].[Param] = 'RMS_CARRIAGETYPE' AND P_CT.Numfield1 = [RMS_StorageUnitLines].[CarriageType] "


               If eSearch = AdvancedTextBox.eSearchField.ID Then
                   strSQL &= " WHERE [RMS_StorageUnitLines].[ID] = " & lID
               Else

                   ' The outer WHERE filters on the alias Code, and that alias exists only inside
                   ' the derived table. This is why the Code search needs the wrapper.
                   strSQL &= " ) As [RMS_StorageUnitLines] "
                   strSQL &= " WHERE "

                   Select Case eSearch
                       Case AdvancedTextBox.eSearchField.Code
                           'Use code
                           strSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                   End Select
               End If

               Dim dtsData As DataSet = chlHandler.DatabaseObject.GetDataSet(strSQL)

			Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
				Case TrueFalseErrorType.Error
					chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
					Return False

				Case TrueFalseErrorType.True
					Return False

				Case TrueFalseErrorType.False

                       ' More than one row means the code is ambiguous. False is returned and the
                       ' ByRef values are left unchanged.
                       If dtsData.Tables(0).Rows.Count > 1 Then
                           'Return false as > 1 result returned, despite the SELECT TOP 2
                           Return False
                       End If

                       ' A NULL Code cannot be read into a String. The exception goes to the
                       ' handler below, and False is returned.
                       sCode = dtsData.Tables(0).Rows(0).Item("Code")
                       ' Lines have no description, so sDescription is always cleared on success.
                       sDescription = ""
                       lID = dtsData.Tables(0).Rows(0).Item("ID")

                       Return True

			End Select

		Catch ex As Exception
			chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

		End Try

		Return False

	End Function
       '-----------------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Returns the availability of the RMS_StorageUnitLine record
       ''' </summary>
       ''' <param name="lRMS_StorageUnitLinesID"></param>
       ''' <param name="typConnection"></param>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Shared Function CarriageAvailable(ByVal lRMS_StorageUnitLinesID As Long, ByVal typConnection As clsConnectionVars) As DBConnector.YesNoType
           Dim eAvailable As DBConnector.YesNoType

           Try
               Dim typRMS_StorageUnitLines As New cls_RMS_StorageUnitLines
               typRMS_StorageUnitLines = GetRMS_StorageUnitLines(" WHERE [ID] = " & lRMS_StorageUnitLinesID, typConnection)

               ' With no matching line, this is whatever a blank object holds. After an exception
               ' it is Nothing, which for an enum is its zero value.
               eAvailable = typRMS_StorageUnitLines.Available

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
               eAvailable = Nothing

           End Try

           Return eAvailable
       End Function

       '-----------------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Procedure to send a command to a carriage
       ''' </summary>
       ''' <param name="lStorageUnitID">Storage Unit ID</param>
       ''' <param name="iCarriageNo">Carriage Number</param>
       ''' <param name="sCommand">Command to send</param>
       ''' <param name="typConnection">Database Connection</param>
       ''' <remarks>This procedure looks up the connection details and connects to the remote device.
       ''' The carriage's return address is then appended on to the command, and passed to the remote device via the local (or remote). 
       ''' The device is then disconnected</remarks>
       Public Shared Sub ProcessCommand(ByVal lStorageUnitID As Long, ByVal iCarriageNo As Int32, ByVal sCommand As String, ByVal typConnection As clsConnectionVars)
           Try
               Dim bConnect As Boolean
               Dim strRecvAddress As String = ""

               ' The defaults are loaded once and shared by every later call. They are read
               ' through the first caller's connection and are not read again while the class
               ' stays loaded.
               If _typRecordsDefaults Is Nothing Then
                   _typRecordsDefaults = New clsDefaultValueVar(typConnection, "RMS_RECORDS")
               End If

               Dim typRMS_StorageUnit As cls_RMS_StorageUnit = clsRMS_StorageUnit.GetRMS_StorageUnit(lStorageUnitID, typConnection)

               ' When RMS_TURNOFF_SPACETEK equals the Yes code, the unit, carriage and command
               ' are only shown in a message. Nothing is sent to the controller.
               If Val(_typRecordsDefaults.GetValue("RMS_TURNOFF_SPACETEK", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                   typConnection.chlHandler.MLMsg_Handler("clsRMS_StorageUnitLines_4", MsgBoxStyle.Information, typRMS_StorageUnit.Code, typRMS_StorageUnit.Description, iCarriageNo, sCommand)
                   Exit Sub
               End If

               With typRMS_StorageUnit
                   ' An empty LocalPort selects the network link, and any other value is taken as
                   ' the serial port. ConnectionType is set after Connect, whether or not the
                   ' connection succeeded.
                   If typRMS_StorageUnit.LocalPort = "" Then
                       bConnect = clsSpaceTek.Connect(.RemoteIPAddress, .RemotePort, typConnection, False)
                       clsSpaceTek.ConnectionType = clsSpaceTek.ConnectionTypes.IP
                   Else
                       bConnect = clsSpaceTek.Connect(.LocalPort, typConnection)
                       clsSpaceTek.ConnectionType = clsSpaceTek.ConnectionTypes.LocalSerial
                   End If
               End With

               If bConnect Then
                   ' Input is flushed before the query, so that bytes left from an earlier
                   ' exchange are not read as the reply.
                   clsSpaceTek.FlushInputBuffers(typConnection)

                   If clsSpaceTek.GetCarriagesAndSystemMode(typConnection) Then
                       If typRMS_StorageUnit.ConnectionMessage Then
                           typConnection.chlHandler.MLMsg_Handler("clsRMS_StorageUnitLines_1", MsgBoxStyle.Information, clsSpaceTek.Carriages, clsSpaceTek.SystemMode, clsSpaceTek.SystemModeText)
                       End If

                       'Add the address of the Carriage to the Button command
                       If iCarriageNo < 1 Or iCarriageNo > clsSpaceTek.Carriages Then
                           ' Carriages are numbered from 1 up to the count the controller
                           ' reports. A number outside that range gets a message and nothing is
                           ' sent.
                           typConnection.chlHandler.MLMsg_Handler("clsRMS_StorageUnitLines_3", MsgBoxStyle.Exclamation, iCarriageNo, clsSpaceTek.Carriages)
                       Else
                           ' The address is the carriage number as two hex digits appended to the
                           ' command. For example, 10 gives "0A", so command "X" becomes "X0A",
                           ' and 27 gives "1B". Only the last two digits are kept, so 256 would
                           ' become "00". The range check above is what keeps the value within
                           ' the reported count.
                           strRecvAddress = Right("00" & Hex(iCarriageNo), 2)
                           clsSpaceTek.SendRemote(sCommand & strRecvAddress, typConnection)
                       End If
                   Else
                       typConnection.chlHandler.MLMsg_Handler("clsRMS_StorageUnitLines_2", MsgBoxStyle.Exclamation, clsSpaceTek.Carriages, clsSpaceTek.SystemModeText)
                   End If

                   ' Disconnect runs whether the query and send worked or not, but only after a
                   ' successful Connect. An exception thrown before this line skips it.
                   clsSpaceTek.Disconnect(typConnection)
               End If


           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

           End Try
       End Sub

   End Class
