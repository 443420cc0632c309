''' <summary>
''' Reads, writes and deletes rows of the TMS_ManifestTimes table for cls_TMS_ManifestTimes objects
''' by building SQL text and passing it to typConnection.dbcConnector. The GetSQL_ builders only
''' produce statements. Insert, Update, Delete_ManifestTimes and SaveManifestTimes execute them,
''' while the Get methods run a SELECT and hand the DataSet to Populate_TMS_ManifestTimes, which
''' maps one row to one object. Every method takes a clsConnectionVars carrying both the connector
''' and the error handler. Failures are reported through chlHandler.Err_Handler with the method's
''' own name instead of being thrown. SaveManifestTimes replaces a manifest's whole set of time rows
''' with one script.
''' </summary>
Public Class clsTMS_ManifestTimes
#Region "Populate Methods"
	''' <summary>
	''' Maps row lRow (0 by default) of the first table in dtsDataset onto a new
	''' cls_TMS_ManifestTimes and returns that object in every case. An empty DataSet gives all
	''' defaults, and an error gives whatever was filled before it. GetTMS_ManifestTimes relies on
	''' the default row 0, while GetAllManifestTimes passes each row index in turn.
	''' </summary>
	Public Shared Function Populate_TMS_ManifestTimes(ByVal dtsDataset As DataSet, _
														ByVal typConnection As clsConnectionVars, _
														Optional ByVal lRow As Long = 0) As cls_TMS_ManifestTimes
		Dim typTMS_ManifestTimes As New cls_TMS_ManifestTimes
		Try
			' DatasetIsEmpty gives a three-way result. The True branch does nothing, so an empty
			' result yields an object with every field at its type default.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.True
				Case DBConnector.TrueFalseErrorType.False
					With dtsDataset.Tables(0).Rows(lRow)
						' These four columns are read without an IsDBNull check, so a NULL in any
						' of them makes the conversion throw. Control then jumps to the Catch,
						' leaving the later fields at their defaults.
						typTMS_ManifestTimes.ID = .Item("ID")
						typTMS_ManifestTimes.ManifestID = .Item("ManifestID")
						typTMS_ManifestTimes.TypeID = .Item("TypeID")
						typTMS_ManifestTimes.ConsignmentID = .Item("ConsignmentID")
						' A NULL date leaves the field at the Date default, and Insert and Update
						' later write that value back through Date2SQL.
						If Not IsDBNull(.Item("EstStartTime")) Then typTMS_ManifestTimes.EstStartTime = .Item("EstStartTime")
						If Not IsDBNull(.Item("EstEndTime")) Then typTMS_ManifestTimes.EstEndTime = .Item("EstEndTime")
						If Not IsDBNull(.Item("ActStartTime")) Then typTMS_ManifestTimes.ActStartTime = .Item("ActStartTime")
						If Not IsDBNull(.Item("ActEndTime")) Then typTMS_ManifestTimes.ActEndTime = .Item("ActEndTime")
						' NULL odometer or row-order values are skipped and stay at their
						' defaults.
						If Not IsDBNull(.Item("ActStartOdo")) Then typTMS_ManifestTimes.ActStartOdo = .Item("ActStartOdo")
						If Not IsDBNull(.Item("ActEndOdo")) Then typTMS_ManifestTimes.ActEndOdo = .Item("ActEndOdo")
						If Not IsDBNull(.Item("RowOrder")) Then typTMS_ManifestTimes.RowOrder = .Item("RowOrder")
					End With
				' The connector's stored exception is reported, and the default object is still
				' returned.
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
															   typConnection.dbcConnector.GetErrorException, _
															   MsgBoxStyle.Critical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   ex, _
													   MsgBoxStyle.Critical)
		End Try
		' Returned even after an error; ID stays 0 when no row was mapped.
		Return typTMS_ManifestTimes
	End Function
#End Region
#Region "Update Methods"
	''' <summary>
	''' Overwrites every data column of the row whose ID equals the object's ID and returns True
	''' only when ExecSQL reports success.
	''' </summary>
	Public Shared Function UpdateTMS_ManifestTimes(ByVal typTMS_ManifestTimes As cls_TMS_ManifestTimes, _
													ByVal typConnection As clsConnectionVars) As Boolean
		Dim bProcessOK As Boolean = False
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Update_TMS_ManifestTimes(typTMS_ManifestTimes, typConnection)
			bProcessOK = typConnection.dbcConnector.ExecSQL(sSQL)
			' ExecSQL signals failure by returning False rather than throwing, so the connector's
			' stored exception is fetched and reported here. The Catch covers exceptions thrown by
			' the builder or the connector.
			If bProcessOK = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
														   typConnection.dbcConnector.GetErrorException, _
														   MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   ex, _
													   MsgBoxStyle.Critical)
		End Try
		Return bProcessOK
	End Function
