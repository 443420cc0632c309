' Reads FMS_GL_Account rows into cls_FMS_GL_Account objects. The ID overload of GetFMS_GL_Account
' builds a WHERE clause and hands it to the clause overload. That overload builds the SELECT with
' GetSQL_FMS_GL_Account, fetches a DataSet through the connection's connector and maps one row
' with Populate_FMS_GL_Account. When there is no row, or an error occurs, a default-constructed
' account is returned rather than Nothing, and errors also go to the connection's error handler.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsGL_AccountFunction

	Public Shared Function GetSQL_FMS_GL_Account(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""

		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [CostCentreID] "
			sSQL &= ", [AccountID] "
			sSQL &= ", [GL_AccountNo] "
			sSQL &= ", [Active] "
			sSQL &= " FROM [FMS_GL_Account] "
			' The condition is appended as given, so it must carry its own keyword, such as WHERE.
			' The default empty string selects every account.
			sSQL &= sCondition

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
		End Try

		Return sSQL
	End Function

       Public Shared Function GetFMS_GL_Account(ByVal lFMS_GL_AccountID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Account
           Dim ocFMS_GL_Account As New cls_FMS_GL_Account

           Try
               ' For example, ID 42 produces " WHERE [ID] = 42".
               ocFMS_GL_Account = GetFMS_GL_Account(" WHERE [ID] = " & lFMS_GL_AccountID, typConnection)

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
           End Try

           Return ocFMS_GL_Account
       End Function

       Friend Shared Function Populate_FMS_GL_Account(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_GL_Account
           Dim ocFMS_GL_Account As New cls_FMS_GL_Account

           Try
               ' DatasetIsEmpty returns one of three states. False means there are rows, so row
               ' lRow is mapped. True (no rows) leaves the default object. Error reports the
               ' exception the connector stored.
               Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                   Case TrueFalseErrorType.False
                       ' lRow defaults to 0, so only the first matching row is read. An lRow past
                       ' the last row throws and is caught below.
                       With dtsDataset.Tables(0).Rows(lRow)
                           ocFMS_GL_Account.ID = CLng(.Item("ID"))
                           ocFMS_GL_Account.CostCentreID = CLng(.Item("CostCentreID"))
                           ocFMS_GL_Account.AccountID = CLng(.Item("AccountID"))
                           ocFMS_GL_Account.GL_AccountNo = CStr(.Item("GL_AccountNo"))
                           ' Active is read as an integer flag, not converted to a YesNoType.
                           ocFMS_GL_Account.Active = CInt(.Item("Active"))
                       End With

                   Case TrueFalseErrorType.Error
                       typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
               End Select

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
           End Try

           Return ocFMS_GL_Account
       End Function

       Public Shared Function GetFMS_GL_Account(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Account
           Dim ocFMS_GL_Account As New cls_FMS_GL_Account

           Try
               Dim sSQL As String = ""

               sSQL = GetSQL_FMS_GL_Account(typConnection, sSearchClause)
               ' No lRow is passed, so when the clause matches several accounts only the first
               ' returned row is used.
               ocFMS_GL_Account = Populate_FMS_GL_Account(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
           End Try

           Return ocFMS_GL_Account
       End Function
   End Class
