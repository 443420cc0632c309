''' <summary>
''' Builds SQL text for the FMS_BankReconciliation_Detail table and maps its rows to
''' cls_FMS_BankReconciliation_Detail objects. The GetSQL_ functions only assemble INSERT, UPDATE,
''' DELETE and SELECT strings from an object's fields. The other functions hand those strings to
''' typConnection.dbcConnector to run. Reads pass through GetSQL_FMS_BankReconciliation_Detail and
''' then Populate_FMS_BankReconciliation_Detail, which turns one dataset row into an object. Every
''' function catches its exceptions and passes them, with its own method name, to
''' typConnection.chlHandler.Err_Handler; when the handler returns, the caller gets whatever value
''' was built so far or the initial default (new object, empty array, False) instead of an
''' exception.
''' </summary>
Public Class clsFMS_BankReconciliation_Detail
   ' default constructor
   Public Sub New()
   End Sub
#Region " Internal Functions "

   ''' <summary>
   ''' Columns and values are written in the same order, so a new column must be added to both
   ''' lists. A non-empty sSQL_BankRecID or sSQL_ReferenceID is placed verbatim where the matching
   ''' field's number would go, so the caller can supply an SQL expression instead of a stored
   ''' value. The object's ID is not written.
   ''' </summary>
   Friend Shared Function GetSQL_Insert_FMS_BankReconciliation_Detail(ByVal typFMS_BankReconciliation_Detail As DBStructure.cls_FMS_BankReconciliation_Detail, ByVal typConnection As clsConnectionVars, Optional ByVal sSQL_BankRecID As String = "", Optional ByVal sSQL_ReferenceID As String = "") As String
		Dim sSQL As String = ""
     Try
       With typFMS_BankReconciliation_Detail
         sSQL = " INSERT INTO [FMS_BankReconciliation_Detail] "
         sSQL &= " ( "
         sSQL &= "  [BankReconciliationID] "
         sSQL &= ", [ReferenceID] "
         sSQL &= ", [ReferenceTypeID] "
         sSQL &= ", [StatementDate] "
         sSQL &= " ) "
         sSQL &= " VALUES "
         sSQL &= " ( "
         ' With sSQL_BankRecID empty and BankReconciliationID 42, this branch is skipped and the
         ' Else appends "  42".
         If sSQL_BankRecID <> "" Then
           sSQL &= "  " & sSQL_BankRecID
         Else
           sSQL &= "  " & CStr(.BankReconciliationID)
         End If
         If sSQL_ReferenceID <> "" Then
           sSQL &= ", " & sSQL_ReferenceID
         Else
           sSQL &= ", " & CStr(.ReferenceID)
         End If
         sSQL &= ", " & CStr(.ReferenceTypeID)
         ' The date text comes from the connector's Date2SQL rather than CStr, so its form is left
         ' to that connector.
         sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.StatementDate)
         sSQL &= " ) "
       End With
     Catch ex As Exception
       ' If the handler returns, the text built up to the failing step is returned, not an empty
       ' string.
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
     End Try
     Return sSQL
   End Function

   ''' <summary>
   ''' Rewrites every data column of the row whose [ID] equals the object's ID. An ID that matches
   ''' no row makes the statement change nothing.
   ''' </summary>
   Friend Shared Function GetSQL_Update_FMS_BankReconciliation_Detail(ByVal typFMS_BankReconciliation_Detail As DBStructure.cls_FMS_BankReconciliation_Detail, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
     Try
       With typFMS_BankReconciliation_Detail
         sSQL = " UPDATE [FMS_BankReconciliation_Detail] "
         sSQL &= " SET "
         sSQL &= "  [BankReconciliationID] = " & CStr(.BankReconciliationID)
         sSQL &= ", [ReferenceID] = " & CStr(.ReferenceID)
         sSQL &= ", [ReferenceTypeID] = " & CStr(.ReferenceTypeID)
         sSQL &= ", [StatementDate] = " & typConnection.dbcConnector.Date2SQL(.StatementDate)
         sSQL &= " WHERE "
         sSQL &= " [ID] "
         sSQL &= " = "
         sSQL &= CStr(.ID)
       End With
     Catch ex As Exception
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
     End Try
     Return sSQL
   End Function

	''' <summary>
	''' Builds the same statement text as GetSQL_Update_FMS_BankReconciliation_Detail, column for
	''' column.
	''' </summary>
	Friend Shared Function GetSQL_Update_FMS_BankReconciliation_Detail_NonML(ByVal typFMS_BankReconciliation_Detail As DBStructure.cls_FMS_BankReconciliation_Detail, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typFMS_BankReconciliation_Detail
				sSQL = " UPDATE [FMS_BankReconciliation_Detail] "
				sSQL &= " SET "
				sSQL &= "  [BankReconciliationID] = " & CStr(.BankReconciliationID)
				sSQL &= ", [ReferenceID] = " & CStr(.ReferenceID)
				sSQL &= ", [ReferenceTypeID] = " & CStr(.ReferenceTypeID)
				sSQL &= ", [StatementDate] = " & typConnection.dbcConnector.Date2SQL(.StatementDate)
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= CStr(.ID)
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

   ''' <summary>
   ''' Removes the single row whose [ID] matches the object's ID.
   ''' </summary>
   Friend Shared Function GetSQL_Delete_FMS_BankReconciliation_Detail(ByVal typFMS_BankReconciliation_Detail As DBStructure.cls_FMS_BankReconciliation_Detail, ByVal typConnection As clsConnectionVars) As String
     Dim sSQL As String = ""
     Try
       sSQL = " DELETE [FMS_BankReconciliation_Detail] "
       sSQL &= " WHERE "
       sSQL &= " [ID] = " & CStr(typFMS_BankReconciliation_Detail.ID)
     Catch ex As Exception
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
     End Try
     Return sSQL
   End Function
   ''' <summary>
   ''' Removes every detail row that belongs to one reconciliation, matched on
   ''' [BankReconciliationID] rather than [ID].
   ''' </summary>
   Friend Shared Function GetSQL_Delete_FMS_BankReconciliation_Detail(ByVal lBankReconciliationID As Long, ByVal typConnection As clsConnectionVars) As String
     Dim sSQL As String = ""
     Try
       sSQL = " DELETE [FMS_BankReconciliation_Detail] "
       sSQL &= " WHERE "
       sSQL &= " [BankReconciliationID] = " & CStr(lBankReconciliationID)
     Catch ex As Exception
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
     End Try
     Return sSQL
   End Function
   ''' <summary>
   ''' sCondition is appended directly after the FROM clause, so it must bring its own leading space
   ''' and keyword, such as WHERE. An empty condition selects the whole table. The column names must
   ''' match those read by Populate_FMS_BankReconciliation_Detail.
   ''' </summary>
   Friend Shared Function GetSQL_FMS_BankReconciliation_Detail(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
     Dim sSQL As String = ""
     Try
       sSQL = " SELECT "
       sSQL &= "  [ID] "
       sSQL &= ", [BankReconciliationID] "
       sSQL &= ", [ReferenceID] "
       sSQL &= ", [ReferenceTypeID] "
       sSQL &= ", [StatementDate] "
       sSQL &= " FROM [FMS_BankReconciliation_Detail] "
       sSQL &= sCondition
     Catch ex As Exception
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
     End Try
     Return sSQL
   End Function

   ''' <summary>
   ''' Reads row lRow of the first table into a new object. An empty dataset leaves the object with
   ''' its defaults and reports nothing. An Error result from DatasetIsEmpty is reported with the
   ''' connector's stored exception. lRow is narrowed with CInt, so it must fit in an Integer and be
   ''' below the row count, or the row access throws into the catch.
   ''' </summary>
   Friend Shared Function Populate_FMS_BankReconciliation_Detail(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_BankReconciliation_Detail
     Dim typFMS_BankReconciliation_Detail As New cls_FMS_BankReconciliation_Detail
     Try
       Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
         Case DBConnector.TrueFalseErrorType.False
           With dtsDataset.Tables(0).Rows(CInt(lRow))
             typFMS_BankReconciliation_Detail.ID = CLng(.Item("ID"))
             typFMS_BankReconciliation_Detail.BankReconciliationID = CLng(.Item("BankReconciliationID"))
             typFMS_BankReconciliation_Detail.ReferenceID = CLng(.Item("ReferenceID"))
             typFMS_BankReconciliation_Detail.ReferenceTypeID = CLng(.Item("ReferenceTypeID"))
             ' Only StatementDate is checked for DBNull. A null in any other column makes CLng
             ' throw, which lands in the catch, and the fields already set are kept.
             If Not IsDBNull(.Item("StatementDate")) Then typFMS_BankReconciliation_Detail.StatementDate = CDate(.Item("StatementDate"))
           End With
         Case DBConnector.TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
       End Select
     Catch ex As Exception
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
     End Try
     Return typFMS_BankReconciliation_Detail
   End Function
#End Region

#Region " Public Functions "

   ''' <summary>
   ''' Delegates to the string overload with a WHERE on [ID], so a missing ID yields a default
   ''' object rather than Nothing.
   ''' </summary>
   Friend Shared Function GetFMS_BankReconciliation_Detail(ByVal lFMS_BankReconciliation_DetailID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_BankReconciliation_Detail
     Dim typFMS_BankReconciliation_Detail As New cls_FMS_BankReconciliation_Detail
     Try
       typFMS_BankReconciliation_Detail = GetFMS_BankReconciliation_Detail(" WHERE [ID] = " & CStr(lFMS_BankReconciliation_DetailID), typConnection)
     Catch ex As Exception
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
     End Try
     Return typFMS_BankReconciliation_Detail
   End Function
   ''' <summary>
   ''' Returns an empty array, not Nothing, when the reconciliation has no rows or the query reports
   ''' an error.
   ''' </summary>
   Friend Shared Function GetFMS_BankReconciliation_Details(ByVal lBankReconciliationID As Long, ByVal typConnection As clsConnectionVars) As DBStructure.cls_FMS_BankReconciliation_Detail()
     Dim typFMS_BankReconciliation_Detail_arr() As DBStructure.cls_FMS_BankReconciliation_Detail = {}
     Try
       Dim dbcDatabase As DBConnector.iDatabaseInterface
       Dim dtsDataset As DataSet
       Dim sSQL As String = ""
       Dim sSearchString As String = ""
       sSearchString = " WHERE [BankReconciliationID] = " & CStr(lBankReconciliationID)
       sSQL = GetSQL_FMS_BankReconciliation_Detail(typConnection, sSearchString)
       dbcDatabase = typConnection.dbcConnector
       dtsDataset = dbcDatabase.GetDataSet(sSQL)
       Select Case dbcDatabase.DatasetIsEmpty(dtsDataset)
         Case DBConnector.TrueFalseErrorType.False
           For iCount As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
             ' The array grows by one slot per row. For three rows its length goes from 0 to 1 to
             ' 2 to 3, and each new last slot receives row iCount.
             ReDim Preserve typFMS_BankReconciliation_Detail_arr(typFMS_BankReconciliation_Detail_arr.Length)
             typFMS_BankReconciliation_Detail_arr(typFMS_BankReconciliation_Detail_arr.Length - 1) = Populate_FMS_BankReconciliation_Detail(dtsDataset, typConnection, iCount)
           Next iCount
         Case DBConnector.TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, dbcDatabase.GetErrorException, MsgBoxStyle.Critical)
       End Select
       dbcDatabase = Nothing
     Catch ex As Exception
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
     End Try
     Return typFMS_BankReconciliation_Detail_arr
   End Function
   ''' <summary>
   ''' Only row 0 is read. When sSearchClause matches several rows the rest are ignored, and which
   ''' row comes first depends on the order the database returns.
   ''' </summary>
   Friend Shared Function GetFMS_BankReconciliation_Detail(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_BankReconciliation_Detail
     Dim typFMS_BankReconciliation_Detail As New cls_FMS_BankReconciliation_Detail
     Try
       Dim sSQL As String = ""
       sSQL = GetSQL_FMS_BankReconciliation_Detail(typConnection, sSearchClause)
       typFMS_BankReconciliation_Detail = Populate_FMS_BankReconciliation_Detail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
     Catch ex As Exception
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
     End Try
     Return typFMS_BankReconciliation_Detail
   End Function

   ''' <summary>
   ''' Returns True only when ExecSQL reports success. A False from ExecSQL is reported with the
   ''' connector's stored exception, and then False is returned.
   ''' </summary>
   Friend Shared Function UpdateFMS_BankReconciliation_Detail(ByVal typFMS_BankReconciliation_Detail As DBStructure.cls_FMS_BankReconciliation_Detail, ByVal typConnection As clsConnectionVars) As Boolean
     Dim bReturn As Boolean = False
     Try
       Dim sSQL As String = ""
       sSQL = GetSQL_Update_FMS_BankReconciliation_Detail(typFMS_BankReconciliation_Detail, typConnection)
       If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
         bReturn = True
       Else
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
       End If
     Catch ex As Exception
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
     End Try
     Return bReturn
   End Function

   ''' <summary>
   ''' No SQL overrides are passed, so the object's own BankReconciliationID and ReferenceID are
   ''' inserted.
   ''' </summary>
   Friend Shared Function InsertFMS_BankReconciliation_Detail(ByVal typFMS_BankReconciliation_Detail As DBStructure.cls_FMS_BankReconciliation_Detail, ByVal typConnection As clsConnectionVars) As Boolean
     Dim bReturn As Boolean = False
     Try
       Dim sSQL As String = ""
       sSQL = GetSQL_Insert_FMS_BankReconciliation_Detail(typFMS_BankReconciliation_Detail, typConnection)
       If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
         bReturn = True
       Else
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
       End If
     Catch ex As Exception
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
     End Try
     Return bReturn
   End Function
#End Region

End Class