#End Region
#Region "Insert Methods"
	''' <summary>
	''' Adds one row from the object's fields. ID is not written, and this call does not change the
	''' object's ID.
	''' </summary>
	Public Shared Function InsertTMS_ManifestTimes(ByVal typTMS_ManifestTimes As cls_TMS_ManifestTimes, _
													ByVal typConnection As clsConnectionVars) As Boolean
		Dim bProcessOK As Boolean = False
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Insert_TMS_ManifestTimes(typTMS_ManifestTimes, typConnection)
			bProcessOK = typConnection.dbcConnector.ExecSQL(sSQL)
			If bProcessOK = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
														   typConnection.dbcConnector.GetErrorException, _
														   MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   ex, _
													   MsgBoxStyle.Critical)
		End Try
		Return bProcessOK
	End Function
#End Region
#Region "SQL Methods"
	''' <summary>
	''' Lists the ten data columns and their values in the same order, with numbers through CStr and
	''' dates through Date2SQL. Example: ManifestID 7, TypeID 3, ConsignmentID 12 and RowOrder 2
	''' give VALUES (  7, 3, 12, four dates, two odometer values, 2 ).
	''' </summary>
	Public Shared Function GetSQL_Insert_TMS_ManifestTimes(ByVal typTMS_ManifestTimes As cls_TMS_ManifestTimes, _
	ByVal typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""
		Try
			With typTMS_ManifestTimes
				strSQL = " INSERT INTO [TMS_ManifestTimes] "
				strSQL += " ( "
				strSQL += "  [ManifestID] "
				strSQL += ", [TypeID] "
				strSQL += ", [ConsignmentID] "
				strSQL += ", [EstStartTime] "
				strSQL += ", [EstEndTime] "
				strSQL += ", [ActStartTime] "
				strSQL += ", [ActEndTime] "
				strSQL += ", [ActStartOdo] "
				strSQL += ", [ActEndOdo] "
				strSQL += ", [RowOrder] "
				strSQL += " ) "
				strSQL += " VALUES "
				strSQL += " ( "
				strSQL = strSQL & "  " & CStr(.ManifestID)
				strSQL = strSQL & ", " & CStr(.TypeID)
				strSQL = strSQL & ", " & CStr(.ConsignmentID)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.EstStartTime)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.EstEndTime)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.ActStartTime)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.ActEndTime)
				strSQL = strSQL & ", " & CStr(.ActStartOdo)
				strSQL = strSQL & ", " & CStr(.ActEndOdo)
				strSQL = strSQL & ", " & CStr(.RowOrder)
				strSQL += " ) "
			End With
		Catch ex As Exception
			' On failure the caller still gets executable text: a call to the LogCriticalError
			' procedure naming this method. ExecSQL or ExecTransaction then runs that call in
			' place of the intended statement. Each GetSQL_ builder below follows this pattern.
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   ex, _
													   MsgBoxStyle.Critical)
		End Try
		Return strSQL
	End Function
	''' <summary>
	''' Sets all ten data columns from the object and limits the change by the object's ID. Example:
	''' ID 42 ends the text with " WHERE  [ID]  = 42".
	''' </summary>
	Public Shared Function GetSQL_Update_TMS_ManifestTimes(ByVal typTMS_ManifestTimes As cls_TMS_ManifestTimes, _
															ByVal typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""
		Try
			With typTMS_ManifestTimes
				strSQL = " UPDATE [TMS_ManifestTimes] "
				strSQL += " SET "
				strSQL = strSQL & "  [ManifestID] = " & CStr(.ManifestID)
				strSQL = strSQL & ", [TypeID] = " & CStr(.TypeID)
				strSQL = strSQL & ", [ConsignmentID] = " & CStr(.ConsignmentID)
				strSQL = strSQL & ", [EstStartTime] = " & typConnection.dbcConnector.Date2SQL(.EstStartTime)
				strSQL = strSQL & ", [EstEndTime] = " & typConnection.dbcConnector.Date2SQL(.EstEndTime)
				strSQL = strSQL & ", [ActStartTime] = " & typConnection.dbcConnector.Date2SQL(.ActStartTime)
				strSQL = strSQL & ", [ActEndTime] = " & typConnection.dbcConnector.Date2SQL(.ActEndTime)
				strSQL = strSQL & ", [ActStartOdo] = " & CStr(.ActStartOdo)
				strSQL = strSQL & ", [ActEndOdo] = " & CStr(.ActEndOdo)
				strSQL = strSQL & ", [RowOrder] = " & CStr(.RowOrder)
				' Only this clause limits the update to one row; every column above is written
				' whether or not it changed.
				strSQL += " WHERE "
				strSQL = strSQL & " [ID] "
				strSQL = strSQL & " = "
				strSQL = strSQL & CStr(.ID)
			End With
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   ex, _
													   MsgBoxStyle.Critical)
		End Try
		Return strSQL
	End Function
	''' <summary>
	''' Only the object's ID is read, which lets Delete_ManifestTimes pass a new object with just ID
	''' set.
	''' </summary>
	Public Shared Function GetSQL_Delete_TMS_ManifestTimes(ByVal typTMS_ManifestTimes As cls_TMS_ManifestTimes, _
	ByVal typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""
		Try
			strSQL = " DELETE [TMS_ManifestTimes] "
			strSQL += " WHERE "
			strSQL = strSQL & " [ID] = " & CStr(typTMS_ManifestTimes.ID)
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   ex, _
													   MsgBoxStyle.Critical)
		End Try
		Return strSQL
	End Function
	''' <summary>
	''' Removes every time row of one manifest. SaveManifestTimes puts this first in its script so
	''' the inserts that follow replace the manifest's full set.
	''' </summary>
	Public Shared Function GetSQL_Delete_TMS_ManifestTimes(ByVal lManifestID As Long, _
	ByVal typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""
		Try
			strSQL = " DELETE [TMS_ManifestTimes] "
			strSQL = strSQL & " WHERE [ManifestID] = " & CStr(lManifestID)
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   ex, _
													   MsgBoxStyle.Critical)
		End Try
		Return strSQL
	End Function
	''' <summary>
	''' Builds the SELECT used by every Get method: all TMS_ManifestTimes columns plus the type's
	''' Code and Description and the consignment's number and reference. sCondition is pasted
	''' between the joins and ORDER BY, so it must be empty or a clause starting with a space and
	''' WHERE.
	''' </summary>
	Public Shared Function GetSQL_TMS_ManifestTimes(ByVal sCondition As String, _
	ByVal typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""
		Try
			strSQL = " SELECT "
			' Qualified because the joined Param and TMS_Consignment tables also have an ID
			' column.
			strSQL += "  [TMS_ManifestTimes].[ID] "
			strSQL += ", [ManifestID] "
			strSQL += ", [TypeID] "
			strSQL += ", [ConsignmentID] "
			strSQL += ", [EstStartTime] "
			strSQL += ", [EstEndTime] "
			strSQL += ", [ActStartTime] "
			strSQL += ", [ActEndTime] "
			strSQL += ", [ActStartOdo] "
			strSQL += ", [ActEndOdo] "
			strSQL += ", [RowOrder] "
			strSQL += ", [Type].[Code] "
			strSQL += ", [Type].[Description] "
			strSQL += ", [TMS_Consignment].[Consignment_Number] AS ConsignmentNo "
			strSQL += ", [TMS_Consignment].[Consignment_Reference] AS ConsignmentRef "
			strSQL += " FROM [TMS_ManifestTimes] "
			' LEFT JOINs keep each time row even when TypeID or ConsignmentID matches nothing; the
			' joined columns then come back NULL.
			strSQL += " LEFT JOIN [Param] AS [Type] ON [Type].[ID] = [TMS_ManifestTimes].[TypeID] "
               strSQL += " LEFT JOIN [TMS_Consignment] ON [TMS_Consignment].[ID] = [TMS_ManifestTimes].[ConsignmentID] "
               strSQL += sCondition
			' Rows always come back sorted by RowOrder, which fixes the order of
			' GetAllManifestTimes' list.
			strSQL += " ORDER BY [RowOrder] "
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   ex, _
													   MsgBoxStyle.Critical)
		End Try
		Return strSQL
       End Function
       ''' <summary>
       ''' Same SELECT and condition rules as GetSQL_TMS_ManifestTimes, plus the sender's and
       ''' receiver's code and name, joined from SenderReceiver twice under the aliases Send and
       ''' Recv.
       ''' </summary>
       Public Shared Function GetSQL_TMS_ManifestTimes_PrintDetail(ByVal sCondition As String, _
	ByVal typConnection As clsConnectionVars) As String
           Dim strSQL As String = ""
           Try
               strSQL = " SELECT "
               strSQL += "  [TMS_ManifestTimes].[ID] "
               strSQL += ", [ManifestID] "
               strSQL += ", [TypeID] "
               strSQL += ", [ConsignmentID] "
               strSQL += ", [EstStartTime] "
               strSQL += ", [EstEndTime] "
               strSQL += ", [ActStartTime] "
               strSQL += ", [ActEndTime] "
               strSQL += ", [ActStartOdo] "
               strSQL += ", [ActEndOdo] "
               strSQL += ", [RowOrder] "
               strSQL += ", [Type].[Code] "
               strSQL += ", [Type].[Description] "
               strSQL += ", [TMS_Consignment].[Consignment_Number] AS ConsignmentNo "
               strSQL += ", [TMS_Consignment].[Consignment_Reference] AS ConsignmentRef "
               strSQL += ", [Send].[Code] AS SenderCode "
               strSQL += ", [Send].[Name] AS SenderName "
               strSQL += ", [Recv].[Code] AS ReceiverCode "
               strSQL += ", [Recv].[Name] AS ReceiverName "
               strSQL += " FROM [TMS_ManifestTimes] "
               strSQL += " LEFT JOIN [Param] AS [Type] ON [Type].[ID] = [TMS_ManifestTimes].[TypeID] "
               strSQL += " LEFT JOIN [TMS_Consignment] ON [TMS_Consignment].[ID] = [TMS_ManifestTimes].[ConsignmentID] "
               ' Both joins hang off TMS_Consignment, so a time row without a consignment also
               ' gets NULL sender and receiver columns.
               strSQL += " LEFT JOIN [SenderReceiver] AS [Send] ON [Send].[ID] = [TMS_Consignment].[SenderID] "
               strSQL += " LEFT JOIN [SenderReceiver] AS [Recv] ON [Recv].[ID] = [TMS_Consignment].[ReceiverID] "
               strSQL += sCondition
               strSQL += " ORDER BY [RowOrder] "
           Catch ex As Exception
               strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                          ex, _
                                                          MsgBoxStyle.Critical)
           End Try
           Return strSQL
       End Function
