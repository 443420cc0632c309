' Holds a quality-assurance property value header and its lines in memory, and moves the lines to
' and from the QA_PropertyValueLine table by building SQL text and handing it to the connector.
' Saving is a replace: every stored line for the header's ID is deleted, then each line in Lines
' is inserted in list order with its PropertyValueID set from the header. Loading clears Lines and
' refills it from one SELECT that adds master-property and category text through joins, filtered
' on the header ID. Exceptions are caught and reported through chlHandler.Err_Handler, and the
' routine then returns False, a blank object or a fallback SQL string, so callers must check what
' comes back.
Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Lines starts as an empty list, so LoadPropertyValueLines and SavePropertyValueLines can call
''' Clear and Count on a new header without a null check.
''' </summary>
Public Class cls_QA_PropertyValue

  ''' <summary>
  ''' SavePropertyValueLines copies this value into every line's PropertyValueID, and
  ''' LoadPropertyValueLines filters on it.
  ''' </summary>
  Public ID As Long
  Public ProductID As Long
  Public SupplierID As Long
  Public Serial_Batch As String = ""
  Public MfgDate As Date
  Public UseByDate As Date
  Public EnteredByID As Long
  Public EnteredDate As Date
  Public LastUserID As Long
  Public LastUpdated As Date
  Public Active As YesNoType = YesNoType.Yes
  Public Lines As List(Of cls_QA_PropertyValueLine) = New List(Of cls_QA_PropertyValueLine)

End Class

''' <summary>
''' One stored line. The first seven fields map to table columns; the underscore fields are filled
''' only when loading and are never written by the insert or update SQL.
''' </summary>
Public Class cls_QA_PropertyValueLine
	Public ID As Long
	Public PropertyValueID As Long
	Public MasterPropertyID As Long
	Public LineNo As Integer
	Public ValueText As String = ""
	Public ValueNumber As Double
	Public ValueNotes As String = ""

	''' <summary>
	''' Display text from the joined master-property and category tables;
	''' GetSQL_Insert_QA_PropertyValueLine and GetSQL_Update_QA_PropertyValueLine leave these out.
	''' </summary>
	Public _CategoryText As String
	Public _Property As String
	Public _Description As String

	' A clone gets a zero ID; unless bKeepValues is set, its number, text and notes are cleared.
	Public Function Clone(ByVal bKeepValues As Boolean, ByVal typConnection As clsConnectionVars) As cls_QA_PropertyValueLine
		' Created up front so that if the copy fails the caller still gets a blank line rather
		' than Nothing.
		Dim typReturn As cls_QA_PropertyValueLine = New cls_QA_PropertyValueLine
		Try
			' MemberwiseClone makes a shallow copy; every field here is a number or an immutable
			' string, so editing the clone does not change the source.
			typReturn = CType(Me.MemberwiseClone(), cls_QA_PropertyValueLine)
			typReturn.ID = 0
			If Not bKeepValues Then
				typReturn.ValueNumber = 0
				typReturn.ValueText = ""
				typReturn.ValueNotes = ""
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typReturn
	End Function
End Class

