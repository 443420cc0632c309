''' <summary>
''' Builds SQL text for the per-language rows of TMS_ExtraCost_ML, each keyed by an extra cost's ID
''' and the handler's current language ID. Update_TMS_ExtraCost_ML is the entry point. It calls
''' IsExist_TMS_ExtraCost_ML, which builds a SELECT with GetSQL_TMS_ExtraCost_ML and runs it through
''' dbcConnector. It then returns UPDATE text if that row exists and INSERT text otherwise. The
''' insert and update builders only return strings, leaving execution to the caller. On an exception
''' each builder reports through Err_Handler and returns an EXEC LogCriticalError statement naming
''' the method.
''' </summary>
Public Class clsExtraCost_ML

#Region "SQL"
	Friend Shared Function GetSQL_Insert_TMS_ExtraCost_ML(ByVal typTMS_ExtraCost As DBStructure.cls_TMS_ExtraCost, ByVal typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""

		Try
			With typTMS_ExtraCost
				' An empty Code is reported and an empty string is returned instead of a
				' statement.
				If .Code = "" Then
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
					Return strSQL
				End If

				strSQL = " INSERT INTO [TMS_ExtraCost_ML] "
				strSQL += " ( "
				strSQL += "  [Code] "
				strSQL += ", [Description] "
				strSQL += ", [TMS_ExtraCostID] "
				strSQL += ", [LanguageID] "
				strSQL += " ) "
				strSQL += " VALUES "
				strSQL += " ( "
				strSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
				' TMS_ExtraCostID comes from the record's ID, but the language comes from the
				' connection; for example, ID 42 under language 2 gives VALUES (..., 42, 2).
				strSQL += ", " & .ID
				strSQL += ", " & typConnection.chlHandler.Language.CurrentLanguageID
				strSQL += " ) "
			End With
		Catch ex As Exception
			' Executing the result then logs the failure instead of running a partly built
			' statement.
			strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return strSQL
	End Function

	Friend Shared Function GetSQL_Update_TMS_ExtraCost_ML(ByVal typTMS_ExtraCost As DBStructure.cls_TMS_ExtraCost, ByVal typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""

		Try
			With typTMS_ExtraCost
				If .Code = "" Then
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
					Return strSQL
				End If

				strSQL = " UPDATE [TMS_ExtraCost_ML] "
				strSQL += " SET "
				strSQL += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
				strSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
				' The WHERE uses the same ID and language pair that IsExist_TMS_ExtraCost_ML
				' checks, so only this extra cost's current-language row changes.
				strSQL += " WHERE [TMS_ExtraCostID] = " & .ID
				strSQL += " AND   [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
			End With
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' sCondition is appended right after FROM, so it needs its own leading keyword such as WHERE;
	''' an empty condition selects every row.
	''' </summary>
	Friend Shared Function GetSQL_TMS_ExtraCost_ML(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
		GetSQL_TMS_ExtraCost_ML = ""

		Try
			GetSQL_TMS_ExtraCost_ML = " SELECT "
			GetSQL_TMS_ExtraCost_ML += "  [ID] "
			GetSQL_TMS_ExtraCost_ML += ", [Code] "
			GetSQL_TMS_ExtraCost_ML += ", [Description] "
			GetSQL_TMS_ExtraCost_ML += ", [TMS_ExtraCostID] "
			GetSQL_TMS_ExtraCost_ML += ", [LanguageID] "
			GetSQL_TMS_ExtraCost_ML += " FROM [TMS_ExtraCost_ML] "
			GetSQL_TMS_ExtraCost_ML += sCondition
		Catch ex As Exception
			GetSQL_TMS_ExtraCost_ML = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

#End Region

	Friend Shared Function Update_TMS_ExtraCost_ML(ByVal typTMS_ExtraCost As cls_TMS_ExtraCost, ByVal typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""

		Try
			' Only the current language's row counts, so a row in another language still leads to
			' an INSERT for this one.
			If IsExist_TMS_ExtraCost_ML(typTMS_ExtraCost.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
				strSQL = GetSQL_Update_TMS_ExtraCost_ML(typTMS_ExtraCost, typConnection)
			Else
				strSQL = GetSQL_Insert_TMS_ExtraCost_ML(typTMS_ExtraCost, typConnection)
			End If
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return strSQL
	End Function

	Friend Shared Function IsExist_TMS_ExtraCost_ML(ByVal lTMS_ExtraCostID As Long, ByVal iLanguageID As Integer, ByVal typConnection As clsConnectionVars) As Boolean
		Dim strSQL As String
		Dim rdsData As DataSet

		' If an exception is caught below, this False is returned, and Update_TMS_ExtraCost_ML
		' then chooses INSERT.
		IsExist_TMS_ExtraCost_ML = False

		Try
			strSQL = ""
			strSQL = GetSQL_TMS_ExtraCost_ML(" WHERE [TMS_ExtraCostID] = " & lTMS_ExtraCostID & " AND [LanguageID] = " & iLanguageID, typConnection)
			rdsData = typConnection.dbcConnector.GetDataSet(strSQL)

			' DatasetIsEmpty has three outcomes; False means at least one row came back, so the
			' row exists.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(rdsData)
				Case DBConnector.TrueFalseErrorType.False
					Return True
				Case DBConnector.TrueFalseErrorType.True
					Return False
				' A database error is reported and then treated as not found.
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return IsExist_TMS_ExtraCost_ML
	End Function
End Class
