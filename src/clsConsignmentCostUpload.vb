' Loads TMS_ConsignmentCostUpload rows into cls_TMS_ConsignmentCostUpload objects, builds the SQL
' text to select, insert, update and delete them, and saves a batch of uploads. Every read goes
' through GetSQL_TMS_ConsignmentCostUpload to build the query, then dbcConnector.GetDataSet, then
' Populate_TMS_ConsignmentCostUploadList to map the rows. Saving runs in one connector
' transaction. Each upload is either inserted or turned into a reversal of its stored row, and its
' charge is then added to ImportOnForwardCost in TMS_ConsignmentCost. Every method takes a
' clsConnectionVars, using its dbcConnector for database work and its chlHandler to report errors.
Option Explicit On

Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsConsignmentCostUpload

#Region "Methods"
	''' <summary>
	''' Maps the first table of the dataset. A DatasetIsEmpty result of -1 is reported through the
	''' connector's last exception, and 0 is the only value that maps rows. If mapping fails
	''' partway, the rows mapped so far are still returned.
	''' </summary>
	Public Shared Function Populate_TMS_ConsignmentCostUploadList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_ConsignmentCostUpload)

		Dim lstTMS_ConsignmentCostUpload As New List(Of cls_TMS_ConsignmentCostUpload)

		Try

			Dim eDatasetIsEmpty As TrueFalseErrorType

			eDatasetIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

			If eDatasetIsEmpty <> -1 Then

				If eDatasetIsEmpty = 0 Then

					For Each drwRow As DataRow In dtsDataset.Tables(0).Rows

						Dim typTMS_ConsignmentCostUpload As New cls_TMS_ConsignmentCostUpload

						If Not IsDBNull(drwRow("ID")) Then typTMS_ConsignmentCostUpload.ID = drwRow("ID")
						' ToString turns a DBNull into an empty string, so these text fields are
						' never left unset. Charges, below, is assigned with no null check.
						typTMS_ConsignmentCostUpload.SubcontractorCode = drwRow("SubcontractorCode").ToString
						typTMS_ConsignmentCostUpload.InvoiceNo = drwRow("InvoiceNo").ToString
						typTMS_ConsignmentCostUpload.Charges = drwRow("Charges")
						If Not IsDBNull(drwRow("UploadDateTime")) Then typTMS_ConsignmentCostUpload.UploadDateTime = drwRow("UploadDateTime")
						typTMS_ConsignmentCostUpload.ConsignmentNo = drwRow("ConsignmentNo").ToString
						If Not IsDBNull(drwRow("Reversed")) Then typTMS_ConsignmentCostUpload.Reversed = drwRow("Reversed")
						' These columns are read only if the query returned them.
						' GetSQL_TMS_ConsignmentCostUpload does not select them, so objects loaded
						' through the Get methods keep their default values here.
						If dtsDataset.Tables(0).Columns.Contains("SubcontractorID") Then
							If Not IsDBNull(drwRow("SubcontractorID")) Then typTMS_ConsignmentCostUpload._SubcontractorID = drwRow("SubcontractorID")
						End If
						If dtsDataset.Tables(0).Columns.Contains("ConsignmentID") Then
							If Not IsDBNull(drwRow("ConsignmentID")) Then typTMS_ConsignmentCostUpload._ConsignmentID = drwRow("ConsignmentID")
						End If

						lstTMS_ConsignmentCostUpload.Add(typTMS_ConsignmentCostUpload)

						drwRow = Nothing

					Next

				End If

			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
		End Try

		Return lstTMS_ConsignmentCostUpload

	End Function

	''' <summary>
	''' Runs every statement in one transaction and stops at the first failure. With an empty list,
	''' the result of BeginTransaction alone decides whether a commit is attempted.
	''' </summary>
	Public Shared Function SaveTMS_ConsignmentCostUploads(ByVal lstConsignmentCostUploads As List(Of cls_TMS_ConsignmentCostUpload), ByVal typConnection As clsConnectionVars) As Boolean

		Try

			Dim bSuccess As Boolean
			Dim sSQL As String

			bSuccess = typConnection.dbcConnector.BeginTransaction

			For Each typCostUpload As cls_TMS_ConsignmentCostUpload In lstConsignmentCostUploads

				' A record with a positive ID marked Reversed is treated as a reversal. Example:
				' the stored row has Charges 120.50 and is not yet reversed. The row is rewritten
				' as -120.50 with Reversed = 1, and -120.50 is added to ImportOnForwardCost,
				' cancelling the original upload.
				If typCostUpload.ID > 0 AndAlso typCostUpload.Reversed = 1 Then
					'this is a reversing record
					Dim typStored As cls_TMS_ConsignmentCostUpload = GetTMS_ConsignmentCostUpload(typCostUpload.ID, typConnection)
					If typStored.Reversed = 1 Then Continue For 'already reversed in the database
					' If the lookup finds no row, the returned object has ID 0. In that case the
					' caller's own charge is negated instead.
					If typStored.ID = typCostUpload.ID Then typCostUpload.Charges = typStored.Charges 'start from the stored charge
					typCostUpload.Charges = typCostUpload.Charges * -1 'record as negative
					typCostUpload.Reversed = 1 'record as reversed
					sSQL = GetSQL_Update_TMS_ConsignmentCostUpload(typCostUpload, typConnection)
				Else
					' Everything else becomes a new row, including records that carry an ID but
					' are not marked reversed.
					typCostUpload.Reversed = 0
					sSQL = GetSQL_Insert_TMS_ConsignmentCostUpload(typCostUpload, typConnection)
				End If

				bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

				If Not bSuccess Then Exit For

				'Update TMS_ConsignmentCost with charges
				sSQL = "UPDATE TMS_ConsignmentCost SET ImportOnForwardCost = ImportOnForwardCost + " & typCostUpload.Charges
				' The subcontractor and consignment IDs come from the underscore fields. Populate
				' fills these only when the query returned those columns; otherwise the caller
				' must set them.
				sSQL &= ", Forwarding_OnforwarderID = " & typCostUpload._SubcontractorID
				sSQL &= ", Forwarding_OnforwardingReference = " & typConnection.dbcConnector.Str2SQL(typCostUpload.InvoiceNo)
				sSQL &= " FROM TMS_ConsignmentCost "
				' The charge is added to, not assigned over, every cost row for the consignment.
				' Example: an insert of 80 against an ImportOnForwardCost of 200 leaves 280.
				sSQL &= " WHERE TMS_ConsignmentCost.ConsignmentID = " & typCostUpload._ConsignmentID

				bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

				If Not bSuccess Then Exit For

			Next

			' Commits only if every statement in the loop succeeded.
			If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction

			' Rolls back the whole batch, so no upload is kept unless all of them succeed, then
			' reports the connector's last error.
			If Not bSuccess Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

			Return bSuccess

		Catch ex As Exception
			' An exception also rolls back the batch. The method returns False instead of
			' rethrowing.
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function

#End Region

#Region "SQL"
	''' <summary>
	''' ID is not written. UploadDateTime takes the server time from GetDate() rather than the
	''' object's value. Text fields are wrapped by Str2SQL, while Charges and Reversed are appended
	''' in their default string form.
	''' </summary>
	Public Shared Function GetSQL_Insert_TMS_ConsignmentCostUpload(ByVal typTMS_ConsignmentCostUpload As cls_TMS_ConsignmentCostUpload, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try

			With typTMS_ConsignmentCostUpload

				sSQL = " INSERT INTO [TMS_ConsignmentCostUpload] "
				sSQL &= " ( "

				sSQL &= "  [SubcontractorCode] "
				sSQL &= ", [InvoiceNo] "
				sSQL &= ", [Charges] "
				sSQL &= ", [UploadDateTime] "
				sSQL &= ", [ConsignmentNo] "
				sSQL &= ", [Reversed] "

				sSQL &= " ) "

				sSQL &= " VALUES "

				sSQL &= " ( "

				sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.SubcontractorCode)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
				sSQL &= ", " & .Charges
				sSQL &= ", GetDate() "
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ConsignmentNo)
				sSQL &= ", " & .Reversed

				sSQL &= " ) "

			End With

		Catch ex As Exception
			' On failure the caller receives this statement in place of the insert, so executing
			' the result runs LogCriticalError instead.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Rewrites every column of the row matching ID and resets UploadDateTime to the server time.
	''' SaveTMS_ConsignmentCostUploads uses this to store a reversal.
	''' </summary>
	Public Shared Function GetSQL_Update_TMS_ConsignmentCostUpload(ByVal typTMS_ConsignmentCostUpload As cls_TMS_ConsignmentCostUpload, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try

			With typTMS_ConsignmentCostUpload

				sSQL = " UPDATE [TMS_ConsignmentCostUpload] "
				sSQL &= " SET "
				sSQL &= " [SubcontractorCode] = " & typConnection.dbcConnector.Str2SQL(.SubcontractorCode)
				sSQL &= ", [InvoiceNo] = " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
				sSQL &= ", [Charges] = " & .Charges
				sSQL &= ", [UploadDateTime] = GetDate() "
				sSQL &= ", [ConsignmentNo] = " & typConnection.dbcConnector.Str2SQL(.ConsignmentNo)
				sSQL &= ", [Reversed] = " & .Reversed

				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= .ID

			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Removes the single row whose ID matches the object's ID.
	''' </summary>
	Public Shared Function GetSQL_Delete_TMS_ConsignmentCostUpload(ByVal typTMS_ConsignmentCostUpload As cls_TMS_ConsignmentCostUpload, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String

		Try

			sSQL = " DELETE [TMS_ConsignmentCostUpload] "
			sSQL &= " WHERE "

			sSQL &= " [ID] = " & typTMS_ConsignmentCostUpload.ID

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' sCondition is appended verbatim after the FROM clause. It must begin with a space and a
	''' keyword such as WHERE, as the callers' conditions do. SubcontractorID and ConsignmentID are
	''' not selected.
	''' </summary>
	Public Shared Function GetSQL_TMS_ConsignmentCostUpload(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

		Dim sSQL As String

		Try

			sSQL = " SELECT "

			sSQL &= "  [ID] "
			sSQL &= ", [SubcontractorCode] "
			sSQL &= ", [InvoiceNo] "
			sSQL &= ", [Charges] "
			sSQL &= ", [UploadDateTime] "
			sSQL &= ", [ConsignmentNo] "
			sSQL &= ", [Reversed] "

			sSQL &= " FROM [TMS_ConsignmentCostUpload] "

			sSQL &= sCondition

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name() & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

#End Region

#Region "Get"
	''' <summary>
	''' Returns the row with that ID, or an empty object with ID 0 when none exists.
	''' SaveTMS_ConsignmentCostUploads relies on that ID 0 to detect a missing row.
	''' </summary>
	Public Shared Function GetTMS_ConsignmentCostUpload(ByVal lTMS_ConsignmentCostUploadID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_ConsignmentCostUpload

		Dim typTMS_ConsignmentCostUpload As New cls_TMS_ConsignmentCostUpload

		Try

			typTMS_ConsignmentCostUpload = GetTMS_ConsignmentCostUpload(" WHERE [ID] = " & lTMS_ConsignmentCostUploadID, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
		End Try

		Return typTMS_ConsignmentCostUpload

	End Function

	''' <summary>
	''' Returns the first matching row. An empty object means there was no match; Nothing is
	''' returned only after an exception.
	''' </summary>
	Public Shared Function GetTMS_ConsignmentCostUpload(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_ConsignmentCostUpload

		Try

			Dim sSQL As String
			Dim ltypList As List(Of cls_TMS_ConsignmentCostUpload)

			sSQL = GetSQL_TMS_ConsignmentCostUpload(typConnection, sSearchClause)

			ltypList = clsConsignmentCostUpload.Populate_TMS_ConsignmentCostUploadList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

			If ltypList.Count > 0 Then
				Return ltypList(0)
			End If

			Return New cls_TMS_ConsignmentCostUpload

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
		End Try

		Return Nothing

	End Function

	''' <summary>
	''' Returns every matching row. When loading fails, the list is empty or holds whatever rows
	''' were mapped before the error.
	''' </summary>
	Public Shared Function GetTMS_ConsignmentCostUploadList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_ConsignmentCostUpload)

		Dim lstTMS_ConsignmentCostUploads As New List(Of cls_TMS_ConsignmentCostUpload)

		Try

			Dim sSQL As String

			sSQL = GetSQL_TMS_ConsignmentCostUpload(typConnection, sSearchClause)

			lstTMS_ConsignmentCostUploads = clsConsignmentCostUpload.Populate_TMS_ConsignmentCostUploadList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
		End Try

		Return lstTMS_ConsignmentCostUploads

	End Function

#End Region

#Region "Exists"
	''' <summary>
	''' True when another row, one whose ID is not lExceptID, already has this subcontractor code.
	''' With the default of 0, rows with any nonzero ID are checked.
	''' </summary>
	Public Shared Function IsExist_TMS_ConsignmentCostUpload(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

		Dim bIsExist As Boolean = False

		Try

			Dim sSQL As String
			Dim drwDataRow As DataSet

			sSQL = GetSQL_TMS_ConsignmentCostUpload(typConnection, " WHERE [SubcontractorCode] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)

			drwDataRow = typConnection.dbcConnector.GetDataSet(sSQL)

			' 0 means rows were found and 1 means the dataset was empty. Any value outside -1, 0
			' and 1 falls through and returns False.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(drwDataRow)

				Case -1
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False

				Case 0
					Return True

				Case 1
					Return False

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
		End Try

		Return bIsExist

	End Function

#End Region

End Class
