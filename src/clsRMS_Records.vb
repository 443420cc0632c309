' Maps rows of the RMS_Records table to cls_RMS_Records objects and back, building SQL text by
' concatenation and running it through the connector held in clsConnectionVars. Reads go through
' GetSQL_RMS_Records and Populate_RMS_Records, which must agree on whether the RecordImage column
' is present. Inserts and updates open a transaction, write the record row, then save contents,
' actions and an RMS transaction entry in that order. They commit only when every step succeeds
' and roll back otherwise. Hierarchy helpers wrap database functions such as RMS_GetDescendants
' and RMS_GetLevel to answer parent, level, lock and put-away questions. Every method catches its
' own errors, reports them through chlHandler.Err_Handler and returns a fallback value instead of
' throwing.
Imports DBConnector
Imports CentralHandlerLibrary

''' <summary>
''' Data-access helper for RMS records. Every member but GetDetails is Shared; GetDetails is the
''' instance method through which an AdvancedTextBox resolves a record by ID, RecordNo or Title.
''' </summary>
Public Class clsRMS_Records
	Implements AdvancedTextBox.iGetDetails

	''' <summary>
	''' Copies row lRow of the first table into a new cls_RMS_Records. An empty dataset, a connector
	''' error or any exception all return that new object with its starting values, so the result
	''' alone does not tell not-found from failure.
	''' </summary>
	Public Shared Function Populate_RMS_Records(ByVal dtsDataset As DataSet,
												ByVal typConnection As clsConnectionVars, _
												Optional ByVal lRow As Long = 0,
												Optional ByVal bGetImage As Boolean = False) As cls_RMS_Records
		Dim typRMS_Records As New cls_RMS_Records

		Try
			' DatasetIsEmpty gives a three-way answer: True leaves the new object unfilled, False
			' fills it from the row, and Error is logged with the connector's last exception.
			Dim SQLResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			Select Case SQLResult
				Case TrueFalseErrorType.True
					'Return empty typClass
				Case TrueFalseErrorType.False
					' lRow selects which row to read; every caller in this class leaves it at 0,
					' so only the first matching row is ever mapped.
					With dtsDataset.Tables(0).Rows(lRow)
						typRMS_Records.ID = .Item("ID")
						' Text columns go through ToString, so a NULL becomes an empty string; ID
						' columns are assigned directly from the row.
						typRMS_Records.RecordNo = .Item("RecordNo").ToString
						typRMS_Records.Title = .Item("Title").ToString
						typRMS_Records.Subject = .Item("Subject").ToString
						typRMS_Records.Reference = .Item("Reference").ToString
						typRMS_Records.ActStatusID = .Item("ActStatusID")
						typRMS_Records.CurStatusID = .Item("CurStatusID")
						typRMS_Records.WarehouseID = .Item("WarehouseID")
						typRMS_Records.LocationID = .Item("LocationID")
						typRMS_Records.SignoutID = .Item("SignoutID")
						' DueDate and LastUpdated may be NULL; when they are, the properties keep
						' whatever the new object starts with.
						If Not IsDBNull(.Item("DueDate")) Then typRMS_Records.DueDate = .Item("DueDate")
						typRMS_Records.ParentID = .Item("ParentID")
						typRMS_Records.RecordTypeID = .Item("RecordTypeID")
						typRMS_Records.CategoryID = .Item("CategoryID")
						typRMS_Records.ClassificationID = .Item("ClassificationID")
						typRMS_Records.ProjectID = .Item("ProjectID")
						typRMS_Records.OwnerID = .Item("OwnerID")
						typRMS_Records.ProductID = .Item("ProductID")
						typRMS_Records.DisposalID = .Item("DisposalID")
						typRMS_Records.LanguageID = .Item("LanguageID")
						typRMS_Records.SecurityLevelID = .Item("SecurityLevelID")
						typRMS_Records.Description = .Item("Description").ToString
						typRMS_Records.Creator = .Item("Creator").ToString
						typRMS_Records.BarCode = .Item("BarCode").ToString
						typRMS_Records.RFID = .Item("RFID").ToString
						typRMS_Records.Tab1ID = .Item("Tab1ID")
						typRMS_Records.Tab2ID = .Item("Tab2ID")
						typRMS_Records.Tab3ID = .Item("Tab3ID")
						typRMS_Records.Tab4ID = .Item("Tab4ID")
						typRMS_Records.Tab5ID = .Item("Tab5ID")
						typRMS_Records.UserField1ID = .Item("UserField1ID")
						typRMS_Records.UserField2ID = .Item("UserField2ID")
						typRMS_Records.UserField3ID = .Item("UserField3ID")
						typRMS_Records.UserField4ID = .Item("UserField4ID")
						typRMS_Records.UserField5ID = .Item("UserField5ID")
						typRMS_Records.ReservationID = .Item("ReservationID")
						If Not IsDBNull(.Item("LastUpdated")) Then typRMS_Records.LastUpdated = .Item("LastUpdated")
						' RecordImage is read only when bGetImage is set, matching
						' GetSQL_RMS_Records, which selects that column only under the same flag;
						' reading it without the column would throw and be caught below.
						If bGetImage Then
							If Not IsDBNull(.Item("RecordImage")) Then
								typRMS_Records.RecordImage = clsImages.BytesToImage(.Item("RecordImage"), _
																					typConnection)
							Else
								' A NULL image column explicitly leaves RecordImage as Nothing.
								typRMS_Records.RecordImage = Nothing
							End If
						End If
					End With
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
														 typConnection.dbcConnector.GetErrorException, _
														 vbCritical)
					'Return New empty typClass
				Case Else
					'Return New empty typClass
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
												 ex, _
												 vbCritical)
		End Try

		Return typRMS_Records

	End Function

	''' <summary>
	''' Saves an existing record and its dependent rows inside one database transaction and returns
	''' True only when the final commit succeeds.
	''' </summary>
	Public Shared Function UpdateRMS_Records(ByVal typRMS_Records As cls_RMS_Records, _
											 ByVal typConnection As clsConnectionVars) As Boolean
		Dim bSuccess As Boolean = False
		Try
			Dim sSQL As String = ""
			' "?" is the token written into the SQL where the image value goes; the same string is
			' the key under which the image bytes are placed in hstParams.
			Dim sImageName As String = "?"
			Dim hstParams As New Hashtable
			' A cleared image writes the literal NULL into the SET list. GetSQL_Update_RMS_Records
			' adds the RecordImage column only when the image changed or was cleared, so an
			' untouched image keeps its stored value.
			If typRMS_Records._ImageIsCleared Then
				sSQL = GetSQL_Update_RMS_Records(typRMS_Records, _
												 "NULL", _
												 typConnection)
			Else
				sSQL = GetSQL_Update_RMS_Records(typRMS_Records, _
												 sImageName, _
												 typConnection)
			End If
			' From here on every step shares this transaction; a False from any of them skips the
			' remaining steps and falls through to the rollback below.
			typConnection.dbcConnector.BeginTransaction()
			' The image bytes are passed as a parameter only when the image changed; otherwise the
			' statement runs without parameters.
			If typRMS_Records._ImageHasChanged Then
				hstParams(sImageName) = clsImages.ImageToBytes(typRMS_Records.RecordImage, _
															   eImageDocType.RMS_Record,
															   typConnection)
				bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL, hstParams)
			Else
				bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
			End If
			' Contents, actions and the Modified transaction entry are saved in this order, each
			' only if everything before it succeeded.
			If bSuccess Then bSuccess = clsRMS_Contents.SaveRMS_Contents(typRMS_Records, typConnection)
			If bSuccess Then bSuccess = clsRMS_Actions.SaveRMS_Actions(typRMS_Records, typConnection)
			If bSuccess Then bSuccess = clsRMS_Transactions.InsertRMS_Transactions(typRMS_Records, eRMS_TransactionType.Modified, typConnection)
			If bSuccess Then
				' The commit's own result also feeds bSuccess, so a failed commit is rolled back
				' and reported like any other failed step.
				bSuccess = typConnection.dbcConnector.CommitTransaction()
			End If

			If Not bSuccess Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
													 typConnection.dbcConnector.GetErrorException, _
													 vbCritical)
			End If
		Catch ex As Exception
			' An exception at any step rolls back whatever the transaction has already written.
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
												 ex, _
												 vbCritical)
		End Try
		Return bSuccess
	End Function

	''' <summary>
	''' Adds a new record with its dependent rows in one transaction. On success the new ID is
	''' copied back onto typRMS_Records, and so is the generated RecordNo unless the number was
	''' entered manually.
	''' </summary>
	Public Shared Function InsertRMS_Records(ByVal typRMS_Records As cls_RMS_Records, _
											 ByVal typConnection As clsConnectionVars) As Boolean
		Dim bSuccess As Boolean = False
		Try
			Dim sSQL As String = ""
			Dim sImageName As String = "?"
			Dim hstParams As New Hashtable
			' Without a manual number, the batch starts by declaring @RecordNo and setting it from
			' the SQL expression GenerateNumber returns. The INSERT appended below then refers to
			' @RecordNo, so both parts must run as one batch.
			If Not typRMS_Records._ManualRecordNo Then
				sSQL = " DECLARE @RecordNo AS nvarchar(20) "
				sSQL &= " SET @RecordNo = (" & clsCommonFunctions.GenerateNumber("RMS_RECORD", typConnection, "", "", False, "", 0, False) & ")"
			End If

			' The image goes in only when _ImageHasChanged; otherwise the column receives NULL.
			' _ImageIsCleared is not consulted here, since a new row has no stored image to keep.
			If typRMS_Records._ImageHasChanged Then
				hstParams(sImageName) = clsImages.ImageToBytes(typRMS_Records.RecordImage, _
																eImageDocType.RMS_Record, _
																typConnection)
				sSQL &= GetSQL_Insert_RMS_Records(typRMS_Records, _
												  sImageName, _
												  typConnection)
			Else
				sSQL &= GetSQL_Insert_RMS_Records(typRMS_Records, _
												  "NULL", _
												  typConnection)
			End If
			typConnection.dbcConnector.BeginTransaction()
			If typRMS_Records._ImageHasChanged Then
				bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL, hstParams)
			Else
				bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
			End If

			If bSuccess Then
				' Identity() supplies the new row's ID, which is placed on the object before the
				' dependent saves, each of which receives the whole object.
				typRMS_Records.ID = typConnection.dbcConnector.Identity()
				bSuccess = clsRMS_Contents.SaveRMS_Contents(typRMS_Records, typConnection)
			End If

			If bSuccess Then
				bSuccess = clsRMS_Actions.SaveRMS_Actions(typRMS_Records, typConnection)
			End If

			If bSuccess Then
				' The transaction entry is written with the Added type, where the update path uses
				' Modified.
				bSuccess = clsRMS_Transactions.InsertRMS_Transactions(typRMS_Records, eRMS_TransactionType.Added, typConnection)
			End If

			' The generated number exists only in the database, so it is read back by ID before
			' commit and copied onto the object. A failed read yields an empty RecordNo but does
			' not fail the insert.
			If bSuccess And Not typRMS_Records._ManualRecordNo Then
				typRMS_Records.RecordNo = GetRecordNo(typRMS_Records.ID, typConnection)
			End If

			If bSuccess Then
				bSuccess = typConnection.dbcConnector.CommitTransaction()
			End If
			If Not bSuccess Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
													 typConnection.dbcConnector.GetErrorException, _
													 vbCritical)
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
												 ex, _
												 vbCritical)
		End Try
		Return bSuccess
	End Function

	''' <summary>
	''' Builds the INSERT text for one record. The column list and the VALUES list are matched by
	''' position, so any column added to one must be added at the same place in the other.
	''' </summary>
	Public Shared Function GetSQL_Insert_RMS_Records(ByVal typRMS_Records As cls_RMS_Records, _
													 ByVal sImageName As String, _
													 ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""
		Try
			With typRMS_Records
				sSQL = " INSERT INTO [RMS_Records] "
				sSQL &= " ( "
				sSQL &= "  [RecordNo] "
				sSQL &= ", [Title] "
				sSQL &= ", [Subject] "
				sSQL &= ", [Reference] "
				sSQL &= ", [ActStatusID] "
				sSQL &= ", [CurStatusID] "
				sSQL &= ", [WarehouseID] "
				sSQL &= ", [LocationID] "
				sSQL &= ", [SignoutID] "
				sSQL &= ", [DueDate] "
				sSQL &= ", [ParentID] "
				sSQL &= ", [RecordTypeID] "
				sSQL &= ", [CategoryID] "
				sSQL &= ", [ClassificationID] "
				sSQL &= ", [ProjectID] "
				sSQL &= ", [OwnerID] "
				sSQL &= ", [ProductID] "
				sSQL &= ", [DisposalID] "
				sSQL &= ", [LanguageID] "
				sSQL &= ", [SecurityLevelID] "
				sSQL &= ", [Creator] "
				sSQL &= ", [BarCode] "
				sSQL &= ", [RFID] "
				sSQL &= ", [Description] "
				sSQL &= ", [UserField1ID] "
				sSQL &= ", [UserField2ID] "
				sSQL &= ", [UserField3ID] "
				sSQL &= ", [UserField4ID] "
				sSQL &= ", [UserField5ID] "
				sSQL &= ", [Tab1ID] "
				sSQL &= ", [Tab2ID] "
				sSQL &= ", [Tab3ID] "
				sSQL &= ", [Tab4ID] "
				sSQL &= ", [Tab5ID] "
				sSQL &= ", [ReservationID] "
				sSQL &= ", [LastUpdated] "
				sSQL &= ", [RecordImage] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				' A manual number is quoted via Str2SQL. Otherwise the @RecordNo variable declared
				' by InsertRMS_Records is referenced, so this text is valid only after that
				' declaration in the same batch.
				If .[_ManualRecordNo] Then
					sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.[RecordNo])
				Else
					sSQL &= "  @RecordNo "
				End If
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.[Title])
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.[Subject])
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.[Reference])
				' Numeric IDs are concatenated as they are, without quoting.
				sSQL &= ", " & .[ActStatusID]
				sSQL &= ", " & .[CurStatusID]
				sSQL &= ", " & .[WarehouseID]
				sSQL &= ", " & .[LocationID]
				sSQL &= ", " & .[SignoutID]
				' Date2SQL turns DueDate into SQL text.
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.[DueDate])
				sSQL &= ", " & .[ParentID]
				sSQL &= ", " & .[RecordTypeID]
				sSQL &= ", " & .[CategoryID]
				sSQL &= ", " & .[ClassificationID]
				sSQL &= ", " & .[ProjectID]
				sSQL &= ", " & .[OwnerID]
				sSQL &= ", " & .[ProductID]
				sSQL &= ", " & .[DisposalID]
				sSQL &= ", " & .[LanguageID]
				sSQL &= ", " & .[SecurityLevelID]
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.[Creator])
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.[BarCode])
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.[RFID])
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.[Description])
				sSQL &= ", " & .[UserField1ID]
				sSQL &= ", " & .[UserField2ID]
				sSQL &= ", " & .[UserField3ID]
				sSQL &= ", " & .[UserField4ID]
				sSQL &= ", " & .[UserField5ID]
				sSQL &= ", " & .[Tab1ID]
				sSQL &= ", " & .[Tab2ID]
				sSQL &= ", " & .[Tab3ID]
				sSQL &= ", " & .[Tab4ID]
				sSQL &= ", " & .[Tab5ID]
				sSQL &= ", " & .[ReservationID]
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.[LastUpdated])
				' sImageName is inserted verbatim: either the "?" token, which is bound from
				' hstParams, or the literal NULL.
				sSQL &= ", " & sImageName
				sSQL &= " ) "
			End With
		Catch ex As Exception
			' On failure the returned text becomes a call to LogCriticalError naming this method,
			' instead of a partial statement; the other GetSQL_ builders below share this
			' fallback.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Builds the UPDATE for one record by ID. An empty RecordNo is reported and returns "".
	''' WarehouseID, LocationID, SignoutID and DueDate are not in the SET list, so this
	''' statement never changes them.
	''' </summary>
	Public Shared Function GetSQL_Update_RMS_Records(ByVal typRMS_Records As cls_RMS_Records, _
													 ByVal sImageName As String, _
													 ByVal typConnection As clsConnectionVars _
													) As String
		Dim sSQL As String = ""
		Try
			With typRMS_Records
				' The check runs before any text is built, so an empty RecordNo yields the empty
				' string rather than an UPDATE.
				If .[RecordNo] = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
														 "[RecordNo] cannot be empty.", _
														 vbCritical)
					GetSQL_Update_RMS_Records = sSQL
					Exit Function
				End If
				sSQL = " UPDATE [RMS_Records] "
				sSQL &= " SET "
				sSQL &= "  [RecordNo] = " & typConnection.dbcConnector.Str2SQL(.[RecordNo])
				sSQL &= ", [Title] = " & typConnection.dbcConnector.Str2SQL(.[Title])
				sSQL &= ", [Subject] = " & typConnection.dbcConnector.Str2SQL(.[Subject])
				sSQL &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.[Reference])
				sSQL &= ", [ParentID] = " & .[ParentID]
				sSQL &= ", [ActStatusID] = " & .[ActStatusID]
				sSQL &= ", [CurStatusID] = " & .[CurStatusID]
				sSQL &= ", [RecordTypeID] = " & .[RecordTypeID]
				sSQL &= ", [CategoryID] = " & .[CategoryID]
				sSQL &= ", [ClassificationID] = " & .[ClassificationID]
				sSQL &= ", [ProjectID] = " & .[ProjectID]
				sSQL &= ", [OwnerID] = " & .[OwnerID]
				sSQL &= ", [ProductID] = " & .[ProductID]
				sSQL &= ", [DisposalID] = " & .[DisposalID]
				sSQL &= ", [LanguageID] = " & .[LanguageID]
				sSQL &= ", [SecurityLevelID] = " & .[SecurityLevelID]
				sSQL &= ", [Creator] = " & typConnection.dbcConnector.Str2SQL(.[Creator])
				sSQL &= ", [BarCode] = " & typConnection.dbcConnector.Str2SQL(.[BarCode])
				sSQL &= ", [RFID] = " & typConnection.dbcConnector.Str2SQL(.[RFID])
				sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.[Description])
				sSQL &= ", [UserField1ID] = " & .[UserField1ID]
				sSQL &= ", [UserField2ID] = " & .[UserField2ID]
				sSQL &= ", [UserField3ID] = " & .[UserField3ID]
				sSQL &= ", [UserField4ID] = " & .[UserField4ID]
				sSQL &= ", [UserField5ID] = " & .[UserField5ID]
				sSQL &= ", [Tab1ID] = " & .[Tab1ID]
				sSQL &= ", [Tab2ID] = " & .[Tab2ID]
				sSQL &= ", [Tab3ID] = " & .[Tab3ID]
				sSQL &= ", [Tab4ID] = " & .[Tab4ID]
				sSQL &= ", [Tab5ID] = " & .[Tab5ID]
				sSQL &= ", [ReservationID] = " & .[ReservationID]
				sSQL &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.[LastUpdated])
				' The image column is set only on change or clear; sImageName is then "?" or NULL,
				' as chosen by UpdateRMS_Records.
				If (._ImageHasChanged Or ._ImageIsCleared) Then sSQL &= ", [RecordImage] = " & sImageName
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				' The row is located by ID alone; RecordNo is written, not matched.
				sSQL &= .[ID]
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Builds, but does not run, a DELETE for the row with the record's ID; only the RMS_Records
	''' row is named.
	''' </summary>
	Public Shared Function GetSQL_Delete_RMS_Records(ByVal typRMS_Records As cls_RMS_Records, _
													 ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [RMS_Records] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typRMS_Records.[ID]
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try


		Return sSQL

	End Function


	''' <summary>
	''' Builds the standard SELECT for RMS_Records. sCondition is appended directly after FROM, so
	''' it must carry its own leading space and keyword, for example " WHERE [ID] = 5".
	''' </summary>
	Public Shared Function GetSQL_RMS_Records(ByVal typConnection As clsConnectionVars, _
											  Optional ByVal sCondition As String = "", _
											  Optional bGetImage As Boolean = False) As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [RecordNo] "
			sSQL &= ", [Title] "
			sSQL &= ", [Subject] "
			sSQL &= ", [Reference] "
			sSQL &= ", [ParentID] "
			sSQL &= ", [ActStatusID] "
			sSQL &= ", [CurStatusID] "
			sSQL &= ", [WarehouseID] "
			sSQL &= ", [LocationID] "
			sSQL &= ", [SignoutID] "
			sSQL &= ", [DueDate] "
			sSQL &= ", [RecordTypeID] "
			sSQL &= ", [CategoryID] "
			sSQL &= ", [ClassificationID] "
			sSQL &= ", [ProjectID] "
			sSQL &= ", [OwnerID] "
			sSQL &= ", [ProductID] "
			sSQL &= ", [DisposalID] "
			sSQL &= ", [LanguageID] "
			sSQL &= ", [SecurityLevelID] "
			sSQL &= ", [Creator] "
			sSQL &= ", [BarCode] "
			sSQL &= ", [RFID] "
			sSQL &= ", [Description] "
			sSQL &= ", [UserField1ID] "
			sSQL &= ", [UserField2ID] "
			sSQL &= ", [UserField3ID] "
			sSQL &= ", [UserField4ID] "
			sSQL &= ", [UserField5ID] "
			sSQL &= ", [Tab1ID] "
			sSQL &= ", [Tab2ID] "
			sSQL &= ", [Tab3ID] "
			sSQL &= ", [Tab4ID] "
			sSQL &= ", [Tab5ID] "
			sSQL &= ", [ReservationID] "
			sSQL &= ", [LastUpdated] "
			' Populate_RMS_Records must be given the same bGetImage value, because it reads
			' RecordImage only when that flag is set.
			If bGetImage Then
				sSQL &= ", [RecordImage] "
			End If
			sSQL &= " FROM [RMS_Records] "
			sSQL &= sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sSQL
	End Function


	''' <summary>
	''' Wraps the ID in a WHERE clause and delegates to the string overload; for example, 5 becomes
	''' " WHERE [ID] = 5".
	''' </summary>
	Public Shared Function GetRMS_Records(ByVal lRMS_RecordsID As Long, _
										  ByVal typConnection As clsConnectionVars, _
										  Optional bGetImage As Boolean = False) As cls_RMS_Records
		Dim typRMS_Records As New cls_RMS_Records
		Try
			typRMS_Records = GetRMS_Records(" WHERE [ID] = " & lRMS_RecordsID, typConnection, bGetImage)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return typRMS_Records
	End Function

	''' <summary>
	''' Loads the first row matching sSearchClause, then sets _IsParent by counting the record's
	''' descendants.
	''' </summary>
	Public Shared Function GetRMS_Records(ByVal sSearchClause As String, _
										  ByVal typConnection As clsConnectionVars, _
										  Optional bGetImage As Boolean = False) As cls_RMS_Records
		Dim typRMS_Records As New cls_RMS_Records
		Try
			Dim sSQL As String = ""
			Dim clsLocation As New cls_WMS_BinLocation
			'GetData for typRMS_Records
			sSQL = GetSQL_RMS_Records(typConnection, sSearchClause, bGetImage)
			' lRow is omitted and so is 0, and bGetImage is passed on so the SELECT and the
			' mapping agree on the image column.
			typRMS_Records = Populate_RMS_Records(typConnection.dbcConnector.GetDataSet(sSQL), _
												  typConnection, _
												  , bGetImage)
			'Get parent status
			If CountDescendants(typRMS_Records.ID, typConnection) > 0 Then
				' _IsParent is True when RMS_GetDescendants yields at least one row for this ID,
				' counted with no location or status filter.
				typRMS_Records._IsParent = True
			Else
				typRMS_Records._IsParent = False
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return typRMS_Records
	End Function

	''' <summary>
	''' Resolves a record for the text box, either by ID or by exact RecordNo or Title. It fills
	''' lID, sCode and sDescription and returns True only when exactly one row matches.
	''' </summary>
	Public Function GetDetails(ByRef lID As Long, _
							   ByRef sCode As String, _
							   ByRef sDescription As String, _
							   ByVal sSearch1 As String, _
							   ByVal sSearch2 As String, _
							   ByVal eSearch As AdvancedTextBox.eSearchField, _
							   ByVal chlHandler As Handler _
							  ) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

		Try
			Dim dtsDataset As DataSet
			Dim sSQL As String = ""
			' Code and Description searches are wrapped in SELECT TOP 2, which is enough to tell a
			' unique match from an ambiguous one without reading every row.
			If eSearch <> AdvancedTextBox.eSearchField.ID Then
				sSQL &= " SELECT TOP 2 * FROM ("
			End If
			sSQL &= " SELECT "
			sSQL &= "  [RMS_Records].[ID] "
			sSQL &= ", [RMS_Records].[RecordNo] "
			sSQL &= ", [RMS_Records].[Title] "
			sSQL &= " FROM [RMS_Records] "

			If eSearch = AdvancedTextBox.eSearchField.ID Then
				' An ID search is not wrapped, because an ID matches at most one row.
				sSQL &= " WHERE [RMS_Records].[ID] = " & lID
			Else
				sSQL &= " ) As [RMS_Records] "
				sSQL &= " WHERE "
				Select Case eSearch
					Case AdvancedTextBox.eSearchField.Code
						' A Code search matches RecordNo, and a Description search matches Title,
						' both by exact equality.
						sSQL &= " RecordNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)
					Case AdvancedTextBox.eSearchField.Description
						sSQL &= " Title = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
				End Select
			End If
			dtsDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)

			Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
					chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
									  chlHandler.DatabaseObject.GetErrorException, _
									  vbCritical)
					GetDetails = False
					Exit Function
				Case TrueFalseErrorType.True
					GetDetails = False
					Exit Function
				Case TrueFalseErrorType.False
					' Two rows mean the code or title is shared, so nothing is filled in and False
					' is returned.
					If dtsDataset.Tables(0).Rows.Count > 1 Then
						GetDetails = False
						Exit Function
					Else
						sCode = dtsDataset.Tables(0).Rows(0).Item("RecordNo").ToString
						sDescription = dtsDataset.Tables(0).Rows(0).Item("Title").ToString
						lID = dtsDataset.Tables(0).Rows(0).Item("ID")
						GetDetails = True
						Exit Function
					End If
			End Select
		Catch ex As Exception
			chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		' Reached only after an exception or an unlisted result from DatasetIsEmpty, since every
		' listed branch exits earlier.
		GetDetails = False

	End Function

	''' <summary>
	''' Reads back a record's RecordNo by ID. InsertRMS_Records calls it inside its open
	''' transaction. It returns an empty string when no row is found or an error occurs.
	''' </summary>
	Private Shared Function GetRecordNo(ByVal lRecordID As Long, _
										ByVal typConnection As clsConnectionVars) As String
		GetRecordNo = ""
		Try
			Dim sSQL As String = ""
			sSQL = "SELECT [RecordNo] FROM [RMS_Records] " _
					& "WHERE [ID] = " & lRecordID

			Dim dtsDataset As DataSet
			With typConnection.dbcConnector
				dtsDataset = .GetDataSet(sSQL)

				Select Case .DatasetIsEmpty(dtsDataset)
					Case TrueFalseErrorType.Error
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
										  .GetErrorException, _
										  vbCritical)

					Case TrueFalseErrorType.True
						'Return empty typClass
					Case TrueFalseErrorType.False
						GetRecordNo = dtsDataset.Tables(0).Rows(0).Item("RecordNo").ToString
					Case Else
						'Return New empty typClass
				End Select
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

	End Function

	''' <summary>
	''' Reports whether another record already uses sRecordNo. lExceptID lets an edit skip its own
	''' row; the default 0 skips only a row whose ID is 0.
	''' </summary>
	Public Shared Function IsExist_RecordNo(ByVal sRecordNo As String, _
											ByVal typConnection As clsConnectionVars, _
											Optional ByVal lExceptID As Long = 0) As Boolean

		IsExist_RecordNo = False
		Try
			Dim dtsDataset As DataSet
			Dim sSQL As String = ""
			sSQL = GetSQL_RMS_Records(typConnection, " WHERE [RecordNo] = " & typConnection.dbcConnector.Str2SQL(sRecordNo) & " AND [ID] <> " & lExceptID)
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				' A query error returns False after logging, the same as when no row is found.
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
														 typConnection.dbcConnector.GetErrorException, _
														 vbCritical)
					Return False
				Case TrueFalseErrorType.False
					Return True
				Case TrueFalseErrorType.True
					Return False
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return IsExist_RecordNo

	End Function

	''' <summary>
	''' Finds a record from a scanned code that may be its Barcode, its RFID or its RecordNo.
	''' </summary>
	Public Shared Function GetRecord(ByVal sScannedCode As String, _
									 ByVal typConnection As clsConnectionVars, _
									 Optional ByVal bGetImage As Boolean = False) As cls_RMS_Records
		Dim typRecord As New cls_RMS_Records
		Try
			' Blank or whitespace-only input returns the new empty record without querying.
			If sScannedCode.Trim = "" Then Return typRecord
			Dim sSQL As String = ""
			Dim sSQL_WHERE As String = ""

			sSQL_WHERE &= " WHERE " & vbCrLf
			sSQL_WHERE &= "   (   Barcode = " & typConnection.dbcConnector.Str2SQL(sScannedCode) & vbCrLf
			sSQL_WHERE &= "    OR RFID = " & typConnection.dbcConnector.Str2SQL(sScannedCode) & vbCrLf
			sSQL_WHERE &= "    OR RecordNo = " & typConnection.dbcConnector.Str2SQL(sScannedCode) & vbCrLf
			sSQL_WHERE &= "   )" & vbCrLf
			' The search is wrapped in SELECT TOP 2 and Populate reads row 0, so when a code
			' matches several records the first row returned is used.
			sSQL &= " SELECT TOP 2 * " & _
					vbCrLf
			sSQL &= " FROM " & _
					vbCrLf
			sSQL &= " ( " & _
					vbCrLf
			sSQL &= GetSQL_RMS_Records(typConnection, sSQL_WHERE, bGetImage)
			sSQL &= " ) AS [Records] " & _
					vbCrLf

			Dim dtsData As DataSet
			With typConnection.dbcConnector
				dtsData = .GetDataSet(sSQL)
				Select Case .DatasetIsEmpty(dtsData)
					Case TrueFalseErrorType.False
						typRecord = Populate_RMS_Records(dtsData, _
														 typConnection, , bGetImage)

					Case TrueFalseErrorType.Error
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
															 .GetErrorException, _
															 vbCritical)
				End Select
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return typRecord

	End Function


	''' <summary>
	''' Follows the same pattern as IsExist_RecordNo, applied to Reference: True when another row
	''' has the same Reference, and False on no match or on error.
	''' </summary>
	Public Shared Function CheckReference(ByVal sReference As String, _
										  ByVal typConnection As clsConnectionVars, _
										  Optional ByVal lExceptID As Long = 0) As Boolean

		CheckReference = False
		Try
			Dim dtsDataset As DataSet
			Dim sSQL As String = ""
			sSQL = GetSQL_RMS_Records(typConnection, " WHERE [Reference] = " & typConnection.dbcConnector.Str2SQL(sReference) & " AND [ID] <> " & lExceptID)
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
														 typConnection.dbcConnector.GetErrorException, _
														 vbCritical)
					Return False
				Case TrueFalseErrorType.False
					Return True
				Case TrueFalseErrorType.True
					Return False
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return CheckReference

	End Function


	''' <summary>
	''' Loads only the RecordImage column for one ID and converts it with clsImages.BytesToImage. A
	''' NULL column, no row or an error all give Nothing.
	''' </summary>
	Public Shared Function GetImage(ByVal lRecordID As Long, ByVal typConnection As clsConnectionVars) As Image
		GetImage = Nothing
		Try
			Dim dtsDataset As DataSet
			Dim sSQL As String = ""
			sSQL = "SELECT RecordImage FROM RMS_Records WHERE ID = " & lRecordID
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)

				Case TrueFalseErrorType.True
					'Return empty typClass
				Case TrueFalseErrorType.False
					With dtsDataset.Tables(0).Rows(0)
						If Not IsDBNull(.Item("RecordImage")) Then
							GetImage = clsImages.BytesToImage(.Item("RecordImage"), typConnection)
						Else
							GetImage = Nothing
						End If
					End With
				Case Else
					'Return New empty typClass
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function


	''' <summary>
	''' This and the next three public wrappers each build a call to a database scalar function and
	''' hand it to the private GetLevel overload, chosen because the first argument is a string.
	''' </summary>
	Public Shared Function GetLevel(ByVal lRecordID As Long, _
									ByVal typConnection As clsConnectionVars) As Integer
		GetLevel = 0
		Try
			' For ID 42 the text finally sent is "SELECT dbo.RMS_GetLevel(42) AS RecordLevel".
			GetLevel = GetLevel("SELECT dbo.RMS_GetLevel(" & lRecordID & ")", typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

	End Function

	Public Shared Function GetMaxLevel(ByVal lRecordID As Long, _
										ByVal typConnection As clsConnectionVars) As Integer
		GetMaxLevel = 0
		Try
			GetMaxLevel = GetLevel("SELECT dbo.RMS_GetMaxLevel(" & lRecordID & ")", typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	Public Shared Function GetMaxDescLevel(ByVal lRecordID As Long, _
										   ByVal typConnection As clsConnectionVars) As Integer
		GetMaxDescLevel = 0
		Try
			GetMaxDescLevel = GetLevel("SELECT dbo.RMS_GetMaxDescLevel(" & lRecordID & ")", typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	Public Shared Function CheckNewLevel(ByVal lParentID As Long, _
										 ByVal lRecordID As Long, _
										 ByVal typConnection As clsConnectionVars) As Integer
		CheckNewLevel = 0
		Try
			' Both IDs are passed to RMS_CheckNewLevel, parent first.
			CheckNewLevel = GetLevel("SELECT dbo.RMS_CheckNewLevel(" & lParentID & ", " & lRecordID & ")", typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	''' <summary>
	''' Aliases the scalar result as RecordLevel so it can be read by name. A NULL result makes CInt
	''' throw, which is logged and leaves 0.
	''' </summary>
	Private Shared Function GetLevel(ByVal sSQL As String, _
									 ByVal typConnection As clsConnectionVars) As Integer
		GetLevel = 0
		Try
			sSQL &= " AS RecordLevel"
			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)

				Case TrueFalseErrorType.True
					'Return empty typClass
				Case TrueFalseErrorType.False
					GetLevel = CInt(dtsDataset.Tables(0).Rows(0).Item("RecordLevel"))
				Case Else
					'Return New empty typClass
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	''' <summary>
	''' Returns True when lParentID appears among the rows RMS_GetDescendants(lRecordID, 0) yields
	''' for lRecordID. An empty result or an error leaves False.
	''' </summary>
	Public Shared Function ParentIsChild(ByVal lRecordID As Long, _
										 ByVal lParentID As Long, _
										 ByVal typConnection As clsConnectionVars) As Boolean
		ParentIsChild = False
		Try
			Dim sSQL As String = ""
			sSQL &= "SELECT * FROM dbo.RMS_GetDescendants(" & lRecordID & ", 0) "
			sSQL &= "WHERE RecordID = " & lParentID
			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.True
					ParentIsChild = False
				Case TrueFalseErrorType.False
					ParentIsChild = True
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	''' <summary>
	''' Runs the query from GetSQL_CountDescendants and returns its single count; an empty result or
	''' an error leaves 0.
	''' </summary>
	Public Shared Function CountDescendants(ByVal lRecordsID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lLocationID As Long = 0, Optional ByVal bInStorage As Boolean = False) As Integer
		CountDescendants = 0

		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_CountDescendants(lRecordsID, lLocationID, bInStorage, typConnection)
			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.False
					CountDescendants = CInt(dtsDataset.Tables(0).Rows(0).Item("Descendants"))
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	''' <summary>
	''' With no filters the query counts RMS_GetDescendants rows directly. A location or the
	''' in-storage flag adds a join to RMS_Records and a WHERE clause.
	''' </summary>
	Public Shared Function GetSQL_CountDescendants(ByVal lRecordsID As Long, ByVal lLocationID As Long, ByVal bInStorage As Boolean, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL &= "     COUNT(*) AS [Descendants] "
			sSQL &= " FROM dbo.RMS_GetDescendants(" & lRecordsID & ",0) " & vbCrLf
			If lLocationID > 0 Or bInStorage Then
				Dim sSQL_WHERE As String = ""
				' The Receipted status ID is looked up by code from the parameters. It is fetched
				' whenever either filter is on, though only the in-storage filter uses it.
				Dim lCurStatusID As Long = typConnection.prmParameters.GetParamID("RMS_CURRENTSTATUS", _
																				  ManageParameters.SearchParam_Types.Code, _
																				  CStr(eRMS_RecordCurStatus.Receipted), _
																				  ManageParameters.SearchParam_SortByTypes.ID)
				' The alias is added only in this branch because the join below refers to
				' Descendants.RecordID.
				sSQL &= "    AS Descendants "
				sSQL &= " LEFT JOIN RMS_Records ON RMS_Records.ID = Descendants.RecordID "
				If lLocationID > 0 Then
					sSQL_WHERE &= " RMS_Records.LocationID = " & lLocationID
				End If
				If bInStorage Then
					' The AND is inserted only when a location condition already exists. For
					' example, lLocationID = 7 with bInStorage gives a WHERE on LocationID = 7 AND
					' CurStatusID equal to the Receipted ID.
					If sSQL_WHERE <> "" Then sSQL_WHERE &= " AND "
					sSQL_WHERE &= " RMS_Records.CurStatusID = " & lCurStatusID
				End If
				sSQL &= " WHERE " & sSQL_WHERE
			End If
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Counts descendants eligible for put-away by running the COUNT form of
	''' GetSQL_DescendantsForPutAway.
	''' </summary>
	Public Shared Function CountDescendantsForPutAway(ByVal lRecordsID As Long, _
													  ByVal typConnection As clsConnectionVars, _
													  Optional ByVal bIncludePicked As Boolean = False) As Integer
		CountDescendantsForPutAway = 0

		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_DescendantsForPutAway(lRecordsID, True, bIncludePicked, typConnection)
			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.False
					CountDescendantsForPutAway = CInt(dtsDataset.Tables(0).Rows(0).Item("Descendants"))
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	''' <summary>
	''' Selects descendants of lRecordsID whose status is Receipted, or also Picked when
	''' bIncludePicked, and whose WarehouseID equals the root record's. It returns their RecordIDs
	''' when bCount is False, or their count when bCount is True.
	''' </summary>
	Public Shared Function GetSQL_DescendantsForPutAway(ByVal lRecordsID As Long, _
														ByVal bCount As Boolean, _
														ByVal bIncludePicked As Boolean,
														ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			If bCount Then
				sSQL &= "     COUNT(*) AS [Descendants] " & vbCrLf
			Else
				sSQL &= "     RecordID " & vbCrLf
			End If
			sSQL &= " FROM dbo.RMS_GetDescendants(" & lRecordsID & ",0) AS Descendants " & vbCrLf
			sSQL &= " INNER JOIN RMS_Records AS Records ON Records.ID = Descendants.RecordID " & vbCrLf
			' Parent here is the root record itself, joined once so each descendant's warehouse
			' can be compared with it. If the root row is missing or its WarehouseID is NULL, the
			' comparison is never true and no rows pass.
			sSQL &= " LEFT JOIN RMS_Records AS Parent ON Parent.ID = " & lRecordsID & vbCrLf
			sSQL &= " WHERE "
			' The parentheses keep the OR inside the status test; without them AND would bind
			' tighter and the warehouse check would cover only the Picked branch. With
			' bIncludePicked the clause reads ( Receipted OR Picked ) AND warehouse match.
			If bIncludePicked Then sSQL &= " ( "
			sSQL &= " Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Receipted, typConnection) & vbCrLf
			If bIncludePicked Then
				sSQL &= " OR Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picked, typConnection)
				sSQL &= " ) " & vbCrLf
			End If
			sSQL &= " AND Records.WarehouseID = Parent.WarehouseID "
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' True when the record's ParentID is greater than 0; a missing row or an error gives False.
	''' </summary>
	Public Shared Function HasParent(ByVal lRecordsID As Long, ByVal typConnection As clsConnectionVars) As Boolean
		HasParent = False

		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_GetParent(lRecordsID, typConnection)
			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.False
					HasParent = dtsDataset.Tables(0).Rows(0).Item("ParentID") > 0
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	''' <summary>
	''' Builds the single-column query HasParent reads ParentID from.
	''' </summary>
	Public Shared Function GetSQL_GetParent(ByVal lRecordsID As Long, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL &= "  ParentID "
			sSQL &= " FROM [RMS_Records] "
			sSQL &= " WHERE [ID] = " & lRecordsID
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Returns True when any descendant of typRecordLock.ReferenceID holds a RecordLock row with
	''' the same RefTypeID, and puts the locking user's name in sUser.
	''' </summary>
	Public Shared Function CheckDescendantRecordLocks(ByVal typRecordLock As cls_RecordLock, ByRef sUser As String, ByVal typConnection As clsConnectionVars) As Boolean
		CheckDescendantRecordLocks = False
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_DescendantRecordLocks(typRecordLock, typConnection)
			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.False
					' The flag is set before the name is read. If Name is NULL because no [User]
					' row matched, CStr throws, the error is logged, and True is still returned
					' with sUser unchanged.
					CheckDescendantRecordLocks = True
					sUser = CStr(dtsDataset.Tables(0).Rows(0).Item("Name"))
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	Public Shared Function GetSQL_DescendantRecordLocks(ByVal typRecordLock As cls_RecordLock, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typRecordLock

				' TOP 1 returns a single lock, so sUser names only one of possibly several locking
				' users.
				sSQL = " SELECT TOP 1"
				sSQL &= "     RecordID " & vbCrLf
				sSQL &= "   , [User].Name " & vbCrLf
				sSQL &= " FROM dbo.RMS_GetDescendants(" & .ReferenceID & ",0) AS Descendants " & vbCrLf
				sSQL &= " INNER JOIN RecordLock ON RecordLock.ReferenceID = Descendants.RecordID "
				sSQL &= "         AND RecordLock.RefTypeID = " & .RefTypeID
				sSQL &= " LEFT JOIN [User] ON [User].ID = RecordLock.UserID "
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Builds one label page per record per copy from the RMS_Barcode_Label printing format. It
	''' collects the images those pages use in hstImages and sends all pages to the named printer in
	''' one call.
	''' </summary>
	Public Shared Sub PrintLabels(dicRecords As Dictionary(Of Long, String),
								  ByVal iPrintLabelQty As Integer,
								  ByVal sPrinterName As String,
								  hstImages As Hashtable,
								  oParent As Object,
								  ByVal typConnection As clsConnectionVars)
		Try
			Dim typPrintingFormat As cls_PrintingFormat
			Dim sFinalReport(), sRecordsBarCode As String
			Dim iCounter, iPrintLabels As Integer
			Dim objPrintPreview As Print_Preview.PrintPreview
			Dim objPrintSettings As System.Drawing.Printing.PrinterSettings
			objPrintPreview = New Print_Preview.PrintPreview(False)
			iPrintLabels = iPrintLabelQty
			' The page array holds every copy; for example, 3 records with iPrintLabelQty 2 give 6
			' slots, indices 0 to 5.
			ReDim sFinalReport(dicRecords.Count * iPrintLabels - 1)
			For Each sRecordsBarCode In dicRecords.Values
				Dim sReport As New Text.StringBuilder
				'Please note that the text should match exactly with the DB Printing format
				typPrintingFormat = clsPrintingFormat.GetPrintingFormat(" WHERE Name = 'RMS_Barcode_Label'", typConnection)
				' Each record's page names its own barcode image, BARCODE and its first page's index, as
				' the images are drawn only once all pages are built.
				sReport.Append(Replace(typPrintingFormat.Report, ">BARCODE<", ">BARCODE" & iCounter & "<", 1, -1, CompareMethod.Text))
				' The %BarCode% placeholder in the format is replaced with the record's barcode
				' text.
				sReport.Replace("%BarCode%", sRecordsBarCode)

				' GetPrintingImages adds the images the page text refers to into hstImages. The
				' record's barcode image is then stored under its numbered key.
				clsPrinting.GetPrintingImages(sReport.ToString(), hstImages, typConnection)
				hstImages("BARCODE" & iCounter) = clsBarCodeInfo.GetBarCodeImage("RMS_RECORDLABEL", sRecordsBarCode, typConnection, False)

				' iCounter starts at 0 and advances once per copy. With two records and two
				' copies, the first record fills pages 0 and 1 using BARCODE0, and the second
				' fills pages 2 and 3 using BARCODE2.
				For i As Integer = 1 To iPrintLabelQty
					sFinalReport(iCounter) = sReport.ToString
					iCounter += 1
				Next

			Next
			' The printer is chosen by name. PrintToPrinter receives the pages and the image table
			' together, since the pages refer to images only by key.
			objPrintSettings = New System.Drawing.Printing.PrinterSettings()
			objPrintSettings.PrinterName = sPrinterName
			objPrintPreview.PrintToPrinter(sFinalReport, oParent, objPrintSettings, hstImages)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Sub

End Class
