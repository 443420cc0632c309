' Reads and writes fleet link headers and their lines in the database, and answers lookups about
' them. The GetSQL_ builders produce SQL strings that run through the connector on typConnection.
' Populate_FleetLink maps loaded rows into cls_FleetLink, and clsFleetLinkLine saves, loads and
' deletes the lines. Insert and update open a transaction, write the header, then the lines, and
' commit only if every step reports success. Failures go to the connection's error handler instead
' of propagating, so callers get a default object, an empty value or False.
Option Strict Off
Option Explicit On

Imports DBConnector

Public Class clsFleetLink : Implements AdvancedTextBox.iGetDetails

	''' <summary>
	''' Maps one row of the first table into a new cls_FleetLink; lRow picks the row and defaults to
	''' the first. The row is read only when DatasetIsEmpty reports False, meaning data is present.
	''' When the set is empty, the caller gets a fresh object with default fields, ID 0 and empty
	''' strings. A connector error or a conversion failure is reported to the handler, and that
	''' partly filled or default object is still returned.
	''' </summary>
	Public Shared Function Populate_FleetLink(ByVal dtsDataset As DataSet, typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FleetLink
		Dim typFleetLink As New cls_FleetLink
		Try
			Dim error_Renamed As TrueFalseErrorType
			error_Renamed = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			If error_Renamed <> TrueFalseErrorType.Error Then
				If error_Renamed = TrueFalseErrorType.False Then
					With dtsDataset.Tables(0).Rows(CInt(lRow))
						typFleetLink.ID = CLng(.Item("ID"))
						typFleetLink.Code = .Item("Code").ToString
						typFleetLink.Description = .Item("Description").ToString
						typFleetLink.Active = CType(.Item("Active"), YesNoType)
					End With
				End If
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFleetLink
	End Function

#Region "Database Access Functions"

#Region "Insert, Update, Save"

	''' <summary>
	''' The transaction opens before any SQL runs, so the header update and the line save succeed or
	''' fail together. Each step runs only while bReturn is still True. One failure skips the
	''' remaining steps and leads to the rollback below.
	''' </summary>
	Public Shared Function UpdateFleetLink(typFleetLink As cls_FleetLink, typConnection As clsConnectionVars) As Boolean
		Dim bReturn As Boolean = False

		Try
			Dim sSQL As String = ""
			typConnection.dbcConnector.BeginTransaction()

			'Save FleetLink table:
			sSQL = GetSQL_Update_FleetLink(typFleetLink, typConnection)
			bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

			'Save FleetLinkLine table:
			If bReturn Then _
			 bReturn = clsFleetLinkLine.SaveFleetLinkLines(typFleetLink, typConnection)

			If bReturn Then _
			 bReturn = typConnection.dbcConnector.CommitTransaction()

			' This covers a failed header update, a failed line save and a failed commit alike.
			' The connector's last error is what gets reported.
			If Not bReturn Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bReturn
	End Function

	''' <summary>
	''' The insert SQL is built before the transaction opens. Otherwise the order and rollback rules
	''' match UpdateFleetLink.
	''' </summary>
	Public Shared Function InsertFleetLink(typFleetLink As cls_FleetLink, typConnection As clsConnectionVars) As Boolean
		Dim bReturn As Boolean = False
		Try
			Dim sSQL As String = ""
			'Save FleetLink table:
			sSQL = GetSQL_Insert_FleetLink(typFleetLink, typConnection)
			typConnection.dbcConnector.BeginTransaction()
			bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

			' The new identity is written into typFleetLink before SaveFleetLinkLines receives it,
			' so the line save is handed the header's new ID. If a later step fails and rolls
			' back, typFleetLink.ID keeps the value read here.
			If bReturn Then
				typFleetLink.ID = typConnection.dbcConnector.Identity
			End If

			'Save FleetLinkLine table:
			If bReturn Then _
			 bReturn = clsFleetLinkLine.SaveFleetLinkLines(typFleetLink, typConnection)

			If bReturn Then _
			 bReturn = typConnection.dbcConnector.CommitTransaction()

			If Not bReturn Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bReturn
	End Function

