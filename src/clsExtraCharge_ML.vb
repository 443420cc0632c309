' Builds and runs SQL for the ExtraCharge_ML table, which holds a Code and Description for each
' extra charge and language. A row is keyed by ExtraChargeID, taken from the cls_ExtraCharge
' object's ID, together with the connection's current language ID. Update_ExtraCharge_ML is the
' entry point. It asks IsExist_ExtraCharge_ML, which runs the SELECT from GetSQL_ExtraCharge_ML,
' whether that pair already has a row, then executes either the UPDATE or the INSERT text. The
' builders only return text, while execution, dataset reading and error reporting go through the
' dbcConnector and chlHandler members of clsConnectionVars.
Option Strict Off
Option Explicit On

Public Class clsExtraCharge_ML
	
	
	'=========================================================================================================
	'   Class :             clsExtraCharge_ML
	'   Description :        ExtraCharge_ML class
	'
	'
	'
	'
	'---------------------------------------------------------------------------------------------------------
	'   Modification history
	'
	'   Date            Št.         By              Reason
	'   17.05.2025.                                 Class created automatically
	'
	'=========================================================================================================
	
	
    
	Friend Shared Function GetSQL_Insert_ExtraCharge_ML(ByVal typExtraCharge As cls_ExtraCharge, ByVal typConnection As clsConnectionVars) As String
		
		'-------------------------------------------------------------------------------------------------------
		'   Description:
		'       Function generates SQL Syntax for INSERT row in the ExtraCharge_ML table.
		'   Parameters:
		'       Input -             clsConnectionVars,
		'                           cls_ExtraCharge
		'       Output -            String.
		'   Module history:
		'
		'       Date	Št.     By			        Reason
		'       17.05.2025.				    Created automatically
		'
		'-------------------------------------------------------------------------------------------------------
		
		
		Dim sSQL As String = ""
		
		Try
			
			With typExtraCharge
				sSQL = " INSERT INTO [ExtraCharge_ML] "
				
                ' The column list below and the VALUES list that follows are matched by position,
                ' so both must keep the same order of Code, Description, ExtraChargeID,
                ' LanguageID.
                sSQL = sSQL & " ( "
				sSQL = sSQL & "  [Code] "
				sSQL = sSQL & ", [Description] "
				sSQL = sSQL & ", [ExtraChargeID] "
				sSQL = sSQL & ", [LanguageID] "
                sSQL = sSQL & " ) "

				
                sSQL = sSQL & " VALUES "
				sSQL = sSQL & " ( "
				' Code and Description pass through the connector's Str2SQL before being appended,
				' while the two IDs are appended as plain numbers via CStr; for ID 12 in language
				' 3 the list ends with ", 12, 3 )".
				sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Code)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
				sSQL = sSQL & ", " & CStr(.ID)
				' LanguageID is read from the connection's current language, not from the object,
				' so saving the same object under another current language writes a different row.
				sSQL = sSQL & ", " & CStr(typConnection.chlHandler.Language.CurrentLanguageID)
				sSQL = sSQL & " ) "
				
			End With
			
		Catch ex As Exception
			' On an exception the returned text becomes an EXEC of LogCriticalError naming this
			' method, so a caller that executes the result runs that procedure instead of a
			' partial INSERT; the error is also reported through Err_Handler.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		GetSQL_Insert_ExtraCharge_ML = sSQL
		
	End Function
	
	Friend Shared Function GetSQL_Update_ExtraCharge_ML(ByVal typExtraCharge As cls_ExtraCharge, ByVal typConnection As clsConnectionVars) As String

		'-------------------------------------------------------------------------------------------------------
		'   Description:
		'       Function generates SQL Syntax for UPDATE row in the ExtraCharge_ML table.
		'   Parameters:
		'       Input -             clsConnectionVars,
		'                           cls_ExtraCharge
		'       Output -            String.
		'   Module history:
		'
		'       Date	Št.     By			        Reason
		'       17.05.2025.				    Created automatically
		'
		'-------------------------------------------------------------------------------------------------------

		
	
		Dim sSQL As String = ""
		
		Try
			
			With typExtraCharge
				
				sSQL = " UPDATE [ExtraCharge_ML] "
				sSQL = sSQL & " SET "
				
				' Only Code and Description are changed; ExtraChargeID and LanguageID form the key
				' and appear only in the WHERE clause.
				sSQL = sSQL & "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
				sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
				
				sSQL = sSQL & " WHERE [ExtraChargeID] = " & CStr(.ID)
				' The language filter uses the same current language ID that
				' IsExist_ExtraCharge_ML checked, so the UPDATE targets the row that check found.
				sSQL = sSQL & " AND   [LanguageID] = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID)
				
			End With
			
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		GetSQL_Update_ExtraCharge_ML = sSQL
		
	End Function
	
	Friend Shared Function GetSQL_ExtraCharge_ML(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
		
		'-------------------------------------------------------------------------------------------------------
		'   Description:
		'       Function generates select SQL Syntax for ExtraCharge_ML
		'   Parameters:
		'       Input -             String,
		'                           clsConnectionVars
		'       Output -            String
		'   Module history:
		'
		'       Date	Št.     By			        Reason
		'       17.05.2025.				    Created automatically
		'
		'-------------------------------------------------------------------------------------------------------
		
		Dim sSQL As String = ""
		
		Try
			
			sSQL = " SELECT "
			
			sSQL = sSQL & "  [ID] "
			sSQL = sSQL & ", [Code] "
			sSQL = sSQL & ", [Description] "
			sSQL = sSQL & ", [ExtraChargeID] "
			sSQL = sSQL & ", [LanguageID] "
			sSQL = sSQL & " FROM [ExtraCharge_ML] "
			' sCondition is appended unchanged right after the FROM clause, so it must start with
			' a space and a clause such as WHERE; an empty string selects every row of the table.
			sSQL = sSQL & sCondition
			
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		GetSQL_ExtraCharge_ML = sSQL
		
	End Function
	
	Friend Shared Function Update_ExtraCharge_ML(ByVal typExtraCharge As cls_ExtraCharge, ByVal typConnection As clsConnectionVars) As Boolean

		'-------------------------------------------------------------------------------------------------------
		'   Description:
		'       Function updates ExtraCharge_ML object
		'   Parameters:
		'       Input -             clsConnectionVars,
		'                           cls_ExtraCharge
		'       Output -            Boolean
		'   Module history:
		'
		'       Date	Št.     By			        Reason
		'       17.05.2025.				    Created automatically
		'
		'-------------------------------------------------------------------------------------------------------

		
		Dim sSQL As String = ""
		Dim bSuccess As Boolean = False
		
		Try
			
			' The choice between UPDATE and INSERT makes this method an upsert; if the existence
			' check hits an error it returns False, so the INSERT path is taken.
			If IsExist_ExtraCharge_ML(typExtraCharge.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
				sSQL = GetSQL_Update_ExtraCharge_ML(typExtraCharge, typConnection)
			Else
				sSQL = GetSQL_Insert_ExtraCharge_ML(typExtraCharge, typConnection)
			End If
			
			
			
			' The Boolean from ExecSQL decides success; on False the connector's last error
			' exception is passed to Err_Handler and the method returns False.
			If typConnection.dbcConnector.ExecSQL(sSQL) Then
				bSuccess = True
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Update_ExtraCharge_ML = bSuccess
		
	End Function
	
	Friend Shared Function IsExist_ExtraCharge_ML(ByVal lExtraChargeID As Long, ByVal iLanguageID As Integer, ByVal typConnection As clsConnectionVars) As Boolean

		'-------------------------------------------------------------------------------------------------------
		'   Description:
		'       Boolean function to check if ExtraCharge_ML object with ExtraChargeID and LanguageID exists
		'   Parameters:
		'       Input -             Long,
		'                           Integer,
		'                           clsConnectionVars
		'       Output -            Boolean
		'   Module history:
		'
		'       Date	Št.     By			        Reason
		'       17.05.2025.				    Created automatically
		'
		'-------------------------------------------------------------------------------------------------------

		Dim rsResult As DataSet
		Dim sSQL As String = ""
		Dim bResult As Boolean = False
		
		Try
			
			' Reuses the shared SELECT builder with a condition on both key columns; for
			' ExtraChargeID 12 and language 3 the condition is " WHERE [ExtraChargeID] = 12 AND
			' [LanguageID] = 3".
			sSQL = GetSQL_ExtraCharge_ML(" WHERE [ExtraChargeID] = " & CStr(lExtraChargeID) & " AND [LanguageID] = " & CStr(iLanguageID), typConnection)
			rsResult = typConnection.dbcConnector.GetDataSet(sSQL)
			
			' The result of DatasetIsEmpty is read as a status code: -1 is treated as an error and
			' reported, 0 as rows found, and 1 as no rows.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(rsResult)
				Case -1
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
				Case 0
					Return True
				Case 1
					Return False
			End Select
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		' This line is reached only when no Case returned, meaning an unexpected status or an
		' exception, so the result is the default False.
		IsExist_ExtraCharge_ML = bResult
		
	End Function
	
	
End Class
