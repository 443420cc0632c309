' Reads and writes SelectionDetail rows by building SQL text and running it through the
' connection's DBConnector. GetSelectionDetail builds a SELECT with GetSQL_SelectionDetail and
' maps the first returned row onto a cls_SelectionDetail with Populate_SelectionDetail.
' InsertSelectionDetail, UpdateSelectionDetail and UpdateOrAddSelectionDetail pass the object to
' the insert or update builder and execute the returned text. All methods catch exceptions, report
' them through chlHandler.Err_Handler and return a fallback: a default object, False, or SQL text.
' Option Strict Off lets Object row values be assigned to typed fields and lets numbers be
' concatenated into SQL without explicit conversions.
Option Strict Off

Public Class clsSelectionDetail

#Region " Populate typSelectionDetail "

	''' <summary>
	''' Maps row lRow (default 0) of the first table onto a new cls_SelectionDetail. When
	''' DatasetIsEmpty returns Error, the connector's exception is reported and the empty object is
	''' returned; any other result except False, such as True, returns the empty object with nothing
	''' reported. Only the False result reads columns.
	''' </summary>
	Public Shared Function Populate_SelectionDetail(ByVal dtsDataSet As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SelectionDetail
		Dim typSelectionDetail As New cls_SelectionDetail
		Try
			Dim returnCode As DBConnector.TrueFalseErrorType
			returnCode = typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
			Select Case returnCode
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case DBConnector.TrueFalseErrorType.False
					' An lRow beyond the table's row count, or a failed column conversion, throws
					' into the Catch; fields assigned before the failure stay set on the returned
					' object.
					With dtsDataSet.Tables(0).Rows(lRow)
						typSelectionDetail.ID = .Item("ID")
						typSelectionDetail.SelectionHeaderID = .Item("SelectionHeaderID")
						' ToString turns a NULL text column into an empty string, because
						' DBNull.ToString returns String.Empty.
						typSelectionDetail.ProgramsFieldName = .Item("ProgramsFieldName").ToString
						typSelectionDetail.FieldDescription = .Item("FieldDescription").ToString
						typSelectionDetail.Value1 = .Item("Value1").ToString
						typSelectionDetail.Value2 = .Item("Value2").ToString
						typSelectionDetail.Value3 = .Item("Value3").ToString
						typSelectionDetail.Value4 = .Item("Value4").ToString
						typSelectionDetail.Value5 = .Item("Value5").ToString
						typSelectionDetail.Value6 = .Item("Value6").ToString
						typSelectionDetail.SelectionType = .Item("SelectionType").ToString
						typSelectionDetail.Value1ID = .Item("Value1ID")
						typSelectionDetail.Value2ID = .Item("Value2ID")
						typSelectionDetail.Value3ID = .Item("Value3ID")
						typSelectionDetail.Value4ID = .Item("Value4ID")
						typSelectionDetail.Value5ID = .Item("Value5ID")
						typSelectionDetail.Value6ID = .Item("Value6ID")
						' A NULL LastUpdated leaves the field at its default instead of converting
						' DBNull; the other non-text columns are assigned without this check.
						If Not IsDBNull(.Item("LastUpdated")) Then typSelectionDetail.LastUpdated = .Item("LastUpdated")
						typSelectionDetail.UserID = .Item("UserID")
						typSelectionDetail.Active = .Item("Active")
					End With
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typSelectionDetail
	End Function

#End Region

#Region " Update typSelectionDetail "

	''' <summary>
	''' Builds the UPDATE from the object's current fields and executes it; a False result from
	''' ExecSQL is reported with the connector's last error exception. The object's ID selects the
	''' row, so it must already hold the stored ID.
	''' </summary>
	Public Shared Function UpdateSelectionDetail(ByVal typSelectionDetail As cls_SelectionDetail, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bUpdateOK As Boolean = False
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Update_SelectionDetail(typSelectionDetail, typConnection)
			bUpdateOK = typConnection.dbcConnector.ExecSQL(sSQL)
			If bUpdateOK = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bUpdateOK
	End Function


#End Region

#Region " Insert typSelectionDetail "

	''' <summary>
	''' Same flow as UpdateSelectionDetail but with the INSERT builder; the object's ID is not sent,
	''' and it is not set to the new row's ID here.
	''' </summary>
	Public Shared Function InsertSelectionDetail(ByVal typSelectionDetail As cls_SelectionDetail, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bInsertOK As Boolean = False
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Insert_SelectionDetail(typSelectionDetail, typConnection)
			bInsertOK = typConnection.dbcConnector.ExecSQL(sSQL)
			If bInsertOK = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bInsertOK
	End Function

#End Region

	''' <summary>
	''' Upserts by the pair SelectionHeaderID and ProgramsFieldName: a matching row is updated,
	''' otherwise a new one is inserted. The lookup overwrites the caller's ID, so any ID passed in
	''' is ignored. Example: header 5 with field Customer already stored as ID 42 sets ID to 42 and
	''' runs UPDATE ... WHERE [ID] = 42; with no match, ID becomes 0 and an INSERT runs.
	''' </summary>
	Public Shared Function UpdateOrAddSelectionDetail(ByVal typSelectionDetail As cls_SelectionDetail, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bUpdateOK As Boolean = False
		Dim sSQL As String = ""
		Try
			sSQL = "SELECT ID from SelectionDetail "
			sSQL = sSQL & " WHERE SelectionHeaderID = " & typSelectionDetail.SelectionHeaderID
			sSQL = sSQL & " AND ProgramsFieldName = " & typConnection.dbcConnector.Str2SQL(typSelectionDetail.ProgramsFieldName)
			Dim dtsTemp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			If typConnection.dbcConnector.DatasetIsEmpty(dtsTemp) = DBConnector.TrueFalseErrorType.False Then
				' Takes the first column of the first row; if several rows share the pair, only
				' that first one is updated.
				typSelectionDetail.ID = dtsTemp.Tables(0).Rows(0).Item(0)
			Else
				typSelectionDetail.ID = 0
			End If

			' Zero marks a row that is not stored yet, matching the value set just above when the
			' lookup finds nothing.
			If typSelectionDetail.ID = 0 Then
				sSQL = GetSQL_Insert_SelectionDetail(typSelectionDetail, typConnection)
			Else
				sSQL = GetSQL_Update_SelectionDetail(typSelectionDetail, typConnection)
			End If
			bUpdateOK = typConnection.dbcConnector.ExecSQL(sSQL)
			If bUpdateOK = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bUpdateOK
	End Function

#Region " SQL Insert Statement "

	''' <summary>
	''' Validates the object, fills defaults and returns the INSERT text. An empty ProgramsFieldName
	''' or FieldDescription is reported and an empty string is returned instead of SQL. The defaults
	''' are written back into the caller's object.
	''' </summary>
	Public Shared Function GetSQL_Insert_SelectionDetail(ByVal typSelectionDetail As cls_SelectionDetail, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typSelectionDetail
				If .ProgramsFieldName = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[ProgramsFieldName] cannot be empty.", MsgBoxStyle.Critical)
					Return sSQL
				End If

				If .FieldDescription = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[FieldDescription] cannot be empty.", MsgBoxStyle.Critical)
					Return sSQL
				End If

                ' An empty Value1 is replaced by a single space before the insert, whereas the
                ' update builder rejects an empty Value1.
                If .Value1 = "" Then
                    .Value1 = " "
                End If

                ' A blank SelectionType defaults to List in both the insert and update builders.
                If .SelectionType = "" Then
                    .SelectionType = "List"
                End If

                sSQL = " INSERT INTO [SelectionDetail] "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  [SelectionHeaderID] "
				sSQL = sSQL & ", [ProgramsFieldName] "
				sSQL = sSQL & ", [FieldDescription] "
				sSQL = sSQL & ", [Value1] "
				sSQL = sSQL & ", [Value2] "
				sSQL = sSQL & ", [Value3] "
				sSQL = sSQL & ", [Value4] "
				sSQL = sSQL & ", [Value5] "
				sSQL = sSQL & ", [Value6] "
				sSQL = sSQL & ", [SelectionType] "
				sSQL = sSQL & ", [Value1ID] "
				sSQL = sSQL & ", [Value2ID] "
				sSQL = sSQL & ", [Value3ID] "
				sSQL = sSQL & ", [Value4ID] "
				sSQL = sSQL & ", [Value5ID] "
				sSQL = sSQL & ", [Value6ID] "
				sSQL = sSQL & ", [LastUpdated] "
				sSQL = sSQL & ", [UserID] "
				sSQL = sSQL & ", [Active] "
				sSQL = sSQL & " ) "
				sSQL = sSQL & " VALUES "
				sSQL = sSQL & " ( "
				' Text fields go through Str2SQL while numeric fields are concatenated as they
				' are; the VALUES list must stay in the same order as the column list above.
				sSQL = sSQL & "  " & .SelectionHeaderID
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ProgramsFieldName)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.FieldDescription)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Value1)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Value2)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Value3)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Value4)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Value5)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Value6)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SelectionType)
				sSQL = sSQL & ", " & .Value1ID
				sSQL = sSQL & ", " & .Value2ID
				sSQL = sSQL & ", " & .Value3ID
				sSQL = sSQL & ", " & .Value4ID
				sSQL = sSQL & ", " & .Value5ID
				sSQL = sSQL & ", " & .Value6ID
				' LastUpdated is stamped by the server's getdate(), so the object's own
				' LastUpdated value is not sent.
				sSQL = sSQL & ", getdate() "
				sSQL = sSQL & ", " & .UserID
				sSQL = sSQL & ", " & .Active
				sSQL = sSQL & " ) "

			End With
		Catch ex As Exception
			' On an exception the method returns a call to LogCriticalError naming this method, so
			' a caller that executes the result runs that procedure rather than a partly built
			' statement.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