Public Class clsQA_PropertyValueLine

	''' <summary>
	''' Returns True only if the delete and every insert succeed. With an empty Lines list the loop
	''' never runs and the result is the delete's result, leaving no stored lines. If, say, the
	''' second of three inserts fails, the first line stays stored, the third is never sent, and
	''' False is returned.
	''' </summary>
	Public Shared Function SavePropertyValueLines(ByVal typPropertyValue As cls_QA_PropertyValue, ByVal typConnection As clsConnectionVars) As Boolean
		Try

			' Delete the existing property value lines
			Dim sSQL As String = ""
			' The delete must run first; inserting before it would let the delete remove the new
			' rows too. If it fails, nothing is inserted.
			sSQL = GetSQL_Delete_QA_PropertyValueLine(typPropertyValue.ID, typConnection)
			Dim bReturn As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)
			If bReturn = False Then
				Return False
			End If

			' Save the lines
			Dim iLine As Integer
			For iLine = 0 To typPropertyValue.Lines.Count - 1
				' Setting the ID here also updates the caller's line objects, not just the SQL.
				typPropertyValue.Lines(iLine).PropertyValueID = typPropertyValue.ID
				' A line whose MasterPropertyID is 0 gets an empty string from
				' GetSQL_Insert_QA_PropertyValueLine, and that string is still passed to
				' ExecTransaction.
				sSQL = GetSQL_Insert_QA_PropertyValueLine(typPropertyValue.Lines(iLine), typConnection)
				bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
				If bReturn = False Then
					Exit For
				End If
			Next

			Return bReturn

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try
	End Function

	''' <summary>
	''' Lines is emptied before the query, so after an error the header holds no lines. An empty
	''' result is not an error: Lines stays empty and True is returned. The SELECT has no ORDER BY,
	''' so rows arrive in whatever order the database returns.
	''' </summary>
	Public Shared Function LoadPropertyValueLines(ByVal typPropertyValue As cls_QA_PropertyValue, ByVal typConnection As clsConnectionVars) As Boolean
		Try

			Dim sSQL As String = ""
			Dim bReturn As Boolean = True

			typPropertyValue.Lines.Clear()

			' Get all fields from the main table
			sSQL = GetSQL_QA_PropertyValueLine(typConnection, " WHERE [PropertyValueID] = " & typPropertyValue.ID)
			Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			Dim typPropertyValueLine As cls_QA_PropertyValueLine

			' Populate the lines
			typPropertyValue.Lines.Clear()
			Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					bReturn = False
				Case TrueFalseErrorType.False
					For iRow As Integer = 0 To ds.Tables(0).Rows.Count - 1
						' Each call re-checks DatasetIsEmpty on the same dataset before reading
						' row iRow.
						typPropertyValueLine = Populate_QA_PropertyValueLine(ds, typConnection, iRow)
						typPropertyValue.Lines.Add(typPropertyValueLine)
					Next
				Case TrueFalseErrorType.True
			End Select

			Return bReturn

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try
	End Function

	''' <summary>
	''' Always returns a new object: on an error or empty dataset, or if a read fails partway, the
	''' caller gets default or partly filled fields instead of Nothing. iRow defaults to 0 for
	''' single-record lookups.
	''' </summary>
	Public Shared Function Populate_QA_PropertyValueLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_QA_PropertyValueLine
		Populate_QA_PropertyValueLine = New cls_QA_PropertyValueLine
		Try
			With Populate_QA_PropertyValueLine
				Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
					Case TrueFalseErrorType.Error
						typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Case TrueFalseErrorType.False
						Dim myRow As DataRow = dtsDataset.Tables(0).Rows(iRow)

						' Val turns text from a NULL column, which ToString gives as an empty
						' string, into 0. It reads only leading numeric characters with a period
						' as the decimal point, so "3.5" becomes 3.5 under any culture.
						.ID = Val(myRow("ID").ToString)
						.PropertyValueID = Val(myRow("PropertyValueID").ToString)
						' These two are converted implicitly rather than through Val; a NULL here
						' raises an exception, caught below, and the remaining fields keep their
						' defaults.
						.MasterPropertyID = myRow("MasterPropertyID")
						.LineNo = myRow("LineNo")
						.ValueText = myRow("ValueText").ToString
						.ValueNumber = Val(myRow("ValueNumber").ToString)
						.ValueNotes = myRow("ValueNotes").ToString
						' These three come from the LEFT JOIN; ToString turns a NULL into an
						' empty string.
						._CategoryText = myRow("CategoryText").ToString
						._Property = myRow("Property").ToString
						._Description = myRow("Description").ToString
				End Select
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Uses ExecSQL rather than ExecTransaction. Returns False both when the statement fails and
	''' when an exception is caught.
	''' </summary>
	Public Shared Function UpdateQA_PropertyValueLine(ByVal typQA_PropertyValueLine As cls_QA_PropertyValueLine, ByVal typConnection As clsConnectionVars) As Boolean
		' -------------------------------------------------------------------
		' Call the GetSQL_Update_QA_PropertyValueLine to UPDATE 
		' -------------------------------------------------------------------
		Dim bWriteOK As Boolean = False
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Update_QA_PropertyValueLine(typQA_PropertyValueLine, typConnection)
			bWriteOK = typConnection.dbcConnector.ExecSQL(sSQL)
			If Not bWriteOK Then
				typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Exit Function
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bWriteOK
	End Function

	''' <summary>
	''' The new row's ID is not read back, so the line object keeps the ID it had.
	''' </summary>
	Public Shared Function InsertQA_PropertyValueLine(ByVal typQA_PropertyValueLine As cls_QA_PropertyValueLine, ByVal typConnection As clsConnectionVars) As Boolean
		' -------------------------------------------------------------------
		' Call the GetSQL_Insert_QA_PropertyValueLine to insert/Create 
		' -------------------------------------------------------------------
		Dim bWriteOK As Boolean = False
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Insert_QA_PropertyValueLine(typQA_PropertyValueLine, typConnection)
			bWriteOK = typConnection.dbcConnector.ExecSQL(sSQL)
			If Not bWriteOK Then
				typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Exit Function
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bWriteOK
	End Function

	''' <summary>
	''' ID is not in the column list, so the table supplies it. On an exception the returned text is
	''' an EXEC LogCriticalError call naming this method instead of an INSERT.
	''' </summary>
	Public Shared Function GetSQL_Insert_QA_PropertyValueLine(ByVal typQA_PropertyValueLine As cls_QA_PropertyValueLine, ByVal typConnection As clsConnectionVars) As String
		GetSQL_Insert_QA_PropertyValueLine = ""
		Dim sSQL As String = ""
		Try
			With typQA_PropertyValueLine
				' Exit Function returns the function-name variable, already set to "", not sSQL.
				If .MasterPropertyID = 0 Then
					typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, "[MasterPropertyID] cannot be zero.", MsgBoxStyle.Critical)
					Exit Function
				End If

				' Build the SQL
				sSQL = " INSERT INTO [QA_PropertyValueLine] "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  [PropertyValueID] "
				sSQL = sSQL & ", [MasterPropertyID] "
				sSQL = sSQL & ", [LineNo] "
				sSQL = sSQL & ", [ValueText] "
				sSQL = sSQL & ", [ValueNumber] "
				sSQL = sSQL & ", [ValueNotes] "
				sSQL = sSQL & " ) "
				sSQL = sSQL & " VALUES "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  " & .PropertyValueID
				sSQL = sSQL & ", " & .MasterPropertyID
				sSQL = sSQL & ", " & .LineNo
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ValueText)
				' InvariantCulture keeps a period as the decimal separator: 2.5 becomes "2.5",
				' whereas a comma culture would give "2,5" and the VALUES list would gain an extra
				' item.
				sSQL = sSQL & ", " & .ValueNumber.ToString(Globalization.CultureInfo.InvariantCulture)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ValueNotes)
				sSQL = sSQL & " ) "
			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Rewrites every stored column, including PropertyValueID, for the row matched by ID. A
	''' MasterPropertyID of 0 returns "" through Exit Function, as in the insert builder.
	''' </summary>
	Public Shared Function GetSQL_Update_QA_PropertyValueLine(ByVal typQA_PropertyValueLine As cls_QA_PropertyValueLine, ByVal typConnection As clsConnectionVars) As String
		GetSQL_Update_QA_PropertyValueLine = ""
		Dim sSQL As String = ""
		Try
			With typQA_PropertyValueLine
				If .MasterPropertyID = 0 Then
					typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, "[MasterPropertyID] cannot be zero.", MsgBoxStyle.Critical)
					Exit Function
				End If

				' Build the SQL
				sSQL = " UPDATE [QA_PropertyValueLine] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & "  [PropertyValueID] = " & .PropertyValueID
				sSQL = sSQL & ", [MasterPropertyID] = " & .MasterPropertyID
				sSQL = sSQL & ", [LineNo] = " & .LineNo
				sSQL = sSQL & ", [ValueText] = " & typConnection.dbcConnector.Str2SQL(.ValueText)
				sSQL = sSQL & ", [ValueNumber] = " & .ValueNumber.ToString(Globalization.CultureInfo.InvariantCulture)
				sSQL = sSQL & ", [ValueNotes] = " & typConnection.dbcConnector.Str2SQL(.ValueNotes)
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = " & .ID

			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' Matches on the header ID, so one statement removes all lines of that header;
	''' SavePropertyValueLines uses this overload.
	''' </summary>
	Public Shared Function GetSQL_Delete_QA_PropertyValueLine(ByVal lPropertyValueID As Long, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try

			sSQL = " DELETE [QA_PropertyValueLine] "
			sSQL = sSQL & " WHERE "
			sSQL = sSQL & " [PropertyValueID] = " & lPropertyValueID

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Matches on the line's own ID, so only that one row is removed.
	''' </summary>
	Public Shared Function GetSQL_Delete_QA_PropertyValueLine(ByVal typQA_PropertyValueLine As cls_QA_PropertyValueLine, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try

			sSQL = " DELETE [QA_PropertyValueLine] "
			sSQL = sSQL & " WHERE "
			sSQL = sSQL & " [ID] = " & typQA_PropertyValueLine.ID

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' sCondition is appended verbatim after the joins, so it must supply its own leading space and
	''' WHERE keyword. The column names and aliases must match the names
	''' Populate_QA_PropertyValueLine reads.
	''' </summary>
	Public Shared Function GetSQL_QA_PropertyValueLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		GetSQL_QA_PropertyValueLine = ""
		Try
			' Build the SQL
			GetSQL_QA_PropertyValueLine = " SELECT "
			GetSQL_QA_PropertyValueLine = GetSQL_QA_PropertyValueLine & "  PVL.[ID] "
			GetSQL_QA_PropertyValueLine = GetSQL_QA_PropertyValueLine & ", PVL.[PropertyValueID] "
			GetSQL_QA_PropertyValueLine = GetSQL_QA_PropertyValueLine & ", PVL.[MasterPropertyID] "
			GetSQL_QA_PropertyValueLine = GetSQL_QA_PropertyValueLine & ", PVL.[LineNo] "
			GetSQL_QA_PropertyValueLine = GetSQL_QA_PropertyValueLine & ", PRM_CAT.Code AS [CategoryText] "
			GetSQL_QA_PropertyValueLine = GetSQL_QA_PropertyValueLine & ", MP.[Property] "
			GetSQL_QA_PropertyValueLine = GetSQL_QA_PropertyValueLine & ", MP.[Description] "
			GetSQL_QA_PropertyValueLine = GetSQL_QA_PropertyValueLine & ", PVL.[ValueText] "
			GetSQL_QA_PropertyValueLine = GetSQL_QA_PropertyValueLine & ", PVL.[ValueNumber] "
			GetSQL_QA_PropertyValueLine = GetSQL_QA_PropertyValueLine & ", PVL.[ValueNotes] "
			GetSQL_QA_PropertyValueLine = GetSQL_QA_PropertyValueLine & " FROM [QA_PropertyValueLine] PVL "
			' LEFT JOIN keeps a line whose master property is missing; its Property, Description
			' and CategoryText then come back NULL.
			GetSQL_QA_PropertyValueLine = GetSQL_QA_PropertyValueLine & " LEFT JOIN QA_MasterProperties MP ON MP.ID = PVL.[MasterPropertyID] "
			' Filtering on the Param name inside the ON clause rather than in a WHERE leaves a
			' line in the result even when its category does not match; only CategoryText becomes
			' NULL.
			GetSQL_QA_PropertyValueLine = GetSQL_QA_PropertyValueLine & " LEFT JOIN [Param] PRM_CAT ON MP.[CategoryPID] = PRM_CAT.ID AND PRM_CAT.[Param] = 'QA_PROPERTY_CATEGORY_GROUP' "
			GetSQL_QA_PropertyValueLine = GetSQL_QA_PropertyValueLine & sCondition

		Catch ex As Exception
			GetSQL_QA_PropertyValueLine = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Only the first row of the result is used, so extra matches are ignored; when nothing
	''' matches, the caller gets a blank line with ID 0.
	''' </summary>
	Public Shared Function GetQA_PropertyValueLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_QA_PropertyValueLine
		GetQA_PropertyValueLine = New cls_QA_PropertyValueLine
		Try
			' -------------------------------------------------------------------
			' Call the GetSQL_QA_PropertyValueLine to SELECT by the search clause 
			' -------------------------------------------------------------------
			Dim sSQL As String = ""
			sSQL = GetSQL_QA_PropertyValueLine(typConnection, sSearchClause)
			GetQA_PropertyValueLine = Populate_QA_PropertyValueLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function


End Class