#End Region
#Region "Get Methods"
	''' <summary>
	''' Example: ID 42 becomes " WHERE [TMS_ManifestTimes].[ID] = 42", which the string overload
	''' wraps into the full SELECT.
	''' </summary>
	Public Shared Function GetTMS_ManifestTimes(ByVal lTMS_ManifestTimesID As Long, _
												 ByVal typConnection As clsConnectionVars) As cls_TMS_ManifestTimes
		Dim typTMS_ManifestTimes As New cls_TMS_ManifestTimes
		Try
			typTMS_ManifestTimes = GetTMS_ManifestTimes(" WHERE [TMS_ManifestTimes].[ID] = " & lTMS_ManifestTimesID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   ex, _
													   MsgBoxStyle.Critical)
		End Try
		Return typTMS_ManifestTimes
	End Function
	''' <summary>
	''' Maps only the first returned row. Further matches are ignored, and no match gives an object
	''' with default fields.
	''' </summary>
	Public Shared Function GetTMS_ManifestTimes(ByVal sSearchClause As String, _
												 ByVal typConnection As clsConnectionVars) As cls_TMS_ManifestTimes
		Dim typTMS_ManifestTimes As New cls_TMS_ManifestTimes
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_TMS_ManifestTimes(sSearchClause, typConnection)
			typTMS_ManifestTimes = Populate_TMS_ManifestTimes(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   ex, _
													   MsgBoxStyle.Critical)
		End Try
		Return typTMS_ManifestTimes
	End Function
	''' <summary>
	''' Returns the DataSet of all time rows for one manifest, sorted by RowOrder. After a reported
	''' DatasetIsEmpty error the DataSet is still returned; Nothing comes back only when an
	''' exception is thrown.
	''' </summary>
	Public Shared Function GetManifestTimes(ByVal lManifestID As Long, _
											 ByVal typConnection As clsConnectionVars) As DataSet
		Try
			Dim dtsDataset As DataSet
			Dim sSQL As String = ""
			sSQL = GetSQL_TMS_ManifestTimes(" WHERE ManifestID = " & CStr(lManifestID), typConnection)
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
															   typConnection.dbcConnector.GetErrorException, _
															   MsgBoxStyle.Critical)

				Case Else
					' Empty and non-empty results both go through gcmlFunction.SetDefault before
					' being returned.
					gcmlFunction.SetDefault(dtsDataset, "")
			End Select
			Return dtsDataset
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   ex, _
													   MsgBoxStyle.Critical)
		End Try
		Return Nothing
	End Function
	''' <summary>
	''' Builds the list for one manifest by fetching the DataSet through GetManifestTimes and
	''' mapping each row with Populate_TMS_ManifestTimes. The result is empty on no rows, a reported
	''' error or an exception, but never Nothing.
	''' </summary>
	Public Shared Function GetAllManifestTimes(ByVal lManifestID As Long, _
											 	  ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_ManifestTimes)
		Dim lstTMS_ManifestTimes As New List(Of cls_TMS_ManifestTimes)
		Try
			Dim dtsDataset As DataSet
			' Rows are collected here and copied to the result only after the loop, so an
			' exception midway returns an empty list rather than a partial one.
			Dim l_lstTMS_ManifestTimes As New List(Of cls_TMS_ManifestTimes)
			dtsDataset = GetManifestTimes(lManifestID, typConnection)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
															   typConnection.dbcConnector.GetErrorException, _
															   MsgBoxStyle.Critical)

				Case Else
					gcmlFunction.SetDefault(dtsDataset, "")
					' Each pass re-reads the same DataSet by row index, so list positions follow
					' the RowOrder sort.
					For Cnt As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
						l_lstTMS_ManifestTimes.Add(Populate_TMS_ManifestTimes(dtsDataset,
															   typConnection, Cnt))
					Next
			End Select
			lstTMS_ManifestTimes = l_lstTMS_ManifestTimes
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   ex, _
													   MsgBoxStyle.Critical)
		End Try
		Return lstTMS_ManifestTimes
	End Function
