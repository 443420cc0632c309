' Reads, validates and writes rows of the TMS_ExtraCost table, mapping each row to a
' cls_TMS_ExtraCost object, and also answers lookups for an AdvancedTextBox. Every read goes
' through GetSQL_TMS_ExtraCost, which joins the per-language TMS_ExtraCost_ML table so Code and
' Description come back in the current language; Populate_TMS_ExtraCost then copies the first
' matching row into an object. Writes pick their SQL by language: base-table columns are written
' directly, and translated text is appended from clsExtraCost_ML when the user is not working in
' the default language. Errors are reported through the connection's handler rather than thrown,
' so callers see default or empty results instead of exceptions.
Option Strict On
Imports CommonLibrary
''' <summary>
''' Implements AdvancedTextBox.iGetDetails, so a text box can resolve an ID, code or description
''' through GetDetails. All other members are Shared and take the connection as a parameter.
''' </summary>
Public Class clsExtraCost
	Implements AdvancedTextBox.iGetDetails

#Region "Populate"
	''' <summary>
	''' Copies one row, chosen by lRow, from the first table of the dataset into a new object. If
	''' the dataset is empty or errors, the object is returned without any field set here, so
	''' callers test its ID to see whether anything was found.
	''' </summary>
	Public Shared Function Populate_TMS_ExtraCost(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_TMS_ExtraCost
		Dim typTMS_ExtraCost As New cls_TMS_ExtraCost
		Try
			' Only the False (not empty) case reads data. An empty dataset falls through silently,
			' and an error is reported to the handler.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case DBConnector.TrueFalseErrorType.False

					' lRow is a Long but DataRowCollection needs an Integer index, hence the
					' conversion. A value past the row count raises an exception that the Catch
					' below reports.
					With dtsDataset.Tables(0).Rows(CType(lRow, Integer))
						typTMS_ExtraCost.ID = CType(.Item("ID"), Long)
						typTMS_ExtraCost.Code = .Item("Code").ToString()
						typTMS_ExtraCost.Description = .Item("Description").ToString()
						typTMS_ExtraCost.GLAccountID = CType(.Item("GLAccountID"), Long)
						' LastUpdated is the only column checked for DBNull. The other casts
						' assume non-null values, and a null in any of them lands in the Catch.
						If IsDBNull(.Item("LastUpdated")) = False Then typTMS_ExtraCost.LastUpdated = CType(.Item("LastUpdated"), Date)
						typTMS_ExtraCost.LastUpdatedUserID = CType(.Item("LastUpdatedUserID"), Long)
						' The Yes/No columns are cast to DBConnector.YesNoType, which is also what
						' the SQL builders below concatenate back into statements.
						typTMS_ExtraCost.Active = CType(.Item("Active"), DBConnector.YesNoType)
						typTMS_ExtraCost.NonEditable = CType(.Item("NonEditable"), DBConnector.YesNoType)
						typTMS_ExtraCost.DefaultUOMID = CType(.Item("DefaultUOMID"), Long)
						typTMS_ExtraCost.PricingCodeID = CType(.Item("PricingCodeID"), Long)
						typTMS_ExtraCost.ApplyFuelLevy = CType(.Item("ApplyFuelLevy"), DBConnector.YesNoType)
					End With
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typTMS_ExtraCost
	End Function
#End Region

#Region "UpdateTMS_ExtraCost"
	''' <summary>
	''' Saves an existing row and returns the result of clsCommonFunctions.CompleteTransaction, or
	''' False if building the SQL throws.
	''' </summary>
	Public Shared Function UpdateTMS_ExtraCost(typTMS_ExtraCost As cls_TMS_ExtraCost, typConnection As clsConnectionVars) As Boolean
		Dim blnReturn As Boolean = False
		Try
			Dim sSQL As String = ""
			' When only the display is multilingual, or the user works in the default language,
			' Code and Description are written straight to the base table. Otherwise the base
			' table keeps its default-language text, and the translated text goes to the ML table.
			If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
				sSQL = GetSQL_Update_TMS_ExtraCost(typTMS_ExtraCost, typConnection)
			Else
				' The non-ML update leaves Code and Description out, and the ML statements are
				' concatenated after it. Both run as one SQL string in the single
				' CompleteTransaction call.
				sSQL = GetSQL_Update_TMS_ExtraCost_NonML(typTMS_ExtraCost, typConnection)
				sSQL &= clsExtraCost_ML.Update_TMS_ExtraCost_ML(typTMS_ExtraCost, typConnection)
			End If
			blnReturn = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return blnReturn
	End Function
#End Region

#Region "InsertTMS_ExtraCost"
	''' <summary>
	''' Adds a new row with a single ExecSQL call and no ML statements, so the Code and Description
	''' given are stored in the base table. On failure, the connector's last error is passed to the
	''' handler.
	''' </summary>
	Public Shared Function InsertTMS_ExtraCost(typTMS_ExtraCost As cls_TMS_ExtraCost, typConnection As clsConnectionVars) As Boolean
		Dim blnReturn As Boolean = False
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Insert_TMS_ExtraCost(typTMS_ExtraCost, typConnection)
			If typConnection.dbcConnector.ExecSQL(sSQL) Then
				blnReturn = True
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return blnReturn
	End Function
