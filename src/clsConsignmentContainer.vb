Public Class clsConsignmentContainer

	''' -----------------------------------------------------------------------------
	''' Project	 : DBStructure
	''' Class	 : clsConsignmentContainer
	''' 
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Do NOT write any hand coded methods, property in this file.
	''' </summary>
	''' -----------------------------------------------------------------------------

	''' <summary>
	''' This function will poulate a list of objects based on the dataset supplied.
	''' </summary>
	Public Shared Function Populate_TMS_ConsignmentContainerList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_ConsignmentContainer)
		Dim lstTMS_ConsignmentContainerList As New List(Of cls_TMS_ConsignmentContainer)
		Try
			' An empty dataset matches neither case and returns an empty list. An exception part
			' way through the rows returns the rows already added.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.False
					'Records were found in the dataset.
					'Retro fit them into the object
					For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
						Dim typTMS_ConsignmentContainer As New cls_TMS_ConsignmentContainer
						'ID
						typTMS_ConsignmentContainer.ID = CLng(drwRow("ID"))
						'ConsignmentID
						typTMS_ConsignmentContainer.ConsignmentID = CLng(drwRow("ConsignmentID"))
						'CNItemLineID
						typTMS_ConsignmentContainer.CNItemLineID = CLng(drwRow("CNItemLineID"))
						'ContainerID
						typTMS_ConsignmentContainer.ContainerID = CLng(drwRow("ContainerID"))
						'PickupOffsiteTypeID
						typTMS_ConsignmentContainer.PickupOffsiteTypeID = CLng(drwRow("PickupOffsiteTypeID"))
						'ReturnOffsiteTypeID
						typTMS_ConsignmentContainer.ReturnOffsiteTypeID = CLng(drwRow("ReturnOffsiteTypeID"))
						'DehireDueDate
						If Not IsDBNull(drwRow("DehireDueDate")) Then typTMS_ConsignmentContainer.DehireDueDate = CDate(drwRow("DehireDueDate"))
						'DirectDeliveryFlag
						typTMS_ConsignmentContainer.DirectDeliveryFlag = CType(CInt(drwRow("DirectDeliveryFlag")), DBConnector.YesNoType)
						'PickupSenderID
						typTMS_ConsignmentContainer.PickupSenderID = CLng(drwRow("PickupSenderID"))
						'PickupDirectFlag
						typTMS_ConsignmentContainer.PickupDirectFlag = CType(CInt(drwRow("PickupDirectFlag")), DBConnector.YesNoType)
						'DropOffReceiverID
						typTMS_ConsignmentContainer.DropOffReceiverID = CLng(drwRow("DropOffReceiverID"))
						'DropOffDirectFlag
						typTMS_ConsignmentContainer.DropOffDirectFlag = CType(CInt(drwRow("DropOffDirectFlag")), DBConnector.YesNoType)
						'OrigContainerID
						If dtsDataset.Tables(0).Columns.Contains("OrigContainerID") Then
							typTMS_ConsignmentContainer._OrigContainerID = CLng(drwRow("OrigContainerID"))
						End If
						'ContainerNo
						If dtsDataset.Tables(0).Columns.Contains("ContainerNo") Then
							' ToString on a DBNull value gives an empty string, so a line with no
							' joined container gets an empty ContainerNo.
							typTMS_ConsignmentContainer._ContainerNo = drwRow("ContainerNo").ToString
						End If
						'ContainerTypeID
						If dtsDataset.Tables(0).Columns.Contains("ContainerTypeID") Then
							typTMS_ConsignmentContainer._ContainerTypeID = CLng(drwRow("ContainerTypeID"))
						End If
						lstTMS_ConsignmentContainerList.Add(typTMS_ConsignmentContainer)
					Next drwRow
				Case DBConnector.TrueFalseErrorType.Error
					'Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, vbCritical)
		End Try
		Return lstTMS_ConsignmentContainerList
	End Function

	''' -----------------------------------------------------------------------------
	''' 
	''' <returns>True in case of success, and false
	''' incase of any errors.</returns>
	''' -----------------------------------------------------------------------------
	Public Shared Function UpdateTMS_ConsignmentContainer(ByVal typTMS_ConsignmentContainer As cls_TMS_ConsignmentContainer, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bReturn As Boolean = False
		Dim sSQL As String = ""
		Try
			typConnection.dbcConnector.BeginTransaction()
			sSQL = GetSQL_Update_TMS_ConsignmentContainer(typTMS_ConsignmentContainer, typConnection)
			bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
			If bReturn = True Then
				bReturn = typConnection.dbcConnector.CommitTransaction
			End If
			If bReturn = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End If
		Catch exError As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, vbCritical)
		End Try
		Return bReturn
	End Function

	''' -----------------------------------------------------------------------------
	''' 
	''' <param name="bWithinTxn">Pass true, if you are using a BeginTxn before calling this function
	''' and wish to take responsiblity of commit/rollback yourself.</param>
	''' <returns>True in case of success, and false
	''' incase of any errors.</returns>
	''' -----------------------------------------------------------------------------
	Public Shared Function InsertTMS_ConsignmentContainer(ByVal typTMS_ConsignmentContainer As cls_TMS_ConsignmentContainer, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
		Dim bReturn As Boolean = False
		Dim sSQL As String = ""
		Try
			If Not bWithinTxn Then
				typConnection.dbcConnector.BeginTransaction()
			End If
			sSQL = GetSQL_Insert_TMS_ConsignmentContainer(typTMS_ConsignmentContainer, typConnection)
			bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
			If Not bWithinTxn Then
				If bReturn = True Then
					bReturn = typConnection.dbcConnector.CommitTransaction()
				End If

				If bReturn = False Then
					typConnection.dbcConnector.RollbackTransaction()
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
					' The connector's stored error is cleared after it is reported, so a later
					' failure check on the same connector does not pick up this one.
					typConnection.dbcConnector.ClearErrorException()
				End If
			End If
		Catch exError As Exception
			If Not bWithinTxn Then
				typConnection.dbcConnector.RollbackTransaction()
			End If
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, vbCritical)
		End Try
		Return bReturn
	End Function

	''' <summary>
	''' Saves every container line of the consignment inside the caller's transaction: no
	''' transaction is begun, committed or rolled back here. Deleted lines are removed, lines with
	''' an ID above zero are updated, and the rest are inserted. Stops at the first failed statement
	''' and returns False, leaving rollback to the caller.
	''' </summary>
	Public Shared Function SaveContainers(typConsignment As cls_TMS_Consignment, typConnection As clsConnectionVars) As Boolean
		Dim bSuccess As Boolean = True
		Try
			For Each ConsignmentContainer In typConsignment.ContainerLines
				Dim oldContainer As Long
				ConsignmentContainer.ConsignmentID = typConsignment.ID
				Dim sSQL As String
				If ConsignmentContainer._Deleted Then
					sSQL = GetSQL_Delete_TMS_ConsignmentContainer(ConsignmentContainer, typConnection)
					bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
				Else
					If ConsignmentContainer.ID > 0 Then
						sSQL = GetSQL_Update_TMS_ConsignmentContainer(ConsignmentContainer, typConnection)
						bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
					Else
						sSQL = GetSQL_Insert_TMS_ConsignmentContainer(ConsignmentContainer, typConnection)
						bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
						' The placeholder ID is captured before it is overwritten by the new
						' identity, so extra-charge lines that still carry it as their foreign key
						' can be found and relinked below.
						oldContainer = ConsignmentContainer.ID
						If bSuccess Then
							' The identity is read straight after the insert and before the
							' extra-charge updates run, so those updates receive the new
							' container's ID.
							ConsignmentContainer.ID = typConnection.dbcConnector.Identity
						End If
						'update all extra charges associated with this container, if they currently
						' show the opld conatiner id in the fk
						For Each lExtraCharges In typConsignment.ExtraChargeLines
							If bSuccess AndAlso lExtraCharges.ConsignmentContainerID = oldContainer Then
								lExtraCharges.ConsignmentContainerID = ConsignmentContainer.ID
								sSQL = clsConsignmentExtraCharge.GetSQL_Update_TMS_ConsignmentExtraCharges(lExtraCharges, typConnection)
								bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
							End If
						Next
					End If
				End If
				'need to ensure the current container doesnt reassign the type
				If bSuccess And ConsignmentContainer.ContainerID > 0 And ConsignmentContainer._ContainerTypeID > 0 Then
					sSQL = "UPDATE TMS_Container SET ContainerTypeID = " & ConsignmentContainer._ContainerTypeID & " WHERE ID = " & ConsignmentContainer.ContainerID
					bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
				End If
				' Later lines are not attempted once a statement has failed, so the caller sees
				' False for the first failure.
				If Not bSuccess Then Exit For
			Next
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return bSuccess
	End Function

	''' -----------------------------------------------------------------------------
	''' 
	''' <summary>
	''' This function will build the SQL for inserting a record
	''' in the table: TMS_ConsignmentContainer
	''' </summary>
	''' <returns>The insert SQL, or a call to LogCriticalError in case of error.</returns>
	''' -----------------------------------------------------------------------------
	Public Shared Function GetSQL_Insert_TMS_ConsignmentContainer(ByVal typTMS_ConsignmentContainer As cls_TMS_ConsignmentContainer, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typTMS_ConsignmentContainer
				sSQL = " INSERT INTO [TMS_ConsignmentContainer] "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  [ConsignmentID] "
				sSQL = sSQL & ", [CNItemLineID] "
				sSQL = sSQL & ", [ContainerID] "
				sSQL = sSQL & ", [PickupOffsiteTypeID] "
				sSQL = sSQL & ", [ReturnOffsiteTypeID] "
				sSQL = sSQL & ", [DehireDueDate] "
				sSQL = sSQL & ", [DirectDeliveryFlag] "
				sSQL = sSQL & ", [PickupSenderID] "
				sSQL = sSQL & ", [PickupDirectFlag] "
				sSQL = sSQL & ", [DropOffReceiverID] "
				sSQL = sSQL & ", [DropOffDirectFlag] "
				sSQL = sSQL & " ) "
				sSQL = sSQL & " VALUES "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  " & .ConsignmentID
				sSQL = sSQL & ", " & .CNItemLineID
				sSQL = sSQL & ", " & .ContainerID
				sSQL = sSQL & ", " & .PickupOffsiteTypeID
				sSQL = sSQL & ", " & .ReturnOffsiteTypeID
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DehireDueDate)
				sSQL = sSQL & ", " & CInt(.DirectDeliveryFlag)
				sSQL = sSQL & ", " & .PickupSenderID
				sSQL = sSQL & ", " & CInt(.PickupDirectFlag)
				sSQL = sSQL & ", " & .DropOffReceiverID
				sSQL = sSQL & ", " & CInt(.DropOffDirectFlag)
				sSQL = sSQL & " ) "
				' The barcode update goes in the same batch as the insert. ISNULL keeps the item
				' line's current barcode when the container row is missing or has no ContainerNo.
				If .CNItemLineID > 0 AndAlso .ContainerID > 0 Then
					sSQL = sSQL & " UPDATE TMS_CNItemLine SET Barcode = ISNULL((SELECT ContainerNo FROM TMS_Container WHERE ID =" & .ContainerID
					sSQL = sSQL & "), TMS_CNItemLine.Barcode) WHERE TMS_CNItemLine.ID =" & .CNItemLineID
				End If
			End With
		Catch ex As Exception
			' On failure this returns a call to LogCriticalError instead of a partial statement,
			' so the caller executes a logging call and not broken SQL.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sSQL
	End Function

	''' -----------------------------------------------------------------------------
	''' 
	''' <summary>
	''' This function will build the SQL for updating a record
	''' in the table: TMS_ConsignmentContainer
	''' </summary>
	''' <returns>The update SQL, or a call to LogCriticalError in case of error.</returns>
	''' -----------------------------------------------------------------------------
	Public Shared Function GetSQL_Update_TMS_ConsignmentContainer(ByVal typTMS_ConsignmentContainer As cls_TMS_ConsignmentContainer, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typTMS_ConsignmentContainer
				sSQL = " UPDATE [TMS_ConsignmentContainer] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & " [ConsignmentID] = " & .ConsignmentID
				sSQL = sSQL & ", [CNItemLineID] = " & .CNItemLineID
				sSQL = sSQL & ", [ContainerID] = " & .ContainerID
				sSQL = sSQL & ", [PickupOffsiteTypeID] = " & .PickupOffsiteTypeID
				sSQL = sSQL & ", [ReturnOffsiteTypeID] = " & .ReturnOffsiteTypeID
				sSQL = sSQL & ", [DehireDueDate] = " & typConnection.dbcConnector.Date2SQL(.DehireDueDate)
				sSQL = sSQL & ", [DirectDeliveryFlag] = " & CInt(.DirectDeliveryFlag)
				sSQL = sSQL & ", [PickupSenderID] = " & .PickupSenderID
				sSQL = sSQL & ", [PickupDirectFlag] = " & CInt(.PickupDirectFlag)
				sSQL = sSQL & ", [DropOffReceiverID] = " & .DropOffReceiverID
				sSQL = sSQL & ", [DropOffDirectFlag] = " & CInt(.DropOffDirectFlag)
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = "
				sSQL = sSQL & .ID
				' Same barcode sync as on insert: the item line takes the container number only
				' when both IDs are above zero.
				If .CNItemLineID > 0 AndAlso .ContainerID > 0 Then
					sSQL = sSQL & " UPDATE TMS_CNItemLine SET Barcode = ISNULL((SELECT ContainerNo FROM TMS_Container WHERE ID =" & .ContainerID
					sSQL = sSQL & "), TMS_CNItemLine.Barcode) WHERE TMS_CNItemLine.ID =" & .CNItemLineID
				End If
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Deletes by ID only. A line with no ID yet matches no saved row.
	''' </summary>
	Public Shared Function GetSQL_Delete_TMS_ConsignmentContainer(typTMS_ConsignmentContainer As cls_TMS_ConsignmentContainer, typConnection As clsConnectionVars) As String
		Dim sSQL As String
		Try
			sSQL = " DELETE [TMS_ConsignmentContainer] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typTMS_ConsignmentContainer.ID
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sSQL
	End Function

	''' -----------------------------------------------------------------------------
	''' 
	''' <summary>
	''' This function will build the SQL for searching
	''' in the table: TMS_ConsignmentContainer
	''' </summary>
	''' <param name="sCondition">Use this parameter to filter-out the dataset.  Always begin
	''' this parameter by WHERE.  E.g. 'WHERE [ID] = 1'.  This SQL will support all the available
	''' columns plus those listed in the 'SELECT' part of this SQL, such as 'ContainerNo'.  Conditions 
	''' mixing alias from joined SELECT part of the SQL must be handled in SearchCondition parameter.</param>
	''' <returns>The select SQL, or a call to LogCriticalError in case of error.</returns>
	''' <remarks>When requiring to use this SQL to populate data objects, ensure that
	''' 1) you DO NOT change alias of column names
	''' 2) the elements in the returned dataset tabel are in accordance to the properties in the
	''' data object.
	''' Failure to do so will cause failure in "Populate_TMS_ConsignmentContainerList" function, causing
	''' failure to get the relevent extended data into the object.
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Shared Function GetSQL_TMS_ConsignmentContainer(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""
		Try
			sSQL = "SELECT * FROM "
			sSQL = sSQL & " (SELECT "
			sSQL = sSQL & "  [TMS_ConsignmentContainer].[ID] "
			sSQL = sSQL & ", [TMS_ConsignmentContainer].[ConsignmentID] "
			sSQL = sSQL & ", [TMS_ConsignmentContainer].[CNItemLineID] "
			sSQL = sSQL & ", [TMS_ConsignmentContainer].[ContainerID] "
			sSQL = sSQL & ", [TMS_ConsignmentContainer].[PickupOffsiteTypeID] "
			sSQL = sSQL & ", [TMS_ConsignmentContainer].[ReturnOffsiteTypeID] "
			sSQL = sSQL & ", [TMS_ConsignmentContainer].[DehireDueDate] "
			sSQL = sSQL & ", [TMS_ConsignmentContainer].[DirectDeliveryFlag] "
			sSQL = sSQL & ", [TMS_ConsignmentContainer].[PickupSenderID] "
			sSQL = sSQL & ", [TMS_ConsignmentContainer].[PickupDirectFlag] "
			sSQL = sSQL & ", [TMS_ConsignmentContainer].[DropOffReceiverID] "
			sSQL = sSQL & ", [TMS_ConsignmentContainer].[DropOffDirectFlag] "
			sSQL = sSQL & ", TMS_Container.ContainerNo "
			' ContainerID is returned a second time as OrigContainerID, so the container loaded
			' from the database stays known after ContainerID is changed on the object.
			sSQL = sSQL & ", [TMS_ConsignmentContainer].[ContainerID] AS OrigContainerID "
			sSQL = sSQL & " FROM [TMS_ConsignmentContainer] "
			' LEFT JOIN keeps lines with no matching container. Their ContainerNo comes back null.
			sSQL = sSQL & " LEFT JOIN TMS_Container ON TMS_Container.ID = [TMS_ConsignmentContainer].ContainerID "
			' The select is wrapped in a derived table named after the base table. This lets
			' sCondition filter on bare column names and on the joined ContainerNo and
			' OrigContainerID aliases. sCondition is appended as is, so it must be empty or start
			' with WHERE.
			sSQL = sSQL & " ) AS [TMS_ConsignmentContainer] "
			sSQL = sSQL & sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Use this function to retrieve each unique 'Object'
	''' from the table.  This function will fetch extended data as well.
	''' </summary>
	''' <param name="typConnection">Database connection object.</param>
	''' <returns>A populated object in case of success, a blank object in 
	''' case of failure.</returns>
	Public Shared Function GetTMS_ConsignmentContainer(ByVal lTMS_ConsignmentContainerID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_ConsignmentContainer
		' If the search overload hit an exception, its Nothing replaces this blank object.
		Dim typReturn As New cls_TMS_ConsignmentContainer
		Try
			typReturn = GetTMS_ConsignmentContainer(" WHERE [ID] = " & lTMS_ConsignmentContainerID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return typReturn
	End Function

	''' <summary>
	''' Returns the first matching row, a new blank object when nothing matches, and Nothing only
	''' when an exception was caught.
	''' </summary>
	Public Shared Function GetTMS_ConsignmentContainer(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_ConsignmentContainer
		Try
			Dim sSQL As String
			Dim lstList As List(Of cls_TMS_ConsignmentContainer)
			sSQL = GetSQL_TMS_ConsignmentContainer(typConnection, sSearchClause)
			lstList = Populate_TMS_ConsignmentContainerList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
			If lstList.Count > 0 Then Return lstList(0)
			Return New cls_TMS_ConsignmentContainer
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return Nothing
	End Function

	Public Shared Function GetTMS_ConsignmentContainerList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_ConsignmentContainer)
		Dim lstItem As New List(Of cls_TMS_ConsignmentContainer)
		Try
			Dim sSQL As String
			sSQL = GetSQL_TMS_ConsignmentContainer(typConnection, sSearchClause)
			lstItem = Populate_TMS_ConsignmentContainerList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return lstItem
	End Function

End Class