#End Region

#Region " SQL Update Statement "

	''' <summary>
	''' Returns the UPDATE text keyed by the object's ID, with the same checks as the insert builder
	''' plus a rejection of an empty Value1. Every column except ID is rewritten, so fields left at
	''' their defaults overwrite the stored values.
	''' </summary>
	Public Shared Function GetSQL_Update_SelectionDetail(ByVal typSelectionDetail As cls_SelectionDetail, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try

			With typSelectionDetail

				If .ProgramsFieldName = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[ProgramsFieldName] cannot be empty.", MsgBoxStyle.Critical)
					Return sSQL
				End If

				If .FieldDescription = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[FieldDescription] cannot be empty.", MsgBoxStyle.Critical)
					Return sSQL
				End If

                If .Value1 = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Value1] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .SelectionType = "" Then
                    .SelectionType = "List"
                End If

                sSQL = " UPDATE [SelectionDetail] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & "  [SelectionHeaderID] = " & .SelectionHeaderID
				sSQL = sSQL & ", [ProgramsFieldName] = " & typConnection.dbcConnector.Str2SQL(.ProgramsFieldName)
				sSQL = sSQL & ", [FieldDescription] = " & typConnection.dbcConnector.Str2SQL(.FieldDescription)
				sSQL = sSQL & ", [Value1] = " & typConnection.dbcConnector.Str2SQL(.Value1)
				sSQL = sSQL & ", [Value2] = " & typConnection.dbcConnector.Str2SQL(.Value2)
				sSQL = sSQL & ", [Value3] = " & typConnection.dbcConnector.Str2SQL(.Value3)
				sSQL = sSQL & ", [Value4] = " & typConnection.dbcConnector.Str2SQL(.Value4)
				sSQL = sSQL & ", [Value5] = " & typConnection.dbcConnector.Str2SQL(.Value5)
				sSQL = sSQL & ", [Value6] = " & typConnection.dbcConnector.Str2SQL(.Value6)
				sSQL = sSQL & ", [SelectionType] = " & typConnection.dbcConnector.Str2SQL(.SelectionType)
				sSQL = sSQL & ", [Value1ID] = " & .Value1ID
				sSQL = sSQL & ", [Value2ID] = " & .Value2ID
				sSQL = sSQL & ", [Value3ID] = " & .Value3ID
				sSQL = sSQL & ", [Value4ID] = " & .Value4ID
				sSQL = sSQL & ", [Value5ID] = " & .Value5ID
				sSQL = sSQL & ", [Value6ID] = " & .Value6ID
				sSQL = sSQL & ", [LastUpdated] = getdate() "
				sSQL = sSQL & ", [UserID] = " & .UserID
				sSQL = sSQL & ", [Active] = " & .Active
				' An ID of 0 gives WHERE [ID] = 0; UpdateOrAddSelectionDetail sends that case to
				' the insert builder instead.
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = "
				sSQL = sSQL & .ID
			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

#End Region

#Region " SQL Delete Statement "

	''' <summary>
	''' Builds the DELETE for the object's ID only; nothing in this class executes it, so callers
	''' run the text themselves.
	''' </summary>
	Public Shared Function GetSQL_Delete_SelectionDetail(ByVal typSelectionDetail As cls_SelectionDetail, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [SelectionDetail] "
			sSQL = sSQL & " WHERE "
			sSQL = sSQL & " [ID] = " & typSelectionDetail.ID
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

#End Region

#Region " SQL Select Statement "

	''' <summary>
	''' sCondition is appended verbatim after the FROM clause, so it must carry its own leading
	''' space and keyword, for example " WHERE [ID] = 7"; the default empty string selects every
	''' row.
	''' </summary>
	Public Shared Function GetSQL_SelectionDetail(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL = sSQL & "  [ID] "
			sSQL = sSQL & ", [SelectionHeaderID] "
			sSQL = sSQL & ", [ProgramsFieldName] "
			sSQL = sSQL & ", [FieldDescription] "
			sSQL = sSQL & ", [Value1] "
			sSQL = sSQL & ", [Value2] "
			sSQL = sSQL & ", [Value3] "
			sSQL = sSQL & ", [Value4] "
			sSQL = sSQL & ", [Value5] "
			sSQL = sSQL & ", [Value6] "
			sSQL = sSQL & ", [SelectionType] "
			sSQL = sSQL & ", [Value1ID] "
			sSQL = sSQL & ", [Value2ID] "
			sSQL = sSQL & ", [Value3ID] "
			sSQL = sSQL & ", [Value4ID] "
			sSQL = sSQL & ", [Value5ID] "
			sSQL = sSQL & ", [Value6ID] "
			sSQL = sSQL & ", [LastUpdated] "
			sSQL = sSQL & ", [UserID] "
			sSQL = sSQL & ", [Active] "
			sSQL = sSQL & " FROM [SelectionDetail] "
			sSQL = sSQL & sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Wraps the ID in a WHERE clause and defers to the string overload; ID 7 becomes " WHERE [ID]
	''' = 7".
	''' </summary>
	Public Shared Function GetSelectionDetail(ByVal lSelectionDetailID As Long, ByVal typConnection As clsConnectionVars) As cls_SelectionDetail
		Dim typSelectionDetail As New cls_SelectionDetail
		Try
			typSelectionDetail = GetSelectionDetail(" WHERE [ID] = " & lSelectionDetailID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typSelectionDetail
	End Function

	''' <summary>
	''' Only the first row of the result is mapped; with no match, a new unpopulated
	''' cls_SelectionDetail is returned.
	''' </summary>
	Public Shared Function GetSelectionDetail(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SelectionDetail
		Dim typSelectionDetail As New cls_SelectionDetail
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_SelectionDetail(typConnection, sSearchClause)
			typSelectionDetail = Populate_SelectionDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typSelectionDetail
	End Function

#End Region

End Class