#End Region

#Region "SQL Strings"

#Region "GetSQL_Insert_TMS_ExtraCost"
	''' <summary>
	''' Builds an INSERT for every column except ID. Code and Description must be non-empty; if
	''' either is empty, an error is reported and an empty string is returned.
	''' </summary>
	Public Shared Function GetSQL_Insert_TMS_ExtraCost(typTMS_ExtraCost As cls_TMS_ExtraCost, typConnection As clsConnectionVars) As String
		Dim sReturn As String = ""
		Try
			With typTMS_ExtraCost
				If .Code = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
					Return sReturn
				End If
				If .Description = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
					Return sReturn
				End If
				sReturn = " INSERT INTO [TMS_ExtraCost] "
				sReturn &= " ( "
				sReturn &= "  [Code] "
				sReturn &= ", [Description] "
				sReturn &= ", [GLAccountID] "
				sReturn &= ", [LastUpdated] "
				sReturn &= ", [LastUpdatedUserID] "
				sReturn &= ", [Active] "
				sReturn &= ", [NonEditable] "
				sReturn &= ", [DefaultUOMID] "
				sReturn &= ", [PricingCodeID] "
				sReturn &= ", [ApplyFuelLevy] "
				sReturn &= " ) "
				sReturn &= " VALUES "
				sReturn &= " ( "
				' Text values go through Str2SQL for quoting, while numeric IDs and Yes/No values
				' are concatenated as their plain values.
				sReturn &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
				sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
				sReturn &= ", " & .GLAccountID
				' LastUpdated always comes from the database server's clock (getdate()), not from
				' the object's LastUpdated property.
				sReturn &= ", getdate() "
				sReturn &= ", " & .LastUpdatedUserID
				sReturn &= ", " & .Active
				sReturn &= ", " & .NonEditable
				sReturn &= ", " & .DefaultUOMID
				sReturn &= ", " & .PricingCodeID
				sReturn &= ", " & .ApplyFuelLevy
				sReturn &= " ) "
			End With
		Catch ex As Exception
			' On an exception, the SQL returned becomes a call to the LogCriticalError procedure
			' with this method's name. A caller that runs the string therefore logs the failure
			' instead of running a half-built statement.
			sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sReturn
	End Function
#End Region

#Region "GetSQL_Update_TMS_ExtraCost"
	''' <summary>
	''' Full update keyed on ID, including Code and Description. It applies the same empty-text
	''' checks as the insert and also stamps LastUpdated with getdate().
	''' </summary>
	Public Shared Function GetSQL_Update_TMS_ExtraCost(typTMS_ExtraCost As cls_TMS_ExtraCost, typConnection As clsConnectionVars) As String
		Dim sReturn As String = ""
		Try
			With typTMS_ExtraCost
				If .Code = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
					Return sReturn
				End If
				If .Description = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
					Return sReturn
				End If
				sReturn = " UPDATE [TMS_ExtraCost] "
				sReturn &= " SET "
				sReturn &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
				sReturn &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
				sReturn &= ", [GLAccountID] = " & .GLAccountID
				sReturn &= ", [LastUpdated] = getdate() "
				sReturn &= ", [LastUpdatedUserID] = " & .LastUpdatedUserID
				sReturn &= ", [NonEditable] = " & .NonEditable
				sReturn &= ", [Active] = " & .Active
				sReturn &= ", [DefaultUOMID] = " & .DefaultUOMID
				sReturn &= ", [PricingCodeID] = " & .PricingCodeID
				sReturn &= ", [ApplyFuelLevy] = " & .ApplyFuelLevy
				sReturn &= " WHERE "
				sReturn &= " [ID] "
				sReturn &= " = "
				' ID is appended with nothing after it, so this builder's output must not be
				' followed by another condition. For ID 12 the statement ends " WHERE  [ID]  =
				' 12".
				sReturn &= .ID
			End With
		Catch ex As Exception
			sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sReturn
	End Function
