''' <summary>
''' Moves invoice subline rows between the FMS_InvoiceSublines table and cls_FMS_InvoiceSublines
''' objects. Readers build a SELECT with GetSQL_FMS_InvoiceSublines, fetch it through the
''' connection's connector and copy one row into a new object with Populate_FMS_InvoiceSublines.
''' Writers go the other way: the insert and update builders turn an object into a literal SQL
''' string, and InsertFMS_InvoiceSublines and UpdateFMS_InvoiceSublines run it with ExecSQL. Every
''' method reports failures through the connection's error handler instead of throwing, so callers
''' see a problem only as a False result, an object left at its defaults or the logging statement
''' returned in place of SQL.
''' </summary>
Public Class clsInvoiceSubLines
#Region "Populate Class"

	''' <summary>
	''' Copies one row, by default the first (lRow 0), into a new object. When the connector reports
	''' the dataset empty, the object comes back untouched with its default values; an error result
	''' or exception is reported and whatever was filled so far is returned.
	''' </summary>
	Public Shared Function Populate_FMS_InvoiceSublines(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_FMS_InvoiceSublines

		Dim typFMS_InvoiceSublines As New cls_FMS_InvoiceSublines
		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.False
					With dtsDataset.Tables(0).Rows(lRow)
						typFMS_InvoiceSublines.ID = .Item("ID")
						typFMS_InvoiceSublines.InvoiceLineID = .Item("InvoiceLineID")
						typFMS_InvoiceSublines.LineID = .Item("LineID")
						' ToString turns a database null into an empty string, so the text fields
						' never hold DBNull.
						typFMS_InvoiceSublines.TextField1 = .Item("TextField1").ToString
						typFMS_InvoiceSublines.TextField2 = .Item("TextField2").ToString
						typFMS_InvoiceSublines.TextField3 = .Item("TextField3").ToString
						typFMS_InvoiceSublines.TextField4 = .Item("TextField4").ToString
						typFMS_InvoiceSublines.TextField5 = .Item("TextField5").ToString
						typFMS_InvoiceSublines.NumField1 = .Item("NumField1")
						typFMS_InvoiceSublines.NumField2 = .Item("NumField2")
						typFMS_InvoiceSublines.NumField3 = .Item("NumField3")
						typFMS_InvoiceSublines.NumField4 = .Item("NumField4")
						typFMS_InvoiceSublines.NumField5 = .Item("NumField5")
						typFMS_InvoiceSublines.NumField6 = .Item("NumField6")
						typFMS_InvoiceSublines.NumField7 = .Item("NumField7")
						typFMS_InvoiceSublines.DocumentLineID = .Item("DocumentLineID")
					End With

				Case DBConnector.TrueFalseErrorType.Error
					' The connector keeps its own last exception, which is fetched here because no
					' .NET exception was raised.
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try
		Return typFMS_InvoiceSublines

	End Function
#End Region

#Region "Update Function"

	''' <summary>
	''' Builds the UPDATE from the object's current values and runs it; the result is the ExecSQL
	''' success flag, and it stays False if building or running throws.
	''' </summary>
	Public Shared Function UpdateFMS_InvoiceSublines(typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, typConnection As clsConnectionVars) As Boolean
		Dim blnReturn As Boolean = False

		Try
			Dim strSQL As String = ""

			strSQL = GetSQL_Update_FMS_InvoiceSublines(typFMS_InvoiceSublines, typConnection)

			' A False here means the statement failed on the server side, so the connector's
			' stored error is reported instead of an exception.
			blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)
			If Not blnReturn Then        '## SQL Statement Error
				typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return blnReturn

	End Function
#End Region

#Region "Insert Function"

	''' <summary>
	''' Works like UpdateFMS_InvoiceSublines, but with the INSERT statement; the object's ID is not
	''' written, because the insert builder leaves that column out.
	''' </summary>
	Public Shared Function InsertFMS_InvoiceSublines(typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, typConnection As clsConnectionVars) As Boolean
		Dim blnReturn As Boolean = False

		Try
			Dim strSQL As String = ""

			strSQL = GetSQL_Insert_FMS_InvoiceSublines(typFMS_InvoiceSublines, typConnection)

			blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)
			If Not blnReturn Then        '## SQL Statement Error
				typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return blnReturn

	End Function
#End Region

#Region "SQL String Functions"

#Region "SQL Insert"

	''' <summary>
	''' Column names and values are appended in the same order, so a field added to one list must be
	''' added at the same position in the other. ID is absent from both lists, so the new row's ID
	''' is set by the table, not by this object.
	''' </summary>
	Public Shared Function GetSQL_Insert_FMS_InvoiceSublines(typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""

		Try
			With typFMS_InvoiceSublines
				strSQL = " INSERT INTO [FMS_InvoiceSublines] "

				strSQL = strSQL & " ( "

				strSQL = strSQL & "  [InvoiceLineID] "
				strSQL = strSQL & ", [LineID] "
				strSQL = strSQL & ", [TextField1] "
				strSQL = strSQL & ", [TextField2] "
				strSQL = strSQL & ", [TextField3] "
				strSQL = strSQL & ", [TextField4] "
				strSQL = strSQL & ", [TextField5] "
				strSQL = strSQL & ", [NumField1] "
				strSQL = strSQL & ", [NumField2] "
				strSQL = strSQL & ", [NumField3] "
				strSQL = strSQL & ", [NumField4] "
				strSQL = strSQL & ", [NumField5] "
				strSQL = strSQL & ", [NumField6] "
				strSQL = strSQL & ", [NumField7] "
				strSQL = strSQL & ", [DocumentLineID] "

				strSQL = strSQL & " ) "


				strSQL = strSQL & " VALUES "

				strSQL = strSQL & " ( "

				strSQL = strSQL & "  " & CStr(.InvoiceLineID)
				strSQL = strSQL & ", " & CStr(.LineID)
				' Text values pass through the connector's Str2SQL before being placed in the
				' statement; numeric values are concatenated as CStr text.
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(CStr(.TextField1))
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(CStr(.TextField2))
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(CStr(.TextField3))
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(CStr(.TextField4))
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(CStr(.TextField5))
				strSQL = strSQL & ", " & CStr(.NumField1)
				strSQL = strSQL & ", " & CStr(.NumField2)
				strSQL = strSQL & ", " & CStr(.NumField3)
				strSQL = strSQL & ", " & CStr(.NumField4)
				strSQL = strSQL & ", " & CStr(.NumField5)
				strSQL = strSQL & ", " & CStr(.NumField6)
				strSQL = strSQL & ", " & CStr(.NumField7)
				strSQL = strSQL & ", " & CStr(.DocumentLineID)

				strSQL = strSQL & " ) "

			End With

		Catch ex As Exception
			' On failure the caller still receives executable SQL: for example, this method would
			' return "EXEC LogCriticalError 'GetSQL_Insert_FMS_InvoiceSublines'" rather than a
			' half-built INSERT.
			strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return strSQL

	End Function

#End Region

#Region "SQL Update"

	''' <summary>
	''' Rewrites every column except ID, so fields the caller did not change are overwritten with
	''' whatever the object holds.
	''' </summary>
	Public Shared Function GetSQL_Update_FMS_InvoiceSublines(typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""

		Try
			With typFMS_InvoiceSublines
				strSQL = " UPDATE [FMS_InvoiceSublines] "
				strSQL = strSQL & " SET "

				strSQL = strSQL & "  [InvoiceLineID] = " & CStr(.InvoiceLineID)
				strSQL = strSQL & ", [LineID] = " & CStr(.LineID)
				strSQL = strSQL & ", [TextField1] = " & typConnection.dbcConnector.Str2SQL(CStr(.TextField1))
				strSQL = strSQL & ", [TextField2] = " & typConnection.dbcConnector.Str2SQL(CStr(.TextField2))
				strSQL = strSQL & ", [TextField3] = " & typConnection.dbcConnector.Str2SQL(CStr(.TextField3))
				strSQL = strSQL & ", [TextField4] = " & typConnection.dbcConnector.Str2SQL(CStr(.TextField4))
				strSQL = strSQL & ", [TextField5] = " & typConnection.dbcConnector.Str2SQL(CStr(.TextField5))
				strSQL = strSQL & ", [NumField1] = " & CStr(.NumField1)
				strSQL = strSQL & ", [NumField2] = " & CStr(.NumField2)
				strSQL = strSQL & ", [NumField3] = " & CStr(.NumField3)
				strSQL = strSQL & ", [NumField4] = " & CStr(.NumField4)
				strSQL = strSQL & ", [NumField5] = " & CStr(.NumField5)
				strSQL = strSQL & ", [NumField6] = " & CStr(.NumField6)
				strSQL = strSQL & ", [NumField7] = " & CStr(.NumField7)
				strSQL = strSQL & ", [DocumentLineID] = " & CStr(.DocumentLineID)

				strSQL = strSQL & " WHERE "

				strSQL = strSQL & " [ID] "
				strSQL = strSQL & " = "
				' The ID is converted implicitly by the & operator; with ID 42 the statement ends
				' in " WHERE  [ID]  = 42".
				strSQL = strSQL & .ID

			End With

		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return strSQL

	End Function

#End Region

#Region "SQL Delete"

	''' <summary>
	''' Builds, but does not run, a DELETE that targets the single row whose ID matches the
	''' object's.
	''' </summary>
	Public Shared Function GetSQL_Delete_FMS_InvoiceSublines(typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""

		Try
			strSQL = " DELETE [FMS_InvoiceSublines] "
			strSQL = strSQL & " WHERE "

			strSQL = strSQL & " [ID] = " & typFMS_InvoiceSublines.ID

		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return strSQL

	End Function

#End Region

#Region "SQL Select"

	''' <summary>
	''' sCondition is appended verbatim after the FROM clause, so it must supply its own leading
	''' space and keyword, for example " WHERE [InvoiceLineID] = 7". The default empty string
	''' selects every row.
	''' </summary>
	Public Shared Function GetSQL_FMS_InvoiceSublines(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
		Dim strSQL As String = ""

		Try
			strSQL = " SELECT "

			strSQL = strSQL & "  [ID] "
			strSQL = strSQL & ", [InvoiceLineID] "
			strSQL = strSQL & ", [LineID] "
			strSQL = strSQL & ", [TextField1] "
			strSQL = strSQL & ", [TextField2] "
			strSQL = strSQL & ", [TextField3] "
			strSQL = strSQL & ", [TextField4] "
			strSQL = strSQL & ", [TextField5] "
			strSQL = strSQL & ", [NumField1] "
			strSQL = strSQL & ", [NumField2] "
			strSQL = strSQL & ", [NumField3] "
			strSQL = strSQL & ", [NumField4] "
			strSQL = strSQL & ", [NumField5] "
			strSQL = strSQL & ", [NumField6] "
			strSQL = strSQL & ", [NumField7] "
			' The select list holds the same sixteen columns that Populate_FMS_InvoiceSublines
			' reads by name, so a column dropped here makes that method fail.
			strSQL = strSQL & ", [DocumentLineID] "
			strSQL = strSQL & " FROM [FMS_InvoiceSublines] "

			strSQL = strSQL & sCondition

		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

		End Try

		Return strSQL

	End Function

#End Region

#End Region

#Region "Get Class"

	''' <summary>
	''' Turns an ID into the clause " WHERE [ID] = n" and delegates to the string overload.
	''' </summary>
	Public Shared Function GetFMS_InvoiceSublines(lFMS_InvoiceSublinesID As Long, typConnection As clsConnectionVars) As cls_FMS_InvoiceSublines

		Dim typFMS_InvoiceSublines As New cls_FMS_InvoiceSublines
		Try
			typFMS_InvoiceSublines = clsInvoiceSubLines.GetFMS_InvoiceSublines(" WHERE [ID] = " & lFMS_InvoiceSublinesID, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typFMS_InvoiceSublines

	End Function

	''' <summary>
	''' Only the first row of the result is copied, so a clause that matches several sublines still
	''' returns one object. The clause goes straight into the SQL text.
	''' </summary>
	Public Shared Function GetFMS_InvoiceSublines(sSearchClause As String, typConnection As clsConnectionVars) As cls_FMS_InvoiceSublines
		Dim typFMS_InvoiceSublines As New cls_FMS_InvoiceSublines
		Try
			Dim sSQL As String = ""

			sSQL = clsInvoiceSubLines.GetSQL_FMS_InvoiceSublines(typConnection, sSearchClause)

			' The dataset is passed straight into Populate_FMS_InvoiceSublines, which decides
			' between the empty, error and filled cases.
			typFMS_InvoiceSublines = clsInvoiceSubLines.Populate_FMS_InvoiceSublines(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typFMS_InvoiceSublines

	End Function
#End Region

End Class