#End Region

	''' <summary>
	''' Code and Description pass through Str2SQL. Active is appended directly, so its enum value
	''' goes into the statement as a number. If building the string throws, the result is an EXEC
	''' LogCriticalError call naming this method, and a caller that executes it runs that call in
	''' place of the insert.
	''' </summary>
	Public Shared Function GetSQL_Insert_FleetLink(typFleetLink As cls_FleetLink, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typFleetLink
				sSQL &= " INSERT INTO [FleetLink] "
				sSQL &= " ( "
				sSQL &= "  [Code] "
				sSQL &= ", [Description] "
				sSQL &= ", [Active] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
				sSQL &= ", " & .Active
				sSQL &= " ) "
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' The header is matched by .ID alone. For an ID of 5 the statement ends " WHERE [ID] = 5". An
	''' ID of 0 matches no row, unless one has that ID.
	''' </summary>
	Public Shared Function GetSQL_Update_FleetLink(typFleetLink As cls_FleetLink, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typFleetLink
				sSQL &= " UPDATE [FleetLink] "
				sSQL &= " SET "
				sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
				sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
				sSQL &= ", [Active] = " & .Active
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= .ID
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Returns one batch with two statements: the header delete, then, after a line break, the
	''' delete SQL that clsFleetLinkLine produces for the same ID. Nothing is executed here.
	''' </summary>
	Public Shared Function GetSQL_Delete_FleetLink(lFleetLinkID As Long, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [FleetLink] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & lFleetLinkID & vbCrLf

			sSQL &= clsFleetLinkLine.GetSQL_Delete_FleetLinkLine(lFleetLinkID, typConnection)

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' sCondition is appended verbatim after the FROM clause, so it must carry its own leading
	''' space and WHERE or ORDER BY keyword. An empty condition selects every fleet link.
	''' </summary>
	Public Shared Function GetSQL_FleetLink(sCondition As String, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [Code] "
			sSQL &= ", [Description] "
			sSQL &= ", [Active] "
			sSQL &= " FROM [FleetLink] "
			sSQL &= sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' Returns the ID and FleetStatusID of each Fleet row reached through FleetLinkLine. sWhere is
	''' appended verbatim, as in GetSQL_FleetLink.
	''' </summary>
	Public Shared Function GetSQL_FleetLinkStatus(sWhere As String, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT Fleet.ID, Fleet.FleetStatusID "
			sSQL &= " FROM "
			sSQL &= " FleetLinkLine "
			sSQL &= " INNER JOIN Fleet ON Fleet.ID = FleetLinkLine.FleetID "
			sSQL &= sWhere
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Turns the numeric ID into a search clause, for example 42 becomes " WHERE [ID] = 42", and
	''' passes it to the String overload. Overload resolution on the first argument's type picks
	''' that overload.
	''' </summary>
	Public Shared Function GetFleetLink(lFleetLinkID As Long, typConnection As clsConnectionVars, Optional bDoNotLoadLines As Boolean = False) As cls_FleetLink
		Dim typFleetLink As New cls_FleetLink
		Try
			typFleetLink = GetFleetLink(" WHERE [ID] = " & lFleetLinkID, typConnection, bDoNotLoadLines)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFleetLink
	End Function

	Public Shared Function GetFleetLink(sSearchClause As String, typConnection As clsConnectionVars, Optional bDoNotLoadLines As Boolean = False) As cls_FleetLink
		Dim typFleetLink As New cls_FleetLink
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_FleetLink(sSearchClause, typConnection)
			' Only the first returned row is mapped, so a clause that matches several fleet links
			' yields the first one the database returns.
			typFleetLink = Populate_FleetLink(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

			' The lines are loaded even when no header was found, in which case GetLines receives
			' an object whose ID is 0.
			If Not bDoNotLoadLines Then
				clsFleetLinkLine.GetLines(typFleetLink, typConnection)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFleetLink
	End Function

	Public Shared Function GetFleetNumbers(lFleetLinkID As Long, typConnection As clsConnectionVars) As String
		Dim sFleetNumbers As String = ""
		Try
			Dim sSQL As String = ""
			' The whole list comes from the database function ConcatFleetLink. A DBNull result
			' becomes an empty string through ToString, and an empty string is also returned on
			' error.
			sSQL = " SELECT dbo.ConcatFleetLink(" & lFleetLinkID & " ) AS FleetNumbers "
			Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False
					sFleetNumbers = dsData.Tables(0).Rows(0).Item("FleetNumbers").ToString
				Case Else
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sFleetNumbers
	End Function

	Public Shared Function GetFleetLinkWeightCapacity(lFleetLinkID As Long, typConnection As clsConnectionVars) As Long
		Dim lWeightCapacity As Long
		Try
			Dim sSQL As String = ""
			sSQL = " SELECT SUM(Fleet.WeightCapacity) AS WeightCapacity "
			sSQL &= " FROM FleetLinkLine "
			sSQL &= " INNER JOIN Fleet ON Fleet.ID = FleetLinkLine.FleetID "
			sSQL &= " WHERE FleetLinkLine.FleetLinkID = " & lFleetLinkID
			Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False
					' SUM over no matching lines still returns one row, holding NULL. This check
					' then leaves the result at 0. CLng rounds any fractional total to a whole
					' number.
					If Not IsDBNull(dsData.Tables(0).Rows(0).Item("WeightCapacity")) Then
						lWeightCapacity = CLng(dsData.Tables(0).Rows(0).Item("WeightCapacity"))
					End If
				Case Else
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return lWeightCapacity
	End Function

	Public Shared Function IsExist_FleetLink(sCode As String, lExistID As Long, typConnection As clsConnectionVars) As Boolean
		Try
			Dim sSQL As String = ""
			' Excluding lExistID lets a record being edited keep its own code. A new record with
			' ID 0 is checked against every row.
			sSQL = GetSQL_FleetLink(" WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND ID <> " & lExistID, typConnection)
			Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			' A database error counts as a duplicate, so the caller sees True. An exception falls
			' through to the end of the function, which returns the Boolean default, False.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return True
				Case TrueFalseErrorType.False
					Return True
				Case TrueFalseErrorType.True
					Return False
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	Public Shared Function CheckManifests(lFleetLinkID As Long, typConnection As clsConnectionVars) As Boolean
		Try
			Dim sSQL As String = ""
			' COUNT always yields one row, so the NumManifests value decides the result. A value
			' greater than zero returns True, and a database error also returns True.
			sSQL = " SELECT COUNT(ID) AS NumManifests FROM TMS_Manifest WHERE FleetID = " & lFleetLinkID
			Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return True
				Case TrueFalseErrorType.False
					If IsDBNull(dsData.Tables(0).Rows(0).Item("NumManifests")) Then
						Return False
					ElseIf dsData.Tables(0).Rows(0).Item("NumManifests") > 0 Then
						Return True
					Else
						Return False
					End If
				Case TrueFalseErrorType.True
					Return False
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return False
	End Function

#End Region

#Region "GetDetails Implementation"
	''' <summary>
	''' Resolves one fleet link for the text box lookup. The outputs come back through ByRef, and
	''' they are written only when exactly one row matches.
	''' </summary>
	Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
		Try
			Dim sSQL As String = ""

			sSQL &= " SELECT "
			' Searches other than by ID fetch at most two rows. That is enough to tell a unique
			' match from an ambiguous one, without reading every match.
			If eSearch <> AdvancedTextBox.eSearchField.ID Then
				sSQL &= " TOP 2 "
			End If
			sSQL &= "  [FleetLink].[ID], "
			sSQL &= "  [FleetLink].[Code], "
			sSQL &= "  dbo.ConCatFleetLink([FleetLink].[ID]) AS FleetNos "
			sSQL &= " FROM [FleetLink] "

			If eSearch = AdvancedTextBox.eSearchField.ID Then
				sSQL &= " WHERE [FleetLink].[ID] = " & lID
			Else
				' A Code search matches the code exactly, and a Description search filters on ID
				' 0. For any other search field no WHERE is added, so the top two rows of the
				' whole table are fetched.
				Select Case eSearch
					Case AdvancedTextBox.eSearchField.Code
						sSQL &= " WHERE Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
					Case AdvancedTextBox.eSearchField.Description
						sSQL &= " WHERE FleetLink.ID = 0 "
				End Select
			End If

			Dim dsData As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
			Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsData)
				Case DBConnector.TrueFalseErrorType.Error
					chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
					Return False
				Case DBConnector.TrueFalseErrorType.True
					Return False
				Case DBConnector.TrueFalseErrorType.False
					' Two rows mean the search was ambiguous, so False is returned and the ByRef
					' values stay as they were.
					If dsData.Tables(0).Rows.Count > 1 Then
						Return False
					End If
					sCode = CStr(dsData.Tables(0).Rows(0).Item("Code"))
					' The description returned is the concatenated fleet number list from
					' ConCatFleetLink, not the Description column. A DBNull in either Code or
					' FleetNos makes CStr throw, and the method then returns False.
					sDescription = CStr(dsData.Tables(0).Rows(0).Item("FleetNos"))
					lID = CLng(dsData.Tables(0).Rows(0).Item("ID"))
					Return True
			End Select
		Catch ex As Exception
			chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return False
	End Function
#End Region

End Class