#End Region
#Region "GetSQL_Update_TMS_ExtraCost_NonML"
	''' <summary>
	''' Same as GetSQL_Update_TMS_ExtraCost but without the Code and Description assignments, since
	''' in a non-default language those values belong in the ML table. Code and Description are
	''' still required non-empty here, because the ML SQL uses them.
	''' </summary>
	Public Shared Function GetSQL_Update_TMS_ExtraCost_NonML(typTMS_ExtraCost As cls_TMS_ExtraCost, typConnection As clsConnectionVars) As String
		Dim sReturn As String = ""
		Try
			With typTMS_ExtraCost
				If .Code = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
					Return sReturn
				End If
				If .Description = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
					Return sReturn
				End If
				sReturn = " UPDATE [TMS_ExtraCost] "
				sReturn &= " SET "
				sReturn &= "  [GLAccountID] = " & .GLAccountID
				sReturn &= ", [LastUpdated] = getdate() "
				sReturn &= ", [LastUpdatedUserID] = " & .LastUpdatedUserID
				sReturn &= ", [NonEditable] = " & .NonEditable
				sReturn &= ", [Active] = " & .Active
				sReturn &= ", [DefaultUOMID] = " & .DefaultUOMID
				sReturn &= ", [PricingCodeID] = " & .PricingCodeID
				sReturn &= ", [ApplyFuelLevy] = " & .ApplyFuelLevy
				sReturn &= " WHERE "
				sReturn &= " [ID] "
				sReturn &= " = "
				sReturn &= .ID
			End With
		Catch ex As Exception
			sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sReturn
	End Function
#End Region
#Region "GetSQL_Delete_TMS_ExtraCost"
	''' <summary>
	''' Builds a DELETE keyed only on the object's ID, with no checks on the other fields.
	''' </summary>
	Public Shared Function GetSQL_Delete_TMS_ExtraCost(typTMS_ExtraCost As cls_TMS_ExtraCost, typConnection As clsConnectionVars) As String
		Dim sReturn As String = ""
		Try
			sReturn = " DELETE [TMS_ExtraCost] "
			sReturn &= " WHERE "
			sReturn &= " [ID] = " & typTMS_ExtraCost.ID
		Catch ex As Exception
			sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sReturn
	End Function
#End Region

#Region "GetSQL_TMS_ExtraCost"
	''' <summary>
	''' Produces the base SELECT and appends sCondition verbatim, so the caller supplies any WHERE
	''' or ORDER BY text, including its leading keyword and spaces.
	''' </summary>
	Public Shared Function GetSQL_TMS_ExtraCost(sCondition As String, typConnection As clsConnectionVars) As String
		Dim sReturn As String = ""
		Try
			sReturn &= " SELECT * FROM ("
			sReturn &= "   SELECT "
			sReturn &= "  [TMS_ExtraCost].[ID] "
			' GetSQL_MLField produces the column expression for the language-dependent text, based
			' on the main table, the ML table and the field names passed in.
			sReturn &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TMS_ExtraCost", "TMS_ExtraCost_ML", "Code")
			sReturn &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "TMS_ExtraCost", "TMS_ExtraCost_ML", "Description")
			sReturn &= ", [TMS_ExtraCost].[GLAccountID] "
			sReturn &= ", [TMS_ExtraCost].[LastUpdated] "
			sReturn &= ", [TMS_ExtraCost].[LastUpdatedUserID] "
			sReturn &= ", [TMS_ExtraCost].[Active] "
			sReturn &= ", [TMS_ExtraCost].[NonEditable] "
			sReturn &= ", [TMS_ExtraCost].[DefaultUOMID] "
			sReturn &= ", [TMS_ExtraCost].[PricingCodeID] "
			sReturn &= ", [TMS_ExtraCost].[ApplyFuelLevy] "
			sReturn &= " FROM [TMS_ExtraCost] "
			' LEFT JOIN keeps extra costs that have no ML row for the current language; those rows
			' still appear, with null ML columns.
			sReturn &= " LEFT JOIN TMS_ExtraCost_ML ON (TMS_ExtraCost_ML.TMS_ExtraCostID = TMS_ExtraCost.ID "
			sReturn &= " AND TMS_ExtraCost_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
			' Wrapping the select in the derived table ExtraCosts lets conditions name its output
			' columns directly. For example, GetTMS_ExtraCost(5, …) appends " WHERE [ID] = 5"
			' after ") AS ExtraCosts ".
			sReturn &= " ) AS ExtraCosts "
			sReturn &= sCondition
		Catch ex As Exception
			sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sReturn
	End Function