#End Region
#Region "Save Method"
	''' <summary>
	''' Replaces all time rows of typManifest with the objects in typManifest.ManifestTimes. It
	''' builds one script of the manifest-wide DELETE followed by one INSERT per item, each ending
	''' in vbCrLf, and passes it to ExecTransaction in a single call. Example: manifest 7 with two
	''' times gives the DELETE for ManifestID 7 plus two INSERTs. An empty list leaves only the
	''' DELETE, clearing the manifest's times.
	''' </summary>
	Public Shared Function SaveManifestTimes(ByVal typManifest As cls_TMS_Manifest, _
											 ByVal typConnection As clsConnectionVars) As Boolean
		Dim bProcessOk As Boolean
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Delete_TMS_ManifestTimes(typManifest.ID, typConnection) & vbCrLf
			For Cnt As Integer = 0 To typManifest.ManifestTimes.Count - 1
				' Stamps each item with the manifest's ID, so every inserted row belongs to this
				' manifest whatever ManifestID the item held. This changes the caller's objects.
				typManifest.ManifestTimes(Cnt).ManifestID = typManifest.ID
				sSQL &= GetSQL_Insert_TMS_ManifestTimes(typManifest.ManifestTimes(Cnt), typConnection) & vbCrLf
			Next
			bProcessOk = typConnection.dbcConnector.ExecTransaction(sSQL)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   ex, _
													   MsgBoxStyle.Critical)
			' Any exception, whether from building the script or from ExecTransaction, yields
			' False.
			bProcessOk = False
		End Try
		Return bProcessOk
	End Function
#End Region
       ''' <summary>
       ''' Wraps the ID in a new cls_TMS_ManifestTimes only to reuse the object-based delete
       ''' builder. Returns ExecSQL's result and reports the connector's exception when it is False.
       ''' </summary>
       Public Shared Function Delete_ManifestTimes(ByVal lManifestTimesID As Long, ByVal typConnection As clsConnectionVars) As Boolean
           Dim delok As Boolean = False
           Try
               Dim sSQL As String = ""

               Dim t_ManifestTimes As New DBStructure.cls_TMS_ManifestTimes

               t_ManifestTimes.ID = lManifestTimesID

               sSQL = DBStructure.clsTMS_ManifestTimes.GetSQL_Delete_TMS_ManifestTimes(t_ManifestTimes, typConnection)

               delok = typConnection.dbcConnector.ExecSQL(sSQL)
               If delok = False Then
                   typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                              typConnection.dbcConnector.GetErrorException,
                                                              MsgBoxStyle.Critical)
               End If
           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                          ex,
                                                          MsgBoxStyle.Critical)
           End Try
           Return delok
       End Function

   End Class
