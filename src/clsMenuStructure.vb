' Loads, saves and deletes rows of the MenuStructure table, a tree of menu items linked by
' ParentID, by building SQL text and running it through the connector held in typConnection.
' GetMenuStructure selects every row through GetSQL_MenuStructure and maps each one with
' Populate_MenuStructure. SaveMenuStructure walks such a list inside one transaction, inserting or
' updating each item and translating the parent IDs of items inserted earlier in the same pass.
' Deletion first moves direct children onto the deleted item's parent and then removes the row,
' also inside one transaction. Failures go to typConnection.chlHandler.Err_Handler and reach
' callers as False, an empty list, or a logging statement returned in place of the SQL.
Imports DBConnector
Imports ICS_Enums

Public Class clsMenuStructure

	''' <summary>
	''' The row must contain every column read below. A missing column, or a DBNull in a numeric
	''' field, throws and is reported, and the partly filled object is still returned. String fields
	''' go through ToString, so a null there becomes an empty string.
	''' </summary>
	Public Shared Function Populate_MenuStructure(rowData As DataRow, typConnection As clsConnectionVars) As cls_MenuStructure
		Dim typMenuStructure As New cls_MenuStructure
		Try
			With rowData
				typMenuStructure.ID = .Item("ID")
				typMenuStructure.MenuName = .Item("MenuName").ToString
				typMenuStructure.Description = .Item("Description").ToString
				typMenuStructure.SortingPosition = .Item("SortingPosition")
				typMenuStructure.ParentID = .Item("ParentID")
				' Date columns are copied only when not null, so a null leaves the field at Date's
				' default value.
				If IsDBNull(.Item("LastUpdated")) = False Then typMenuStructure.LastUpdated = .Item("LastUpdated")
				typMenuStructure.LastNTUserName = .Item("LastNTUserName").ToString
				typMenuStructure.LastUpdatedID = .Item("LastUpdatedID")
				typMenuStructure.Active = .Item("Active")
				typMenuStructure.SuperUserOnly = .Item("SuperUserOnly")
				typMenuStructure.Level = .Item("Level")
				typMenuStructure.MenuItemTypeEnum = .Item("MenuItemTypeEnum")
				typMenuStructure.CustomDocumentID = .Item("CustomDocumentID")
				typMenuStructure.CustomCreatedByID = .Item("CustomCreatedByID")
				If IsDBNull(.Item("CustomDateCreated")) = False Then typMenuStructure.CustomDateCreated = .Item("CustomDateCreated")
				typMenuStructure.CustomUpdatedByID = .Item("CustomUpdatedByID")
				If IsDBNull(.Item("CustomDateUpdated")) = False Then typMenuStructure.CustomDateUpdated = .Item("CustomDateUpdated")
				typMenuStructure.SearchField1Text = .Item("SearchField1Text").ToString
				' GetSQL_MenuStructure does not select GUID, so rows loaded through it skip this
				' branch and leave GUID untouched.
				If rowData.Table.Columns.Contains("GUID") Then
					' A null GUID becomes Guid.Empty; anything else is parsed from its text, and
					' bad text throws into the Catch below.
					typMenuStructure.GUID = If(DBNull.Value.Equals(.Item("GUID")), Guid.Empty, Guid.Parse(.Item("GUID").ToString()))
				End If
                'Get the original value.
                typMenuStructure._OrigSortingPosition = typMenuStructure.SortingPosition
            End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typMenuStructure
	End Function

	''' <summary>
	''' Items are handled in list order, so a parent must come before its children: a child's
	''' ParentID is looked up in dctID, which only holds items already processed. Returns True only
	''' if every statement ran and the commit succeeded.
	''' </summary>
	Public Shared Function SaveMenuStructure(lstMenuStructure As List(Of cls_MenuStructure), typConnection As clsConnectionVars) As Boolean
		Try
			Dim sSQL As String = ""
			Dim bolSuccess As Boolean
			'Create a List of these items, so that we can translate the ParentIDs.
			Dim dctID As New Dictionary(Of Long, Long)

			' If the transaction cannot start, the loop and commit are skipped and the failure
			' branch below rolls back and reports.
			bolSuccess = typConnection.dbcConnector.BeginTransaction

			If bolSuccess Then
				For Each typMenuStructure As cls_MenuStructure In lstMenuStructure
					'First, we want to create a Dictionary of Internal ID to Database ID.
					If typMenuStructure._IsNew = False Then
						' Existing items map to themselves, so children of existing parents keep
						' their ParentID. A repeated ID, or a new item's temporary ID equal to an
						' existing ID, makes Add throw, which ends in rollback and False.
						dctID.Add(typMenuStructure.ID, typMenuStructure.ID)
					End If
					'Then, we want to check if there are any Parents that has to take in a new ID.
					If typMenuStructure.ParentID > 0 And typMenuStructure.Active = 1 Then
						' A parent that is missing from dctID throws KeyNotFoundException and the
						' whole save is rolled back. Items with ParentID of 0 or less, or with
						' Active other than 1, keep their ParentID unchanged.
						typMenuStructure.ParentID = dctID(typMenuStructure.ParentID)
					End If
					If typMenuStructure._IsNew Then
						sSQL = GetSQL_Insert_MenuStructure(typMenuStructure, typConnection)
						bolSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
						If bolSuccess = True Then
							' Maps the temporary ID to the identity the insert produced. For
							' example, a new item with ID 1001 that receives identity 57 adds 1001
							' to 57, and a later child with ParentID 1001 is written with 57. The
							' object's own ID field is not changed.
							dctID.Add(typMenuStructure.ID, typConnection.dbcConnector.Identity)
						End If
					ElseIf typMenuStructure._IsModified Or typMenuStructure._PositionChanged Then
						sSQL = GetSQL_Update_MenuStructure(typMenuStructure, typConnection)
						bolSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
					End If
					' The first failed statement stops the loop, so later items are never written
					' and the failure branch rolls back the earlier ones.
					If bolSuccess = False Then Exit For
				Next
			End If
			'Do we commit this to the database?
			If bolSuccess Then
				bolSuccess = typConnection.dbcConnector.CommitTransaction
			End If
			' Reached after a failed start, a failed statement or a failed commit; the reported
			' exception is the connector's last error.
			If bolSuccess = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
			SaveMenuStructure = bolSuccess
		Catch ex As Exception
			' Exceptions thrown in the loop, such as a missing dictionary key, also roll back the
			' open transaction.
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try
	End Function

	''' <summary>
	''' ID is left out so the database assigns it, and SaveMenuStructure reads it back through
	''' Identity. CustomUpdatedByID and CustomDateUpdated are not set on insert. Strings go through
	''' Str2SQL; numbers and enum fields are written unquoted with CStr.
	''' </summary>
	Public Shared Function GetSQL_Insert_MenuStructure(typMenuStructure As cls_MenuStructure, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typMenuStructure

				sSQL = " INSERT INTO [MenuStructure] "
				sSQL &= " ( "
				sSQL &= "  [MenuName] "
				sSQL &= ", [Description] "
				sSQL &= ", [SortingPosition] "
				sSQL &= ", [ParentID] "
				sSQL &= ", [LastUpdated] "
				sSQL &= ", [LastNTUserName] "
				sSQL &= ", [LastUpdatedID] "
				sSQL &= ", [Active] "
				sSQL &= ", [SuperUserOnly] "
				sSQL &= ", [Level] "
				sSQL &= ", [MenuItemTypeEnum] "
				sSQL &= ", [CustomDocumentID] "
				sSQL &= ", [CustomCreatedByID] "
				sSQL &= ", [CustomDateCreated] "
				sSQL &= ", [SearchField1Text] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
					sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.MenuName)
					sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
					sSQL &= ", " & CStr(.SortingPosition)
					sSQL &= ", " & CStr(.ParentID)
					' The database server's clock stamps the row, not the client's.
					sSQL &= ", getdate() "
					sSQL &= ", " & typConnection.dbcConnector.Str2SQL(Environment.UserName)
					sSQL &= ", " & CStr(typConnection.chlHandler.UserID)
					sSQL &= ", " & CStr(.Active)
					sSQL &= ", " & CStr(.SuperUserOnly)
					sSQL &= ", " & CStr(.Level)
					sSQL &= ", " & CStr(.MenuItemTypeEnum)
					sSQL &= ", " & CStr(.CustomDocumentID)
					' The creator is always the current user, whatever CustomCreatedByID the
					' object holds.
					sSQL &= ", " & CStr(typConnection.chlHandler.UserID)
					sSQL &= ", GETDATE() "
					sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SearchField1Text)
				sSQL &= " ) "
			End With
		Catch ex As Exception
			' On failure the caller gets a call to LogCriticalError instead of an insert, and
			' ExecTransaction will run that call.
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Every column is overwritten, so the object must carry the values loaded for fields the user
	''' did not change, including CustomCreatedByID and CustomDateCreated, which are copied back as
	''' they are.
	''' </summary>
	Public Shared Function GetSQL_Update_MenuStructure(typMenuStructure As cls_MenuStructure, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typMenuStructure

				sSQL = " UPDATE [MenuStructure] "
				sSQL &= " SET "
				sSQL &= "  [MenuName] = " & typConnection.dbcConnector.Str2SQL(.MenuName)
				sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
				sSQL &= ", [SortingPosition] = " & CStr(.SortingPosition)
				sSQL &= ", [ParentID] = " & CStr(.ParentID)
				sSQL &= ", [LastUpdated] = getdate() "
				sSQL &= ", [LastNTUserName] = " & typConnection.dbcConnector.Str2SQL(Environment.UserName)
				sSQL &= ", [LastUpdatedID] = " & CStr(typConnection.chlHandler.UserID)
				sSQL &= ", [Active] = " & CStr(.Active)
				sSQL &= ", [SuperUserOnly] = " & CStr(.SuperUserOnly)
				sSQL &= ", [Level] = " & CStr(.Level)
				sSQL &= ", [MenuItemTypeEnum] = " & CStr(.MenuItemTypeEnum)
				sSQL &= ", [CustomDocumentID] = " & CStr(.CustomDocumentID)
				sSQL &= ", [CustomCreatedByID] = " & CStr(.CustomCreatedByID)
				sSQL &= ", [CustomDateCreated] = " & typConnection.dbcConnector.Date2SQL(.CustomDateCreated)
				' The updater and update time are always the current user and the server's clock.
				sSQL &= ", [CustomUpdatedByID] = " & CStr(typConnection.chlHandler.UserID)
				sSQL &= ", [CustomDateUpdated] = GETDATE() "
				sSQL &= ", [SearchField1Text] = " & typConnection.dbcConnector.Str2SQL(.SearchField1Text)
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= .ID
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Removes only the row with this ID; unlike DeleteMenuStructure, it does not touch child rows.
	''' </summary>
	Public Shared Function GetSQL_Delete_MenuStructure(typMenuStructure As cls_MenuStructure, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try

			sSQL = " DELETE [MenuStructure] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typMenuStructure.ID

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' sCondition is appended verbatim after FROM's trailing space, so it must be a complete
	''' clause, for example "ORDER BY Level, SortingPosition" or " WHERE [ID] = 5". GUID is not in
	''' the select list.
	''' </summary>
	Public Shared Function GetSQL_MenuStructure(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [MenuName] "
			sSQL &= ", [Description] "
			sSQL &= ", [SortingPosition] "
			sSQL &= ", [ParentID] "
			sSQL &= ", [LastUpdated] "
			sSQL &= ", [LastNTUserName] "
			sSQL &= ", [LastUpdatedID] "
			sSQL &= ", [Active] "
			sSQL &= ", [SuperUserOnly] "
			sSQL &= ", [Level] "
			sSQL &= ", [MenuItemTypeEnum] "
			sSQL &= ", [CustomDocumentID] "
			sSQL &= ", [CustomCreatedByID] "
			sSQL &= ", [CustomDateCreated] "
			sSQL &= ", [CustomUpdatedByID] "
			sSQL &= ", [CustomDateUpdated] "
			sSQL &= ", [SearchField1Text] "
			sSQL &= " FROM [MenuStructure] "
			sSQL &= sCondition

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Ordering by Level and then SortingPosition returns all rows of one Level, sorted by
	''' position, before any row of the next Level. An empty table and a failed query both return an
	''' empty list; the failure is only reported.
	''' </summary>
	Public Shared Function GetMenuStructure(typConnection As clsConnectionVars) As List(Of cls_MenuStructure)
		Dim typMenuStructure As cls_MenuStructure
		Dim typList As New List(Of cls_MenuStructure)
		Try
			Dim sSQL As String = ""
			Dim dsDataSet As DataSet
			Dim drwDataRow As DataRow

			sSQL = GetSQL_MenuStructure(typConnection, "ORDER BY Level, SortingPosition")
			dsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			' DatasetIsEmpty is three-way: True means no rows, False means rows were returned, and
			' Error means the query failed.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataSet)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False
					For Each drwDataRow In dsDataSet.Tables(0).Rows
						'Populate this
						typMenuStructure = Populate_MenuStructure(drwDataRow, typConnection)
						typList.Add(typMenuStructure)
					Next
				Case TrueFalseErrorType.True
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typList
	End Function

	''' <summary>
	''' Loads the row so the other overload gets the ParentID it needs to move the children. An
	''' unknown ID or a failed query returns False without opening a transaction.
	''' </summary>
	Public Shared Function DeleteMenuStructure(lMenuStructureID As Long, typConnection As clsConnectionVars) As Boolean
		Try
			Dim sSQL As String = ""
			Dim dsDataSet As DataSet
			Dim drwDataRow As DataRow
			Dim typMenuStructure As New cls_MenuStructure

			sSQL = GetSQL_MenuStructure(typConnection, " WHERE [ID] = " & lMenuStructureID)
			dsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataSet)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False
					For Each drwDataRow In dsDataSet.Tables(0).Rows
						'Populate this.
						typMenuStructure = Populate_MenuStructure(drwDataRow, typConnection)
						' Only the first matching row is used.
						Exit For
					Next
					'Then we want to delete it.
					Return DeleteMenuStructure(typMenuStructure, typConnection)
				Case TrueFalseErrorType.True
			End Select
			Return False
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try
	End Function

	''' <summary>
	''' Returns False, the function's default, when given Nothing or an ID of 0, when the
	''' transaction cannot start, or when the child query fails.
	''' </summary>
	Public Shared Function DeleteMenuStructure(typMenuStructure As cls_MenuStructure, typConnection As clsConnectionVars) As Boolean
		Try
			Dim sSQL As String = String.Empty

			If (typMenuStructure Is Nothing) OrElse typMenuStructure.ID = 0 Then
				Exit Function
			End If

			If typConnection.dbcConnector.BeginTransaction = False Then Exit Function

			' The child query runs after the transaction has started, so the updates and the
			' delete below form one unit.
			Dim dsChildren As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [MenuStructure] WHERE [ParentID] = " & typMenuStructure.ID)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsChildren)
				Case TrueFalseErrorType.Error
					'SELECT error.
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					typConnection.dbcConnector.RollbackTransaction()
					Exit Function
				Case TrueFalseErrorType.True
					'No children exist, so nothing to change.
				Case TrueFalseErrorType.False
					For Each row As DataRowView In dsChildren.Tables(0).DefaultView
						' Moves direct children up one step. For example, deleting item 12, which
						' has ParentID 4, sets children at Level 3 under 12 to Level 2 under 4.
						' Each appended UPDATE covers all children of the deleted item.
						sSQL &= "UPDATE [MenuStructure] SET [ParentID] = " & typMenuStructure.ParentID
						sSQL &= ", [Level] = [Level] -1 "
						sSQL &= " WHERE [ParentID] = " & typMenuStructure.ID & vbNewLine
					Next

				Case Else
					'No resolution.
			End Select

			'Delete this Form.
			sSQL &= "DELETE FROM [MenuStructure] WHERE [ID] = " & typMenuStructure.ID & vbNewLine

			'Try to execute this.
			DeleteMenuStructure = typConnection.dbcConnector.ExecTransaction(sSQL)

			' The commit is attempted only if the whole batch ran; otherwise the rollback below
			' undoes the child updates too.
			If DeleteMenuStructure = True Then
				DeleteMenuStructure = typConnection.dbcConnector.CommitTransaction
			End If

			' Also covers a failed commit; the reported exception is the connector's last error.
			If DeleteMenuStructure = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
End Class

''' <summary>
''' Holds one MenuStructure row, marked for sync against the MenuStructure table. The underscore
''' fields are in-memory state that neither the insert nor the update SQL writes; SaveMenuStructure
''' reads _IsNew, _IsModified and _PositionChanged to choose between insert, update and no write.
''' </summary>
<Serializable>
<icsSync.cls_Sync.Table("MenuStructure", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_MenuStructure
    Inherits icsSync.cls_Sync

	''' <summary>
	''' Assigned by the database on insert. While _IsNew is True it is only a temporary key for
	''' SaveMenuStructure's ID map and must be positive for children to be re-pointed.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=False)>
	Public ID As Long
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public MenuName As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public Description As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public SortingPosition As Integer
	''' <summary>
	''' Holds the parent's ID. SaveMenuStructure translates only values above 0, and
	''' DeleteMenuStructure reassigns it for children of a deleted item.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_MenuStructure", GUIDLookup:=True, GUIDLookupTable:="MenuStructure")>
	Public ParentID As Long
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public LastUpdated As Date
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public LastNTUserName As String = ""
	<icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User", IgnoreValidation:=True)>
	Public LastUpdatedID As Long
	''' <summary>
	''' SaveMenuStructure translates the ParentID of an item only when Active equals 1.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public Active As YesNoType = YesNoType.Yes
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public SuperUserOnly As YesNoType = YesNoType.No
	''' <summary>
	''' Depth in the tree; GetMenuStructure sorts on it first, and deleting a parent lowers each
	''' direct child's Level by one.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public Level As Integer
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public MenuItemTypeEnum As ICS_Enums.enumICSMenuItemType = enumICSMenuItemType.NotSet
	<icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_DWZ_Report", GUIDLookup:=True, GUIDLookupTable:="DWZ_Report", IgnoreValidation:=False)>
	Public CustomDocumentID As Long
	<icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User", IgnoreValidation:=True)>
	Public CustomCreatedByID As Long
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public CustomDateCreated As Date
	<icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User", IgnoreValidation:=True)>
	Public CustomUpdatedByID As Long
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public CustomDateUpdated As Date
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public SearchField1Text As String = ""
	<icsSync.cls_Sync.Field(Sync:=False)>
	Public _DecryptedMenuName As String = ""
	<icsSync.cls_Sync.Field(Sync:=False)>
	Public _IsModified As Boolean
    ''' <summary>
    ''' Set to SortingPosition by Populate_MenuStructure when the row is loaded, so later code can
    ''' compare the current position with the loaded one.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _OrigSortingPosition As Integer
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _PositionChanged As Boolean
    ''' <summary>
    ''' When True, SaveMenuStructure inserts the item and ignores _IsModified and _PositionChanged.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _IsNew As Boolean

End Class