#End Region

#End Region

#Region "GetTMS_ExtraCost"
	''' <summary>
	''' Fetches by primary key by building a WHERE clause and delegating to the string overload. For
	''' ID 5 the clause is " WHERE [ID] = 5".
	''' </summary>
	Public Shared Function GetTMS_ExtraCost(lTMS_ExtraCostID As Long, typConnection As clsConnectionVars) As cls_TMS_ExtraCost
		Dim typReturn As New cls_TMS_ExtraCost
		Try
			typReturn = GetTMS_ExtraCost(" WHERE [ID] = " & lTMS_ExtraCostID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typReturn
	End Function

	''' <summary>
	''' Looks up by PricingCodeID through the same path. If several extra costs share the pricing
	''' code, only the first row returned is used.
	''' </summary>
	Public Shared Function GetTMS_ExtraCostPricingCodeID(lPricingCodeID As Long, typConnection As clsConnectionVars) As cls_TMS_ExtraCost
		Dim typReturn As New cls_TMS_ExtraCost
		Try
			typReturn = GetTMS_ExtraCost(" WHERE [PricingCodeID] = " & lPricingCodeID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typReturn
	End Function
#End Region

#Region "GetTMS_ExtraCost"
	''' <summary>
	''' Runs the base SELECT with the given clause and populates from row 0. Any further matching
	''' rows are ignored.
	''' </summary>
	Public Shared Function GetTMS_ExtraCost(sSearchClause As String, typConnection As clsConnectionVars) As cls_TMS_ExtraCost
		Dim typReturn As New cls_TMS_ExtraCost
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_TMS_ExtraCost(sSearchClause, typConnection)
			typReturn = Populate_TMS_ExtraCost(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typReturn
	End Function
#End Region

#Region "GetTMS_ExtraCostID"
	''' <summary>
	''' Returns only the ID of the first matching row. The Long starts at 0 and stays 0 when nothing
	''' matches or the query fails.
	''' </summary>
	Public Shared Function GetTMS_ExtraCostID(sSearchClause As String, typConnection As clsConnectionVars) As Long
		Dim lReturn As Long
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_TMS_ExtraCost(sSearchClause, typConnection)
			Dim rsTMS_ExtraCost As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(rsTMS_ExtraCost)
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case DBConnector.TrueFalseErrorType.True
					'do Nothing
				Case DBConnector.TrueFalseErrorType.False
					lReturn = CType(rsTMS_ExtraCost.Tables(0).Rows(0).Item("ID"), Long)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return lReturn
	End Function
#End Region

#Region "GetTMS_ExtraCostIDFromPricingCode"
	Public Shared Function GetTMS_ExtraCostIDFromPricingCode(sPricingCode As String, typConnection As clsConnectionVars) As Long
		Dim lReturn As Long
		Try
			Dim sSQL As String = ""
			' Matches on the text code of the Param row referenced by PricingCodeID, rather than
			' on the numeric ID. Because this is an INNER JOIN, extra costs whose PricingCodeID
			' has no Param row are never returned.
			sSQL = "SELECT TMS_ExtraCost.ID FROM TMS_ExtraCost INNER JOIN Param ON Param.ID = TMS_ExtraCost.PricingCodeID WHERE Param.Code = "
			sSQL &= typConnection.dbcConnector.Str2SQL(sPricingCode)
			Dim rsTMS_ExtraCost As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(rsTMS_ExtraCost)
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case DBConnector.TrueFalseErrorType.True
					'do Nothing
				Case DBConnector.TrueFalseErrorType.False
					lReturn = CType(rsTMS_ExtraCost.Tables(0).Rows(0).Item("ID"), Long)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return lReturn
	End Function
#End Region

#Region "IsExist"
	''' <summary>
	''' Checks whether another row already uses sCode. lExceptID excludes one row, so pass the
	''' record's own ID when editing; with the default of 0, the test covers all rows. For example,
	''' editing ID 7 with code "FUEL" returns True only if some row other than 7 has that code.
	''' </summary>
	Public Shared Function IsExist_TMS_ExtraCost(sCode As String, typConnection As clsConnectionVars, Optional lExceptID As Long = 0) As Boolean
		IsExist_TMS_ExtraCost = False
		Try
			' Since no row has ID 0, a found row has an ID above 0, and a miss leaves ID at
			' whatever cls_TMS_ExtraCost sets by default.
			If GetTMS_ExtraCost(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID, typConnection).ID > 0 Then IsExist_TMS_ExtraCost = True
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
#End Region

#Region "GetDetails"
	''' <summary>
	''' Builds its own connection from chlHandler, because the interface method gets no
	''' clsConnectionVars. On a single match, it fills the ByRef lID, sCode and sDescription and
	''' returns True. No match, several matches, an error or missing input all return False, and the
	''' ByRef values are left as they were.
	''' </summary>
	Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As AdvancedTextBox.eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
		Try
			Dim sSQL As String = ""
			Dim rsTemp As DataSet
			Dim typConnection As clsConnectionVars
			Dim typMgtParams As New ManageParameters.clsManageParameters
			typMgtParams.CentralHandler = chlHandler
			typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, CType(chlHandler.MultiLingualObject, Multilingual.Processor), typMgtParams)
			' A code search with an empty code ends here, before any SQL is built.
			If eSearch = AdvancedTextBox.eSearchField.Code Then
				If sCode = "" Then
					Return False
				End If
			End If
			' Non-ID searches take TOP 2 from a derived table named Charges. Two rows are enough
			' to tell a unique match from an ambiguous one without reading the whole result.
			If Not eSearch = AdvancedTextBox.eSearchField.ID Then
				sSQL &= " SELECT TOP 2 * FROM ("
			End If
			sSQL &= "   SELECT "
			sSQL &= "  [TMS_ExtraCost].[ID] "
			sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TMS_ExtraCost", "TMS_ExtraCost_ML", "Code")
			sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "TMS_ExtraCost", "TMS_ExtraCost_ML", "Description")
			sSQL &= " FROM [TMS_ExtraCost] "
			sSQL &= " LEFT JOIN [TMS_ExtraCost_ML] ON ([TMS_ExtraCost_ML].[TMS_ExtraCostID] = [TMS_ExtraCost].[ID] "
			sSQL &= " AND [TMS_ExtraCost_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
			If Not eSearch = AdvancedTextBox.eSearchField.ID Then
				sSQL &= " ) AS Charges "
			End If
			If eSearch = AdvancedTextBox.eSearchField.ID Then
				' The ID search has no derived-table wrapper, so it filters on the table-qualified
				' column, and its single row needs no TOP limit.
				sSQL &= " WHERE [TMS_ExtraCost].[ID] = " & lID
			Else
				' Every non-ID search needs at least one of sCode, sDescription, sSearch1 or
				' sSearch2 filled. Otherwise False is returned without querying.
				If sCode = "" And sDescription = "" And sSearch1 = "" And sSearch2 = "" Then
					Return False
				End If
				sSQL &= " WHERE "
				Select Case eSearch
					Case AdvancedTextBox.eSearchField.Code
						' Filters on the Code column of the derived table, so the comparison uses
						' the same text the select returns for the current language.
						sSQL &= " [Code] = " & typConnection.dbcConnector.Str2SQL(sCode)
					Case AdvancedTextBox.eSearchField.Description
						' The Description search filters on sDescription.
						sSQL &= " [Description] = " & typConnection.dbcConnector.Str2SQL(sDescription)
				End Select
			End If
			rsTemp = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(rsTemp)
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
				Case DBConnector.TrueFalseErrorType.True
					Return False
				Case DBConnector.TrueFalseErrorType.False
					' A second row means the code or description is ambiguous, so nothing is
					' returned rather than an arbitrary pick.
					If rsTemp.Tables(0).Rows.Count > 1 Then
						Return False
					Else
						With rsTemp.Tables(0).Rows(0)
							' The ByRef parameters are overwritten with the database values, so
							' the caller's text box shows the stored code and description.
							sCode = .Item("Code").ToString
							sDescription = .Item("Description").ToString
							lID = CType(.Item("ID"), Long)
						End With
						Return True
					End If
			End Select
		Catch ex As Exception
			chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return False
	End Function
#End Region

End Class
