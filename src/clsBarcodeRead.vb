' Turns rows of the BarCodeRead table into cls_BarCodeRead objects, builds the SQL text to read,
' insert, update and delete them, and works out which barcode definition matches a scanned
' barcode. BarCodeRead_Identify picks active definitions whose length range fits the scan and
' tests each one's MapConstants template. On exactly one match it loads the full record through
' GetBarCodeRead, which calls GetSQL_BarCodeRead and then Populate_BarCodeRead. BarCodeRead_Fields
' then cuts the barcode into product, batch, grade and serial parts and looks them up. Failures go
' to typConnection.chlHandler.Err_Handler and are not thrown, so callers get default objects,
' False or empty SQL.
Option Explicit On

Imports System.Reflection
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICSGrid
Imports CommonLibrary
Imports StdGrid

''' <summary>
''' Holds only Shared functions with no state of their own; every database call and error report
''' goes through the clsConnectionVars passed in.
''' </summary>
Public Class clsBarCodeRead
	''' <summary>
	''' Copies row iRow of the first table into a new object. An empty dataset returns the new
	''' object with its default values. If a column other than LastUpdated is DBNull, the CType
	''' throws and the catch reports it; the object is then returned filled only up to that column.
	''' An iRow past the last row also ends in the catch.
	''' </summary>
	Public Shared Function Populate_BarCodeRead(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_BarCodeRead
		Dim typResults As New cls_BarCodeRead
		Try
 			' DatasetIsEmpty gives True for no rows, False for rows present, and Error when the
 			' connector failed. The True case does nothing, so the caller gets a default object.
 			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.True
				Case TrueFalseErrorType.False
					With dtsDataset.Tables(0).Rows(iRow)
						typResults.ID = CType(.Item("ID"), Long)
						typResults.Code = .Item("Code").ToString
						typResults.Description = .Item("Description").ToString
						typResults.LongDescription = .Item("LongDescription").ToString
						typResults.DefinitionDisplay = .Item("DefinitionDisplay").ToString
						typResults.MaxLength = CType(.Item("MaxLength"), Long)
						typResults.MinLength = CType(.Item("MinLength"), Long)
						typResults.MapConstants = .Item("MapConstants").ToString
						typResults.MapFields = .Item("MapFields").ToString
						typResults.CharForProduct = .Item("CharForProduct").ToString
						typResults.CharForProductPart2 = .Item("CharForProductPart2").ToString
						typResults.CharForProductPart3 = .Item("CharForProductPart3").ToString
						typResults.CharForProductPart4 = .Item("CharForProductPart4").ToString
						typResults.CharForProductBarcode = .Item("CharForProductBarcode").ToString
						typResults.CharForBatchLot = .Item("CharForBatchLot").ToString
						typResults.CharForBatchDate = .Item("CharForBatchDate").ToString
						typResults.CharForSerialNo = .Item("CharForSerialNo").ToString
						typResults.CharForGrade = .Item("CharForGrade").ToString
						typResults.CharForUOM = .Item("CharForUOM").ToString
						typResults.CharForQuantity = .Item("CharForQuantity").ToString
						typResults.CharForUseBy = .Item("CharForUseBy").ToString
						typResults.CanBeSupplierProductCode = CType(.Item("CanBeSupplierProductCode"), YesNoType)
						typResults.CanBeCustomerProductCode = CType(.Item("CanBeCustomerProductCode"), YesNoType)
						typResults.SpecificSupplierID = CType(.Item("SpecificSupplierID"), Long)
						typResults.SpecificPrincipalID = CType(.Item("SpecificPrincipalID"), Long)
						typResults.UserID = CType(.Item("UserID"), Long)
						' LastUpdated is the only column checked for DBNull; when it is null the
						' property keeps its default value.
						If Not IsDBNull(.Item("LastUpdated")) Then _
						typResults.LastUpdated = CType(.Item("LastUpdated"), Date)
						typResults.Active = CType(.Item("Active"), YesNoType)
					End With
				' Reports the exception the connector stored from its last failed call.
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
											typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
											exError, MsgBoxStyle.Critical)
		End Try
		' Returned in every case, so the caller cannot tell "not found" from "failed" except by
		' the default values.
		Return typResults
	End Function
	''' <summary>
	''' Runs the UPDATE from GetSQL_Update_BarCodeRead inside one transaction and returns True only
	''' when both the execute and the commit succeed. If validation failed, the empty string is
	''' still passed to ExecTransaction.
	''' </summary>
	Public Shared Function UpdateBarCodeRead(typBarCodeRead As cls_BarCodeRead, typConnection As clsconnectionvars) As Boolean
		Dim blnResults As Boolean = False
		Try
			Dim strSQL As String = ""
			typConnection.dbcConnector.BeginTransaction()
			strSQL = GetSQL_Update_BarCodeRead(typBarCodeRead, typConnection)
			blnResults = typConnection.dbcConnector.ExecTransaction(strSQL)
			' The commit result overwrites blnResults, so a failed commit also leads to the
			' rollback and report below.
			If blnResults = True Then blnResults = typConnection.dbcConnector.CommitTransaction()
			If blnResults = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
						typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch exError As Exception
			' An exception anywhere after BeginTransaction is rolled back here before it is
			' reported.
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
							exError, MsgBoxStyle.Critical)
		End Try
		Return blnResults
	End Function
	''' <summary>
	''' Same transaction pattern as UpdateBarCodeRead, using the INSERT text. On failure it also
	''' clears the connector's stored exception after reporting it.
	''' </summary>
	Public Shared Function InsertBarCodeRead(typBarCodeRead As cls_BarCodeRead, typConnection As clsconnectionvars) As Boolean
		Dim blnResults As Boolean = False
		Try
			Dim strSQL As String = ""
			typConnection.dbcConnector.BeginTransaction()
			strSQL = GetSQL_Insert_BarCodeRead(typBarCodeRead, typConnection)
			blnResults = typConnection.dbcConnector.ExecTransaction(strSQL)
			If blnResults = True Then blnResults = typConnection.dbcConnector.CommitTransaction()
			If blnResults = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
						typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch exError As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
							exError, MsgBoxStyle.Critical)
		End Try
		Return blnResults
	End Function
	''' <summary>
	''' Returns "" after reporting when Code or Description is empty. Otherwise it returns an INSERT
	''' of 27 columns; ID is not among them. The values must stay in the same order as the column
	''' list.
	''' </summary>
	Public Shared Function GetSQL_Insert_BarCodeRead(typBarCodeRead As cls_BarCodeRead, typconnection As clsconnectionvars) As String
		GetSQL_Insert_BarCodeRead = ""
		Dim strSQL As String = ""
		Try
			With typBarCodeRead
				' A Nothing string also compares equal to "" in VB, so it is rejected too. A Code
				' made only of spaces passes this check.
				If .Code = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
										"[Code] cannot be empty.", MsgBoxStyle.Critical)
					Return strSQL
				End If
				If .Description = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
										"[Description] cannot be empty.", MsgBoxStyle.Critical)
					Return strSQL
				End If
				strSQL = " INSERT INTO [BarCodeRead] "
				strSQL = strSQL & " ( "
				strSQL = strSQL & "  [Code] "
				strSQL = strSQL & ", [Description] "
				strSQL = strSQL & ", [LongDescription] "
				strSQL = strSQL & ", [DefinitionDisplay] "
				strSQL = strSQL & ", [MaxLength] "
				strSQL = strSQL & ", [MinLength] "
				strSQL = strSQL & ", [MapConstants] "
				strSQL = strSQL & ", [MapFields] "
				strSQL = strSQL & ", [CharForProduct] "
				strSQL = strSQL & ", [CharForProductPart2] "
				strSQL = strSQL & ", [CharForProductPart3] "
				strSQL = strSQL & ", [CharForProductPart4] "
				strSQL = strSQL & ", [CharForProductBarcode] "
				strSQL = strSQL & ", [CharForBatchLot] "
				strSQL = strSQL & ", [CharForBatchDate] "
				strSQL = strSQL & ", [CharForSerialNo] "
				strSQL = strSQL & ", [CharForGrade] "
				strSQL = strSQL & ", [CharForUOM] "
				strSQL = strSQL & ", [CharForQuantity] "
				strSQL = strSQL & ", [CharForUseBy] "
				strSQL = strSQL & ", [CanBeSupplierProductCode] "
				strSQL = strSQL & ", [CanBeCustomerProductCode] "
				strSQL = strSQL & ", [SpecificSupplierID] "
				strSQL = strSQL & ", [SpecificPrincipalID] "
				strSQL = strSQL & ", [UserID] "
				strSQL = strSQL & ", [LastUpdated] "
				strSQL = strSQL & ", [Active] "
				strSQL = strSQL & " ) "
				strSQL = strSQL & " VALUES "
				strSQL = strSQL & " ( "
				' String properties go through Str2SQL. Numeric and enum properties are written
				' unquoted with CType to String, which gives an enum's number and not its name.
				strSQL = strSQL & "  " & typConnection.dbcConnector.Str2SQL(.Code)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.LongDescription)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.DefinitionDisplay)
				strSQL = strSQL & ", " & CType(.MaxLength, String)
				strSQL = strSQL & ", " & CType(.MinLength, String)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.MapConstants)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.MapFields)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.CharForProduct)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.CharForProductPart2)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.CharForProductPart3)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.CharForProductPart4)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.CharForProductBarcode)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.CharForBatchLot)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.CharForBatchDate)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.CharForSerialNo)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.CharForGrade)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.CharForUOM)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.CharForQuantity)
				strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.CharForUseBy)
				strSQL = strSQL & ", " & CType(.CanBeSupplierProductCode, String)
				strSQL = strSQL & ", " & CType(.CanBeCustomerProductCode, String)
				strSQL = strSQL & ", " & CType(.SpecificSupplierID, String)
				strSQL = strSQL & ", " & CType(.SpecificPrincipalID, String)
				strSQL = strSQL & ", " & CType(.UserID, String)
				' LastUpdated always takes the server's getdate() value; the object's own
				' LastUpdated is ignored.
				strSQL = strSQL & ", " & "getdate() "
				strSQL = strSQL & ", " & CType(.Active, String)
				strSQL = strSQL & " ) "
 			End With
			GetSQL_Insert_BarCodeRead = strSQL
 		Catch exError As Exception
			' On an exception the returned text is a call to LogCriticalError with this method's
			' name, so a caller that runs it executes that procedure and not an insert.
			GetSQL_Insert_BarCodeRead = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   exError, MsgBoxStyle.Critical)
		End Try
	End Function
	''' <summary>
	''' Uses the same validation and value formatting as the insert and targets one row by ID. A
	''' default object with ID 0 produces WHERE [ID] = 0.
	''' </summary>
	Public Shared Function GetSQL_Update_BarCodeRead(typBarCodeRead As cls_BarCodeRead, typconnection As clsconnectionvars) As String
		GetSQL_Update_BarCodeRead = ""
		Dim strSQL As String = ""
		Try
			With typBarcodeRead
				If .Code = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
										"[Code] cannot be empty.", MsgBoxStyle.Critical)
					Return strSQL
				End If
				If .Description = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
										"[Description] cannot be empty.", MsgBoxStyle.Critical)
					Return strSQL
				End If
				strSQL = " UPDATE [BarCodeRead] "
				strSQL = strSQL & " SET "
				' Sets the same 27 columns as the insert; ID is used only in the WHERE clause
				' below.
				strSQL = strSQL & "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
				strSQL = strSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
				strSQL = strSQL & ", [LongDescription] = " & typConnection.dbcConnector.Str2SQL(.LongDescription)
				strSQL = strSQL & ", [DefinitionDisplay] = " & typConnection.dbcConnector.Str2SQL(.DefinitionDisplay)
				strSQL = strSQL & ", [MaxLength] = " & CType(.MaxLength, String)
				strSQL = strSQL & ", [MinLength] = " & CType(.MinLength, String)
				strSQL = strSQL & ", [MapConstants] = " & typConnection.dbcConnector.Str2SQL(.MapConstants)
				strSQL = strSQL & ", [MapFields] = " & typConnection.dbcConnector.Str2SQL(.MapFields)
				strSQL = strSQL & ", [CharForProduct] = " & typConnection.dbcConnector.Str2SQL(.CharForProduct)
				strSQL = strSQL & ", [CharForProductPart2] = " & typConnection.dbcConnector.Str2SQL(.CharForProductPart2)
				strSQL = strSQL & ", [CharForProductPart3] = " & typConnection.dbcConnector.Str2SQL(.CharForProductPart3)
				strSQL = strSQL & ", [CharForProductPart4] = " & typConnection.dbcConnector.Str2SQL(.CharForProductPart4)
				strSQL = strSQL & ", [CharForProductBarcode] = " & typConnection.dbcConnector.Str2SQL(.CharForProductBarcode)
				strSQL = strSQL & ", [CharForBatchLot] = " & typConnection.dbcConnector.Str2SQL(.CharForBatchLot)
				strSQL = strSQL & ", [CharForBatchDate] = " & typConnection.dbcConnector.Str2SQL(.CharForBatchDate)
				strSQL = strSQL & ", [CharForSerialNo] = " & typConnection.dbcConnector.Str2SQL(.CharForSerialNo)
				strSQL = strSQL & ", [CharForGrade] = " & typConnection.dbcConnector.Str2SQL(.CharForGrade)
				strSQL = strSQL & ", [CharForUOM] = " & typConnection.dbcConnector.Str2SQL(.CharForUOM)
				strSQL = strSQL & ", [CharForQuantity] = " & typConnection.dbcConnector.Str2SQL(.CharForQuantity)
				strSQL = strSQL & ", [CharForUseBy] = " & typConnection.dbcConnector.Str2SQL(.CharForUseBy)
				strSQL = strSQL & ", [CanBeSupplierProductCode] = " & CType(.CanBeSupplierProductCode, String)
				strSQL = strSQL & ", [CanBeCustomerProductCode] = " & CType(.CanBeCustomerProductCode, String)
				strSQL = strSQL & ", [SpecificSupplierID] = " & CType(.SpecificSupplierID, String)
				strSQL = strSQL & ", [SpecificPrincipalID] = " & CType(.SpecificPrincipalID, String)
				strSQL = strSQL & ", [UserID] = " & CType(.UserID, String)
				strSQL = strSQL & ", [LastUpdated] = " & "getdate() "
				strSQL = strSQL & ", [Active] = " & CType(.Active, String)
				strSQL = strSQL & " WHERE "
				strSQL = strSQL & " [ID] "
				strSQL = strSQL & " = "
				strSQL = strSQL & CType(.ID, String)
 			End With
			GetSQL_Update_BarCodeRead = strSQL
 		Catch exError As Exception
			GetSQL_Update_BarCodeRead = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   exError, MsgBoxStyle.Critical)
		End Try
	End Function
	''' <summary>
	''' Uses only the ID, with no checks on the other fields. For example, ID 42 gives " DELETE
	''' [BarCodeRead]  WHERE  [ID] = 42".
	''' </summary>
	Public Shared Function GetSQL_Delete_BarCodeRead(typBarCodeRead As cls_BarCodeRead, typconnection As clsconnectionvars) As String
		GetSQL_Delete_BarCodeRead = ""
		Try
			GetSQL_Delete_BarCodeRead = " DELETE [BarCodeRead] " & _
										" WHERE " & _
										" [ID] = " & CType(typBarCodeRead.ID, String)
 		Catch exError As Exception
			GetSQL_Delete_BarCodeRead = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   exError, MsgBoxStyle.Critical)
		End Try
	End Function
	''' <summary>
	''' Selects ID plus the 27 data columns under the names Populate_BarCodeRead reads. sCondition
	''' is appended unchanged after " FROM [BarCodeRead] ", so it must be a complete clause such as
	''' " WHERE [ID] = 7" or "".
	''' </summary>
	Public Shared Function GetSQL_BarCodeRead(typConnection As clsconnectionvars, Optional sCondition As String = "") As String
		GetSQL_BarCodeRead = ""
		Try
			GetSQL_BarCodeRead = " SELECT " & _
									"  [ID] " & _
									", [Code] " & _
									", [Description] " & _
									", [LongDescription] " & _
									", [DefinitionDisplay] " & _
									", [MaxLength] " & _
									", [MinLength] " & _
									", [MapConstants] " & _
									", [MapFields] " & _
									", [CharForProduct] " & _
									", [CharForProductPart2] " & _
									", [CharForProductPart3] " & _
									", [CharForProductPart4] " & _
									", [CharForProductBarcode] " & _
									", [CharForBatchLot] " & _
									", [CharForBatchDate] " & _
									", [CharForSerialNo] " & _
									", [CharForGrade] " & _
									", [CharForUOM] " & _
									", [CharForQuantity] " & _
									", [CharForUseBy] " & _
									", [CanBeSupplierProductCode] " & _
									", [CanBeCustomerProductCode] " & _
									", [SpecificSupplierID] " & _
									", [SpecificPrincipalID] " & _
									", [UserID] " & _
									", [LastUpdated] " & _
									", [Active] " & _
								" FROM [BarCodeRead] " & _
									sCondition
		Catch exError As Exception
			GetSQL_BarCodeRead = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													   exError, MsgBoxStyle.Critical)
		End Try
	End Function
	''' <summary>
	''' Builds " WHERE [ID] = 7" for ID 7 and hands it to the string overload. When no row matches,
	''' it returns a default object.
	''' </summary>
	Public Shared Function GetBarCodeRead(lBarCodeReadID As Long, typConnection As clsconnectionvars) As cls_BarCodeRead
		GetBarCodeRead = New cls_BarCodeRead
		Try
			GetBarCodeRead = GetBarCodeRead(" WHERE [ID] = " & CType(lBarCodeReadID, String), typConnection)
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
									  exError, MsgBoxStyle.Critical)
		End Try
	End Function
	''' <summary>
	''' Runs the select and fills the object from row 0 only. If the clause matches several rows,
	''' the rest are ignored.
	''' </summary>
	Public Shared Function GetBarCodeRead(sSearchClause As String, typConnection As clsconnectionvars) As cls_BarCodeRead
		GetBarCodeRead = New cls_BarCodeRead
		Try
			Dim strSQL As String = ""
			strSQL = GetSQL_BarCodeRead(typConnection, sSearchClause)
			GetBarCodeRead = Populate_BarCodeRead(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
									  exError, MsgBoxStyle.Critical)
		End Try
	End Function
	''' <summary>
	''' Looks for a row with the same Code whose ID is not lExceptID. When editing record 5, passing
	''' 5 skips its own row. The default of 0 checks every row except ID 0. It returns True only
	''' when such a row exists.
	''' </summary>
	Public Shared Function IsExist_BarCodeRead(sCode As String, typConnection As clsConnectionVars, Optional lExceptID As Long = 0) As Boolean
		Dim blnResults As Boolean = False
		Try
			Dim strSQL As String = ""
			strSQL = GetSQL_BarCodeRead(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & _
														" AND [ID] <> " & CType(lExceptID, String))
			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
										typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
				Case TrueFalseErrorType.True
					Return False
				Case TrueFalseErrorType.False
					Return True
			End Select
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
									  exError, MsgBoxStyle.Critical)
		End Try
		' Reached only after an exception, because each Select case returns; it then gives False.
		Return blnResults
	End Function

	''' <summary>
	''' The result's _MatchErrorMessage says why no single definition was chosen. It is "" on
	''' success, and it is left unset when the barcode is blank or the query fails.
	''' </summary>
	Public Shared Function BarCodeRead_Identify(sBarcode As String, typConnection As clsConnectionVars) As cls_BarCodeRead
		Dim typResults As New cls_BarCodeRead
		Try
			Dim strSQL As String = ""
			Dim dtsDataset As Data.DataSet
			Dim lLen As Integer
			Dim sScan As String = ""
			Dim sChar As String = ""
			Dim sBChar As String = ""
			Dim lBarCodeReadID As Long = 0
			Dim lMatchCount As Integer = 0
			Dim i As Integer
			Dim blnMatched As Boolean = False
			Dim lID As Long = 0
			Dim sLastError As String = ""
			Dim sMatchList As Object = ""
			' Comparing a string with Nothing using = treats Nothing as "", so an empty or
			' all-space barcode leaves at once with a default object. A Nothing barcode throws on
			' Trim and is reported by the catch.
			If sBarcode.Trim = Nothing Then Exit Try
			' The untrimmed length is used. For a 13-character scan, only definitions with
			' MinLength <= 13 <= MaxLength are candidates.
			lLen = sBarcode.Length
			strSQL = "Select ID, Code, MapConstants from BarCodeRead "
			strSQL = strSQL & " WHERE active = 1 and minLength <= " & lLen
			strSQL = strSQL & " and maxLength >= " & lLen
			strSQL = strSQL & " Order by Code "
			dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Exit Try
				Case TrueFalseErrorType.True
					' No active definition allows this length, so the message reports the length
					' tested.
					typResults._MatchErrorMessage = "No matches with barcode length " & lLen
					Exit Try
				Case TrueFalseErrorType.False
			End Select
			lBarCodeReadID = 0
			lMatchCount = 0
			' Candidates are tried in Code order. Reading a DBNull MapConstants into the String
			' throws and ends the whole identification through the catch.
			For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
				lID = dtrRow.Item("ID")
				sScan = dtrRow.Item("MapConstants")
				blnMatched = True
				' In MapConstants a space accepts any character, and any other character must
				' equal the barcode character at the same position. For template "9  X" and scan
				' "9AB", the scan is padded to "9AB " and fails at position 3 with "No matching X
				' at pos.3".
				For i = 0 To sScan.Length - 1
					' The padding changes sBarcode itself, so later candidates and
					' BarCodeRead_Fields see the lengthened string.
					If sBarcode.Length < i + 1 Then sBarcode = sBarcode & " "
					sChar = sScan.Substring(i, 1)
					sBChar = sBarcode.Substring(i, 1)
					' if sChar = " " then the barcode is variable and can be anything
					If sChar = " " Then
					ElseIf sChar <> sBChar Then
						' Overwritten by each candidate that fails, so a zero-match message
						' describes the last failing candidate in Code order.
						sLastError = "No matching " & sChar & " at pos." & i
						blnMatched = False
						Exit For
					End If
				Next
				' Every matching candidate is counted, and lBarCodeReadID keeps the last one
				' matched.
				If blnMatched Then
					lBarCodeReadID = lID
					lMatchCount = lMatchCount + 1
					' The list ends with a trailing comma, so two matches give a message such as
					' "2 matches A,B,".
					sMatchList = sMatchList & dtrRow.Item("Code").ToString & ","
				End If
			Next
			' Only a single match goes on to field extraction. Zero or several matches return a
			' fresh object that carries only the message.
			Select Case lMatchCount
				Case 0
					typResults = New cls_BarCodeRead
					typResults._MatchErrorMessage = sLastError
					Exit Try
				Case Is > 1
					typResults = New cls_BarCodeRead
					typResults._MatchErrorMessage = lMatchCount & " matches " & sMatchList
					Exit Try
				Case 1
					' The full definition is reloaded by ID because the candidate query read only
					' ID, Code and MapConstants.
					typResults = GetBarCodeRead(lBarCodeReadID, typConnection)
					typResults._MatchErrorMessage = ""
					' Fills the extracted fields into typResults by reference, using the possibly
					' space-padded barcode.
					BarCodeRead_Fields(typResults, sBarcode, typConnection)
 			End Select
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
												   exError, MsgBoxStyle.Critical)
 		End Try
		Return typResults
	End Function
	''' <summary>
	''' At each position where MapConstants has a space and the barcode has a non-blank character,
	''' the MapFields character says which part gets that barcode character. The parts are compared
	''' against the definition's CharFor letters. The collected product code, product barcode, grade
	''' and batch are then resolved by lookups. Errors are reported, and the object keeps whatever
	''' was set before the failure.
	''' </summary>
	Public Shared Sub BarCodeRead_Fields(ByRef typBarcodeRead As cls_BarCodeRead, sBarcode As String, typConnection As clsConnectionVars)
		Try
			Dim sScan As String = typBarcodeRead.MapConstants
			Dim sFields As String = typBarcodeRead.MapFields
			Dim sField As String = ""
			Dim sChar As String = ""
			Dim dtsDataset As DataSet
			Dim strSQL As String = ""
			Dim strSQL2 As String = ""
			Dim typProduct As New cls_Product
			Dim colProdAltUOM As List(Of cls_ProdAltUOM)
			Dim typSupplierProduct As New cls_WMS_SupplierProduct
			Dim typWarehouseBatch As New cls_WMS_ProdWHBatch
			Dim sPart2 As String = ""
			Dim sPart3 As String = ""
			Dim sPart4 As String = ""
			Dim sProductBarcode As String = ""
			With typBarcodeRead
				' Only these two are reset. _sBatchDate, _SerialNo and _Grade are added to
				' whatever they already hold.
				._ProductCode = ""
				._Batch = ""
				' The loop runs to sFields.Length inclusive, one past the last MapFields
				' character. All three strings are padded with spaces as needed, so Substring
				' never goes out of range.
				For i As Integer = 0 To sFields.Length
					If sBarcode.Length < i + 1 Then sBarcode = sBarcode & " "
					If sScan.Length < i + 1 Then sScan = sScan & " "
					If sFields.Length < i + 1 Then sFields = sFields & " "
					Dim sScanChar As String = sScan.Substring(i, 1)
					sField = sFields.Substring(i, 1)
					sChar = sBarcode.Substring(i, 1)
					' Fixed template positions and blank barcode characters, including padding,
					' add nothing. Example: MapConstants "01      ", MapFields "  PPPPBB",
					' CharForProduct "P", CharForBatchLot "B" and scan "01ABCD12" give
					' _ProductCode "ABCD" and _Batch "12".
					If sScanChar = " " And sChar > " " Then
						' The first Case equal to the field character wins, so two CharFor
						' settings with the same letter both go to the earlier one. Characters
						' tagged with CharForUOM, CharForQuantity or CharForUseBy are not
						' collected here.
						Select Case sField
							Case .CharForProduct
								._ProductCode = ._ProductCode & sChar
							Case .CharForProductPart2
								sPart2 = sPart2 & sChar
							Case .CharForProductPart3
								sPart3 = sPart3 & sChar
							Case .CharForProductPart4
								sPart4 = sPart4 & sChar
							Case .CharForProductBarcode
								sProductBarcode = sProductBarcode & sChar
							Case .CharForBatchLot
								._Batch = ._Batch & sChar
							Case .CharForBatchDate
								._sBatchDate = ._sBatchDate & sChar
							Case .CharForSerialNo
								._SerialNo = ._SerialNo & sChar
							Case .CharForGrade
								._Grade = ._Grade & sChar
 						End Select
					End If
				Next
				' ProductCode can occur in parts
				._ProductCode = ._ProductCode & sPart2 & sPart3 & sPart4
				' First looks for an active product with this Code, limited to SpecificPrincipalID
				' when it is above 0. If none is found, it treats the code as a supplier product
				' code.
				If ._ProductCode > " " Then
					strSQL = " WHERE Code = " & typConnection.dbcConnector.Str2SQL(._ProductCode)
					If .SpecificPrincipalID > 0 Then _
						strSQL = strSQL & " AND PrincipalID = " & CType(.SpecificPrincipalID, String)
					strSQL = strSQL & " AND [Active] = " & CType(YesNoType.Yes, String)
					typProduct = clsProduct.GetProduct(typConnection, strSQL, False, False)
					._ProductID = typProduct.ID
					If ._ProductID = 0 Then
						' This supplier lookup is limited to SpecificSupplierID when it is above
						' 0. On a hit, _ProductCode is replaced by the internal product's Code,
						' and the supplier ID and code are kept on the object.
						strSQL = " WHERE ProductCode = " & typConnection.dbcConnector.Str2SQL(._ProductCode)
						If .SpecificSupplierID > 0 Then _
							strSQL = strSQL & " AND SupplierID = " & CType(.SpecificSupplierID, String)
						typSupplierProduct = clsSupplierProduct.GetWMS_SupplierProduct(strSQL, typConnection, False)
						._ProductID = typSupplierProduct.ProductID
						._SupplierID = typSupplierProduct.SupplierID
						._SupplierProductCode = typSupplierProduct.ProductCode
						If ._ProductID > 0 Then
							strSQL = " WHERE ID = " & CType(._ProductID, String)
							typProduct = clsProduct.GetProduct(typConnection, strSQL, False, False)
							._ProductCode = typProduct.Code
						End If
					End If
				End If
				' A GTIN lookup in the alternative units of measure sets _ProductID only when
				' exactly one row matches. With zero or several rows, any product found above
				' stays.
				If sProductBarcode > " " Then
					strSQL = " WHERE "
					strSQL = strSQL & " GTINBarcode = " & typConnection.dbcConnector.Str2SQL(sProductBarcode)
					strSQL = strSQL & " AND [Active] = " & CType(YesNoType.Yes, String)
					If .SpecificPrincipalID > 0 Then _
						strSQL = strSQL & " AND PrincipalID = " & CType(.SpecificPrincipalID, String)
					colProdAltUOM = clsProdAltUOM.GetProductUnitsOfMeasure(typConnection, strSQL, "")
					If colProdAltUOM.Count = 1 Then _
						._ProductID = colProdAltUOM(0).ProductID
					' The code is reloaded for whatever _ProductID is now set, including one found
					' from the product code above.
					If ._ProductID > 0 Then
						strSQL = " WHERE ID = " & CType(._ProductID, String)
						typProduct = clsProduct.GetProduct(typConnection, strSQL, False, False)
						._ProductCode = typProduct.Code
					End If
				End If
				' The grade text is resolved against Param rows of type PRODUCT_GRADE. When a row
				' is found, the first column of the first row becomes _GradeID; otherwise _GradeID
				' is unchanged.
				If ._Grade > " " Then
					strSQL2 = " SELECT ID From Param WHERE Param.Param = 'PRODUCT_GRADE' AND Code = " & typConnection.dbcConnector.Str2SQL(._Grade)
					dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL2)
					If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
						._GradeID = dtsDataset.Tables(0).Rows(0).Item(0)
					End If
				End If
				' The batch is looked up only once a product is known. It is filtered by
				' Serial_Batch, and also by GradeID when a grade was resolved.
				If ._Batch > " " And ._ProductID > 0 Then
					strSQL = " WHERE Serial_Batch = " & typConnection.dbcConnector.Str2SQL(._Batch)
					If ._GradeID > 0 Then _
						strSQL = strSQL & " AND GradeID = " & CType(._GradeID, String)
					typWarehouseBatch = clsProductWarehouseBatch.GetWMS_ProdWHBatch(strSQL, typConnection)
					._ProductID = typProduct.ID
				End If
			End With
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
												   exError, MsgBoxStyle.Critical)
		End Try
	End Sub
End Class
