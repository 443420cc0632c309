' Maps rows of the POSGroupScreen table, which pairs a POSScreenID with a POSGroupID, to and from
' cls_POSGroupScreen objects. The Get methods build a SELECT with GetSQL_POSGroupScreen, fetch a
' DataSet through the connector, and hand it to the Populate methods. Insert, Update and Delete
' each build their SQL text and run it inside one connector transaction. Every failure goes to the
' connection's error handler rather than being thrown, so callers get a blank object, an empty
' list, an empty string or False.
Imports System.Reflection

Public Class clsPOSGroupScreen

	''' <summary>
	''' Only the False case of DatasetIsEmpty (data present) copies values, taken from row iRow of
	''' the first table. When the DataSet is empty or Undefined, the caller gets a new object with
	''' default field values. An iRow past the last row throws, and the catch below reports it.
	''' </summary>
	Public Shared Function Populate_POSGroupScreen(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSGroupScreen 
		Dim typPOSGroupScreen As New cls_POSGroupScreen
		Try
			' Error means the connector recorded an exception of its own, so that stored exception
			' is reported instead of one caught here.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.Undefined
				Case DBConnector.TrueFalseErrorType.False
					With dtsDataset.Tables(0).Rows(iRow)
						typPOSGroupScreen.ID = .Item("ID")
						typPOSGroupScreen.POSScreenID = .Item("POSScreenID")
						typPOSGroupScreen.POSGroupID = .Item("POSGroupID")
					End With
				Case DBConnector.TrueFalseErrorType.True
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typPOSGroupScreen
	End Function

	''' <summary>
	''' Builds one object per row of the first table, in row order. An empty DataSet gives an empty
	''' list, not Nothing.
	''' </summary>
	Public Shared Function Populate_POSGroupScreens(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_POSGroupScreen) 
		Dim typPOSGroupScreens As New List(Of cls_POSGroupScreen)
		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.Undefined
				Case DBConnector.TrueFalseErrorType.False
					For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
						With drwRow
							Dim typPOSGroupScreen As New cls_POSGroupScreen
							typPOSGroupScreen.ID = .Item("ID")
							typPOSGroupScreen.POSScreenID = .Item("POSScreenID")
							typPOSGroupScreen.POSGroupID = .Item("POSGroupID")
							typPOSGroupScreens.Add(typPOSGroupScreen)
						End With
					Next
				Case DBConnector.TrueFalseErrorType.True
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typPOSGroupScreens
	End Function

	''' <summary>
	''' Runs the UPDATE inside a transaction. The result is True only if both the execute and the
	''' commit succeed.
	''' </summary>
	Public Shared Function UpdatePOSGroupScreen(ByVal typPOSGroupScreen As cls_POSGroupScreen, ByVal typConnection As clsConnectionVars) As Boolean
		UpdatePOSGroupScreen = False
		Try
			Dim sSQL As String = ""
			typConnection.dbcConnector.BeginTransaction()
			sSQL = GetSQL_Update_POSGroupScreen(typPOSGroupScreen, typConnection)
			UpdatePOSGroupScreen = typConnection.dbcConnector.ExecTransaction(sSQL)
			' Commit is tried only after a successful execute, so a failed execute never reaches
			' it.
			If UpdatePOSGroupScreen = True Then UpdatePOSGroupScreen = typConnection.dbcConnector.CommitTransaction
			' A False here can come from the execute or from the commit. Either way the work is
			' rolled back before the connector's stored error is reported.
			If UpdatePOSGroupScreen = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Follows the same transaction steps as UpdatePOSGroupScreen.
	''' </summary>
	Public Shared Function InsertPOSGroupScreen(ByVal typPOSGroupScreen As cls_POSGroupScreen, ByVal typConnection As clsConnectionVars) As Boolean
		InsertPOSGroupScreen = False
		Try
			Dim sSQL As String = ""
			typConnection.dbcConnector.BeginTransaction()
			sSQL = GetSQL_Insert_POSGroupScreen(typPOSGroupScreen, typConnection)
			InsertPOSGroupScreen = typConnection.dbcConnector.ExecTransaction(sSQL)
			If InsertPOSGroupScreen = True Then InsertPOSGroupScreen = typConnection.dbcConnector.CommitTransaction
			If InsertPOSGroupScreen = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				' Clears the connector's stored exception after it has been reported.
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Follows the same transaction steps as InsertPOSGroupScreen. The row is chosen by ID alone.
	''' </summary>
	Public Shared Function DeletePOSGroupScreen(ByVal typPOSGroupScreen As cls_POSGroupScreen, ByVal typConnection As clsConnectionVars) As Boolean
		DeletePOSGroupScreen = False
		Try
			Dim sSQL As String = ""
			typConnection.dbcConnector.BeginTransaction()
			sSQL = GetSQL_Delete_POSGroupScreen(typPOSGroupScreen, typConnection)
			DeletePOSGroupScreen = typConnection.dbcConnector.ExecTransaction(sSQL)
			If DeletePOSGroupScreen = True Then DeletePOSGroupScreen = typConnection.dbcConnector.CommitTransaction
			If DeletePOSGroupScreen = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' The ID column is not listed, so its value comes from the database. Values are joined in
	''' unquoted, as numbers. For example, POSScreenID 5 and POSGroupID 2 give "INSERT INTO
	''' [POSGroupScreen] ( [POSScreenID] , [POSGroupID] ) VALUES ( 5, 2 )", with extra spaces.
	''' </summary>
	Public Shared Function GetSQL_Insert_POSGroupScreen(ByVal typPOSGroupScreen As cls_POSGroupScreen, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typPOSGroupScreen
				sSQL = " INSERT INTO [POSGroupScreen] "
				sSQL += " ( "
				sSQL += "  [POSScreenID] "
				sSQL += ", [POSGroupID] "
				sSQL += " ) "
				sSQL += " VALUES "
				sSQL += " ( "
				sSQL += "  " & .POSScreenID
				sSQL += ", " & .POSGroupID
				sSQL += " ) "
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return ""
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Rewrites both link columns of the row whose ID matches. For example, ID 7, POSScreenID 5 and
	''' POSGroupID 2 give "UPDATE [POSGroupScreen] SET [POSScreenID] = 5, [POSGroupID] = 2 WHERE
	''' [ID] = 7".
	''' </summary>
	Public Shared Function GetSQL_Update_POSGroupScreen(ByVal typPOSGroupScreen As cls_POSGroupScreen, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typPOSGroupScreen
				sSQL = " UPDATE [POSGroupScreen] "
				sSQL += " SET "
				sSQL += "  [POSScreenID] = " & .POSScreenID
				sSQL += ", [POSGroupID] = " & .POSGroupID
				sSQL += " WHERE "
				sSQL += " [ID] "
				sSQL += " = "
				sSQL += CStr(.ID)
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return ""
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' For ID 7 this yields "DELETE [POSGroupScreen] WHERE [ID] = 7".
	''' </summary>
	Public Shared Function GetSQL_Delete_POSGroupScreen(ByVal typPOSGroupScreen As cls_POSGroupScreen, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [POSGroupScreen] "
			sSQL += " WHERE "
			sSQL += " [ID] = " & typPOSGroupScreen.ID
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return ""
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' The column names here must match the names the Populate methods read.
	''' </summary>
	Public Shared Function GetSQL_POSGroupScreen(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL += "  [ID] "
			sSQL += ", [POSScreenID] "
			sSQL += ", [POSGroupID] "
			sSQL += " FROM [POSGroupScreen] "
			' sCondition is appended as given, with no space added. It must supply its own leading
			' space and keyword, as in " WHERE [ID] = 3". The default empty condition selects
			' every row.
			sSQL += sCondition
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return ""
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Passing a String picks the other overload, so this one only formats the ID into a WHERE
	''' clause.
	''' </summary>
	Public Shared Function GetPOSGroupScreen(ByVal lPOSGroupScreenID As Long, ByVal typConnection As clsConnectionVars) As cls_POSGroupScreen
		GetPOSGroupScreen = New cls_POSGroupScreen
		Try
			GetPOSGroupScreen = GetPOSGroupScreen(" WHERE [ID] = " & lPOSGroupScreenID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	Public Shared Function GetPOSGroupScreen(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_POSGroupScreen
		GetPOSGroupScreen = New cls_POSGroupScreen
		Try
			Dim sSQL As String = ""
			'Get the latest version of the POSGroupScreen from the database
			sSQL = GetSQL_POSGroupScreen(typConnection, sSearchClause)
			' Populate_POSGroupScreen is called with its default row 0. If the clause matches
			' several rows, only the first returned is used. If none match, the result is a blank
			' object.
			GetPOSGroupScreen = Populate_POSGroupScreen(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	Public Shared Function GetPOSGroupScreens(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_POSGroupScreen)
		GetPOSGroupScreens = New List(Of cls_POSGroupScreen)
		Try
			Dim sSQL As String = ""
			'Get the latest version of the POSGroupScreen from the database
			sSQL = GetSQL_POSGroupScreen(typConnection, sSearchClause)
			' The list follows the order the query returns. Since no ORDER BY is added,
			' sSearchClause must supply one if a fixed order is needed.
			GetPOSGroupScreens = Populate_POSGroupScreens(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

End Class
